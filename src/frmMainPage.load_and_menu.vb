Imports System.IO
Imports System.Text.Encoding
Imports System.Xml
Imports System.Xml.XPath


Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    Private Sub frmMainPage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim command_arguments(10) As Object
        Dim command_settings(2) As Object
        Dim command_result(2) As String
        Dim i As Integer
        Dim xml_writer As XmlTextWriter

        trim_log_file()

        obreren_log("SPC, " & " ", "")
        obreren_log("SPC, " & " APPLICATION BEGIN", "====================================================================================================")
        obreren_log("SPC, " & " APPLICATION VERSION", Application.ProductVersion)

        ' Centres the form on the primary monitor. For example, a 1920-pixel-wide screen and an
        ' 800-pixel-wide form give Left = 960 - 400 = 560.
        Me.Left = (SystemInformation.PrimaryMonitorSize.Width / 2) - (Me.Width / 2)
        Me.Top = (SystemInformation.PrimaryMonitorSize.Height / 2) - (Me.Height / 2)
        Me.Text = My.Application.Info.Title

        'Re-Create Configuration File if it does not exist
        Try
            ' Dir returns "" when the file is missing. A file holding only an empty Configuration
            ' root is then written, so that the file exists before get_site_id_list reads it
            ' below.
            If Dir(Application.StartupPath & "\MDPSPCconfig.xml") = "" Then
                xml_writer = New XmlTextWriter(Application.StartupPath & "\MDPSPCconfig.xml", Nothing)
                xml_writer.Indentation = 2
                xml_writer.Formatting = Formatting.Indented
                xml_writer.WriteStartDocument()
                xml_writer.WriteStartElement("Configuration")
                xml_writer.WriteEndElement()
                xml_writer.WriteEndDocument()
                xml_writer.Close()
            End If
        Catch ex As Exception
            ' A failure here is only logged, and loading goes on with the remaining steps.
            Call obreren_log(product_id & ", Load", "Error(1):  " & ex.ToString)
        End Try

        ' The wait cursor stays until the arrow is restored near the end of this method. When the
        ' program exits early after an automatic login, it is never restored.
        Me.Cursor = Cursors.WaitCursor
        create_menu()
        initialize_objects()
        read_configuration()
        get_site_id_list(Application.StartupPath & "\MDPSPCconfig.xml")

        o_tabs_process_documents.BackColor = tab_background_normal
        o_tabs_setup.BackColor = tab_background_normal
        o_tabs_web_site.BackColor = tab_background_normal
        o_tabs_login.BackColor = tab_background_normal
        o_statusbar.BackColor = statusbar_background_normal

        ' The pages are captured by index before three of them are removed below. These references
        ' are the only handles left to the removed pages.
        process_documents_tab = o_tabs.TabPages(0)
        setup_tab = o_tabs.TabPages(1)
        web_site_tab = o_tabs.TabPages(2)
        login_tab = o_tabs.TabPages(3)

        'Process the passed parameters (if they exist)
        command_arguments = Split(Command(), ",")
        ' Arguments are comma-separated and each is split on "=". For example, "/S=ABC,/I=Run"
        ' sets cmd_site_id to "ABC" and cmd_instruction to "run". Names are trimmed before
        ' matching, so spaces around a switch are allowed.
        For i = 0 To command_arguments.Length - 1
            command_settings = Split(command_arguments(i), "=")
            Select Case Trim(command_settings(0))
                ' The /SC value is decrypted with the shared RijndaelSimple parameters. The plain
                ' text is split on "|": part 0 goes to the account id box and part 1 to the
                ' password box.
                Case "/SC"
                    cmd_security_code = command_arguments(i)
                    cmd_security_code = Trim(Replace(cmd_security_code, "/SC=", ""))
                    cmd_security_code = RijndaelSimple.Decrypt(cmd_security_code, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)
                    command_result = Split(cmd_security_code, "|")
                    i_account_id.Text = command_result(0)
                    i_account_password.Text = command_result(1)
                Case "/S"
                    cmd_site_id = command_arguments(i)
                    cmd_site_id = Trim(Replace(cmd_site_id, "/S=", ""))
                    i_site_id.Text = cmd_site_id
                Case "/I"
                    cmd_instruction = command_arguments(i)
                    cmd_instruction = LCase(Trim(Replace(cmd_instruction, "/I=", "")))
            End Select
        Next

        If Not Command = "" Then
            ' The account lookup runs only when both a security code and a site id were passed.
            If Not cmd_security_code = "" And Not cmd_site_id = "" Then
                Dim user_account_query As String

                ' Selects the user id and password of the owner of the account that holds the
                ' site. Quotes in the typed values are doubled so that they stay inside the string
                ' literals.
                user_account_query = "SELECT dbo.obreren_user_account.user_id, dbo.obreren_user_account.password,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND from dbo.obreren_account INNER JOIN "
                user_account_query = user_account_query & "dbo.obreren_user_account ON dbo.obreren_account.account_owner = dbo.obreren_user_account.user_id INNER JOIN "
                user_account_query = user_account_query & "dbo.obreren_site ON dbo.obreren_account.account_id = dbo.obreren_site.account_id "
                user_account_query = user_account_query & "WHERE (dbo.obreren_site.site_id = '[SID]') "
                user_account_query = user_account_query & "AND (dbo.obreren_user_account.user_id = '" & Replace(i_account_id.Text, "'", "''") & "') "
                user_account_query = user_account_query & "AND (dbo.obreren_user_account.password = '" & Replace(i_account_password.Text, "'", "''") & "') "
                user_account_query = user_account_query & "and " & random_and_for_query()

                ' The webdata dialog runs webdata_sql. Its rows are read from webdata_rowcnt and
                ' webdata_fields once it closes.
                webdata_sql = user_account_query
                webdata.ShowDialog()

                ' cmd_user_id and cmd_password are set only here. The automatic login below
                ' therefore needs this lookup to return a row.
                If webdata_rowcnt > 0 Then
                    i_account_id.Text = webdata_fields(1, get_column_id("user_id"))
                    cmd_user_id = i_account_id.Text
                    i_account_password.Text = webdata_fields(1, get_column_id("password"))
                    cmd_password = i_account_password.Text
                End If

            End If
            ' InStr for "/S" also matches inside "/SC", so this test passes whenever "/SC" is
            ' present. After login, End stops the process, so the form is never shown.
            If InStr(Command(), "/SC") > 0 And InStr(Command(), "/S") > 0 Then
                If Not cmd_user_id = "" And Not cmd_password = "" And Not cmd_site_id = "" Then
                    Call login()
                    Me.WindowState = FormWindowState.Minimized
                    End
                End If
            End If
        End If

        'Remove the Tabs that can't be used until after a successful LOGIN
        ' Mono shows a tab page only when it becomes the selected one.
        o_tabs.SelectedTab = login_tab
        Call o_tabs.TabPages.Remove(process_documents_tab)
        Call o_tabs.TabPages.Remove(setup_tab)
        Call o_tabs.TabPages.Remove(web_site_tab)

        i_monitor_interval.Items.Clear()
        ' Adds 46 entries, "15 Minutes" through "60 Minutes". Index 0 selects 15.
        For i = 15 To 60
            i_monitor_interval.Items.Add(i & " Minutes")
        Next
        i_monitor_interval.SelectedIndex = 0

        Me.Cursor = Cursors.Arrow
        o_statusbar.BackColor = panel_background_normal

    End Sub
    ''' <summary>
    ''' Handlers tell the items apart by their Text, including the "&amp;" accelerator. The strings
    ''' set here must therefore match the Case labels in menuFile_Click and menuHelp_Click exactly.
    ''' </summary>
    Private Sub create_menu()
        Dim main_menu As New MainMenu
        Dim file_item As New MenuItem("&File")
        Dim file_item_exit As New MenuItem
        Dim help_item As New MenuItem("&Help")
        Dim help_item_contents As New MenuItem
        Dim help_item_about As New MenuItem

        'Add Heading Menu Items to the Main Menu
        main_menu.MenuItems.Add(file_item)
        main_menu.MenuItems.Add(help_item)

        'File Menu
        file_item_exit.Text = "E&xit"
        file_item.MenuItems.Add(file_item_exit)
        AddHandler file_item_exit.Click, AddressOf Me.menuFile_Click

        'Help Menu
        help_item_contents.Text = "&Help Contents"
        help_item.MenuItems.Add(help_item_contents)
        ' Help Contents and About share one handler, which branches on the clicked item's text.
        AddHandler help_item_contents.Click, AddressOf Me.menuHelp_Click

        help_item_about.Text = "&About"
        help_item.MenuItems.Add(help_item_about)
        AddHandler help_item_about.Click, AddressOf Me.menuHelp_Click

        'Associate the Menu with the Form
        Me.Menu = main_menu
    End Sub
    Private Sub Item1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MessageBox.Show("You clicked the open menu.")
    End Sub

    Private Sub menuFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' sender is late-bound, so the Text of the clicked MenuItem is read at run time.
        Dim clicked_item As String = sender.text.ToString
        Select Case clicked_item
            ' End terminates the process at once. Form closing events do not run.
            Case "E&xit"
                End
        End Select
    End Sub

    Private Sub menuHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim clicked_item As String = sender.text.ToString

        Select Case clicked_item
            Case "&Help Contents"

                Try
                    Dim help_viewer As New Process
                    ' The relative name is resolved against the current working directory and
                    ' opened through the program associated with .pdf files.
                    help_viewer.StartInfo.FileName = "SPCHelp.pdf"
                    help_viewer.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    help_viewer.Start()
                Catch ex As Exception
                    Call obreren_log(product_id & ", Menu Help", "Error(2):  " & ex.ToString)
                    MsgBox("There is a problem loading the PDF help file.  This may be due to the fact that Adobe Acrobat Reader is not installed.  Please select the HTML version.", MsgBoxStyle.OkOnly, "PDF Error")
                End Try

            Case "&About"
                frmAbout.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' Scans the target folder for metadata files belonging to the current site and reads Site_ID,
    ''' Source, Status and Category from each. A file whose category is not in the approval grid for
    ''' site_id, or whose status is ERROR, is deleted together with its downloaded document and its
    ''' history entry.
    ''' </summary>
    Private Sub remove_no_category_files(ByVal profile_folder, ByVal site_id)
        Dim no_match As Integer

        Dim a_site_id As String = ""
        Dim a_category As String = ""
        Dim a_source As String = ""
        Dim a_status As String = ""

        Dim xml_document As XmlDocument
        Dim doc_node As XmlNode
        Dim doc_nodelist As XmlNodeList

        If Directory.Exists(i_target_folder.Text) Then
            Dim target_directory As DirectoryInfo = New DirectoryInfo(i_target_folder.Text)
            For Each f As FileInfo In target_directory.GetFiles
                ' Cleared for each file, so that a file missing an element does not inherit the
                ' previous file's value.
                a_site_id = String.Empty
                a_category = String.Empty
                a_source = String.Empty
                a_status = String.Empty

                ' For example, "a@S1-4021.docx.xml" is picked up when the site id box holds "S1".
                If LCase(Path.GetExtension(f.FullName)) = ".xml" And InStr(f.FullName, "@" & i_site_id.Text & "-") Then
                    Try
                        xml_document = New XmlDocument()
                        xml_document.Load(f.FullName)
                        doc_nodelist = xml_document.GetElementsByTagName("Document")
                        ' If several Document elements exist, the last value read for each field
                        ' wins.
                        For Each doc_node In doc_nodelist
                            For c = 0 To doc_node.ChildNodes.Count - 1
                                If doc_node.ChildNodes.Item(c).Name = "Site_ID" Then a_site_id = doc_node.ChildNodes.Item(c).InnerText
                                If doc_node.ChildNodes.Item(c).Name = "Source" Then a_source = doc_node.ChildNodes.Item(c).InnerText
                                If doc_node.ChildNodes.Item(c).Name = "Status" Then a_status = doc_node.ChildNodes.Item(c).InnerText
                                If doc_node.ChildNodes.Item(c).Name = "Category" Then a_category = doc_node.ChildNodes.Item(c).InnerText
                            Next
                        Next

                        ' 0 means delete and -1 means keep. A row matches only when the file's
                        ' Site_ID equals site_id, so a file with Site_ID "S2" checked against "S1"
                        ' stays at 0 and is deleted.
                        no_match = 0
                        For r = 0 To i_category_approval_list.RowCount - 1
                            If a_site_id = site_id AndAlso i_category_approval_list.Rows(r).Cells(1).Value = a_category Then
                                no_match = -1
                                Exit For
                            End If
                        Next
                        ' An ERROR status forces deletion even when the category is listed.
                        If a_status = "ERROR" Then
                            no_match = 0
                        End If
                    Catch ex As Exception
                        Call obreren_log(product_id & ", Remove No Category Files", "Error(3):  " & ex.ToString)
                        ' A file that cannot be read is kept rather than deleted.
                        no_match = -1
                    End Try

                    If no_match = 0 Then
                        ' The history key joins Source with the downloaded file's name, for
                        ' example "a@S1-4021.docx", which is the metadata name without ".xml".
                        delete_file_history(site_id, a_source & "\" & Path.GetFileNameWithoutExtension(f.FullName), profile_folder)
                        ' The downloaded document is removed only if it still exists. The metadata
                        ' file is always removed.
                        If Dir(i_target_folder.Text & "\" & Path.GetFileNameWithoutExtension(f.FullName)) <> "" Then
                            Kill(i_target_folder.Text & "\" & Path.GetFileNameWithoutExtension(f.FullName))
                        End If
                        Kill(i_target_folder.Text & "\" & f.Name)
                        ' process_documents calls save_setup only while this box is checked, so
                        ' clearing it here stops that save.
                        o_setup_has_changed.Checked = False
                    End If
                End If
            Next
        End If

    End Sub

End Class
