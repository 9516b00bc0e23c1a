''' <summary>
''' Lays out its label and OK button in code rather than through a designer file, and closes itself
''' from the button's Click handler, which the Enter key also reaches.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    ' ----------------------------------------------
    ' About box: title, version and copyright from the assembly's info.
    ' ----------------------------------------------
    Friend WithEvents l_about As System.Windows.Forms.Label
    Friend WithEvents b_ok As System.Windows.Forms.Button

    Public Sub New()
        l_about = New System.Windows.Forms.Label
        b_ok = New System.Windows.Forms.Button
        l_about.Location = New System.Drawing.Point(12, 12)
        l_about.Size = New System.Drawing.Size(296, 60)
        l_about.Text = My.Application.Info.Title & vbNewLine & "Version " & My.Application.Info.Version.ToString & vbNewLine & My.Application.Info.Copyright
        b_ok.Location = New System.Drawing.Point(233, 80)
        b_ok.Text = "OK"
        Me.Controls.Add(l_about)
        Me.Controls.Add(b_ok)
        ' Setting AcceptButton makes Enter click b_ok, so the keyboard and the mouse both end in
        ' the same Close.
        Me.AcceptButton = b_ok
        Me.ClientSize = New System.Drawing.Size(320, 115)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "About " & My.Application.Info.Title
    End Sub

    Private Sub b_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_ok.Click
        ' When the form was opened with ShowDialog, Close only hides it and ends ShowDialog; it is
        ' not disposed.
        Me.Close()
    End Sub

End Class
