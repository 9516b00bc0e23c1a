' Jobs 6 and 7: Process documents and folder monitoring against the stand-in, begun behind the
' licence check: the form as a login and a setup leave it, then the handler.
Public Class process_documents_tests
    Implements IDisposable
    ''' <summary>
    ''' Every folder row, profile file and local file name in these tests carries this site id.
    ''' </summary>
    Private Const site As String = "700100"
    ''' <summary>
    ''' Selects items whose Boolean Approved column equals "y" and resets it to "n" after download.
    ''' The Approved field's 1 and 0 are the stored values.
    ''' </summary>
    Private Const approved_filter As String = "<Filter1 Column=""Approved"" Operator=""equal"" Column_Value=""y"" Column_Type=""Boolean"" Reset_Value=""n"" />"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own run folder, deleted in
    ''' Dispose. The target and profile folders sit below it.
    ''' </summary>
    Private ReadOnly run_folder As String = Path.Combine(Path.GetTempPath(), "spc_run_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly target_folder As String = Path.Combine(run_folder, "target")
    Private ReadOnly profile_folder As String = Path.Combine(run_folder, "profile")
    ''' <summary>
    ''' A random library name keeps library folders and history file names apart between tests.
    ''' </summary>
    Private ReadOnly library As String = "Docs" & Guid.NewGuid().ToString("N").Substring(0, 6)

    ' Leaves the form as the program starts it: the Login tab alone, no folder monitoring.
    Public Sub Dispose() Implements IDisposable.Dispose
        on_ui(Sub()
                  Dim form = main_form()
                  ' Stops the monitor timer so a tick cannot start a run after the test has ended.
                  form.t_folder_monitor.Enabled = False
                  form.o_tabs.TabPages.Clear()
                  form.o_tabs.TabPages.Add(form.login_tab)
              End Sub)
        ' Deleted after the form is reset, since the monitor may no longer touch these folders.
        If Directory.Exists(run_folder) Then Directory.Delete(run_folder, True)
    End Sub

    ' A library whose files are the items' File attributes, the DOCUMENT and PROFILE folder rows
    ' of this machine and user, and the profile control file in the PROFILE folder.
    Private Sub set_up(ByVal items As String, Optional ByVal category As String = "Finance", Optional ByVal removal As String = "N", Optional ByVal filters As String = approved_filter, Optional ByVal next_profile As String = "")
        start_stand_in()
        Directory.CreateDirectory(target_folder)
        Directory.CreateDirectory(profile_folder)
        ' One folder per library under stand_in_data. Each item's file holds "<name> v1", so later
        ' versions can be told apart.
        Directory.CreateDirectory(Path.Combine(stand_in_data, library))
        ' The fields file holds the items as given. field and approve_again read and edit it
        ' between runs.
        File.WriteAllText(fields_file(), "<Library>" & items & "</Library>")
        For Each item In XElement.Parse("<Library>" & items & "</Library>").Elements("Item")
            File.WriteAllText(Path.Combine(stand_in_data, library, item.@File), item.@File & " v1")
        Next
        ' Removes any earlier folder rows for the site, so it ends up with exactly these two.
        service_sql("delete from mdp_client_folder where site_id = '" & site & "'")
        add_folder_row(target_folder, "SPC", "DOCUMENT")
        add_folder_row(profile_folder, "SPCA", "PROFILE")
        ' The profile file is named mdpspca_<site>_<user>.xml. It holds one profile (site URL,
        ' list, category, source, removal flag, filters and a Title column), with next_profile
        ' appended as a second profile.
        File.WriteAllText(Path.Combine(profile_folder, "mdpspca_" & site & "_" & Environment.UserName & ".xml"),
            "<Profiles><Profile><Site>" & stand_in_url & "</Site><List>" & library & "</List><Category>" & category & "</Category><Source>" & library & "</Source>" &
            "<View_GUID /><Document_Removal>" & removal & "</Document_Removal><Credentials Type=""Default"" />" & filters &
            "<Column DisplayName=""Title"" StaticName=""Title"" Type=""Text"" /></Profile>" & next_profile & "</Profiles>")
    End Sub

    Private Sub add_folder_row(ByVal folder As String, ByVal application As String, ByVal folder_type As String)
        service_sql("insert into mdp_client_folder (site_id, computer_id, security_id, folder, client_application, folder_type) values ('" & site & "', '" & Environment.MachineName & "', '" & Environment.UserName & "', '" & folder & "', '" & application & "', '" & folder_type & "')")
    End Sub

    ' The form as a login and a setup with these categories (none pending) leave it.
    Private Function logged_in_form(ByVal ParamArray categories() As String) As SPCollector.frmMainPage
        ' Sets the fields a login fills and adds one grid row per category, with no approval
        ' required, a blank email and nothing pending.
        Dim form = main_form()
        form.i_site_id.Text = site
        form.i_account_id.Text = "ann@example.com"
        form.i_account_password.Text = "secret1"
        form.i_target_folder.Text = target_folder
        form.i_category_approval_list.Rows.Clear()
        For Each category In categories
            form.i_category_approval_list.Rows.Add(False, category, "", False)
        Next
        ' An unchecked change flag lets the run go ahead without a pending setup save.
        form.o_setup_has_changed.Checked = False
        ' Shows every tab, as a passed licence check does.
        show_all_tabs(form)
        Return form
    End Function

    ' Clicks Process Documents; the run must log no error.
    Private Sub process(ByVal form As SPCollector.frmMainPage)
        ' Counts the log lines before the run, so only lines written by this run are searched for
        ' "Error(".
        Dim logged = File.ReadAllLines(log_file).Length
        call_handler(form, "b_process_documents_2_Click")
        Assert.Empty(File.ReadAllLines(log_file).Skip(logged).Where(Function(line) line.Contains("Error(")))
    End Sub

    Private Function fields_file() As String
        Return Path.Combine(stand_in_data, library & ".fields.xml")
    End Function

    Private Function field(ByVal file_name As String, ByVal name As String) As String
        ' Both Single calls throw if the item or field is missing or duplicated, which fails the
        ' test outright.
        Return XDocument.Load(fields_file()).Root.Elements("Item").Single(Function(i) i.@File = file_name).Elements("Field").Single(Function(f) f.@Name = name).Value
    End Function

    Private Sub approve_again(ByVal file_name As String)
        Dim fields = XDocument.Load(fields_file())
        ' Sets Approved back to "1", as a user approving the item again would.
        fields.Root.Elements("Item").Single(Function(i) i.@File = file_name).Elements("Field").Single(Function(f) f.@Name = "Approved").Value = "1"
        fields.Save(fields_file())
    End Sub

    ' The downloaded documents (not their metadata) in the target folder.
    Private Function downloads() As String()
        ' Excludes the .xml metadata files and sorts by name, so results compare against fixed
        ' arrays.
        Return Directory.GetFiles(target_folder).Select(Function(f) Path.GetFileName(f)).Where(Function(f) Not f.EndsWith(".xml")).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function metadata(ByVal local_name As String) As XElement
        Return XDocument.Load(Path.Combine(target_folder, local_name & ".xml")).Root
    End Function

    ' The library's history file: <profile folder>\MDPSPC_<site>_<host>_<library>_history.xml.
    Private Function history() As XElement()
        ' Uri.Authority includes the port when it is not the default, and the library name is
        ' lower-cased.
        Return XDocument.Load(Path.Combine(profile_folder, "MDPSPC_" & site & "_" & New Uri(stand_in_url).Authority & "_" & LCase(library) & "_history.xml")).Root.Elements("File").ToArray()
    End Function

    <Fact>
    Public Sub a_run_collects_each_approved_document_once()
        ' Only report.docx passes the Approved filter; draft.docx has Approved 0.
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Editor"">7;#DEMO\alice</Field><Field Name=""Approved"">1</Field><Field Name=""Title"">Q1 report</Field></Item>" &
               "<Item ID=""2"" File=""draft.docx""><Field Name=""Approved"">0</Field></Item>")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  Dim local_name As String
                  process(form)
                  local_name = downloads().Single()
                  ' The local name is the original base name, "@", the site, "-", a number, then
                  ' the original extension, such as report@700100-<number>.docx.
                  Assert.Matches("^report@" & site & "-\d+\.docx$", local_name)
                  Assert.Equal("report.docx v1", File.ReadAllText(Path.Combine(target_folder, local_name)))
                  Dim document = metadata(local_name)
                  ' Finance is in the grid without approval, so the status is READY. ADD marks a
                  ' first download.
                  Assert.Equal({"READY", "Finance", "ADD", local_name}, {document.Element("Status").Value, document.Element("Category").Value, document.Element("Process").Value, document.Element("File_Name").Value})
                  Assert.Equal("Q1 report", document.Elements("Meta").Single(Function(m) m.@StaticName = "Title").@Content)
                  ' The owner is taken from the Editor field, with the "7;#" prefix and the domain
                  ' removed.
                  Assert.Equal({"report.docx", local_name, "alice"}, {history().Single().@Original_Name, history().Single().@MDP_Name, history().Single().@Owner})
                  ' After download, Approved is reset to "0" as the filter's Reset_Value "n"
                  ' gives.
                  Assert.Equal("0", field("report.docx", "Approved"))

                  File.Delete(Path.Combine(target_folder, local_name))
                  ' The item's Approved is now 0, so deleting the local copy does not bring it
                  ' down again, and history keeps one entry.
                  process(form)
                  Assert.Empty(downloads())
                  Assert.Single(history())
              End Sub)
    End Sub

    <Fact>
    Public Sub a_changed_item_comes_down_again_as_an_update_and_an_unchanged_one_does_not()
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Approved"">1</Field></Item>")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  Dim local_name As String
                  Dim library_file = Path.Combine(stand_in_data, library, "report.docx")
                  process(form)
                  local_name = downloads().Single()

                  ' Approved again, unchanged: only the reset.
                  approve_again("report.docx")
                  ' The local copy is deleted so that any new download would show.
                  File.Delete(Path.Combine(target_folder, local_name))
                  ' The item is approved again but unchanged, so the run only resets Approved.
                  process(form)
                  Assert.Empty(downloads())
                  Assert.Equal("0", field("report.docx", "Approved"))

                  File.WriteAllText(library_file, "report.docx v2, longer")
                  ' Both the size and the last write time now differ from what history holds.
                  File.SetLastWriteTime(library_file, Now.AddMinutes(5))
                  approve_again("report.docx")
                  process(form)
                  ' The update reuses the same local name.
                  Assert.Equal({local_name}, downloads())
                  Assert.Equal("report.docx v2, longer", File.ReadAllText(Path.Combine(target_folder, local_name)))
                  Assert.Equal("UPDATE", metadata(local_name).Element("Process").Value)
                  ' This item has no Title field, so the Title metadata holds the local file name.
                  Assert.Equal(local_name, metadata(local_name).Elements("Meta").Single(Function(m) m.@StaticName = "Title").@Content)
                  ' The history Size follows the new content: 22 characters.
                  Assert.Equal(CStr("report.docx v2, longer".Length), history().Single().@Size)
                  Assert.Equal("0", field("report.docx", "Approved"))

                  ' Changed again while the last copy is still pending in the target folder: left for a later run.
                  File.WriteAllText(library_file, "report.docx v3")
                  approve_again("report.docx")
                  ' The last copy is still in the target folder, so v3 is not fetched and Approved
                  ' stays "1" for a later run.
                  process(form)
                  Assert.Equal("report.docx v2, longer", File.ReadAllText(Path.Combine(target_folder, local_name)))
                  Assert.Equal(CStr("report.docx v2, longer".Length), history().Single().@Size)
                  Assert.Equal("1", field("report.docx", "Approved"))
              End Sub)
    End Sub

    <Fact>
    Public Sub a_category_not_in_the_grid_is_added_as_pending_review_with_one_approval_email()
        ' The profile's category, Legal, is not among the grid's categories, which hold only
        ' Finance.
        set_up("<Item ID=""1"" File=""contract.pdf""><Field Name=""Approved"">1</Field></Item>", category:="Legal")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  process(form)
                  Dim added = form.i_category_approval_list.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells(1).Value = "Legal")
                  ' The added row does not require approval (cell 0) and is pending review (cell
                  ' 3).
                  Assert.Equal({False, True}, {added.Cells(0).Value, added.Cells(3).Value})
                  Assert.Equal("PENDING CATEGORY REVIEW", metadata(downloads().Single()).Element("Status").Value)
                  ' One email about the new category is queued, unprocessed, to the logged-in
                  ' account id.
                  Dim emails = service_rows("select email_address, processed from epe_email_messages where site_id = '" & site & "' and content like '%Legal%'")
                  Assert.Equal({"ann@example.com", "N"}, emails.Single())
              End Sub)
    End Sub

    <Fact>
    Public Sub files_of_a_category_removed_from_the_grid_are_deleted_with_their_history_entry()
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Approved"">1</Field></Item>")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  process(form)
                  Assert.Single(downloads())
                  Assert.Single(history())

                  ' An empty grid leaves the Finance category out of the setup, and the change
                  ' flag stays off so the run proceeds.
                  form.i_category_approval_list.Rows.Clear()
                  form.o_setup_has_changed.Checked = False
                  process(form)
                  ' GetFiles without a pattern checks that the metadata file was deleted too.
                  Assert.Empty(Directory.GetFiles(target_folder))
                  Assert.Empty(history())
              End Sub)
    End Sub

    <Fact>
    Public Sub only_files_of_a_category_left_out_or_in_error_are_deleted_not_those_without_status_or_unreadable()
        ' An empty library, so the run only cleans up the target folder.
        set_up("")
        ' Four files of each kind: status ERROR, no status, and malformed metadata.
        For n = 1 To 4
            File.WriteAllText(Path.Combine(target_folder, "error" & n & "@" & site & "-" & n & ".txt"), "")
            File.WriteAllText(Path.Combine(target_folder, "error" & n & "@" & site & "-" & n & ".txt.xml"), "<Document><Site_ID>" & site & "</Site_ID><Status>ERROR</Status><Category>Finance</Category></Document>")
            File.WriteAllText(Path.Combine(target_folder, "kept" & n & "@" & site & "-" & n & ".txt"), "")
            File.WriteAllText(Path.Combine(target_folder, "kept" & n & "@" & site & "-" & n & ".txt.xml"), "<Document><Site_ID>" & site & "</Site_ID><Category>Finance</Category></Document>")
            File.WriteAllText(Path.Combine(target_folder, "unreadable" & n & "@" & site & "-" & n & ".txt"), "")
            File.WriteAllText(Path.Combine(target_folder, "unreadable" & n & "@" & site & "-" & n & ".txt.xml"), "<Document>")
        Next
        on_ui(Sub()
                  ' Called directly instead of through process, so errors logged for the
                  ' unreadable metadata do not fail the test.
                  call_handler(logged_in_form("Finance"), "b_process_documents_2_Click")
                  ' 24 files minus the 8 error files (4 documents and 4 metadata) leaves 16.
                  Assert.Equal(16, Directory.GetFiles(target_folder).Length)
                  Assert.Empty(Directory.GetFiles(target_folder, "error*"))
              End Sub)
    End Sub

    <Fact>
    Public Sub with_document_removal_a_document_gone_from_the_library_is_marked_ready_to_delete()
        ' Document removal is on and both items are approved.
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Approved"">1</Field></Item><Item ID=""2"" File=""memo.docx""><Field Name=""Approved"">1</Field></Item>", removal:="Y")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  Dim report, memo As String
                  process(form)
                  report = downloads().Single(Function(f) f.StartsWith("report@"))
                  memo = downloads().Single(Function(f) f.StartsWith("memo@"))
                  For Each local_name In {report, memo}
                      ' Registers both local copies as displayed, active and not ready to delete.
                      service_sql("insert into mdp_document (site_id, file_name, display, active, ready_to_delete) values ('" & site & "', '" & local_name & "', 'Y', 'Y', 'N')")
                  Next

                  ' report.docx disappears from the library, while memo.docx stays.
                  File.Delete(Path.Combine(stand_in_data, library, "report.docx"))
                  process(form)
                  ' The missing document's row is hidden, deactivated and marked ready to delete.
                  ' The other row keeps its values.
                  Assert.Equal({"N", "N", "Y"}, service_rows("select display, active, ready_to_delete from mdp_document where file_name = '" & report & "'").Single())
                  Assert.Equal({"Y", "Y", "N"}, service_rows("select display, active, ready_to_delete from mdp_document where file_name = '" & memo & "'").Single())
                  ' The removed document's history entry is dropped as well.
                  Assert.Equal({"memo.docx"}, history().Select(Function(f) f.@Original_Name).ToArray())
              End Sub)
    End Sub

    <Fact>
    Public Sub a_blank_target_folder_is_reported_and_nothing_runs()
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Approved"">1</Field></Item>")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  ' A blank target folder with no pending setup change.
                  form.i_target_folder.Text = ""
                  form.o_setup_has_changed.Checked = False
                  process(form)
                  Assert.Contains("The Target Folder on the Setup Tab is blank", message_texts.Single())
                  ' No run took place: Approved is not reset and no history file is created.
                  Assert.Equal("1", field("report.docx", "Approved"))
                  Assert.Empty(Directory.GetFiles(profile_folder, "*_history.xml"))
              End Sub)
    End Sub

    <Fact>
    Public Sub the_filters_map_equal_and_not_equal_to_eq_and_neq_and_yes_no_to_1_and_0_and_both_are_reset()
        ' Only a.docx has Approved 1 with Archived not 1. b.docx fails Filter2 and c.docx fails
        ' Filter1.
        set_up("<Item ID=""1"" File=""a.docx""><Field Name=""Approved"">1</Field><Field Name=""Archived"">0</Field></Item>" &
               "<Item ID=""2"" File=""b.docx""><Field Name=""Approved"">1</Field><Field Name=""Archived"">1</Field></Item>" &
               "<Item ID=""3"" File=""c.docx""><Field Name=""Approved"">0</Field><Field Name=""Archived"">0</Field></Item>",
               filters:=approved_filter & "<Filter2 Column=""Archived"" Operator=""not equal"" Column_Value=""yes"" Column_Type=""Boolean"" Reset_Value=""y"" />")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  process(form)
                  Assert.StartsWith("a@", downloads().Single())
                  ' "equal" maps to Eq and "not equal" to Neq; "y" and "yes" map to 1 and "n" to
                  ' 0.
                  Assert.Equal({"Eq", "1", "0", "Neq", "1", "1"}, {form.filter_operator_1, form.filter_value_1, form.filter_reset_1, form.filter_operator_2, form.filter_value_2, form.filter_reset_2})
                  ' Both filters' resets apply to the downloaded item: Approved becomes 0 and
                  ' Archived becomes 1.
                  Assert.Equal({"0", "1"}, {field("a.docx", "Approved"), field("a.docx", "Archived")})
                  Assert.Equal({"1", "1"}, {field("b.docx", "Approved"), field("b.docx", "Archived")})
              End Sub)
    End Sub

    <Fact>
    Public Sub a_second_profile_without_filter2_does_not_keep_the_first_ones()
        start_stand_in()
        ' The first profile admits a.docx (Archived 0). The second has only Filter1 and admits
        ' b.docx, which would be excluded if Filter2 carried over.
        set_up("<Item ID=""1"" File=""a.docx""><Field Name=""Approved"">1</Field><Field Name=""Archived"">0</Field></Item>" &
               "<Item ID=""2"" File=""b.docx""><Field Name=""Approved"">1</Field><Field Name=""Archived"">1</Field></Item>",
               filters:=approved_filter & "<Filter2 Column=""Archived"" Operator=""equal"" Column_Value=""n"" Column_Type=""Boolean"" Reset_Value=""y"" />",
               next_profile:="<Profile><Site>" & stand_in_url & "</Site><List>" & library & "</List><Category>Finance</Category><Source>" & library & "</Source>" & approved_filter & "</Profile>")
        on_ui(Sub()
                  process(logged_in_form("Finance"))
                  ' Downloads are sorted by name, so the first two characters read a@ then b@.
                  Assert.Equal({"a@", "b@"}, downloads().Select(Function(f) f.Substring(0, 2)).ToArray())
                  Assert.Equal({"0", "1"}, {field("b.docx", "Approved"), field("b.docx", "Archived")})
              End Sub)
    End Sub

    <Fact>
    Public Sub folder_monitoring_runs_the_processing_at_the_chosen_interval_until_off()
        set_up("<Item ID=""1"" File=""report.docx""><Field Name=""Approved"">1</Field></Item>")
        on_ui(Sub()
                  Dim form = logged_in_form("Finance")
                  ' Picks the 20-minute interval before monitoring is turned on.
                  form.i_monitor_interval.SelectedItem = "20 Minutes"
                  call_handler(form, "b_folder_monitor_on_2_Click")
                  Assert.True(form.t_folder_monitor.Enabled)
                  ' The first tick comes after 1000 ms whatever interval was chosen.
                  Assert.Equal(1000, form.t_folder_monitor.Interval)

                  call_handler(form, "t_folder_monitor_Tick")
                  Assert.Single(downloads())
                  Assert.True(form.t_folder_monitor.Enabled)
                  ' After a tick the interval becomes the chosen one: 20 × 60000 = 1,200,000 ms.
                  Assert.Equal(20 * 60000, form.t_folder_monitor.Interval)

                  call_handler(form, "b_folder_monitor_off_2_Click")
                  ' Turning monitoring off disables the timer.
                  Assert.False(form.t_folder_monitor.Enabled)
              End Sub)
    End Sub
End Class
