' Holds the main form's public state: site and folder settings, a credential type, two filter
' slots, a column table, command-line values and tab page references. The Imports let Color
' members and MessageBox calls be written unqualified. The constructor builds the designer
' controls, and Dispose releases the designer's component container.
Imports System.Drawing.Color
Imports System.Windows.Forms.MessageBox

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents l_site_name As System.Windows.Forms.Label
    Friend WithEvents o_login_credentials_changed As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox

    Public log_sql_statements As Integer = 0

    Public site_id As String
    Public target_folder As String = ""
    Public profile_folder As String = ""
    Public credential_type As String = ""

    Public filter_name_1 As String = ""
    Public filter_operator_1 As String = ""
    Public filter_value_1 As String = ""
    Public filter_type_1 As String = ""
    Public filter_reset_1 As String = ""
    Public filter_name_2 As String = ""
    Public filter_operator_2 As String = ""
    Public filter_value_2 As String = ""
    Public filter_type_2 As String = ""
    Public filter_reset_2 As String = ""
    Public column_count As Integer
    ''' <summary>
    ''' VB array bounds are upper indices, so this table has 101 rows (0 to 100) and 5 columns (0 to
    ''' 4).
    ''' </summary>
    Public column_list(100, 4) As String

    Public RandomClass As New Random()
    Public category As String = ""
    Public source As String = ""

    Public cmd_user_id As String = ""
    Public cmd_password As String = ""
    Public cmd_site_id As String = ""
    Public cmd_security_code As String = ""
    Public cmd_instruction As String = ""

    Public process_documents_tab As TabPage
    Public setup_tab As TabPage
    Public web_site_tab As TabPage

    Public login_tab As TabPage

    ''' <summary>
    ''' InitializeComponent must run first so the WithEvents controls exist before anything touches
    ''' them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the components throws.
        Try
            ' Components are released only on an explicit Dispose call and only if the designer
            ' created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
