Imports System.Xml

Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    Private Sub deactivate_license()

        ' Set deactivate button on setup tab to "updated" 
        b_deactivate.BackColor = button_background_updated

        ' Program Variables
        Dim msg_response As Integer
        Dim msg_response_type As Integer
        Dim msg_response_title As String
        Dim msg_response_value As String

        Dim q As String
        Dim account_id As String


        ' ####### START PROGRAM #######
        msg_response_value = "Are you sure you want to deactivate this license?"
        msg_response_type = vbYesNoCancel + vbSystemModal
        msg_response_title = "Deactivate License"

        msg_response = MsgBox(msg_response_value, msg_response_type, msg_response_title)
        If msg_response = vbYes Then

            q = "SELECT account_id,"
            q = q & "'[" & Now() & "]' as ROWDATE,"
            q = q & "'[ROWEND]' as ROWEND "
            q = q & "from mdp_site "
            q = q & "where site_id = '[SID]' "
            q = q & "and " & random_and_for_query()

            ' Submit database query to obtain the account for this site
            webdata_sql = q
            webdata.ShowDialog()

            If webdata_rowcnt > 0 Then

                account_id = webdata_fields(1, get_column_id("account_id"))

                ' Delete License Entry (Waiting Server Response)
                q = "delete mdp_license "
                q = q & "where account_id = '" & Replace(account_id, "'", "''") & "' "
                q = q & "and computer_id = '" & Replace(Environment.MachineName, "'", "''") & "' "
                q = q & "and product_id = 'SPC' "
                q = q & "and license_id = '" & Replace(Environment.UserName, "'", "''") & "' "
                q = q & "and " & random_and_for_query()
                webdata_sql = q
                webdata.ShowDialog()

                ' Delete Client Folder Entry (Waiting Server Response)
                q = "delete mdp_client_folder "
                q = q & "where site_id = '[SID]' "
                q = q & "and computer_id = '" & Replace(Environment.MachineName, "'", "''") & "' "
                q = q & "and client_application = 'SPC' "
                q = q & "and security_id = '" & Replace(Environment.UserName, "'", "''") & "' "
                q = q & "and " & random_and_for_query()
                webdata_sql = q
                webdata.ShowDialog()

                ' This license has been deactivate.
                ' Hide any setting information from the user that should not be seen.  
                ' In this case hide all information not accessible using an invalid license.
                ' This must be done before the license file is created.  Otherwise when an invalid
                ' file license is recreated, invalid information will be shown to the user.
                o_tabs.TabPages.Remove(process_documents_tab)
                o_tabs.TabPages.Remove(setup_tab)
                o_tabs.TabPages.Remove(web_site_tab)
                l_account_info.Visible = False
                l_name.Visible = False
                i_name.Visible = False
                b_deactivate_2.Visible = False
                b_deactivate_2_disabled.Visible = True

            Else

                ' No database record available for this site id

            End If
        End If

        ' Set deactivate button on setup tab to "normal" 
        b_deactivate.BackColor = button_background_normal

    End Sub

    Private Sub b_send_password_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_send_password_2.Click, b_send_password.Click
        If webdata_url = "http://www.PriveLio.example/dbquery/dbquery_mdp.aspx" Then
            If i_account_id.Text <> "" Then
                If i_site_id.Text = "802682405" Or i_site_id.Text = "741291070" Then
                    ' Demonstration IDs
                    System.Diagnostics.Process.Start("http://www.PriveLio.example/senddemoaccount.aspx")
                Else
                    System.Diagnostics.Process.Start("""" & "http://www.PriveLio.example/sendpw.aspx?b_submit=Y&email_address=" & Uri.EscapeDataString(i_account_id.Text) & """")
                End If
            Else
                MsgBox("To request your password, you must enter a valid PriveLio email Address.", vbCritical + vbSystemModal, "Email Address Required")
            End If
        Else
            MsgBox("In development mode.")
        End If
    End Sub

    Private Sub t_folder_monitor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles t_folder_monitor.Tick

        ' Program Variables
        Dim nominal_value_string As String

        ' ####### START PROGRAM #######

        ' Disable background processing timer
        t_folder_monitor.Enabled = False

        ' Check the system version and license
        If system_check() = True Then  ' Valid version
            ' Set procecss documents button to "updated" 
            b_process_documents.BackColor = button_background_updated
            ' Process Documents
            o_statusbar.Items.Add("Processing Documents...")
            process_documents()
            ' Set procecss documents button to "normal" 
            b_process_documents.BackColor = button_background_normal
            o_statusbar.Items.Clear()
        End If

        ' Update the Process Documents Tab
        o_statusbar.Items.Clear()
        o_statusbar.Items.Add("Last Document Queue Update:  " & Now())

        ' Enable background processing timer
        t_folder_monitor.Enabled = True

        ' Obtain Time Increment
        nominal_value_string = i_monitor_interval.Text
        nominal_value_string = Replace(nominal_value_string, " Minutes", "")
        nominal_value_string = Replace(nominal_value_string, " Minute", "")
        t_folder_monitor.Interval = CInt(CDbl(nominal_value_string) * 60000) 'convert minutes to milliseconds

    End Sub

    Private Sub b_process_documents_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_process_documents_2.Click

        ' ####### START PROGRAM #######

        ' Check the system version and license
        If system_check() = True Then  ' Valid version
            ' Set procecss documents button to "updated" 
            b_process_documents.BackColor = button_background_updated
            ' Process Documents
            o_statusbar.Items.Add("Processing Documents...")
            process_documents()
            ' Set procecss documents button to "normal" 
            b_process_documents.BackColor = button_background_normal
            o_statusbar.Items.Clear()
        End If

    End Sub

    Private Sub b_folder_monitor_on_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_folder_monitor_on_2.Click

        ' ####### START PROGRAM #######

        ' Trigger the background processing timer immediately
        t_folder_monitor.Interval = 1000  ' allow user to press buttons

        ' Set process light to "updated" background color
        b_folder_monitor.BackColor = button_background_updated

        ' Set button
        b_folder_monitor_off_2.Visible = True
        b_folder_monitor_on_2.Visible = False
        t_folder_monitor.Enabled = True

    End Sub

    Private Sub b_folder_monitor_off_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_folder_monitor_off_2.Click

        ' ####### START PROGRAM #######

        ' Disable background processing timer
        t_folder_monitor.Enabled = False

        ' Set process light to "normal" background color
        b_folder_monitor.BackColor = button_background_normal

        ' Set button
        b_folder_monitor_off_2.Visible = False
        b_folder_monitor_on_2.Visible = True

    End Sub

    Private Sub i_monitor_interval_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles i_monitor_interval.SelectedIndexChanged

        ' Program Variables
        Dim nominal_value_string As String

        ' ####### START PROGRAM #######

        If b_folder_monitor_off_2.Visible = True Then

            ' Obtain Time Increment
            nominal_value_string = i_monitor_interval.Text
            nominal_value_string = Replace(nominal_value_string, " Minutes", "")
            nominal_value_string = Replace(nominal_value_string, " Minute", "")
            t_folder_monitor.Interval = CInt(CDbl(nominal_value_string) * 60000) 'convert minutes to milliseconds

        End If

    End Sub

    Private Sub i_category_approval_list_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles i_category_approval_list.RowsRemoved
        o_setup_has_changed.Checked = True
        b_setup_update.BackColor = button_background_updated
        b_setup_update_changed.Visible = True
        b_setup_update_normal.Visible = False
    End Sub

    Private Sub check_for_deleted_documents()

        ' Variables
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim attribute_name As String
        Dim attribute_value As String
        Dim d_target_folder As String
        Dim d_source_folder As String
        Dim d_file_name As String
        Dim d_original_name As String
        Dim d_category As String
        Dim q As String
        Dim file_to_process As String
        Dim temp_view_list_guid As String
        Dim temp_view_name As String
        Dim temp_remove_source_document As String
        Dim my_domain As String
        Dim my_user_id As String
        Dim my_user_password As String
        Dim my_folder As String
        Dim failed_site As String
        Dim sitename As String
        Dim sourcename As String
        Dim listname As String
        Dim categoryname As String
        Dim profile_file As String

        ' Database queries
        Dim q_1 As String

        ' Initialize variables
        attribute_name = ""
        attribute_value = ""
        sitename = ""
        d_target_folder = ""
        sourcename = ""
        listname = ""
        categoryname = ""
        temp_view_name = ""
        temp_view_list_guid = ""
        temp_remove_source_document = ""
        failed_site = ""


        ' Read the Site ID from the setup tab
        site_id = i_site_id.Text

        ' Obtain the active folders for this user
        q_1 = "SELECT *,"
        q_1 = q_1 & "'[" & Now() & "]' as ROWDATE,"
        q_1 = q_1 & "'[ROWEND]' as ROWEND "
        q_1 = q_1 & "from mdp_client_folder "
        q_1 = q_1 & "where site_id = '[SID]' "
        q_1 = q_1 & "and computer_id = '" & Replace(Environment.MachineName, "'", "''") & "' "
        q_1 = q_1 & "and security_id = '" & Replace(Environment.UserName, "'", "''") & "' "
        q_1 = q_1 & "and folder_type = 'PROFILE' "
        q_1 = q_1 & "and client_application = 'SPCA' "
        q_1 = q_1 & "and " & random_and_for_query()

        ' Submit database query to obtain the profile folder for this user
        webdata_sql = q_1
        webdata.ShowDialog()

        If webdata_rowcnt > 0 Then

            my_folder = webdata_fields(1, get_column_id("folder"))

            profile_file = my_folder & "\mdpspca_" & site_id & "_" & Environment.UserName & ".xml"

            ' Open the Collector File
            Dim profile_doc As New System.Xml.XmlDocument
            Dim profile_list As XmlNodeList
            Dim folder_files As System.IO.FileInfo()

            Try

                ' Load and retrieve element names to process
                profile_doc.XmlResolver = Nothing
                profile_doc.Load(profile_file)
                profile_list = profile_doc.GetElementsByTagName("Profile")

                Dim profile_node As XmlNode

                For Each profile_node In profile_list

                    column_count = -1

                    For j = 0 To profile_node.ChildNodes.Count - 1

                        ' Get Site Value
                        If profile_node.ChildNodes.Item(j).Name = "Site" Then
                            sitename = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Get List Value
                        If profile_node.ChildNodes.Item(j).Name = "List" Then
                            listname = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Get Category Value
                        If profile_node.ChildNodes.Item(j).Name = "Category" Then
                            categoryname = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Get Source Folder Value
                        If profile_node.ChildNodes.Item(j).Name = "Source" Then
                            sourcename = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Get View Name Value
                        If profile_node.ChildNodes.Item(j).Name = "View_Name" Then
                            temp_view_name = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Get View_GUID Value
                        If profile_node.ChildNodes.Item(j).Name = "View_GUID" Then
                            temp_view_list_guid = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        ' Remove original document
                        If profile_node.ChildNodes.Item(j).Name = "Document_Removal" Then
                            temp_remove_source_document = profile_node.ChildNodes.Item(j).InnerText
                        End If

                        Select Case profile_node.ChildNodes.Item(j).Name
                            Case "Credentials"  ' Get attributes
                                ' Get attributes
                                For i = 0 To profile_node.ChildNodes.Item(j).Attributes.Count - 1
                                    attribute_name = profile_node.ChildNodes.Item(j).Attributes.Item(i).Name
                                    attribute_value = profile_node.ChildNodes.Item(j).Attributes.Item(i).Value

                                    ' Get Credential Type
                                    If attribute_name = "Type" Then
                                        credential_type = attribute_value
                                    End If

                                    ' Get Domain Value
                                    If attribute_name = "Domain" Then
                                        my_domain = attribute_value
                                    End If

                                    ' Get User_ID Value
                                    If attribute_name = "User_ID" Then
                                        my_user_id = RijndaelSimple.Decrypt(attribute_value, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)
                                    End If

                                    ' Get User_Password Value
                                    If attribute_name = "User_Password" Then
                                        my_user_password = RijndaelSimple.Decrypt(attribute_value, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)
                                    End If
                                Next
                        End Select

                    Next

                    ' ********** PROCESS FILES IN THE ROOT DIRECTORY **********
                    ' Get the list of files in the root folder
                    Dim profile_directory As New System.IO.DirectoryInfo(my_folder)
                    folder_files = profile_directory.GetFiles()

                    Dim folder_file As System.IO.FileInfo

                    ' Check the history files of this profile in the folder
                    For Each folder_file In folder_files

                        If temp_remove_source_document = "Y" Then

                            ' Set the source target folder
                            d_target_folder = sitename
                            d_target_folder = d_target_folder.Replace("https://", "")
                            d_target_folder = d_target_folder.Replace("http://", "")

                            ' Search for match
                            If InStr(LCase(folder_file.ToString()), LCase("mdpspc_" & i_site_id.Text & "_" & d_target_folder & "_" & listname)) > 0 Then
                                If InStr(LCase(folder_file.ToString()), "_history.xml") > 0 Then  ' source file found, check for removal
                                    file_to_process = my_folder & "\" & folder_file.Name
                                    If Dir(file_to_process, FileAttribute.Normal) <> "" Then

                                        ' Open the Collector History File
                                        Dim history_doc As System.Xml.XmlDocument
                                        Dim history_list As XmlNodeList

                                        Try
                                            history_doc = New System.Xml.XmlDocument
                                            history_doc.XmlResolver = Nothing
                                            history_doc.Load(file_to_process)
                                            history_list = history_doc.GetElementsByTagName("History")
                                            Dim history_node As XmlNode
                                            For Each history_node In history_list
                                                For j = 0 To history_node.ChildNodes.Count - 1
                                                    For k = 0 To history_node.ChildNodes.Item(j).Attributes.Count - 1
                                                        attribute_name = history_node.ChildNodes.Item(j).Attributes.Item(k).Name
                                                        attribute_value = history_node.ChildNodes.Item(j).Attributes.Item(k).Value

                                                        ' Get the Original Document Value
                                                        If attribute_name = "Original_Name" Then
                                                            d_original_name = attribute_value
                                                        End If

                                                        ' Get Document Value
                                                        If attribute_name = "MDP_Name" Then
                                                            d_file_name = attribute_value
                                                        End If

                                                        ' Get Source Folder Value
                                                        If attribute_name = "Source" Then
                                                            d_source_folder = attribute_value
                                                        End If

                                                        ' Get Category Value
                                                        If attribute_name = "Category" Then
                                                            d_category = attribute_value
                                                        End If
                                                    Next  ' Attributes

                                                    ' Compare category (user assigned value)
                                                    If categoryname = d_category Then

                                                        ' Initialize Variables
                                                        Dim web As WSLists.Lists
                                                        Dim rowxml As System.Xml.XmlTextReader
                                                        Dim NewDataSet As DataSet

                                                        Try
                                                            web = New WSLists.Lists
                                                            web.PreAuthenticate = True

                                                            If LCase(credential_type) = "custom" Then
                                                                web.Credentials = New System.Net.NetworkCredential(my_user_id, my_user_password, my_domain)
                                                            Else
                                                                web.Credentials = System.Net.CredentialCache.DefaultCredentials
                                                            End If

                                                            web.Timeout = 20000    ' 20 Seconds
                                                            web.Url = sitename & "/_vti_bin/lists.asmx"

                                                            rowxml = Nothing
                                                            NewDataSet = Nothing

                                                            Try
                                                                ' First, we create a Query to our SharePoint List
                                                                Dim doc As New XmlDocument
                                                                Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, "Query", "")
                                                                ' Code the entire WHERE CLAUSE (from the CAML string that has to match your SharePoint column naming)

                                                                ' file name only
                                                                q = "<Where>"
                                                                q = q & "  <Eq>"
                                                                q = q & "    <FieldRef Name='FileLeafRef'/><Value Type='Text'>" & System.Security.SecurityElement.Escape(d_original_name) & "</Value>"
                                                                q = q & "  </Eq>"
                                                                q = q & "</Where>"

                                                                ' Assign it as InnerXml of the Query object (this is the only way we can add XML in an object-oriented fashion
                                                                node.InnerXml = q

                                                                Dim node2 As XmlNode = doc.CreateElement("QueryOptions")
                                                                node2.InnerXml = "<IncludeAttachmentUrls>True</IncludeAttachmentUrls><ViewAttributes Scope='Recursive' />"

                                                                ' Do a query with your new WHERE CLAUSE on a Sharepoint List and set all the node properties as needed (listname, viewname, etc)
                                                                ' result = a System.Xml.XmlNode instance
                                                                If failed_site <> sitename Then
                                                                    Dim result As System.Xml.XmlNode = web.GetListItems(listname, temp_view_list_guid, node, Nothing, 1, node2, String.Empty)

                                                                    ' Create a Reader instance to be able to read the nodes and its values in an easy Dataset way
                                                                    ' rowxml = a System.Xml.XmlTextReader instance
                                                                    ' data.OuterXml = get all the "row" nodes as a DatSet by returning the complete OuterXml string 
                                                                    rowxml = New System.Xml.XmlTextReader(result.OuterXml, XmlNodeType.Element, Nothing)
                                                                    rowxml.XmlResolver = Nothing

                                                                    ' Initialize DataSet
                                                                    NewDataSet = New DataSet()

                                                                    ' Initialize DatraSet with rowxml
                                                                    NewDataSet.ReadXml(rowxml)
                                                                    If NewDataSet.Tables("row") Is Nothing Then

                                                                        ' Document not found in the remote server
                                                                        ' Set the document as removed and archived
                                                                        delete_file_and_history(d_file_name, i_target_folder.Text, "I", categoryname, d_original_name)

                                                                        ' Write to log file
                                                                        obreren_log("Document Processing", "Delete Request, SharePoint document is no longer available:  " & d_file_name)

                                                                        ' Update the history file
                                                                        delete_file_history(site_id, d_source_folder.Replace("\", "/") & "/" & d_file_name, file_to_process)

                                                                    End If
                                                                End If

                                                            Catch ex1 As Exception
                                                                obreren_log(product_id & ", " & "Check For Deleted Documents", "Error(27):  " & ex1.ToString())
                                                                failed_site = sitename
                                                            End Try

                                                        Catch ex2 As Exception
                                                            obreren_log(product_id & ", " & "Check For Deleted Documents", "Error(28):  " & ex2.ToString())
                                                        End Try

                                                    End If

                                                Next

                                            Next

                                        Catch ex As Exception

                                            ' Write to the log file
                                            obreren_log(product_id & ", " & "Check For Deleted Documents", "Error(29):  " & ex.ToString())

                                        End Try

                                    End If

                                End If
                            End If

                        End If

                    Next

                Next

            Catch ex As Exception
                obreren_log(product_id & ", " & "Check For Deleted Documents", "Error(30):  " & ex.ToString())
            End Try

        End If

    End Sub

    Private Sub delete_file_and_history(ByVal fle, ByVal wf, ByVal sw, ByVal category, ByVal original_source)

        ' Error - Source file not found
        System.Threading.Thread.Sleep(500)

        ' Update mdp_document and set the ready_to_delete flag to Y so the source file will be deleted in the next cycle
        Dim q As String
        q = "update mdp_document set display = 'N', active = 'N', ready_to_delete = 'Y' where site_id='[SID]' and file_name = '" & Replace(CStr(fle), "'", "''") & "'"
        webdata_sql = q
        webdata.ShowDialog()

    End Sub

#Region "Public Web Site Links"

    Private Sub b_web_site_my_account_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_my_account.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/myaccount.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

    Private Sub b_web_site_account_status_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_account_status.Click, b_web_site_account_status_contributor.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/admin/account_status.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

    Private Sub b_web_site_billing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_billing.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/admin/billing.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

    Private Sub b_web_site_view_list_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_view_list.Click, b_web_site_view_list_contributor.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/admin/view_list.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

    Private Sub b_web_site_document_list_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_document_list.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/admin/document.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

    Private Sub b_web_site_myaccount_contributor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_web_site_myaccount_contributor.Click

        ' ####### START PROGRAM #######

        ' Program Variables
        Dim encrypted_string As String

        ' Encrypt the string
        encrypted_string = i_site_id.Text & "|" & i_account_id.Text & "|" & i_account_password.Text & "|" & "/myaccount.aspx"
        encrypted_string = RijndaelSimple.Encrypt(encrypted_string, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

        ' Launch the page
        launch_web_page(encrypted_string)

    End Sub

#End Region

End Class
