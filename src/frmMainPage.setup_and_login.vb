Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lets the user pick a new target folder. The folder must pass two checks, in order, before it
    ''' replaces the current one: validate_file_folder must return True, and then
    ''' validate_folder_selection must return True. The dialog's new-folder button is hidden, so
    ''' only folders that already exist can be picked.
    ''' </summary>
    Private Sub b_target_folder_Click(sender As System.Object, e As System.EventArgs) Handles b_target_folder.Click
        Dim result As DialogResult
        Dim fb_dialog As New FolderBrowserDialog()
        fb_dialog.Description = "Select the Folder"
        fb_dialog.ShowNewFolderButton = False
        result = fb_dialog.ShowDialog()
        ' Any result except Cancel, such as OK, is treated as a selection. Closing the dialog
        ' without choosing returns Cancel and leaves both folder fields untouched.
        If result <> System.Windows.Forms.DialogResult.Cancel Then
            '  Does the selected folder already exist as a target folder?
            If validate_file_folder(fb_dialog.SelectedPath) = True Then
                '  Can the selected folder be utilized in mdp-spc?
                If validate_folder_selection(fb_dialog.SelectedPath) = True Then
                    ' The current path is copied into o_previous_target_folder before it is
                    ' overwritten. Reversing these two lines would make both fields hold the new
                    ' path.
                    Me.o_previous_target_folder.Text = Me.i_target_folder.Text
                    ' Assigning the text fires i_target_folder_TextChanged, which marks the setup
                    ' as changed and switches to the highlighted update button, so no extra
                    ' flagging is needed here.
                    Me.i_target_folder.Text = fb_dialog.SelectedPath
                    obreren_log("Profile Folder", "Selected new profile folder:  " & Me.i_target_folder.Text)
                End If
            Else
                ' Reached whenever validate_file_folder returns anything other than True. If only
                ' validate_folder_selection fails, no message is shown here.
                MsgBox("The selected folder is already in use.  Please select another folder as the target folder.", MsgBoxStyle.SystemModal + MsgBoxStyle.Critical, "Folder Already In Use")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any change to the target folder, whether typed or set by b_target_folder_Click, sets the
    ''' setup-changed flag. It also shows the coloured "changed" update button in place of the
    ''' normal one; b_setup_update_changed_Click and the end of login() swap them back.
    ''' </summary>
    Private Sub i_target_folder_TextChanged(sender As System.Object, e As System.EventArgs) Handles i_target_folder.TextChanged
        Me.o_setup_has_changed.Checked = True
        Me.b_setup_update.BackColor = button_background_updated
        Me.b_setup_update_changed.Visible = True
        Me.b_setup_update_normal.Visible = False
    End Sub

    ''' <summary>
    ''' Ending a cell edit only sets the flag and leaves the update buttons as they are. The visual
    ''' cue comes from CellValueChanged or CellContentClick.
    ''' </summary>
    Private Sub i_category_approval_list_CellEndEdit(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles i_category_approval_list.CellEndEdit
        Me.o_setup_has_changed.Checked = True
    End Sub

    ''' <summary>
    ''' Sets the setup-changed flag and also switches to the "changed" update button, the same way
    ''' the target-folder handler does.
    ''' </summary>
    Private Sub i_category_approval_list_CellValueChanged(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles i_category_approval_list.CellValueChanged
        Me.o_setup_has_changed.Checked = True
        Me.b_setup_update.BackColor = button_background_updated
        Me.b_setup_update_changed.Visible = True
        Me.b_setup_update_normal.Visible = False
    End Sub

    ''' <summary>
    ''' RowsAdded fires for any row added to the grid, including rows added from code, so filling
    ''' the list also sets the setup-changed flag.
    ''' </summary>
    Private Sub i_category_approval_list_RowsAdded(sender As Object, e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles i_category_approval_list.RowsAdded
        Me.o_setup_has_changed.Checked = True
    End Sub

    ''' <summary>
    ''' One handler serves the site id, account id and password boxes. When any of them was edited
    ''' after the last login, leaving the box removes the working tabs, hides the account details
    ''' and shows only the disabled deactivate button. The user must then log in again before using
    ''' the other tabs.
    ''' </summary>
    Private Sub i_site_id_LostFocus(sender As Object, e As System.EventArgs) Handles i_site_id.LostFocus, i_account_id.LostFocus, i_account_password.LostFocus
        If Me.o_login_credentials_changed.Checked = True Then
            ' Mono focuses the tab control while a page is removed, which runs this handler again.
            Me.o_login_credentials_changed.Checked = False
            Me.o_tabs.TabPages.Remove(Me.process_documents_tab)
            Me.o_tabs.TabPages.Remove(Me.setup_tab)
            Me.o_tabs.TabPages.Remove(Me.web_site_tab)
            Me.l_account_info.Visible = False
            Me.l_name.Visible = False
            Me.i_name.Visible = False
            Me.l_site_name.Text = ""
            Me.b_deactivate_2.Visible = False
            Me.b_deactivate_2_disabled.Visible = True
        End If
        ' Pumps pending window messages so the tab removal and label changes take effect
        ' immediately, before focus settles on the next control.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Set by any text change in the three credential boxes, including the values filled in by
    ''' i_site_id_SelectedIndexChanged. The flag is cleared only after login() runs in
    ''' b_login_2_Click, or by the LostFocus handler once it has torn down the tabs.
    ''' </summary>
    Private Sub i_site_id_TextChanged(sender As Object, e As System.EventArgs) Handles i_site_id.TextChanged, i_account_id.TextChanged, i_account_password.TextChanged
        Me.o_login_credentials_changed.Checked = True
    End Sub

    ''' <summary>
    ''' Picking a saved site id resets the form to a logged-out state, with the login tab as the
    ''' only page. It then loads the stored site name, account id and password for that site into
    ''' the form.
    ''' </summary>
    Private Sub i_site_id_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles i_site_id.SelectedIndexChanged

        Dim target_site_id As String = ""
        Dim site_name As String = ""
        Dim account_id As String = ""
        Dim account_password As String = ""

        ' Mono fails to move the focus off a removed tab page, so it goes to the tab control first.
        Me.o_tabs.Focus()
        Me.o_tabs.TabPages.Remove(Me.process_documents_tab)
        Me.o_tabs.TabPages.Remove(Me.setup_tab)
        Me.o_tabs.TabPages.Remove(Me.web_site_tab)
        ' The login tab is removed and added back, so after these lines it is the only page,
        ' whatever pages were present before.
        Me.o_tabs.TabPages.Remove(Me.login_tab)
        Me.o_tabs.TabPages.Add(Me.login_tab)

        Me.l_account_info.Visible = False
        Me.l_name.Visible = False
        Me.i_name.Visible = False
        Me.l_site_name.Text = ""
        Me.b_deactivate_2.Visible = False
        Me.b_deactivate_2_disabled.Visible = True
        target_site_id = Me.i_site_id.Text
        ' The three empty strings are passed in and read back afterwards, so this call has to fill
        ' them for the site id.
        get_user_id_and_password(target_site_id, site_name, account_id, account_password)
        ' Both the account id and the password must come back non-empty. If only one is found, the
        ' form is left blank and the message is shown.
        If account_id <> "" And account_password <> "" Then
            Me.l_site_name.Text = site_name
            ' Setting these boxes fires their TextChanged handler, so the credentials count as
            ' changed until the next login.
            Me.i_account_id.Text = account_id
            Me.i_account_password.Text = account_password
        Else
            MsgBox("No account information found for the specified site id.", MsgBoxStyle.OkOnly, "No Account Information")
        End If

    End Sub

    ''' <summary>
    ''' Returns -1 when the setup allows processing and 0 when it does not. The caller compares the
    ''' result with True, and -1 equals True in Visual Basic. For example, a blank target folder
    ''' gives 0, so login() skips process_documents.
    ''' </summary>
    Private Function system_check()
        Dim process_documents_error As Integer = -1
        Dim msg As String

        msg = ""

        ' Each failed check appends a line to msg, so several reasons can be reported in one box.
        ' At present, the target folder is the only one checked.
        If Me.i_target_folder.Text = "" Then
            msg &= "- The Target Folder on the Setup Tab is blank" & vbNewLine
            process_documents_error = 0
        End If


        If msg <> "" Then
            ' The reasons are shown even when the program is started with command-line arguments,
            ' unlike most other messages in this class.
            MsgBox("This function cannot be performed due to the following reason(s):" & vbNewLine & vbNewLine & msg, MsgBoxStyle.OkOnly, "Processing Error")
        End If

        Return process_documents_error
    End Function

    ''' <summary>
    ''' Shared by both login buttons. o_initial_login and o_login_sw are set only while the login
    ''' runs, and everything set here is restored at the end, whatever the outcome.
    ''' </summary>
    Private Sub b_login_2_Click(sender As System.Object, e As System.EventArgs) Handles b_login_2.Click, b_login.Click

        Me.o_statusbar.Items.Add("Login in progress...")
        Me.o_initial_login.Checked = True
        Me.b_login.BackColor = button_background_updated
        Me.o_login_sw.Checked = True

        ' Visual Basic's And does not short-circuit, so both message checks always run and show
        ' their messages, even if the first one returns False. login() runs only when neither
        ' check asks for a lockout.
        If user_message() = True And software_message() = True Then
            login()
            ' Clearing the flag here stops the LostFocus handler from removing the tabs that
            ' login() has just added.
            Me.o_login_credentials_changed.Checked = False
        End If
        Me.o_login_sw.Checked = False
        Me.b_login.BackColor = button_background_normal
        Me.o_initial_login.Checked = False
        Me.o_statusbar.Items.Clear()

    End Sub

    ''' <summary>
    ''' Shows general service messages whose product_id is blank. These are rows for the SYSTEM site
    ''' or the '[SID]' site, read through the webdata dialog into webdata_rowcnt and webdata_fields.
    ''' It returns False only when the last SYSTEM row read has user_lockout set to Y.
    ''' </summary>
    Private Function user_message()
        Dim target_repeating As String
        Dim system_cancel As Integer
        Dim found As String
        Dim log_msg As String
        Dim target_msg As String
        Dim site_id As String
        Dim user_lockout As String
        Dim user_id As String
        Dim i As Integer
        Dim x_sql As String

        '-----
        x_sql = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND from mdp_user_message where site_id in ('SYSTEM','[SID]') and active = 'Y' and product_id = '' and " & random_and_for_query()
        x_sql &= " order by site_id desc"

        webdata_sql = x_sql
        webdata.ShowDialog()
        system_cancel = 0
        found = ""
        log_msg = ""

        ' Reads rows 1 through webdata_rowcnt - 1. For example, with webdata_rowcnt of 3, rows 1
        ' and 2 are read. A count of 0 or 1 skips the loop, and found stays empty.
        For i = 1 To webdata_rowcnt - 1
            target_msg = webdata_fields(i, get_column_id("message"))
            ' log_msg is reset on every row. After the loop, it holds the last row's message, then
            ' " - ", then that message again.
            log_msg = target_msg
            user_lockout = webdata_fields(i, get_column_id("user_lockout"))
            site_id = webdata_fields(i, get_column_id("site_id"))
            user_id = webdata_fields(i, get_column_id("user_id"))
            target_repeating = webdata_fields(i, get_column_id("repeating"))
            ' Each SYSTEM row overwrites system_cancel, so the lockout setting of the last SYSTEM
            ' row read decides the return value.
            If site_id = "SYSTEM" Then
                If user_lockout = "Y" Then
                    system_cancel = -1
                Else
                    system_cancel = 0
                End If
                found &= "SERVICE MESSAGE" & vbNewLine & target_msg & vbNewLine & vbNewLine
                log_msg &= " - " & target_msg
            Else
                ' Site messages after the first are separated by a rule line. A site message that
                ' follows a SYSTEM message is also preceded by the rule.
                If found <> "" Then
                    found &= "_____________" & vbNewLine & vbNewLine
                End If
                found &= target_msg & vbNewLine
                log_msg &= " - " & target_msg
            End If
        Next
        If found <> "" Then
            ' Command() is empty only when no command-line arguments were given. Runs with
            ' arguments skip both the log entry and the message box.
            If Command() = "" Then
                obreren_log(product_id & ",  User Message", log_msg)
                MsgBox(found, MsgBoxStyle.Exclamation, "Service Alert")
            End If
            ' site_id and target_repeating still hold the last row's values. When that row is a
            ' site message that is not marked repeating, every message row for the site is set
            ' inactive, so it is not shown at the next login.
            If site_id <> "SYSTEM" Then
                If target_repeating <> "Y" Then
                    x_sql = "update mdp_user_message set active = 'N' "
                    x_sql &= "where site_id = '[SID]' "
                    x_sql &= "and " & random_and_for_query()
                    webdata_sql = x_sql
                    webdata.ShowDialog()
                End If
            End If
        End If


        If system_cancel = -1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Handles messages for the SPC product. When such a message exists, it looks up the active SPC
    ''' product version and compares it with this application's version. If the server version is
    ''' newer and the first message row has user_lockout Y, it returns False and blocks the login.
    ''' </summary>
    Private Function software_message()
        Dim target_repeating As String
        Dim site_user_message As String
        Dim version_check As Integer
        Dim system_cancel As Integer
        Dim log_msg As String
        Dim target_msg As String
        Dim site_id As String
        Dim user_lockout As String
        Dim user_id As String
        Dim x_sql As String
        Dim version_major As String
        Dim version_minor As String
        Dim version_revision As String

        x_sql = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND from mdp_user_message where site_id in ('SYSTEM','[SID]') and active = 'Y' and product_id = 'SPC' and " & random_and_for_query()
        x_sql &= " order by site_id desc"
        webdata_sql = x_sql
        webdata.ShowDialog()

        system_cancel = 0
        site_user_message = ""
        log_msg = ""
        If webdata_rowcnt > 0 Then
            ' Only the first row is used. Its user_lockout value decides whether a newer version
            ' blocks the login.
            target_msg = webdata_fields(1, get_column_id("message"))
            user_lockout = webdata_fields(1, get_column_id("user_lockout"))
            site_id = webdata_fields(1, get_column_id("site_id"))
            user_id = webdata_fields(1, get_column_id("user_id"))
            target_repeating = webdata_fields(1, get_column_id("repeating"))

            ' This second query replaces webdata_rowcnt and webdata_fields. The message values
            ' needed later were already copied out above.
            x_sql = "SELECT dbo.mdp_product.product_name, dbo.mdp_product.version_major, dbo.mdp_product.version_minor, dbo.mdp_product.version_revision, dbo.mdp_product.release_date, dbo.mdp_product.release_type, dbo.mdp_product.active,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND "
            x_sql &= "FROM dbo.mdp_user_message INNER JOIN dbo.mdp_product ON dbo.mdp_user_message.product_id = dbo.mdp_product.product_id "
            x_sql &= "WHERE     (dbo.mdp_product.active = 'Y') and (dbo.mdp_user_message.product_id = 'SPC') and " & random_and_for_query()
            webdata_sql = x_sql
            webdata.ShowDialog()

            version_check = 0
            If webdata_rowcnt > 0 Then
                version_major = webdata_fields(1, get_column_id("version_major"))
                version_minor = webdata_fields(1, get_column_id("version_minor"))
                version_revision = webdata_fields(1, get_column_id("version_revision"))

                ' The server values are strings and are converted for a numeric comparison. For
                ' example, application 2.5 against server "2" and "7" has equal majors and 5 < 7,
                ' so version_check becomes -1. The revision is read but not compared.
                If My.Application.Info.Version.Major < version_major Then
                    version_check = -1
                ElseIf My.Application.Info.Version.Major = version_major And My.Application.Info.Version.Minor < version_minor Then
                    version_check = -1
                End If
            End If
            If version_check = -1 Then
                ' Both the notice and the lockout depend on an interactive start. With
                ' command-line arguments, system_cancel stays 0 and the login goes ahead.
                If Command() = "" Then
                    site_user_message = "A New Software Version Is Now Available" & vbNewLine & vbNewLine
                    site_user_message &= "Version " & version_major & "." & version_minor & " is currently available for download on www.software-downloads.example." & vbNewLine & vbNewLine
                    If user_lockout = "Y" Then
                        system_cancel = -1
                        site_user_message &= "You will not be able to log back in with this application until the new version is upgraded.  This is due to added functionality that requires the new version."
                        obreren_log(product_id & ",  User Message", "New version required before using this application again.")
                    Else
                        system_cancel = 0
                    End If
                    MsgBox(site_user_message, MsgBoxStyle.Exclamation, "New Software Update")
                    ' With N, the site's active SPC messages are switched off, so the update
                    ' notice appears once. With Y, they stay active and block every later login
                    ' until the application reaches the new version.
                    If user_lockout = "N" Then
                        x_sql = "update mdp_user_message set active = 'N' "
                        x_sql &= "where site_id = '[SID]' "
                        x_sql &= "and product_id = 'SPC' "
                        x_sql &= "and active = 'Y' "
                        x_sql &= "and " & random_and_for_query()
                        webdata_sql = x_sql
                        webdata.ShowDialog()
                    End If
                End If
            End If
        End If

        If system_cancel = -1 Then
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Checks the typed credentials against v_mdp_site_user, then adds or updates the site's entry
    ''' in MDPSPCconfig.xml. Next, it checks the license. After that it either processes documents
    ''' unattended or opens the working tabs. Nothing happens when any of the three boxes is empty.
    ''' </summary>
    Private Sub login()

        Dim target_account_id As String
        Dim target_account_id_enc As String
        Dim target_account_pw As String
        Dim target_account_pw_enc As String
        Dim site_id As String
        Dim site_name_found As Integer
        Dim x_sql As String
        Dim element_site_id As System.Xml.XmlElement
        Dim element_site_name As System.Xml.XmlElement
        Dim element_user_id_enc As System.Xml.XmlElement
        Dim element_user_pw_enc As System.Xml.XmlElement
        Dim element_target_folder As System.Xml.XmlElement
        Dim current_account As String
        Dim xml_account_list As System.Xml.XmlNodeList
        Dim account_element As System.Xml.XmlNode
        Dim x As Integer
        Dim y As Integer
        Dim x_name_avail As Integer
        Dim x_xml_MDPSPC_config As System.Xml.XmlDocument
        Dim x_account_element As System.Xml.XmlElement
        Dim x_account_root As System.Xml.XmlNode
        Dim get_user_counter As Integer

        If Me.i_site_id.Text <> "" AndAlso Me.i_account_id.Text <> "" AndAlso Me.i_account_password.Text <> "" Then
            site_id = Trim(Me.i_site_id.Text)
            ' The sanitized copies are used only in the query. The encrypted values stored further
            ' down come from the trimmed box text.
            sanitize_data(site_id, 1)
            target_account_id = Trim(Me.i_account_id.Text)
            sanitize_data(target_account_id, 3)
            target_account_pw = Trim(Me.i_account_password.Text)
            sanitize_data(target_account_pw, 1)

            get_user_counter = 1
            ' A query that returns no rows is retried after a 5-second pause. get_user_counter
            ' goes from 1 to 2 and then to 3, so there are at most two queries and ten seconds of
            ' waiting on the calling thread before giving up.
            Do
                x_sql = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                x_sql &= "from v_mdp_site_user "
                x_sql &= "where site_id = '[SID]' and "
                x_sql &= "user_id = '" & target_account_id & "' and "
                x_sql &= "password = '" & target_account_pw & "' and "
                x_sql &= random_and_for_query()
                webdata_sql = x_sql
                webdata.ShowDialog()
                If webdata_rowcnt > 0 Then
                    Exit Do
                Else
                    Threading.Thread.Sleep(5000)
                    get_user_counter = get_user_counter + 1
                    If get_user_counter = 3 Then
                        Exit Do
                    End If
                End If
            Loop

            If webdata_rowcnt > 0 Then
                ' The display name is built as "last_name, first_name" from the first matching
                ' row.
                Me.i_name.Text = webdata_fields(1, get_column_id("last_name")) & ", " & webdata_fields(1, get_column_id("first_name"))
                Me.l_site_name.Text = webdata_fields(1, get_column_id("site_name"))
                '-----
                '  collect permission level
                '-----
                If webdata_fields(1, get_column_id("permission_level")) = "Administrator" Then
                    Me.p_web_site_administrator.Visible = True
                    Me.p_web_site_contributor.Visible = False
                Else
                    Me.p_web_site_administrator.Visible = False
                    Me.p_web_site_contributor.Visible = True
                End If


                '-----
                '  Check whether the site id is already in the profile list
                '-----
                x_name_avail = 0
                ' x_name_avail becomes -1 when the typed site id already appears in the combo
                ' list. In that case the existing config entry is updated instead of a new one
                ' being added.
                For x = 0 To Me.i_site_id.Items.Count - 1
                    If Me.i_site_id.Text = Me.i_site_id.Items.Item(x) Then
                        x_name_avail = -1
                        Exit For
                    End If
                Next x


                ' The account id and password are both encrypted with the same RijndaelSimple
                ' settings before they are written to the config file.
                target_account_id_enc = Trim(Me.i_account_id.Text)
                target_account_id_enc = RijndaelSimple.Encrypt(target_account_id_enc, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)
                target_account_pw_enc = Trim(Me.i_account_password.Text)
                target_account_pw_enc = RijndaelSimple.Encrypt(target_account_pw_enc, RijndaelSimple.passPhrase, RijndaelSimple.saltValue, RijndaelSimple.hashAlgorithm, RijndaelSimple.passwordIterations, RijndaelSimple.initVector, RijndaelSimple.keySize)

                ' A new site gets a fresh Account element under the document root. Its children
                ' are Site_ID, Site_Name, User_ID, User_Password and an empty Target_Folder,
                ' written in that order.
                If x_name_avail = 0 Then
                    x_xml_MDPSPC_config = New System.Xml.XmlDocument
                    x_xml_MDPSPC_config.Load(Application.StartupPath & "\MDPSPCconfig.xml")

                    x_account_root = x_xml_MDPSPC_config.DocumentElement
                    x_account_element = x_xml_MDPSPC_config.CreateElement("Account")
                    element_site_id = x_xml_MDPSPC_config.CreateElement("Site_ID")
                    element_site_name = x_xml_MDPSPC_config.CreateElement("Site_Name")
                    element_user_id_enc = x_xml_MDPSPC_config.CreateElement("User_ID")
                    element_user_pw_enc = x_xml_MDPSPC_config.CreateElement("User_Password")
                    element_target_folder = x_xml_MDPSPC_config.CreateElement("Target_Folder")

                    element_site_id.InnerText = Me.i_site_id.Text
                    x_account_element.AppendChild(element_site_id)
                    element_site_name.InnerText = Me.l_site_name.Text
                    x_account_element.AppendChild(element_site_name)
                    element_user_id_enc.InnerText = target_account_id_enc
                    x_account_element.AppendChild(element_user_id_enc)
                    element_user_pw_enc.InnerText = target_account_pw_enc
                    x_account_element.AppendChild(element_user_pw_enc)
                    x_account_element.AppendChild(element_target_folder)
                    x_account_root.AppendChild(x_account_element)
                    x_xml_MDPSPC_config.Save(Application.StartupPath & "\MDPSPCconfig.xml")
                Else
                    x_xml_MDPSPC_config = New System.Xml.XmlDocument
                    x_xml_MDPSPC_config.Load(Application.StartupPath & "\MDPSPCconfig.xml")
                    xml_account_list = x_xml_MDPSPC_config.GetElementsByTagName("Account")
                    ' current_account is set only when a Site_ID child is met and carries over
                    ' between Account elements. The children after a Site_ID are matched against
                    ' it, so this relies on Site_ID coming first, as the new-entry branch writes
                    ' it.
                    For Each account_element In xml_account_list
                        For x = 0 To account_element.ChildNodes.Count - 1
                            If account_element.ChildNodes.Item(x).Name = "Site_ID" Then
                                current_account = account_element.ChildNodes.Item(x).InnerText
                            End If
                            If current_account = Me.i_site_id.Text Then
                                If account_element.ChildNodes.Item(x).Name = "Site_Name" Then
                                    site_name_found = -1
                                End If
                                If account_element.ChildNodes.Item(x).Name = "User_ID" Then
                                    account_element.ChildNodes.Item(x).InnerText = target_account_id_enc
                                End If
                                If account_element.ChildNodes.Item(x).Name = "User_Password" Then
                                    account_element.ChildNodes.Item(x).InnerText = target_account_pw_enc
                                End If
                            End If
                        Next
                        ' The account is scanned again for a Site_Name child. A matching account
                        ' that lacks one gets a Site_Name element holding the site name from the
                        ' login query.
                        site_name_found = 0
                        For y = 0 To account_element.ChildNodes.Count - 1
                            If account_element.ChildNodes.Item(y).Name = "Site_Name" Then
                                site_name_found = -1
                                Exit For
                            End If
                        Next
                        If current_account = Me.i_site_id.Text Then
                            If site_name_found = 0 Then
                                element_site_name = x_xml_MDPSPC_config.CreateElement("Site_Name")
                                element_site_name.InnerText = Me.l_site_name.Text
                                account_element.InsertAfter(element_site_name, account_element.ChildNodes.Item(account_element.ChildNodes.Count))
                            End If
                        End If
                    Next
                    x_xml_MDPSPC_config.Save(Application.StartupPath & "\MDPSPCconfig.xml")
                End If

                ' Marks the setup as changed because the config file was just rewritten.
                Me.o_setup_has_changed.Checked = True


                ' Fills the license type, the expiration date and license_sw. Only an "OK" status
                ' lets the login continue to the working tabs.
                get_license_info(license_type, license_expiration_date, license_sw)

                If license_sw = "OK" Then
                    ' A negative day count means the expiration date has passed. For example, an
                    ' expiration date of yesterday gives -1, and the license counts as expired.
                    If DateDiff(DateInterval.Day, Now, license_expiration_date) < 0 Then
                        If Command() = "" Then
                            MsgBox("Your license has expired for this product.  Please check with support to resolve or update license issues.", MsgBoxStyle.OkOnly, "License Has Expired")
                        End If
                    Else
                        read_configuration()
                        get_site_id_list(Application.StartupPath & "\MDPSPCconfig.xml")
                        Me.l_name.Visible = True
                        Me.i_name.Visible = True
                        ' When cmd_instruction is "process", the working tabs are not opened.
                        ' system_check runs instead, and documents are processed only when it
                        ' returns -1.
                        If cmd_instruction = "process" Then
                            If system_check() = True Then
                                process_documents()
                            End If
                        Else
                            Me.b_deactivate_2.Visible = True
                            Me.b_deactivate_2_disabled.Visible = False
                            Me.p_process_documents.Enabled = True
                            Me.p_setup.Enabled = True
                            Me.p_web_site_administrator.Enabled = True
                            Me.p_web_site_contributor.Enabled = True
                            Me.o_tabs.SelectedTab = Me.o_tabs_process_documents
                            ' All four pages are removed and added back in a fixed order: process
                            ' documents, setup, web site, login. The tab order is therefore the
                            ' same whatever was present before.
                            Me.o_tabs.TabPages.Remove(Me.process_documents_tab)
                            Me.o_tabs.TabPages.Remove(Me.setup_tab)
                            Me.o_tabs.TabPages.Remove(Me.web_site_tab)
                            Me.o_tabs.TabPages.Remove(Me.login_tab)
                            Me.o_tabs.TabPages.Add(Me.process_documents_tab)
                            Me.o_tabs.TabPages.Add(Me.setup_tab)
                            Me.o_tabs.TabPages.Add(Me.web_site_tab)
                            Me.o_tabs.TabPages.Add(Me.login_tab)

                        End If
                    End If
                Else
                    ' Any status other than OK or NOTLICENSED is reported as the license count
                    ' being reached.
                    If license_sw = "NOTLICENSED" Then
                        If Command() = "" Then
                            MsgBox("You are not licensed to use this product in stand-a-lone mode.  Please check with support@vendor.example if you feel this message is being displayed in error.", MsgBoxStyle.OkOnly, "Not Licensed")
                        End If
                    Else
                        If Command() = "" Then
                            MsgBox("The current license count has been reached.  One license has to be removed before your account can be activated.  Please check with support@vendor.example to resolve this issue or deactivate a license to proceed.", MsgBoxStyle.OkOnly, "Max License Count Reached")
                        End If
                    End If
                    Me.l_account_info.Visible = False
                    Me.l_name.Visible = False
                    Me.i_name.Visible = False
                End If
            Else
                ' This message is shown even when the program is started with command-line
                ' arguments.
                MsgBox("Invalid login.  Please verify your login information and try again.  If the problem continues, please contact support@vendor.example.", MsgBoxStyle.OkOnly, "Invalid Login")
                Me.l_account_info.Visible = False
                Me.l_name.Visible = False
                Me.i_name.Visible = False
            End If
        End If
        ' The update button is reset to its normal look on every path, including after a failed
        ' login.
        Me.b_setup_update.BackColor = button_background_normal
        Me.b_setup_update_normal.Visible = True
        Me.b_setup_update_changed.Visible = False
    End Sub

    ''' <summary>
    ''' Clicking cell content only switches to the "changed" update button. The setup-changed flag
    ''' itself is set by the CellValueChanged and CellEndEdit handlers.
    ''' </summary>
    Private Sub i_category_approval_list_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles i_category_approval_list.CellContentClick
        Me.b_setup_update.BackColor = button_background_updated
        Me.b_setup_update_changed.Visible = True
        Me.b_setup_update_normal.Visible = False
    End Sub

    Private Sub b_setup_update_changed_Click(sender As System.Object, e As System.EventArgs) Handles b_setup_update_changed.Click, b_setup_update_normal.Click
        ' Commits any cell still being edited, so that save_setup sees its value and not the value
        ' from before the edit.
        Me.i_category_approval_list.EndEdit()
        save_setup()
        Me.b_setup_update.BackColor = button_background_normal
        Me.b_setup_update_changed.Visible = False
        Me.b_setup_update_normal.Visible = True
    End Sub

    ''' <summary>
    ''' Both deactivate buttons lead to the same call. On this page, b_deactivate_2 is visible only
    ''' while logged in with a valid license.
    ''' </summary>
    Private Sub b_deactivate_2_Click(sender As System.Object, e As System.EventArgs) Handles b_deactivate_2.Click, b_deactivate.Click

        deactivate_license()

    End Sub

End Class
