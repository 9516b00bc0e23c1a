Imports System.Collections.Specialized
Imports System.Net
Imports System.Text

Public Class webdata
    Inherits System.Windows.Forms.Form

    ' ----------------------------------------------
    ' Runs webdata_sql against the account service at webdata_url for the site id
    ' of the main page, fills webdata_fields and webdata_rowcnt, and closes itself.
    ' ----------------------------------------------
    Friend WithEvents l_please_wait As System.Windows.Forms.Label

    Public Sub New()
        l_please_wait = New System.Windows.Forms.Label
        l_please_wait.Text = "Please wait..."
        l_please_wait.Dock = DockStyle.Fill
        l_please_wait.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(l_please_wait)
        Me.ClientSize = New System.Drawing.Size(200, 60)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Webdata"
    End Sub

    Private Sub webdata_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim post_values As New NameValueCollection
        Dim client As New WebClient

        webdata_rowcnt = 0
        ReDim webdata_fields(0, 0)
        Try
            post_values.Add("sql", webdata_sql)
            post_values.Add("site_id", frmMainPage.i_site_id.Text)
            fill_webdata_fields(Encoding.UTF8.GetString(client.UploadValues(webdata_url, "POST", post_values)))
        Catch ex As Exception
            obreren_log(product_id & ", Webdata", "Error(1):  " & ex.ToString)
        End Try
        ' Closed once Shown has returned: Mono raises Shown again on the next ShowDialog only then.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
    End Sub

End Class
