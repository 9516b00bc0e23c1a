Partial Class frmMainPage
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainPage))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.o_tabs = New System.Windows.Forms.TabControl()
        Me.o_tabs_process_documents = New System.Windows.Forms.TabPage()
        Me.p_process_documents = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.b_process_documents_2 = New System.Windows.Forms.PictureBox()
        Me.b_process_documents = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.b_folder_monitor_on_2 = New System.Windows.Forms.PictureBox()
        Me.b_folder_monitor_off_2 = New System.Windows.Forms.PictureBox()
        Me.b_folder_monitor = New System.Windows.Forms.Button()
        Me.l_turn_folder_monitoring_on = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.i_monitor_interval = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.o_tabs_setup = New System.Windows.Forms.TabPage()
        Me.p_setup = New System.Windows.Forms.Panel()
        Me.b_setup_update_normal = New System.Windows.Forms.PictureBox()
        Me.b_setup_update_changed = New System.Windows.Forms.PictureBox()
        Me.i_category_approval_list = New System.Windows.Forms.DataGridView()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn2 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.i_target_folder = New System.Windows.Forms.TextBox()
        Me.b_target_folder = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.b_setup_update = New System.Windows.Forms.Button()
        Me.o_tabs_web_site = New System.Windows.Forms.TabPage()
        Me.p_web_site_administrator = New System.Windows.Forms.Panel()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.o_web_site_site_management = New System.Windows.Forms.GroupBox()
        Me.b_web_site_document_list = New System.Windows.Forms.Button()
        Me.b_web_site_view_list = New System.Windows.Forms.Button()
        Me.o_web_site_account_web_pages = New System.Windows.Forms.GroupBox()
        Me.b_web_site_account_status = New System.Windows.Forms.Button()
        Me.b_web_site_billing = New System.Windows.Forms.Button()
        Me.b_web_site_my_account = New System.Windows.Forms.Button()
        Me.p_web_site_contributor = New System.Windows.Forms.Panel()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.b_web_site_view_list_contributor = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.b_web_site_account_status_contributor = New System.Windows.Forms.Button()
        Me.b_web_site_myaccount_contributor = New System.Windows.Forms.Button()
        Me.o_tabs_login = New System.Windows.Forms.TabPage()
        Me.p_login = New System.Windows.Forms.Panel()
        Me.l_site_name = New System.Windows.Forms.Label()
        Me.o_initial_login = New System.Windows.Forms.CheckBox()
        Me.b_deactivate_2_disabled = New System.Windows.Forms.PictureBox()
        Me.b_send_password_2 = New System.Windows.Forms.PictureBox()
        Me.b_send_password = New System.Windows.Forms.Button()
        Me.b_deactivate_2 = New System.Windows.Forms.PictureBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.l_license_error = New System.Windows.Forms.Label()
        Me.i_account_id = New System.Windows.Forms.TextBox()
        Me.b_deactivate = New System.Windows.Forms.Button()
        Me.b_login_2 = New System.Windows.Forms.PictureBox()
        Me.b_login = New System.Windows.Forms.Button()
        Me.l_account_info = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.i_name = New System.Windows.Forms.TextBox()
        Me.i_account_password = New System.Windows.Forms.TextBox()
        Me.l_name = New System.Windows.Forms.Label()
        Me.i_site_id = New System.Windows.Forms.ComboBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.o_previous_target_folder = New System.Windows.Forms.TextBox()
        Me.o_setup_has_changed = New System.Windows.Forms.CheckBox()
        Me.o_statusbar = New System.Windows.Forms.StatusStrip()
        Me.t_folder_monitor = New System.Windows.Forms.Timer(Me.components)
        Me.o_login_sw = New System.Windows.Forms.CheckBox()
        Me.o_login_credentials_changed = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.o_tabs.SuspendLayout()
        Me.o_tabs_process_documents.SuspendLayout()
        Me.p_process_documents.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.b_process_documents_2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.b_folder_monitor_on_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_folder_monitor_off_2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.o_tabs_setup.SuspendLayout()
        Me.p_setup.SuspendLayout()
        CType(Me.b_setup_update_normal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_setup_update_changed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.i_category_approval_list, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.o_tabs_web_site.SuspendLayout()
        Me.p_web_site_administrator.SuspendLayout()
        Me.o_web_site_site_management.SuspendLayout()
        Me.o_web_site_account_web_pages.SuspendLayout()
        Me.p_web_site_contributor.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.o_tabs_login.SuspendLayout()
        Me.p_login.SuspendLayout()
        CType(Me.b_deactivate_2_disabled, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_send_password_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_deactivate_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_login_2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'o_tabs
        '
        Me.o_tabs.Appearance = System.Windows.Forms.TabAppearance.Buttons
        Me.o_tabs.Controls.Add(Me.o_tabs_process_documents)
        Me.o_tabs.Controls.Add(Me.o_tabs_setup)
        Me.o_tabs.Controls.Add(Me.o_tabs_web_site)
        Me.o_tabs.Controls.Add(Me.o_tabs_login)
        Me.o_tabs.Location = New System.Drawing.Point(0, 0)
        Me.o_tabs.MinimumSize = New System.Drawing.Size(878, 436)
        Me.o_tabs.Name = "o_tabs"
        Me.o_tabs.SelectedIndex = 0
        Me.o_tabs.Size = New System.Drawing.Size(878, 436)
        Me.o_tabs.TabIndex = 0
        '
        'o_tabs_process_documents
        '
        Me.o_tabs_process_documents.Controls.Add(Me.p_process_documents)
        Me.o_tabs_process_documents.Location = New System.Drawing.Point(4, 25)
        Me.o_tabs_process_documents.Name = "o_tabs_process_documents"
        Me.o_tabs_process_documents.Padding = New System.Windows.Forms.Padding(3)
        Me.o_tabs_process_documents.Size = New System.Drawing.Size(870, 407)
        Me.o_tabs_process_documents.TabIndex = 0
        Me.o_tabs_process_documents.Text = "Process Documents"
        Me.o_tabs_process_documents.UseVisualStyleBackColor = True
        '
        'p_process_documents
        '
        Me.p_process_documents.Controls.Add(Me.Panel2)
        Me.p_process_documents.Controls.Add(Me.Panel1)
        Me.p_process_documents.Controls.Add(Me.Label18)
        Me.p_process_documents.Controls.Add(Me.Label15)
        Me.p_process_documents.Location = New System.Drawing.Point(10, 10)
        Me.p_process_documents.Name = "p_process_documents"
        Me.p_process_documents.Size = New System.Drawing.Size(850, 387)
        Me.p_process_documents.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.b_process_documents_2)
        Me.Panel2.Controls.Add(Me.b_process_documents)
        Me.Panel2.Location = New System.Drawing.Point(432, 98)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(401, 225)
        Me.Panel2.TabIndex = 73
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(56, 49)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(272, 13)
        Me.Label3.TabIndex = 67
        Me.Label3.Text = "To process documents manually, click the button below."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(116, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(175, 13)
        Me.Label2.TabIndex = 67
        Me.Label2.Text = "Manual Document Processing"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'b_process_documents_2
        '
        Me.b_process_documents_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_process_documents_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_process_documents_2.Image = CType(resources.GetObject("b_process_documents_2.Image"), System.Drawing.Image)
        Me.b_process_documents_2.Location = New System.Drawing.Point(76, 116)
        Me.b_process_documents_2.Name = "b_process_documents_2"
        Me.b_process_documents_2.Size = New System.Drawing.Size(238, 48)
        Me.b_process_documents_2.TabIndex = 63
        Me.b_process_documents_2.TabStop = False
        '
        'b_process_documents
        '
        Me.b_process_documents.Location = New System.Drawing.Point(71, 111)
        Me.b_process_documents.Name = "b_process_documents"
        Me.b_process_documents.Size = New System.Drawing.Size(248, 58)
        Me.b_process_documents.TabIndex = 30
        Me.b_process_documents.Text = "Process Documents"
        Me.b_process_documents.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.b_folder_monitor_on_2)
        Me.Panel1.Controls.Add(Me.b_folder_monitor_off_2)
        Me.Panel1.Controls.Add(Me.b_folder_monitor)
        Me.Panel1.Controls.Add(Me.l_turn_folder_monitoring_on)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.Label20)
        Me.Panel1.Controls.Add(Me.i_monitor_interval)
        Me.Panel1.Location = New System.Drawing.Point(15, 98)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(401, 225)
        Me.Panel1.TabIndex = 72
        '
        'b_folder_monitor_on_2
        '
        Me.b_folder_monitor_on_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_folder_monitor_on_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_folder_monitor_on_2.Image = CType(resources.GetObject("b_folder_monitor_on_2.Image"), System.Drawing.Image)
        Me.b_folder_monitor_on_2.Location = New System.Drawing.Point(43, 116)
        Me.b_folder_monitor_on_2.Name = "b_folder_monitor_on_2"
        Me.b_folder_monitor_on_2.Size = New System.Drawing.Size(308, 48)
        Me.b_folder_monitor_on_2.TabIndex = 77
        Me.b_folder_monitor_on_2.TabStop = False
        '
        'b_folder_monitor_off_2
        '
        Me.b_folder_monitor_off_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_folder_monitor_off_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_folder_monitor_off_2.Image = CType(resources.GetObject("b_folder_monitor_off_2.Image"), System.Drawing.Image)
        Me.b_folder_monitor_off_2.Location = New System.Drawing.Point(43, 116)
        Me.b_folder_monitor_off_2.Name = "b_folder_monitor_off_2"
        Me.b_folder_monitor_off_2.Size = New System.Drawing.Size(308, 48)
        Me.b_folder_monitor_off_2.TabIndex = 78
        Me.b_folder_monitor_off_2.TabStop = False
        '
        'b_folder_monitor
        '
        Me.b_folder_monitor.Location = New System.Drawing.Point(38, 111)
        Me.b_folder_monitor.Name = "b_folder_monitor"
        Me.b_folder_monitor.Size = New System.Drawing.Size(318, 58)
        Me.b_folder_monitor.TabIndex = 79
        Me.b_folder_monitor.UseVisualStyleBackColor = True
        '
        'l_turn_folder_monitoring_on
        '
        Me.l_turn_folder_monitoring_on.AutoSize = True
        Me.l_turn_folder_monitoring_on.Location = New System.Drawing.Point(50, 49)
        Me.l_turn_folder_monitoring_on.Name = "l_turn_folder_monitoring_on"
        Me.l_turn_folder_monitoring_on.Size = New System.Drawing.Size(291, 13)
        Me.l_turn_folder_monitoring_on.TabIndex = 66
        Me.l_turn_folder_monitoring_on.Text = "Select the interval and click the button to turn monitoring on."
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(129, 184)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Interval"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(101, 14)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(165, 13)
        Me.Label20.TabIndex = 66
        Me.Label20.Text = "Automatic Folder Monitoring"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'i_monitor_interval
        '
        Me.i_monitor_interval.FormattingEnabled = True
        Me.i_monitor_interval.Location = New System.Drawing.Point(174, 180)
        Me.i_monitor_interval.Name = "i_monitor_interval"
        Me.i_monitor_interval.Size = New System.Drawing.Size(80, 21)
        Me.i_monitor_interval.TabIndex = 80
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(339, 66)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(178, 13)
        Me.Label18.TabIndex = 71
        Me.Label18.Text = "(extract documents from SharePoint)"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(369, 40)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(119, 13)
        Me.Label15.TabIndex = 70
        Me.Label15.Text = "Process Documents"
        '
        'o_tabs_setup
        '
        Me.o_tabs_setup.Controls.Add(Me.p_setup)
        Me.o_tabs_setup.Location = New System.Drawing.Point(4, 25)
        Me.o_tabs_setup.Name = "o_tabs_setup"
        Me.o_tabs_setup.Padding = New System.Windows.Forms.Padding(3)
        Me.o_tabs_setup.Size = New System.Drawing.Size(870, 407)
        Me.o_tabs_setup.TabIndex = 1
        Me.o_tabs_setup.Text = "Setup"
        Me.o_tabs_setup.UseVisualStyleBackColor = True
        '
        'p_setup
        '
        Me.p_setup.Controls.Add(Me.b_setup_update_normal)
        Me.p_setup.Controls.Add(Me.b_setup_update_changed)
        Me.p_setup.Controls.Add(Me.i_category_approval_list)
        Me.p_setup.Controls.Add(Me.i_target_folder)
        Me.p_setup.Controls.Add(Me.b_target_folder)
        Me.p_setup.Controls.Add(Me.Label11)
        Me.p_setup.Controls.Add(Me.b_setup_update)
        Me.p_setup.Location = New System.Drawing.Point(10, 10)
        Me.p_setup.Name = "p_setup"
        Me.p_setup.Size = New System.Drawing.Size(850, 387)
        Me.p_setup.TabIndex = 0
        '
        'b_setup_update_normal
        '
        Me.b_setup_update_normal.BackColor = System.Drawing.SystemColors.Control
        Me.b_setup_update_normal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_setup_update_normal.Cursor = System.Windows.Forms.Cursors.No
        Me.b_setup_update_normal.Image = CType(resources.GetObject("b_setup_update_normal.Image"), System.Drawing.Image)
        Me.b_setup_update_normal.Location = New System.Drawing.Point(334, 328)
        Me.b_setup_update_normal.Name = "b_setup_update_normal"
        Me.b_setup_update_normal.Size = New System.Drawing.Size(222, 48)
        Me.b_setup_update_normal.TabIndex = 63
        Me.b_setup_update_normal.TabStop = False
        '
        'b_setup_update_changed
        '
        Me.b_setup_update_changed.BackColor = System.Drawing.SystemColors.Control
        Me.b_setup_update_changed.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_setup_update_changed.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_setup_update_changed.Image = CType(resources.GetObject("b_setup_update_changed.Image"), System.Drawing.Image)
        Me.b_setup_update_changed.Location = New System.Drawing.Point(334, 328)
        Me.b_setup_update_changed.Name = "b_setup_update_changed"
        Me.b_setup_update_changed.Size = New System.Drawing.Size(222, 48)
        Me.b_setup_update_changed.TabIndex = 64
        Me.b_setup_update_changed.TabStop = False
        '
        'i_category_approval_list
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.i_category_approval_list.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.i_category_approval_list.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.i_category_approval_list.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewCheckBoxColumn1, Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewCheckBoxColumn2})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.i_category_approval_list.DefaultCellStyle = DataGridViewCellStyle2
        Me.i_category_approval_list.Location = New System.Drawing.Point(10, 98)
        Me.i_category_approval_list.Name = "i_category_approval_list"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.i_category_approval_list.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.i_category_approval_list.Size = New System.Drawing.Size(830, 219)
        Me.i_category_approval_list.TabIndex = 35
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Requires Approval"
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewCheckBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewCheckBoxColumn1.Width = 60
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Category"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Width = 350
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Approver's Email Address"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn2.Width = 327
        '
        'DataGridViewCheckBoxColumn2
        '
        Me.DataGridViewCheckBoxColumn2.HeaderText = "Pending Review"
        Me.DataGridViewCheckBoxColumn2.Name = "DataGridViewCheckBoxColumn2"
        Me.DataGridViewCheckBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewCheckBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewCheckBoxColumn2.Width = 50
        '
        'i_target_folder
        '
        Me.i_target_folder.Location = New System.Drawing.Point(228, 37)
        Me.i_target_folder.Name = "i_target_folder"
        Me.i_target_folder.ReadOnly = True
        Me.i_target_folder.Size = New System.Drawing.Size(418, 20)
        Me.i_target_folder.TabIndex = 34
        '
        'b_target_folder
        '
        Me.b_target_folder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_target_folder.Location = New System.Drawing.Point(652, 36)
        Me.b_target_folder.Name = "b_target_folder"
        Me.b_target_folder.Size = New System.Drawing.Size(27, 23)
        Me.b_target_folder.TabIndex = 35
        Me.b_target_folder.Text = "..."
        Me.b_target_folder.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(102, 40)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(122, 13)
        Me.Label11.TabIndex = 33
        Me.Label11.Text = "Document Target Folder"
        '
        'b_setup_update
        '
        Me.b_setup_update.Location = New System.Drawing.Point(329, 323)
        Me.b_setup_update.Name = "b_setup_update"
        Me.b_setup_update.Size = New System.Drawing.Size(232, 58)
        Me.b_setup_update.TabIndex = 36
        Me.b_setup_update.Text = "Save Setup"
        Me.b_setup_update.UseVisualStyleBackColor = True
        '
        'o_tabs_web_site
        '
        Me.o_tabs_web_site.Controls.Add(Me.p_web_site_administrator)
        Me.o_tabs_web_site.Controls.Add(Me.p_web_site_contributor)
        Me.o_tabs_web_site.Location = New System.Drawing.Point(4, 25)
        Me.o_tabs_web_site.Name = "o_tabs_web_site"
        Me.o_tabs_web_site.Size = New System.Drawing.Size(870, 407)
        Me.o_tabs_web_site.TabIndex = 3
        Me.o_tabs_web_site.Text = "Web Site"
        Me.o_tabs_web_site.UseVisualStyleBackColor = True
        '
        'p_web_site_administrator
        '
        Me.p_web_site_administrator.Controls.Add(Me.Label35)
        Me.p_web_site_administrator.Controls.Add(Me.o_web_site_site_management)
        Me.p_web_site_administrator.Controls.Add(Me.o_web_site_account_web_pages)
        Me.p_web_site_administrator.Location = New System.Drawing.Point(10, 10)
        Me.p_web_site_administrator.Name = "p_web_site_administrator"
        Me.p_web_site_administrator.Size = New System.Drawing.Size(850, 387)
        Me.p_web_site_administrator.TabIndex = 58
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(199, 17)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(451, 13)
        Me.Label35.TabIndex = 53
        Me.Label35.Text = "The following buttons will launch and display the various web pages for your web s" & _
            "ite account."
        '
        'o_web_site_site_management
        '
        Me.o_web_site_site_management.Controls.Add(Me.b_web_site_document_list)
        Me.o_web_site_site_management.Controls.Add(Me.b_web_site_view_list)
        Me.o_web_site_site_management.Location = New System.Drawing.Point(433, 61)
        Me.o_web_site_site_management.Name = "o_web_site_site_management"
        Me.o_web_site_site_management.Size = New System.Drawing.Size(198, 125)
        Me.o_web_site_site_management.TabIndex = 52
        Me.o_web_site_site_management.TabStop = False
        Me.o_web_site_site_management.Text = "Site Management Web Pages"
        '
        'b_web_site_document_list
        '
        Me.b_web_site_document_list.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_web_site_document_list.Location = New System.Drawing.Point(6, 48)
        Me.b_web_site_document_list.Name = "b_web_site_document_list"
        Me.b_web_site_document_list.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_document_list.TabIndex = 3
        Me.b_web_site_document_list.Text = "Document List"
        Me.b_web_site_document_list.UseVisualStyleBackColor = True
        '
        'b_web_site_view_list
        '
        Me.b_web_site_view_list.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_web_site_view_list.Location = New System.Drawing.Point(6, 19)
        Me.b_web_site_view_list.Name = "b_web_site_view_list"
        Me.b_web_site_view_list.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_view_list.TabIndex = 2
        Me.b_web_site_view_list.Text = "View List"
        Me.b_web_site_view_list.UseVisualStyleBackColor = True
        '
        'o_web_site_account_web_pages
        '
        Me.o_web_site_account_web_pages.Controls.Add(Me.b_web_site_account_status)
        Me.o_web_site_account_web_pages.Controls.Add(Me.b_web_site_billing)
        Me.o_web_site_account_web_pages.Controls.Add(Me.b_web_site_my_account)
        Me.o_web_site_account_web_pages.Location = New System.Drawing.Point(214, 61)
        Me.o_web_site_account_web_pages.Name = "o_web_site_account_web_pages"
        Me.o_web_site_account_web_pages.Size = New System.Drawing.Size(198, 125)
        Me.o_web_site_account_web_pages.TabIndex = 51
        Me.o_web_site_account_web_pages.TabStop = False
        Me.o_web_site_account_web_pages.Text = "Account Web Pages"
        '
        'b_web_site_account_status
        '
        Me.b_web_site_account_status.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_web_site_account_status.Location = New System.Drawing.Point(6, 48)
        Me.b_web_site_account_status.Name = "b_web_site_account_status"
        Me.b_web_site_account_status.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_account_status.TabIndex = 0
        Me.b_web_site_account_status.Text = "Account Status"
        Me.b_web_site_account_status.UseVisualStyleBackColor = True
        '
        'b_web_site_billing
        '
        Me.b_web_site_billing.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_web_site_billing.Location = New System.Drawing.Point(6, 77)
        Me.b_web_site_billing.Name = "b_web_site_billing"
        Me.b_web_site_billing.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_billing.TabIndex = 2
        Me.b_web_site_billing.Text = "Billing"
        Me.b_web_site_billing.UseVisualStyleBackColor = True
        '
        'b_web_site_my_account
        '
        Me.b_web_site_my_account.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_web_site_my_account.Location = New System.Drawing.Point(6, 19)
        Me.b_web_site_my_account.Name = "b_web_site_my_account"
        Me.b_web_site_my_account.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_my_account.TabIndex = 1
        Me.b_web_site_my_account.Text = "My Account"
        Me.b_web_site_my_account.UseVisualStyleBackColor = True
        '
        'p_web_site_contributor
        '
        Me.p_web_site_contributor.Controls.Add(Me.Label33)
        Me.p_web_site_contributor.Controls.Add(Me.GroupBox1)
        Me.p_web_site_contributor.Controls.Add(Me.GroupBox2)
        Me.p_web_site_contributor.Location = New System.Drawing.Point(10, 10)
        Me.p_web_site_contributor.Name = "p_web_site_contributor"
        Me.p_web_site_contributor.Size = New System.Drawing.Size(850, 387)
        Me.p_web_site_contributor.TabIndex = 57
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(203, 17)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(451, 13)
        Me.Label33.TabIndex = 53
        Me.Label33.Text = "The following buttons will launch and display the various web pages for your web s" & _
            "ite account."
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.b_web_site_view_list_contributor)
        Me.GroupBox1.Location = New System.Drawing.Point(437, 61)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(198, 84)
        Me.GroupBox1.TabIndex = 52
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Site Management Web Pages"
        '
        'b_web_site_view_list_contributor
        '
        Me.b_web_site_view_list_contributor.Location = New System.Drawing.Point(6, 19)
        Me.b_web_site_view_list_contributor.Name = "b_web_site_view_list_contributor"
        Me.b_web_site_view_list_contributor.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_view_list_contributor.TabIndex = 2
        Me.b_web_site_view_list_contributor.Text = "View List"
        Me.b_web_site_view_list_contributor.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.b_web_site_account_status_contributor)
        Me.GroupBox2.Controls.Add(Me.b_web_site_myaccount_contributor)
        Me.GroupBox2.Location = New System.Drawing.Point(218, 61)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(198, 84)
        Me.GroupBox2.TabIndex = 51
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Account Web Pages"
        '
        'b_web_site_account_status_contributor
        '
        Me.b_web_site_account_status_contributor.Location = New System.Drawing.Point(6, 48)
        Me.b_web_site_account_status_contributor.Name = "b_web_site_account_status_contributor"
        Me.b_web_site_account_status_contributor.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_account_status_contributor.TabIndex = 0
        Me.b_web_site_account_status_contributor.Text = "Account Status"
        Me.b_web_site_account_status_contributor.UseVisualStyleBackColor = True
        '
        'b_web_site_myaccount_contributor
        '
        Me.b_web_site_myaccount_contributor.Location = New System.Drawing.Point(6, 19)
        Me.b_web_site_myaccount_contributor.Name = "b_web_site_myaccount_contributor"
        Me.b_web_site_myaccount_contributor.Size = New System.Drawing.Size(183, 23)
        Me.b_web_site_myaccount_contributor.TabIndex = 1
        Me.b_web_site_myaccount_contributor.Text = "My Account"
        Me.b_web_site_myaccount_contributor.UseVisualStyleBackColor = True
        '
        'o_tabs_login
        '
        Me.o_tabs_login.Controls.Add(Me.p_login)
        Me.o_tabs_login.Location = New System.Drawing.Point(4, 25)
        Me.o_tabs_login.Name = "o_tabs_login"
        Me.o_tabs_login.Size = New System.Drawing.Size(870, 407)
        Me.o_tabs_login.TabIndex = 2
        Me.o_tabs_login.Text = "Login"
        Me.o_tabs_login.UseVisualStyleBackColor = True
        '
        'p_login
        '
        Me.p_login.Controls.Add(Me.l_site_name)
        Me.p_login.Controls.Add(Me.o_initial_login)
        Me.p_login.Controls.Add(Me.b_deactivate_2_disabled)
        Me.p_login.Controls.Add(Me.b_send_password_2)
        Me.p_login.Controls.Add(Me.b_send_password)
        Me.p_login.Controls.Add(Me.b_deactivate_2)
        Me.p_login.Controls.Add(Me.Label9)
        Me.p_login.Controls.Add(Me.l_license_error)
        Me.p_login.Controls.Add(Me.i_account_id)
        Me.p_login.Controls.Add(Me.b_deactivate)
        Me.p_login.Controls.Add(Me.b_login_2)
        Me.p_login.Controls.Add(Me.b_login)
        Me.p_login.Controls.Add(Me.l_account_info)
        Me.p_login.Controls.Add(Me.Label25)
        Me.p_login.Controls.Add(Me.i_name)
        Me.p_login.Controls.Add(Me.i_account_password)
        Me.p_login.Controls.Add(Me.l_name)
        Me.p_login.Controls.Add(Me.i_site_id)
        Me.p_login.Controls.Add(Me.Label21)
        Me.p_login.Controls.Add(Me.Label23)
        Me.p_login.Location = New System.Drawing.Point(10, 10)
        Me.p_login.Name = "p_login"
        Me.p_login.Size = New System.Drawing.Size(850, 387)
        Me.p_login.TabIndex = 53
        '
        'l_site_name
        '
        Me.l_site_name.AutoSize = True
        Me.l_site_name.Location = New System.Drawing.Point(428, 78)
        Me.l_site_name.Name = "l_site_name"
        Me.l_site_name.Size = New System.Drawing.Size(232, 13)
        Me.l_site_name.TabIndex = 84
        Me.l_site_name.Text = "                                                                           "
        '
        'o_initial_login
        '
        Me.o_initial_login.AutoSize = True
        Me.o_initial_login.Location = New System.Drawing.Point(394, 323)
        Me.o_initial_login.Name = "o_initial_login"
        Me.o_initial_login.Size = New System.Drawing.Size(109, 17)
        Me.o_initial_login.TabIndex = 82
        Me.o_initial_login.Text = "Log-In In Process"
        Me.o_initial_login.UseVisualStyleBackColor = True
        Me.o_initial_login.Visible = False
        '
        'b_deactivate_2_disabled
        '
        Me.b_deactivate_2_disabled.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_deactivate_2_disabled.Cursor = System.Windows.Forms.Cursors.No
        Me.b_deactivate_2_disabled.Image = CType(resources.GetObject("b_deactivate_2_disabled.Image"), System.Drawing.Image)
        Me.b_deactivate_2_disabled.Location = New System.Drawing.Point(500, 161)
        Me.b_deactivate_2_disabled.Name = "b_deactivate_2_disabled"
        Me.b_deactivate_2_disabled.Size = New System.Drawing.Size(169, 48)
        Me.b_deactivate_2_disabled.TabIndex = 81
        Me.b_deactivate_2_disabled.TabStop = False
        '
        'b_send_password_2
        '
        Me.b_send_password_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_send_password_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_send_password_2.Image = CType(resources.GetObject("b_send_password_2.Image"), System.Drawing.Image)
        Me.b_send_password_2.Location = New System.Drawing.Point(314, 161)
        Me.b_send_password_2.Name = "b_send_password_2"
        Me.b_send_password_2.Size = New System.Drawing.Size(169, 48)
        Me.b_send_password_2.TabIndex = 79
        Me.b_send_password_2.TabStop = False
        '
        'b_send_password
        '
        Me.b_send_password.Location = New System.Drawing.Point(309, 156)
        Me.b_send_password.Name = "b_send_password"
        Me.b_send_password.Size = New System.Drawing.Size(179, 58)
        Me.b_send_password.TabIndex = 54
        Me.b_send_password.Text = "Login"
        Me.b_send_password.UseVisualStyleBackColor = True
        '
        'b_deactivate_2
        '
        Me.b_deactivate_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_deactivate_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_deactivate_2.Image = CType(resources.GetObject("b_deactivate_2.Image"), System.Drawing.Image)
        Me.b_deactivate_2.Location = New System.Drawing.Point(500, 161)
        Me.b_deactivate_2.Name = "b_deactivate_2"
        Me.b_deactivate_2.Size = New System.Drawing.Size(169, 48)
        Me.b_deactivate_2.TabIndex = 74
        Me.b_deactivate_2.TabStop = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(268, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(314, 13)
        Me.Label9.TabIndex = 77
        Me.Label9.Text = "If you don't have your account information, see your Administrator"
        '
        'l_license_error
        '
        Me.l_license_error.AutoSize = True
        Me.l_license_error.ForeColor = System.Drawing.Color.Red
        Me.l_license_error.Location = New System.Drawing.Point(284, 23)
        Me.l_license_error.Name = "l_license_error"
        Me.l_license_error.Size = New System.Drawing.Size(283, 13)
        Me.l_license_error.TabIndex = 76
        Me.l_license_error.Text = "The Installed License Count Exceeds The Maximum Count"
        Me.l_license_error.Visible = False
        '
        'i_account_id
        '
        Me.i_account_id.Location = New System.Drawing.Point(282, 102)
        Me.i_account_id.Name = "i_account_id"
        Me.i_account_id.Size = New System.Drawing.Size(350, 20)
        Me.i_account_id.TabIndex = 51
        '
        'b_deactivate
        '
        Me.b_deactivate.Location = New System.Drawing.Point(495, 156)
        Me.b_deactivate.Name = "b_deactivate"
        Me.b_deactivate.Size = New System.Drawing.Size(179, 58)
        Me.b_deactivate.TabIndex = 55
        Me.b_deactivate.Text = "Deactivate This Installed Version"
        Me.b_deactivate.UseVisualStyleBackColor = True
        '
        'b_login_2
        '
        Me.b_login_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.b_login_2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.b_login_2.Image = CType(resources.GetObject("b_login_2.Image"), System.Drawing.Image)
        Me.b_login_2.Location = New System.Drawing.Point(174, 161)
        Me.b_login_2.Name = "b_login_2"
        Me.b_login_2.Size = New System.Drawing.Size(123, 48)
        Me.b_login_2.TabIndex = 62
        Me.b_login_2.TabStop = False
        '
        'b_login
        '
        Me.b_login.Location = New System.Drawing.Point(169, 156)
        Me.b_login.Name = "b_login"
        Me.b_login.Size = New System.Drawing.Size(133, 58)
        Me.b_login.TabIndex = 53
        Me.b_login.Text = "Login"
        Me.b_login.UseVisualStyleBackColor = True
        '
        'l_account_info
        '
        Me.l_account_info.AutoSize = True
        Me.l_account_info.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.l_account_info.Location = New System.Drawing.Point(222, 224)
        Me.l_account_info.Name = "l_account_info"
        Me.l_account_info.Size = New System.Drawing.Size(121, 13)
        Me.l_account_info.TabIndex = 53
        Me.l_account_info.Text = "Account Information"
        Me.l_account_info.Visible = False
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(210, 105)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(73, 13)
        Me.Label25.TabIndex = 47
        Me.Label25.Text = "Email Address"
        '
        'i_name
        '
        Me.i_name.Location = New System.Drawing.Point(282, 249)
        Me.i_name.Name = "i_name"
        Me.i_name.ReadOnly = True
        Me.i_name.Size = New System.Drawing.Size(350, 20)
        Me.i_name.TabIndex = 43
        Me.i_name.Visible = False
        '
        'i_account_password
        '
        Me.i_account_password.Location = New System.Drawing.Point(282, 127)
        Me.i_account_password.Name = "i_account_password"
        Me.i_account_password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.i_account_password.Size = New System.Drawing.Size(140, 20)
        Me.i_account_password.TabIndex = 52
        '
        'l_name
        '
        Me.l_name.AutoSize = True
        Me.l_name.Location = New System.Drawing.Point(223, 252)
        Me.l_name.Name = "l_name"
        Me.l_name.Size = New System.Drawing.Size(35, 13)
        Me.l_name.TabIndex = 45
        Me.l_name.Text = "Name"
        Me.l_name.Visible = False
        '
        'i_site_id
        '
        Me.i_site_id.FormattingEnabled = True
        Me.i_site_id.Location = New System.Drawing.Point(282, 75)
        Me.i_site_id.Name = "i_site_id"
        Me.i_site_id.Size = New System.Drawing.Size(140, 21)
        Me.i_site_id.Sorted = True
        Me.i_site_id.TabIndex = 50
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(244, 78)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(39, 13)
        Me.Label21.TabIndex = 49
        Me.Label21.Text = "Site ID"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(226, 131)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(53, 13)
        Me.Label23.TabIndex = 48
        Me.Label23.Text = "Password"
        '
        'o_previous_target_folder
        '
        Me.o_previous_target_folder.Location = New System.Drawing.Point(39, 436)
        Me.o_previous_target_folder.Name = "o_previous_target_folder"
        Me.o_previous_target_folder.ReadOnly = True
        Me.o_previous_target_folder.Size = New System.Drawing.Size(95, 20)
        Me.o_previous_target_folder.TabIndex = 34
        Me.o_previous_target_folder.Visible = False
        '
        'o_setup_has_changed
        '
        Me.o_setup_has_changed.AutoSize = True
        Me.o_setup_has_changed.Location = New System.Drawing.Point(1134, 127)
        Me.o_setup_has_changed.Name = "o_setup_has_changed"
        Me.o_setup_has_changed.Size = New System.Drawing.Size(119, 17)
        Me.o_setup_has_changed.TabIndex = 33
        Me.o_setup_has_changed.Text = "Setup has changed"
        Me.o_setup_has_changed.UseVisualStyleBackColor = True
        Me.o_setup_has_changed.Visible = False
        '
        'o_statusbar
        '
        Me.o_statusbar.Location = New System.Drawing.Point(0, 452)
        Me.o_statusbar.Name = "o_statusbar"
        Me.o_statusbar.Size = New System.Drawing.Size(878, 22)
        Me.o_statusbar.TabIndex = 1
        Me.o_statusbar.Text = "StatusStrip1"
        '
        'o_login_sw
        '
        Me.o_login_sw.AutoSize = True
        Me.o_login_sw.Location = New System.Drawing.Point(1134, 104)
        Me.o_login_sw.Name = "o_login_sw"
        Me.o_login_sw.Size = New System.Drawing.Size(81, 17)
        Me.o_login_sw.TabIndex = 35
        Me.o_login_sw.Text = "CheckBox1"
        Me.o_login_sw.UseVisualStyleBackColor = True
        Me.o_login_sw.Visible = False
        '
        'o_login_credentials_changed
        '
        Me.o_login_credentials_changed.AutoSize = True
        Me.o_login_credentials_changed.Location = New System.Drawing.Point(1134, 77)
        Me.o_login_credentials_changed.Name = "o_login_credentials_changed"
        Me.o_login_credentials_changed.Size = New System.Drawing.Size(151, 17)
        Me.o_login_credentials_changed.TabIndex = 80
        Me.o_login_credentials_changed.Text = "Login credentials changed"
        Me.o_login_credentials_changed.UseVisualStyleBackColor = True
        Me.o_login_credentials_changed.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(1134, 54)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(68, 17)
        Me.CheckBox1.TabIndex = 79
        Me.CheckBox1.Text = "Login sw"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'frmMainPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(878, 474)
        Me.Controls.Add(Me.o_login_credentials_changed)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.o_login_sw)
        Me.Controls.Add(Me.o_previous_target_folder)
        Me.Controls.Add(Me.o_statusbar)
        Me.Controls.Add(Me.o_setup_has_changed)
        Me.Controls.Add(Me.o_tabs)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(894, 512)
        Me.MinimumSize = New System.Drawing.Size(894, 512)
        Me.Name = "frmMainPage"
        Me.Text = "Form1"
        Me.o_tabs.ResumeLayout(False)
        Me.o_tabs_process_documents.ResumeLayout(False)
        Me.p_process_documents.ResumeLayout(False)
        Me.p_process_documents.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.b_process_documents_2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.b_folder_monitor_on_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_folder_monitor_off_2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.o_tabs_setup.ResumeLayout(False)
        Me.p_setup.ResumeLayout(False)
        Me.p_setup.PerformLayout()
        CType(Me.b_setup_update_normal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_setup_update_changed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.i_category_approval_list, System.ComponentModel.ISupportInitialize).EndInit()
        Me.o_tabs_web_site.ResumeLayout(False)
        Me.p_web_site_administrator.ResumeLayout(False)
        Me.p_web_site_administrator.PerformLayout()
        Me.o_web_site_site_management.ResumeLayout(False)
        Me.o_web_site_account_web_pages.ResumeLayout(False)
        Me.p_web_site_contributor.ResumeLayout(False)
        Me.p_web_site_contributor.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.o_tabs_login.ResumeLayout(False)
        Me.p_login.ResumeLayout(False)
        Me.p_login.PerformLayout()
        CType(Me.b_deactivate_2_disabled, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_send_password_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_deactivate_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_login_2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
