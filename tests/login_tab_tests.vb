' Jobs 1, 2 and 4: the start, picking a saved site id, and changed credentials after a login.
Public Class login_tab_tests

    <Fact>
    Public Sub start_opens_on_the_login_tab_alone_and_creates_the_configuration()
        on_ui(Sub()
                  Dim form = main_form()
                  ' At start only the Login tab is present and selected, and the configuration
                  ' file exists with a Configuration root.
                  Assert.Equal(1, form.o_tabs.TabPages.Count)
                  Assert.Same(form.login_tab, form.o_tabs.SelectedTab)
                  Assert.Equal("Configuration", XDocument.Load(config_file).Root.Name.LocalName)
                  ' The main menu holds exactly two items, File and Help.
                  Assert.Equal({"&File", "&Help"}, form.Menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
                  Assert.Equal(46, form.i_monitor_interval.Items.Count)
              End Sub)
    End Sub

    <Fact>
    Public Sub picking_a_saved_site_id_fills_the_decrypted_account()
        on_ui(Sub()
                  Dim form = main_form()
                  write_config(account_xml("100100", "ann@example.com", "secret1") & account_xml("200200", "bob@example.com", "secret2"))
                  ' Fills the site id list from the file, in the order the accounts appear there.
                  SPCollector.generic_functions.get_site_id_list(config_file)
                  Assert.Equal({"100100", "200200"}, form.i_site_id.Items.Cast(Of String).ToArray())

                  ' The form is activated and the list focused first, so the selection is handled
                  ' as a user's pick.
                  form.Activate()
                  form.i_site_id.Focus()
                  form.i_site_id.SelectedItem = "200200"
                  Assert.Same(form.login_tab, form.o_tabs.SelectedTab)
                  ' Picking the site fills the decrypted user id and password and the site's name.
                  Assert.Equal("bob@example.com", form.i_account_id.Text)
                  Assert.Equal("secret2", form.i_account_password.Text)
                  Assert.Equal("Site 200200", form.l_site_name.Text)

                  ' An unknown id typed in leaves the previous account fields untouched and shows
                  ' one message.
                  form.i_site_id.Text = "999999"
                  call_handler(form, "i_site_id_SelectedIndexChanged")
                  Assert.Equal("bob@example.com", form.i_account_id.Text)
                  Assert.Contains("No account information found", message_texts.Single())
              End Sub)
    End Sub

    <Fact>
    Public Sub changed_credentials_after_a_login_hide_the_tabs()
        on_ui(Sub()
                  Dim form = main_form()
                  show_all_tabs(form)
                  form.Activate()
                  form.o_tabs.SelectedTab = form.login_tab
                  ' Entering the account field from the password field means that leaving it later
                  ' is noticed.
                  form.i_account_password.Focus()
                  form.i_account_id.Focus()
                  Assert.Equal(4, form.o_tabs.TabPages.Count)

                  form.i_account_id.Text = "changed@example.com"
                  ' Leaving the account field with changed text hides every tab but Login. It then
                  ' clears o_login_credentials_changed, so the change is acted on once.
                  form.i_account_password.Focus()
                  Assert.Equal(1, form.o_tabs.TabPages.Count)
                  Assert.Same(form.login_tab, form.o_tabs.TabPages(0))
                  Assert.False(form.o_login_credentials_changed.Checked)
              End Sub)
    End Sub
End Class
