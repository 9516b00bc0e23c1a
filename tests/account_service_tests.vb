Imports System.Xml

' Jobs 3, 5, 8, 10 and 11 against the account service stand-in.
Public Class account_service_tests

    ''' <summary>
    ''' Loads the configuration file (config_file unless another path is given) and returns the one
    ''' Account element whose Site_ID matches, or Nothing when none does. SingleOrDefault throws if
    ''' two accounts share the site id, so a duplicate save fails the test instead of passing.
    ''' </summary>
    Private Function saved_account(ByVal site_id As String, Optional ByVal file As String = Nothing) As XElement
        Return XDocument.Load(If(file, config_file)).Root.Elements("Account").SingleOrDefault(Function(a) a.Element("Site_ID").Value = site_id)
    End Function

    ''' <summary>
    ''' Returns one (folder_type, folder) pair per row for the site. The rows are sorted by
    ''' folder_type, so DOCUMENT comes before PROFILE and tests can compare against a fixed array.
    ''' </summary>
    Private Function folder_rows(ByVal site_id As String) As List(Of String())
        Return service_rows("select folder_type, folder from mdp_client_folder where site_id = '" & site_id & "' order by folder_type")
    End Function

    ''' <summary>
    ''' Registers a DOCUMENT row and a PROFILE row for this machine and user, with paths
    ''' /tmp/DOCUMENT and /tmp/PROFILE, so that the deactivate test has exactly two rows to remove.
    ''' </summary>
    Private Sub register_folders(ByVal site_id As String)
        For Each folder_type In {"DOCUMENT", "PROFILE"}
            service_sql("insert into mdp_client_folder (site_id, folder_type, computer_id, security_id, folder, client_application) values ('" & site_id & "', '" & folder_type & "', '" & Environment.MachineName & "', '" & Environment.UserName & "', '/tmp/" & folder_type & "', 'SPC')")
        Next
    End Sub

    <Fact>
    Public Sub login_saves_the_account_encrypted_and_the_licence_check_refuses()
        start_stand_in()
        add_site_user("300300", "carl@example.com", "pw300", "Administrator")
        ' The site's message starts active ('Y'). The final assert expects 'N', so showing it
        ' during the login is what deactivates it.
        service_sql("insert into mdp_user_message (site_id, user_id, product_id, message, user_lockout, repeating, active) values ('300300', '', '', 'Maintenance on Friday', 'N', 'N', 'Y')")
        ' A new-version message with no active product version behind it.
        service_sql("insert into mdp_user_message (site_id, user_id, product_id, message, user_lockout, repeating, active) values ('SYSTEM', '', 'SPC', 'Upgrade soon', 'N', 'N', 'Y')")
        on_ui(Sub()
                  Dim form = main_form()
                  Dim account As XElement
                  ' An empty configuration holds no accounts, so any account found afterwards can
                  ' only have been written by this login.
                  write_config("")
                  form.i_site_id.Text = "300300"
                  form.i_account_id.Text = "carl@example.com"
                  form.i_account_password.Text = "pw300"
                  ' Fires the login button's OnClick handler as a real click would.
                  raise_event(form.b_login, "OnClick")

                  ' The name and site label are filled from the user record that add_site_user
                  ' created on the service.
                  Assert.Equal("Smith, Ann", form.i_name.Text)
                  Assert.Equal("Site 300300", form.l_site_name.Text)
                  account = saved_account("300300")
                  ' The user id and password are stored encrypted: decrypt must give them back,
                  ' and the next assert checks that the plain user id appears nowhere in the file
                  ' text.
                  Assert.Equal("carl@example.com", decrypt(account.Element("User_ID").Value))
                  Assert.Equal("pw300", decrypt(account.Element("User_Password").Value))
                  Assert.DoesNotContain("carl@example.com", File.ReadAllText(config_file))
                  ' The login was saved, but the form still shows only the Login tab and the name
                  ' field stays hidden. This is how the refused licence check appears on the form.
                  Assert.Equal(1, form.o_tabs.TabPages.Count)
                  Assert.False(form.i_name.Visible)
              End Sub)
        ' This runs after on_ui returns. Single() also asserts that the site has exactly one
        ' message row.
        Assert.Equal("N", service_rows("select active from mdp_user_message where site_id = '300300'").Single()(0))
    End Sub

    <Fact>
    Public Sub login_with_a_wrong_password_saves_nothing()
        start_stand_in()
        add_site_user("310310", "dora@example.com", "pw310", "Contributor")
        on_ui(Sub()
                  Dim form = main_form()
                  write_config("")
                  form.i_site_id.Text = "310310"
                  form.i_account_id.Text = "dora@example.com"
                  form.i_account_password.Text = "wrong"
                  raise_event(form.b_login, "OnClick")
                  ' Exactly one message was shown, and it reports the failed login.
                  Assert.Contains("Invalid login", message_texts.Single())
                  ' The configuration was emptied above, so no account for the site exists after a
                  ' refused login.
                  Assert.Null(saved_account("310310"))
              End Sub)
    End Sub

    <Fact>
    Public Sub command_line_start_logs_in_and_ends_by_itself()
        ' A unique folder under the temp path keeps repeated runs apart. It is deleted at the end
        ' of the test.
        Dim program_folder As String = Path.Combine(Path.GetTempPath(), "spc_command_line_" & Guid.NewGuid().ToString("N"))
        Dim config As XmlDocument = New XmlDocument
        Dim run As Process
        start_stand_in()
        add_site_user("320320", "eve@example.com", "pw320", "Administrator")
        Directory.CreateDirectory(program_folder)
        ' Copies every file of the built program (the net48 Debug output, four folders above the
        ' test binaries) so the copy can run with its own settings.
        For Each built_file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "/../../../../src/bin/Debug/net48")
            File.Copy(built_file, Path.Combine(program_folder, Path.GetFileName(built_file)))
        Next
        ' Points the copied program's webdata_url setting at the service's dbquery page, so the
        ' started process uses the same service as the test.
        config.Load(Path.Combine(program_folder, "SPCollector.exe.config"))
        config.SelectSingleNode("//setting[@name='webdata_url']/value").InnerText = stand_in_url & "/dbquery/dbquery_mdp.aspx"
        config.Save(Path.Combine(program_folder, "SPCollector.exe.config"))
        ' The account file is written beside the copied program, which is the working directory of
        ' the process.
        write_config(account_xml("320320", "eve@example.com", "pw320"), Path.Combine(program_folder, "MDPSPCconfig.xml"))

        ' /SC carries the encrypted "user|password" pair, /S the site id and /I=process the mode.
        ' Shell execute is off so the program runs directly under mono in program_folder.
        run = Process.Start(New ProcessStartInfo("mono", "SPCollector.exe /SC=" & encrypt("eve@example.com|pw320") & ",/S=320320,/I=process") With {.WorkingDirectory = program_folder, .UseShellExecute = False})
        ' Waits at most 90 seconds (90000 ms). WaitForExit returns False while the process is
        ' still running, which fails the test with the given message.
        Assert.True(run.WaitForExit(90000), "the command-line start did not end by itself")
        Assert.Equal(0, run.ExitCode)
        ' The account in the copied folder's configuration must hold the user id that was passed
        ' on the command line.
        Assert.Equal("eve@example.com", decrypt(saved_account("320320", Path.Combine(program_folder, "MDPSPCconfig.xml")).Element("User_ID").Value))
        Directory.Delete(program_folder, True)
    End Sub

    <Fact>
    Public Sub a_folder_registered_by_another_site_is_refused()
        start_stand_in()
        ' A DOCUMENT folder row owned by site 999999 on this machine, under a different security
        ' id.
        service_sql("insert into mdp_client_folder (site_id, folder_type, computer_id, security_id, folder, client_application) values ('999999', 'DOCUMENT', '" & Environment.MachineName & "', 'someone', '/tmp/spc_used', 'SPC')")
        on_ui(Sub()
                  ' The form's site id (330330) differs from the row's 999999, so /tmp/spc_used
                  ' counts as another site's folder.
                  main_form().i_site_id.Text = "330330"
                  Assert.False(CBool(SPCollector.generic_functions.validate_file_folder("/tmp/spc_used")))
                  ' /tmp/spc_free has no folder row and is accepted.
                  Assert.True(CBool(SPCollector.generic_functions.validate_file_folder("/tmp/spc_free")))
              End Sub)
    End Sub

    <Fact>
    Public Sub save_setup_rewrites_the_configuration_moves_the_files_and_registers_the_folders()
        ' Two unique folders: the old target folder, which holds the files, and the new one they
        ' must move to.
        Dim previous_folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "spc_previous_" & Guid.NewGuid().ToString("N"))).FullName
        Dim target_folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "spc_target_" & Guid.NewGuid().ToString("N"))).FullName
        start_stand_in()
        ' A document of site 340340 with its .xml metadata (status READY, category Tax). other.txt
        ' does not carry the site's @340340 marker and must stay behind.
        File.WriteAllText(Path.Combine(previous_folder, "Q1--Report@340340-1.pdf"), "pdf")
        File.WriteAllText(Path.Combine(previous_folder, "Q1--Report@340340-1.pdf.xml"), "<Document><Site_ID>340340</Site_ID><Status>READY</Status><File_Name>Q1--Report@340340-1.pdf</File_Name><Category>Tax</Category><Meta DisplayName='Year' StaticName='Year' Content='2026' /></Document>")
        File.WriteAllText(Path.Combine(previous_folder, "other.txt"), "not this site's")
        on_ui(Sub()
                  Dim form = main_form()
                  Dim account As XElement
                  Dim document As XDocument
                  ' As a folder dialog may leave it.
                  Directory.SetCurrentDirectory(Path.GetTempPath())
                  ' Two accounts, so the test can check that rewriting site 340340 keeps the other
                  ' account's encrypted user id.
                  write_config(account_xml("340340", "fay@example.com", "pw340") & account_xml("341341", "gus@example.com", "pw341"))
                  show_all_tabs(form)
                  form.i_site_id.Text = "340340"
                  form.l_site_name.Text = "Site 340340"
                  ' The handler moves this site's files from o_previous_target_folder to
                  ' i_target_folder.
                  form.o_previous_target_folder.Text = previous_folder
                  form.i_target_folder.Text = target_folder
                  form.i_category_approval_list.Rows.Clear()
                  ' Grid cells, in order: approval required (True), category, approval email,
                  ' pending review (False).
                  form.i_category_approval_list.Rows.Add(True, "Tax", "boss@example.com", False)
                  ' call_handler invokes the form's private handler by name, as the Save button
                  ' would.
                  call_handler(form, "b_setup_update_changed_Click")

                  account = saved_account("340340")
                  Assert.Equal(target_folder, account.Element("Target_Folder").Value)
                  ' The Approval attributes follow the grid's order, and the boolean cells become
                  ' "Yes" and "No".
                  Assert.Equal({"Tax", "Yes", "boss@example.com", "No"}, account.Element("Approval").Attributes().Select(Function(a) a.Value).ToArray())
                  Assert.Equal("gus@example.com", decrypt(saved_account("341341").Element("User_ID").Value))
                  ' Both the PDF and its metadata left the old folder; only the foreign file
                  ' remains.
                  Assert.Equal({"other.txt"}, Directory.GetFiles(previous_folder).Select(Function(f) Path.GetFileName(f)).ToArray())
                  document = XDocument.Load(Path.Combine(target_folder, "Q1--Report@340340-1.pdf.xml"))
                  ' Tax now requires approval, so the moved document's status changes from READY
                  ' to PENDING APPROVAL. Its Meta content is kept.
                  Assert.Equal("PENDING APPROVAL", document.Root.Element("Status").Value)
                  Assert.Equal("2026", document.Root.Element("Meta").Attribute("Content").Value)
                  ' The approval row stores the name with one dash, "Q1-Report@340340-1.pdf",
                  ' while the local file is "Q1--Report@340340-1.pdf".
                  Assert.Equal({"Q1-Report@340340-1.pdf", "boss@example.com", "Tax"}, service_rows("select file_name, approval_email_address, category_name from mdp_approval where site_id = '340340'").Single())
                  ' DOCUMENT is registered as the new target folder and PROFILE as the program's
                  ' startup path.
                  Assert.Equal({"DOCUMENT|" & target_folder, "PROFILE|" & Application.StartupPath}, folder_rows("340340").Select(Function(r) String.Join("|", r)).ToArray())

                  ' The next save updates the folder rows, and a category no longer requiring approval is READY.
                  form.o_previous_target_folder.Text = target_folder
                  ' The second save moves the files back and makes Tax no longer require approval.
                  form.i_target_folder.Text = previous_folder
                  form.i_category_approval_list.Rows(0).Cells(0).Value = False
                  call_handler(form, "b_setup_update_changed_Click")
                  Assert.Equal("READY", XDocument.Load(Path.Combine(previous_folder, "Q1--Report@340340-1.pdf.xml")).Root.Element("Status").Value)
                  ' Dropping the approval requirement also removes the site's approval row.
                  Assert.Empty(service_rows("select * from mdp_approval where site_id = '340340'"))
                  ' Still exactly two rows, now pointing DOCUMENT at the other folder: the rows
                  ' were updated, not added.
                  Assert.Equal({"DOCUMENT|" & previous_folder, "PROFILE|" & Application.StartupPath}, folder_rows("340340").Select(Function(r) String.Join("|", r)).ToArray())
              End Sub)
        ' The folders are removed only after on_ui returns, once the form is done with them.
        Directory.Delete(previous_folder, True)
        Directory.Delete(target_folder, True)
    End Sub

    <Fact>
    Public Sub save_setup_without_a_change_or_with_a_missing_approval_email_writes_nothing()
        start_stand_in()
        on_ui(Sub()
                  Dim form = main_form()
                  Dim config_before As String
                  write_config(account_xml("350350", "hal@example.com", "pw350"))
                  ' A snapshot of the file, to show that the refused saves below leave it
                  ' unchanged byte for byte.
                  config_before = File.ReadAllText(config_file)
                  form.i_site_id.Text = "350350"
                  form.i_category_approval_list.Rows.Clear()
                  ' With the change flag unchecked, the handler only reports that nothing changed.
                  form.o_setup_has_changed.Checked = False
                  call_handler(form, "b_setup_update_changed_Click")
                  Assert.Contains("No changes have been made", message_texts.Last())

                  ' Approval is required but the email is blank, so the save is refused.
                  form.i_category_approval_list.Rows.Add(True, "Tax", "", False)
                  form.o_setup_has_changed.Checked = True
                  call_handler(form, "b_setup_update_changed_Click")
                  Assert.Contains("missing the required email address", message_texts.Last())
                  Assert.Equal(config_before, File.ReadAllText(config_file))
                  ' A refused save registers no folder rows either.
                  Assert.Empty(folder_rows("350350"))

                  ' Another site's account with more approvals than the rewrite holds keeps the file as it was.
                  write_config(account_xml("350350", "hal@example.com", "pw350") & "<Account><Site_ID>351351</Site_ID>" & String.Concat(Enumerable.Repeat("<Approval Category='Tax' Required='No' Email_Address='' Pending_Review='No' />", 102)) & "</Account>")
                  config_before = File.ReadAllText(config_file)
                  ' With the email filled in, this site's own setup is now valid. Only the other
                  ' account keeps the file as it was.
                  form.i_category_approval_list.Rows(0).Cells(2).Value = "boss@example.com"
                  call_handler(form, "b_setup_update_changed_Click")
                  Assert.Equal(config_before, File.ReadAllText(config_file))
              End Sub)
    End Sub

    <Fact>
    Public Sub deactivate_after_yes_removes_this_machines_folders_and_hides_the_tabs()
        start_stand_in()
        add_site_user("360360", "ida@example.com", "pw360", "Administrator")
        ' Two folder rows to be removed, one DOCUMENT and one PROFILE.
        register_folders("360360")
        on_ui(Sub()
                  Dim form = main_form()
                  show_all_tabs(form)
                  form.i_site_id.Text = "360360"
                  ' A No answer to the confirmation leaves both rows and all four tabs in place.
                  message_answer = DialogResult.No
                  call_handler(form, "b_deactivate_2_Click")
                  Assert.Equal(2, folder_rows("360360").Count)
                  Assert.Equal(4, form.o_tabs.TabPages.Count)

                  message_answer = DialogResult.Yes
                  call_handler(form, "b_deactivate_2_Click")
                  ' message_answer goes back to OK, so any later message box gets the default
                  ' answer.
                  message_answer = DialogResult.OK
                  Assert.Empty(folder_rows("360360"))
                  ' After a Yes, the rows are gone and only the Login tab remains.
                  Assert.Equal(1, form.o_tabs.TabPages.Count)
              End Sub)
    End Sub

    <Fact>
    Public Sub send_password_opens_the_service_page_only_on_the_production_service()
        start_stand_in()
        on_ui(Sub()
                  Dim form = main_form()
                  Dim opening As Exception
                  form.i_account_id.Text = "jo@example.com"
                  call_handler(form, "b_send_password_2_Click")
                  ' With the service's own URL, the handler shows only the development-mode
                  ' message and opens nothing.
                  Assert.Equal("In development mode.", message_texts.Single())

                  ' Points webdata_url at a production-style address, which switches the handler
                  ' to its real path.
                  SPCollector.webdata_functions.webdata_url = "http://www.PriveLio.example/dbquery/dbquery_mdp.aspx"
                  form.i_account_id.Text = ""
                  ' With a blank account id, the handler asks for an email address instead of
                  ' opening the page.
                  call_handler(form, "b_send_password_2_Click")
                  Assert.Contains("you must enter a valid PriveLio email Address", message_texts.Last())

                  ' With an e-mail the page is handed to the desktop (Mono 6.8 can't open it: Process.Start throws).
                  form.i_account_id.Text = "jo@example.com"
                  ' Record.Exception captures anything the page opening throws instead of failing
                  ' the test.
                  opening = Record.Exception(Sub() call_handler(form, "b_send_password_2_Click"))
                  ' A count of 2 means the opening attempt showed no further message.
                  Assert.Equal(2, message_texts.Count)
                  ' call_handler surfaces the handler's exception as InnerException, and its stack
                  ' must lead to Process.Start.
                  If opening IsNot Nothing Then Assert.Contains("Process.Start", opening.InnerException.StackTrace)
                  ' start_stand_in runs again because webdata_url was changed above.
                  start_stand_in()
              End Sub)
    End Sub
End Class
