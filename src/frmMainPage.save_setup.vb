' Saves the setup form when the changed flag is set and every required category row that is not
' pending review has an approval email. It rebuilds the account configuration XML in a temporary
' file and copies it over the real one, replacing the Account whose Site_ID equals i_site_id with
' the form's values. It then moves this site's files from the previous target folder to the new
' one and records the DOCUMENT and PROFILE folders in mdp_client_folder, using a select followed
' by an insert or an update. Last, it rewrites each document XML in the target folder whose site
' and category match a grid row that is not pending review, setting its Status and adding or
' deleting mdp_approval rows to match. Each database statement is placed in the shared webdata_sql
' field before webdata is shown modally, so every step waits for that dialog to close.
' escape_sql_text doubles single quotes for text placed inside quoted SQL literals.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Permissions
Imports System.Threading
Imports System.Xml

Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Grid columns of i_category_approval_list as used here: 0 is Required, 1 the category name, 2
    ''' the approval email address and 3 Pending_Review. Boolean cells are compared with True or
    ''' False and text cells with "".
    ''' </summary>
    Private Sub save_setup()

        Dim message_text As String = ""
        Dim xml_product_id As String = ""
        Dim xml_t As XmlNode
        Dim xml_tl As XmlNodeList
        Dim xml_doc As XmlDocument
        Dim xml_n As String = ""
        ' xml_ok stays -1 while the configuration read succeeds and becomes 0 in its Catch. Only
        ' -1 lets the new file replace the old one.
        Dim xml_ok As Integer = -1
        Dim xml_sid As String = ""
        Dim xml_site_name As String = ""
        Dim xml_target_folder As String = ""
        Dim xml_id As String = ""
        Dim xml_pw As String = ""
        Dim xml_string As String = ""
        ' One row per Approval element of the current Account, indices 0 to 100, so at most 101
        ' per account. Columns 0 to 3 hold Category, Required, Email_Address and Pending_Review,
        ' and column 4 is never filled. A 102nd Approval throws inside the Try and is logged as
        ' Error(25).
        Dim xml_approval(100, 4) As String
        Dim xml_file As String = ""
        Dim xml_cat As String = ""
        Dim xml_source As String = ""
        Dim xml_process As String = ""
        Dim xml_ds As String = ""
        Dim xml_de As String = ""
        Dim xml_dp As String = ""
        Dim xml_approval_email_address As String = ""
        Dim xml_status As String = ""
        Dim xml_active As String = ""
        ' One row per Meta element of a document, at most 101. Columns 0 to 2 hold DisplayName,
        ' StaticName and Content, and column 3 is never filled.
        Dim xml_meta(100, 3) As Object
        Dim meta_cnt As Integer
        Dim web_sqlx As String
        Dim temp_data As String

        ' xml_ok was just set to -1, so only the o_setup_has_changed checkbox decides whether
        ' anything is saved. Otherwise the closing message branch runs.
        If o_setup_has_changed.Checked And xml_ok = -1 Then
            Dim sub_cnt As Integer

            Dim found_approval As Integer = -1
            ' Validation pass: a row that is required, not pending review and has an empty email
            ' sets found_approval to 0 and blocks the whole save. Rows pending review are not
            ' checked. Example: Required checked, Pending unchecked and email "" blocks the save,
            ' while the same row with Pending checked lets it through.
            For i = 0 To (i_category_approval_list.RowCount - 1)
                If (i_category_approval_list.Rows(i).Cells(3).Value = False) AndAlso (i_category_approval_list.Rows(i).Cells(0).Value = True) AndAlso (i_category_approval_list.Rows(i).Cells(2).Value = "") Then
                    found_approval = 0
                    Exit For
                End If
            Next
            ' found_approval is still -1 only when no row failed the check. Otherwise nothing is
            ' written and the missing-email message is shown.
            If found_approval = -1 Then
                ' GetLowerBound(0) is 0 and Length is 101 * 5 = 505, so the whole array is
                ' cleared.
                Array.Clear(xml_approval, xml_approval.GetLowerBound(0), xml_approval.Length)
                ' Create a Writer for the XML file.
                Dim writer As XmlTextWriter = New XmlTextWriter(Application.StartupPath & "\newconfig.xml", Nothing)
                ' Set the formatting property to xmlformatting.indented  
                writer.Indentation = 2
                writer.Formatting = Formatting.Indented
                'Start Document
                writer.WriteStartDocument()
                'Start Node
                writer.WriteStartElement("Configuration")
                ' The Try covers reading the old configuration and writing every Account. writer
                ' is created outside it, so the closing calls after the Catch always have it.
                Try
                    xml_doc = New XmlDocument
                    ' A missing or malformed file throws here before any Account is written.
                    ' newconfig.xml is then left with an empty Configuration element, and it is
                    ' discarded because xml_ok becomes 0.
                    xml_doc.Load(Application.StartupPath & "\MDPSPCconfig.xml")
                    xml_tl = xml_doc.GetElementsByTagName("Account")
                    For Each xml_t In xml_tl
                        ' sub_cnt is the last approval row used; -1 makes the first Approval land
                        ' in row 0.
                        sub_cnt = -1
                        ' Clearing per account stops a shorter approval list from inheriting rows
                        ' of the previous account, because the writing loop stops at the first
                        ' empty category.
                        Array.Clear(xml_approval, xml_approval.GetLowerBound(0), xml_approval.Length)
                        If xml_t.NodeType <> XmlNodeType.XmlDeclaration Then
                            ' Child elements are matched by exact name, and any other children are
                            ' ignored. xml_sid and the other text fields are not reset between
                            ' accounts, so an Account lacking one of these elements reuses the
                            ' value read from the previous Account.
                            For i = 0 To xml_t.ChildNodes.Count - 1
                                If xml_t.ChildNodes.Item(i).Name = "Site_ID" Then
                                    xml_sid = xml_t.ChildNodes.Item(i).InnerText
                                End If
                                If xml_t.ChildNodes.Item(i).Name = "Site_Name" Then
                                    xml_site_name = xml_t.ChildNodes.Item(i).InnerText
                                End If
                                If xml_t.ChildNodes.Item(i).Name = "User_ID" Then
                                    xml_id = xml_t.ChildNodes.Item(i).InnerText
                                End If
                                If xml_t.ChildNodes.Item(i).Name = "User_Password" Then
                                    xml_pw = xml_t.ChildNodes.Item(i).InnerText
                                End If
                                If xml_t.ChildNodes.Item(i).Name = "Target_Folder" Then
                                    xml_target_folder = xml_t.ChildNodes.Item(i).InnerText
                                End If
                                If xml_t.ChildNodes.Item(i).Name = "Approval" Then
                                    ' Each Approval element takes the next row. Attributes other
                                    ' than the four named ones are dropped, and a missing
                                    ' attribute leaves its cell Nothing.
                                    sub_cnt = sub_cnt + 1
                                    For j = 0 To xml_t.ChildNodes.Item(i).Attributes.Count - 1
                                        xml_n = xml_t.ChildNodes.Item(i).Attributes.Item(j).Name
                                        xml_string = xml_t.ChildNodes.Item(i).Attributes.Item(j).Value
                                        If xml_n = "Category" Then
                                            xml_approval(sub_cnt, 0) = xml_string
                                        End If
                                        If xml_n = "Required" Then
                                            xml_approval(sub_cnt, 1) = xml_string
                                        End If
                                        If xml_n = "Email_Address" Then
                                            xml_approval(sub_cnt, 2) = xml_string
                                        End If
                                        If xml_n = "Pending_Review" Then
                                            xml_approval(sub_cnt, 3) = xml_string
                                        End If

                                    Next

                                End If

                            Next
                            ' Accounts for other sites are copied as read, and the one matching
                            ' the form's site id is rebuilt from the form. If no Account matches,
                            ' the form's site is not added to the file.
                            If xml_sid <> i_site_id.Text Then
                                writer.WriteStartElement("Account")
                                writer.WriteElementString("Site_ID", xml_sid)
                                writer.WriteElementString("Site_Name", xml_site_name)
                                writer.WriteElementString("User_ID", xml_id)
                                writer.WriteElementString("User_Password", xml_pw)
                                writer.WriteElementString("Target_Folder", xml_target_folder)
                                ' Rows are written in order until the first one with an empty
                                ' Category. An Approval without a Category attribute therefore
                                ' also drops every Approval after it. Example: rows A, (none), C
                                ' write only A.
                                For j = 0 To xml_approval.GetUpperBound(0)
                                    If xml_approval(j, 0) = "" Then
                                        Exit For
                                    End If
                                    writer.WriteStartElement("Approval")
                                    writer.WriteAttributeString("Category", xml_approval(j, 0))
                                    writer.WriteAttributeString("Required", xml_approval(j, 1))
                                    writer.WriteAttributeString("Email_Address", xml_approval(j, 2))
                                    writer.WriteAttributeString("Pending_Review", xml_approval(j, 3))
                                    writer.WriteEndElement()
                                Next


                                writer.WriteEndElement()
                            Else
                                writer.WriteStartElement("Account")

                                writer.WriteElementString("Site_ID", i_site_id.Text)
                                writer.WriteElementString("Site_Name", l_site_name.Text)
                                ' User_ID and User_Password come from the stored account, not from
                                ' the form.
                                writer.WriteElementString("User_ID", xml_id)
                                writer.WriteElementString("User_Password", xml_pw)
                                writer.WriteElementString("Target_Folder", i_target_folder.Text)
                                ' The grid is the only source of this account's Approval list; the
                                ' stored Approval rows read for it are not written.
                                For x = 0 To i_category_approval_list.RowCount - 1

                                    ' Rows with an empty category are neither written nor acted on
                                    ' in the database.
                                    If i_category_approval_list.Rows(x).Cells(1).Value <> "" Then
                                        writer.WriteStartElement("Approval")
                                        writer.WriteAttributeString("Category", i_category_approval_list.Rows(x).Cells(1).Value)

                                        ' A category that is not required has its mdp_approval
                                        ' rows matching the category name deleted on every save,
                                        ' not only when Required changes.
                                        If i_category_approval_list.Rows(x).Cells(0).Value = True Then
                                            writer.WriteAttributeString("Required", "Yes")
                                        Else
                                            writer.WriteAttributeString("Required", "No")
                                            ' escape_sql_text doubles quotes in the category name
                                            ' so the name stays inside its SQL literal.
                                            web_sqlx = "delete mdp_approval where site_id = '[SID]' and category_name = '" & escape_sql_text(i_category_approval_list.Rows(x).Cells(1).Value) & "' and " & random_and_for_query()
                                            webdata_sql = web_sqlx
                                            webdata.ShowDialog()
                                        End If
                                        writer.WriteAttributeString("Email_Address", i_category_approval_list.Rows(x).Cells(2).Value)
                                        ' A category pending review goes to create_category_email.
                                        ' Otherwise, unprocessed message rows with this subject
                                        ' whose content contains the category name are deleted.
                                        If i_category_approval_list.Rows(x).Cells(3).Value = True Then
                                            writer.WriteAttributeString("Pending_Review", "Yes")
                                            create_category_email(i_category_approval_list.Rows(x).Cells(1).Value)
                                        Else
                                            writer.WriteAttributeString("Pending_Review", "No")
                                            ' The half-second pause runs before each such delete,
                                            ' once per row that is not pending review, so a grid
                                            ' with 10 such rows adds 5 seconds.
                                            Thread.Sleep(500)
                                            web_sqlx = "delete epe_email_messages "
                                            web_sqlx += "where site_id = '[SID]' "
                                            web_sqlx += "and subject = 'PriveLio.com - A New Category Pending Review/Approval' "
                                            ' LIKE with the category between % signs matches it
                                            ' anywhere in the content, so a category "Tax" also
                                            ' matches messages naming "Taxes".
                                            web_sqlx += "and content like '%" & escape_sql_text(i_category_approval_list.Rows(x).Cells(1).Value) & "%' "
                                            web_sqlx += "and processed = 'N'"
                                            web_sqlx += "and " & random_and_for_query()
                                            webdata_sql = web_sqlx
                                            webdata.ShowDialog()
                                        End If
                                        writer.WriteEndElement()
                                    End If
                                Next


                                writer.WriteEndElement()

                            End If
                        End If
                    Next


                Catch ex As Exception
                    ' A load or parse error is logged, and the closing below still runs.
                    obreren_log(product_id & ", Save Setup", "Error(25):  " & ex.ToString)
                    ' 0 only keeps the old configuration file. The file move, folder records and
                    ' document updates after it still run.
                    xml_ok = 0
                End Try

                ' WriteEndDocument closes any elements still open. After an exception in the
                ' middle of an Account, the file is still closed off before it is discarded.
                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Close()
                ' FileCopy and Kill are outside every Try, so a failure here ends save_setup
                ' before any files are moved or folders recorded. After an error in the Try above,
                ' MDPSPCconfig.xml is kept as it was.
                If xml_ok = -1 Then
                    ' FileCopy overwrites the existing configuration file.
                    FileCopy(Application.StartupPath & "\newconfig.xml", Application.StartupPath & "\MDPSPCconfig.xml")
                End If
                ' The temporary file is deleted whether or not it was copied.
                Kill(Application.StartupPath & "\newconfig.xml")
                Try
                    ' Files move only when a previous folder is recorded and its text differs from
                    ' the new target folder's. The comparison is on the raw text, so the same
                    ' folder written with and without a trailing backslash counts as a change.
                    If o_previous_target_folder.Text <> "" Then
                        If o_previous_target_folder.Text <> i_target_folder.Text Then
                            Dim di_f As New IO.DirectoryInfo(o_previous_target_folder.Text)
                            ' If the previous folder no longer exists, GetFiles throws. This is
                            ' logged as ERROR(25b), and no file is moved.
                            Dim diar1_f() As System.IO.FileInfo = di_f.GetFiles()
                            Dim dra_f As System.IO.FileInfo
                            For Each dra_f In diar1_f
                                ' Only the file's text is lowercased, and the site id is used as
                                ' typed. A file is picked when that text contains "@", the site id
                                ' and "-"; for example, site id 42 picks report@42-a.pdf.
                                If InStr(LCase(dra_f.ToString), "@" & i_site_id.Text & "-") > 0 Then
                                    Try
                                        ' The copy comes before the delete, so a failed copy
                                        ' leaves the original in place. The error is logged as
                                        ' ERROR(25a), and the loop continues with the next file.
                                        ' FileCopy overwrites a file of the same name in the
                                        ' target folder.
                                        FileCopy(o_previous_target_folder.Text & "\" & dra_f.Name, i_target_folder.Text & "\" & Path.GetFileName(dra_f.ToString))
                                        Kill(o_previous_target_folder.Text & "\" & dra_f.Name)

                                    Catch ex As Exception
                                        obreren_log(product_id & ", Save Setup", "ERROR(25a):  " & dra_f.ToString & " - " & ex.ToString)
                                    End Try

                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    obreren_log(product_id & ", Save Setup", "ERROR(25b):  " & ex.ToString)
                End Try

                ' Looks up this machine and user's DOCUMENT row. The machine and user names come
                ' from Environment and are quoted with escape_sql_text, and the current time is
                ' placed as a literal ROWDATE column.
                web_sqlx = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                web_sqlx += "from mdp_client_folder "
                web_sqlx += "where site_id = '[SID]' "
                web_sqlx += "and folder_type = 'DOCUMENT' "
                web_sqlx += "and computer_id = '" & escape_sql_text(Environment.MachineName) & "' "
                web_sqlx += "and security_id = '" & escape_sql_text(Environment.UserName) & "' "
                web_sqlx += "and client_application = 'SPC' "
                web_sqlx += "and " & random_and_for_query()
                webdata_sql = web_sqlx
                webdata.ShowDialog()
                ' webdata_rowcnt is read after webdata closes. A count of 0 means there is no row
                ' yet, so one is inserted with the target folder; otherwise the existing row's
                ' folder is updated. This runs even when the target folder does not exist.
                If webdata_rowcnt = 0 Then
                    web_sqlx = "insert into mdp_client_folder (site_id, folder_type,  computer_id, security_id, folder, client_application) "
                    web_sqlx += "select "
                    web_sqlx += "'[SID]',"
                    web_sqlx += "'DOCUMENT', "
                    web_sqlx += "'" & escape_sql_text(Environment.MachineName) & "',"
                    web_sqlx += "'" & escape_sql_text(Environment.UserName) & "',"
                    web_sqlx += "'" & escape_sql_text(i_target_folder.Text) & "', "
                    web_sqlx += "'SPC' "
                    web_sqlx += "where " & random_and_for_query()
                    webdata_sql = web_sqlx
                    webdata.ShowDialog()
                Else
                    web_sqlx = "update mdp_client_folder set folder = '" & escape_sql_text(i_target_folder.Text) & "' "
                    web_sqlx += "where site_id = '[SID]' "
                    web_sqlx += "and folder_type = 'DOCUMENT' "
                    web_sqlx += "and computer_id = '" & escape_sql_text(Environment.MachineName) & "' "
                    web_sqlx += "and security_id = '" & escape_sql_text(Environment.UserName) & "' "
                    web_sqlx += "and client_application = 'SPC' "
                    web_sqlx += "and " & random_and_for_query()
                    webdata_sql = web_sqlx
                    webdata.ShowDialog()
                End If
                ' The same select followed by an insert or update handles the PROFILE row, whose
                ' folder is the application's startup folder.
                web_sqlx = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                web_sqlx += "from mdp_client_folder "
                web_sqlx += "where site_id = '[SID]' "
                web_sqlx += "and folder_type = 'PROFILE' "
                web_sqlx += "and computer_id = '" & escape_sql_text(Environment.MachineName) & "' "
                web_sqlx += "and security_id = '" & escape_sql_text(Environment.UserName) & "' "
                web_sqlx += "and client_application = 'SPC' "
                web_sqlx += "and " & random_and_for_query()
                webdata_sql = web_sqlx
                webdata.ShowDialog()
                If webdata_rowcnt = 0 Then
                    web_sqlx = "insert into mdp_client_folder (site_id, folder_type,  computer_id, security_id, folder, client_application) "
                    web_sqlx += "select "
                    web_sqlx += "'[SID]',"
                    web_sqlx += "'PROFILE', "
                    web_sqlx += "'" & escape_sql_text(Environment.MachineName) & "',"
                    web_sqlx += "'" & escape_sql_text(Environment.UserName) & "',"
                    web_sqlx += "'" & escape_sql_text(Application.StartupPath) & "', "
                    web_sqlx += "'SPC' "
                    web_sqlx += "where " & random_and_for_query()
                    webdata_sql = web_sqlx
                    webdata.ShowDialog()

                Else
                    web_sqlx = "update mdp_client_folder set folder = '" & escape_sql_text(Application.StartupPath) & "' "
                    web_sqlx += "where site_id = '[SID]' "
                    web_sqlx += "and folder_type = 'PROFILE' "
                    web_sqlx += "and computer_id = '" & escape_sql_text(Environment.MachineName) & "' "
                    web_sqlx += "and security_id = '" & escape_sql_text(Environment.UserName) & "' "
                    web_sqlx += "and client_application = 'SPC' "
                    web_sqlx += "and " & random_and_for_query()
                    webdata_sql = web_sqlx
                    webdata.ShowDialog()
                End If

                ' Document files are updated only in an existing target folder. Otherwise
                ' o_setup_has_changed stays checked, so a later save goes through the whole
                ' procedure again.
                If Directory.Exists(i_target_folder.Text) Then
                    Dim di As New IO.DirectoryInfo(i_target_folder.Text)
                    ' The file list is taken once, before any file is rewritten, and each file is
                    ' visited again for every qualifying grid row.
                    Dim diar1() As System.IO.FileInfo = di.GetFiles()
                    Dim dra As System.IO.FileInfo
                    For y = 0 To i_category_approval_list.RowCount - 1
                        ' Each row that is not pending review and has a category is applied to
                        ' every document file. Rows pending review leave documents untouched.
                        If i_category_approval_list.Rows(y).Cells(3).Value = False And i_category_approval_list.Rows(y).Cells(1).Value <> "" Then
                            'should be reviewed
                            Dim approvals_cleared As Integer = 0
                            For Each dra In diar1
                                ' Every field is reset per file, so values from the previous file
                                ' never reach this one.
                                xml_product_id = String.Empty
                                xml_sid = String.Empty
                                xml_site_name = String.Empty
                                xml_id = String.Empty
                                xml_pw = String.Empty
                                xml_file = String.Empty
                                xml_cat = String.Empty
                                xml_source = String.Empty
                                xml_process = String.Empty
                                xml_ds = String.Empty
                                xml_de = String.Empty
                                xml_dp = String.Empty
                                xml_approval_email_address = String.Empty
                                xml_status = String.Empty
                                xml_active = String.Empty
                                Array.Clear(xml_meta, xml_meta.GetLowerBound(0), xml_meta.Length)
                                ' The extension is lowercased, so .XML and .xml both qualify; all
                                ' other files are skipped.
                                If LCase(Path.GetExtension(dra.FullName)) = ".xml" Then
                                    ' Declared per file so the Catch can close a writer left open
                                    ' by a failure.
                                    Dim writer_d As XmlTextWriter = Nothing
                                    Try
                                        xml_doc = New XmlDocument
                                        xml_doc.Load(dra.FullName)
                                        xml_tl = xml_doc.GetElementsByTagName("Document")
                                        ' Each Document element is read in full before its site
                                        ' and category are compared.
                                        For Each xml_t In xml_tl
                                            sub_cnt = -1
                                            If xml_t.NodeType <> XmlNodeType.XmlDeclaration Then
                                                ' meta_cnt is the last Meta row used. -1 means there
                                                ' is none, which makes the Meta writing loop run
                                                ' zero times.
                                                meta_cnt = -1
                                                Array.Clear(xml_meta, xml_meta.GetLowerBound(0), xml_meta.Length)
                                                For i = 0 To xml_t.ChildNodes.Count - 1
                                                    If xml_t.ChildNodes.Item(i).Name = "Application" Then
                                                        xml_product_id = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Site_ID" Then
                                                        xml_sid = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Site_Name" Then
                                                        xml_site_name = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "User_ID" Then
                                                        xml_id = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "User_Password" Then
                                                        xml_pw = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Status" Then
                                                        xml_status = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Approval_Email_Address" Then
                                                        xml_approval_email_address = xml_t.ChildNodes.Item(i).InnerText
                                                    End If

                                                    If xml_t.ChildNodes.Item(i).Name = "File_Name" Then
                                                        xml_file = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Source" Then
                                                        xml_source = xml_t.ChildNodes.Item(i).InnerText
                                                    End If

                                                    If xml_t.ChildNodes.Item(i).Name = "Category" Then
                                                        xml_cat = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Process" Then
                                                        xml_process = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Display_Start" Then
                                                        xml_ds = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Display_End" Then
                                                        xml_de = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Display" Then
                                                        xml_dp = xml_t.ChildNodes.Item(i).InnerText
                                                    End If
                                                    If xml_t.ChildNodes.Item(i).Name = "Active" Then
                                                        xml_active = xml_t.ChildNodes.Item(i).InnerText
                                                    End If


                                                    ' More than 101 Meta elements throw while reading,
                                                    ' so the file goes to the Catch before any writer is
                                                    ' opened.
                                                    If xml_t.ChildNodes.Item(i).Name = "Meta" Then
                                                        meta_cnt = meta_cnt + 1
                                                        For j = 0 To xml_t.ChildNodes.Item(i).Attributes.Count - 1
                                                            xml_n = xml_t.ChildNodes.Item(i).Attributes.Item(j).Name
                                                            xml_string = xml_t.ChildNodes.Item(i).Attributes.Item(j).Value
                                                            If xml_n = "DisplayName" Then
                                                                xml_meta(meta_cnt, 0) = xml_string
                                                            End If
                                                            If xml_n = "StaticName" Then
                                                                xml_meta(meta_cnt, 1) = xml_string
                                                            End If
                                                            If xml_n = "Content" Then
                                                                xml_meta(meta_cnt, 2) = xml_string
                                                            End If
                                                        Next

                                                    End If

                                                Next
                                                ' A matching document is rewritten in place at its
                                                ' own path. If one file holds several matching
                                                ' Document elements, each match starts the file
                                                ' over, so only the last one remains.
                                                If xml_sid = i_site_id.Text And xml_cat = i_category_approval_list.Rows(y).Cells(1).Value Then

                                                    ' create the start part of the doc
                                                    writer_d = New XmlTextWriter(dra.FullName, Nothing)
                                                    ' Set the formatting property to xmlformatting.indented  
                                                    writer_d.Indentation = 2
                                                    writer_d.Formatting = Formatting.Indented
                                                    'Start Document
                                                    writer_d.WriteStartDocument()
                                                    'Start Node
                                                    writer_d.WriteStartElement("Document")

                                                    ' Application is always written as SPC, and Display
                                                    ' and Active are always written as Y. The values
                                                    ' read from the file for these three are not kept.
                                                    writer_d.WriteElementString("Application", "SPC")
                                                    writer_d.WriteElementString("Site_ID", xml_sid)
                                                    writer_d.WriteElementString("Site_Name", xml_site_name)
                                                    writer_d.WriteElementString("User_ID", xml_id)
                                                    writer_d.WriteElementString("User_Password", xml_pw)
                                                    ' Required rows mark the document PENDING APPROVAL.
                                                    ' An mdp_approval row is inserted only on the change
                                                    ' into that status, so saving twice adds one row,
                                                    ' not two.
                                                    If i_category_approval_list.Rows(y).Cells(0).Value = True Then
                                                        writer_d.WriteElementString("Status", "PENDING APPROVAL")
                                                        If xml_status <> "PENDING APPROVAL" Then
                                                            web_sqlx = "insert into mdp_approval (site_id,  file_name, approved, type, approval_email_address, category_name, date_time_stamp) "
                                                            web_sqlx += "select "
                                                            web_sqlx += "'[SID]',"
                                                            ' Each text value is copied into temp_data and
                                                            ' passed to sanitize_data before being placed
                                                            ' between quotes.
                                                            temp_data = xml_file
                                                            sanitize_data(temp_data, 3)
                                                            web_sqlx += "'" & temp_data & "',"
                                                            web_sqlx += "'N',"
                                                            web_sqlx += "'UPLOAD',"
                                                            temp_data = i_category_approval_list.Rows(y).Cells(2).Value
                                                            sanitize_data(temp_data, 3)
                                                            web_sqlx += "'" & temp_data & "',"
                                                            temp_data = i_category_approval_list.Rows(y).Cells(1).Value
                                                            sanitize_data(temp_data, 1)
                                                            web_sqlx += "'" & temp_data & "',"
                                                            web_sqlx += "'" & Now & "'"
                                                            web_sqlx += " where " & random_and_for_query()
                                                            webdata_sql = web_sqlx
                                                            webdata.ShowDialog()
                                                        End If
                                                    Else
                                                        ' Rows that are not required mark the document
                                                        ' READY. On the first document of this row that
                                                        ' changes into READY, pending mdp_approval rows for
                                                        ' the category and email are deleted.
                                                        writer_d.WriteElementString("Status", "READY")
                                                        If xml_status <> "READY" Then
                                                            If approvals_cleared = 0 Then
                                                                ' remove emails pending approval
                                                                web_sqlx = "delete mdp_approval "
                                                                web_sqlx += "where site_id = '[SID]' "
                                                                temp_data = i_category_approval_list.Rows(y).Cells(1).Value
                                                                sanitize_data(temp_data, 1)
                                                                web_sqlx += "and category_name = '" & temp_data & "' "
                                                                temp_data = i_category_approval_list.Rows(y).Cells(2).Value
                                                                sanitize_data(temp_data, 1)
                                                                web_sqlx += "and approval_email_address = '" & temp_data & "' "
                                                                web_sqlx += "and " & random_and_for_query()
                                                                approvals_cleared = -1

                                                                webdata_sql = web_sqlx
                                                                webdata.ShowDialog()
                                                                ' end of removal of emails pending approval
                                                            End If

                                                        End If
                                                    End If
                                                    ' The approval email comes from the grid row and
                                                    ' replaces the one read from the file.
                                                    writer_d.WriteElementString("Approval_Email_Address", i_category_approval_list.Rows(y).Cells(2).Value)
                                                    writer_d.WriteElementString("File_Name", xml_file)
                                                    writer_d.WriteElementString("Source", xml_source)
                                                    writer_d.WriteElementString("Category", xml_cat)
                                                    writer_d.WriteElementString("Process", xml_process)
                                                    writer_d.WriteElementString("Display_Start", xml_ds)
                                                    writer_d.WriteElementString("Display_End", xml_de)
                                                    writer_d.WriteElementString("Display", "Y")
                                                    writer_d.WriteElementString("Active", "Y")
                                                    ' Meta elements are written back in their original
                                                    ' order, one per row from 0 to meta_cnt.
                                                    For i = 0 To meta_cnt
                                                        writer_d.WriteStartElement("Meta")
                                                        writer_d.WriteAttributeString("DisplayName", xml_meta(i, 0))
                                                        writer_d.WriteAttributeString("StaticName", xml_meta(i, 1))
                                                        writer_d.WriteAttributeString("Content", xml_meta(i, 2))
                                                        writer_d.WriteEndElement()
                                                    Next

                                                    'End Node
                                                    writer_d.WriteEndElement()

                                                    'End Document
                                                    writer_d.WriteEndDocument()
                                                    'Close writer
                                                    writer_d.Close()


                                                End If
                                            End If

                                        Next
                                    Catch ex As Exception
                                        ' Failures are logged per file as Error(26), and the loop
                                        ' goes on with the next file. If the writer was already
                                        ' open, closing it leaves the file holding only what was
                                        ' written before the failure.
                                        obreren_log(product_id & ", Save Setup", "Error(26):  " & ex.ToString)
                                        If Not writer_d Is Nothing Then
                                            writer_d.Close()
                                        End If
                                    End Try

                                End If
                            Next
                        End If

                    Next

                    ' The flag is cleared only on this path, after all document files are
                    ' processed.
                    o_setup_has_changed.Checked = False

                ElseIf Not o_login_sw.Checked Then
                    ' When o_login_sw is checked, the missing folder is passed over without a
                    ' message.
                    MsgBox("The folder, " & i_target_folder.Text & ", does not exist.  Therefore no document updates were made.", MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "Invalid Folder")
                End If

            Else
                ' category is missing the approval email address

                MsgBox("One or more categories is missing the required email address for approvals.", MsgBoxStyle.SystemModal, "Missing Approval Email Address")

            End If

        Else
            ' Reached when the changed flag is not set. The blank-folder note is added only in
            ' this case.
            message_text = "No changes have been made to the Setup information.  No changes were saved." & vbNewLine & vbNewLine
            If i_target_folder.Text = "" Then
                message_text += "- The target Folder cannot be blank."

            End If


            MsgBox(message_text, MsgBoxStyle.OkOnly, "No Change In Setup Information")
        End If
    End Sub

    ''' <summary>
    ''' Converts any value, including a grid cell, to text and doubles each single quote, so O'Brien
    ''' becomes O''Brien and the text can sit inside a quoted SQL literal. Convert.ToString turns
    ''' Nothing and DBNull into an empty string.
    ''' </summary>
    Private Function escape_sql_text(ByVal value As Object) As String
        Return Replace(Convert.ToString(value), "'", "''")
    End Function


End Class
