' Job 9: a Web Site button opens the vendor's page with the encrypted site|e-mail|password|page.
Public Class web_site_tests

    <Fact>
    Public Sub my_account_opens_the_page_with_the_encrypted_account()
        on_ui(Sub()
                  Dim form = main_form()
                  Dim opened As String
                  ' The asserted link begins with this host and port, replacing whatever address
                  ' start_stand_in may have set.
                  SPCollector.webdata_functions.webdata_url = "http://127.0.0.1:8090/dbquery/dbquery_mdp.aspx"
                  form.i_site_id.Text = "100100"
                  form.i_account_id.Text = "ann@example.com"
                  form.i_account_password.Text = "secret1"
                  raise_event(form.b_web_site_my_account, "OnClick")
                  ' The opened link is read back from the log's last line mentioning weblink.aspx.
                  opened = File.ReadAllLines(log_file).Last(Function(line) line.Contains("weblink.aspx"))
                  opened = opened.Substring(opened.IndexOf("http://"))
                  Assert.StartsWith("http://127.0.0.1:8090/weblink.aspx?link=", opened)
                  ' The link value is URL-escaped, so it is unescaped before decrypting into the
                  ' four parts joined by "|".
                  Assert.Equal("100100|ann@example.com|secret1|/myaccount.aspx", decrypt(Uri.UnescapeDataString(opened.Substring(opened.IndexOf("=") + 1))))
              End Sub)
    End Sub
End Class
