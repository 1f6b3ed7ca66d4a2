<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DailyReport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DailyReport))
        Me.mnuSelectAllViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopyViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblExport = New OM.Common.LabelEx(Me.components)
        Me.lblLoading = New OM.Common.LoadingPill()
        Me.lblNoRecords = New BELREDOR.Report.ReportEmptyState()
        Me.btnGo = New OM.Common.RoundedLabel()
        Me.pnlUserSearch = New System.Windows.Forms.Panel()
        Me.pnlGo = New System.Windows.Forms.Panel()
        Me.pnlDateRange = New System.Windows.Forms.Panel()
        Me.lblDateSep = New System.Windows.Forms.Label()
        Me.pnlDateFrom = New OM.Common.RoundedPanel()
        Me.dtpCustomDate1 = New OM.Common.ThemedDateTimePicker()
        Me.pnlDateTo = New OM.Common.RoundedPanel()
        Me.dtpCustomDate2 = New OM.Common.ThemedDateTimePicker()
        Me.pnlDate = New System.Windows.Forms.Panel()
        Me.cboDate = New OM.Common.Roundedcombobox()
        Me.pnlDepartment = New System.Windows.Forms.Panel()
        Me.cboDepartment = New OM.Common.Roundedcombobox()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.dgvDailyReport = New System.Windows.Forms.DataGridView()
        Me.StatusDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.User = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LoginTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LogoutTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.WorkingDuration = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BreakDuration = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlTab = New System.Windows.Forms.Panel()
        Me.ctlReportTab = New BELREDOR.Report.ReportTab()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.mnuViewLog.SuspendLayout()
        Me.pnlUserSearch.SuspendLayout()
        Me.pnlGo.SuspendLayout()
        Me.pnlDateRange.SuspendLayout()
        Me.pnlDateFrom.SuspendLayout()
        Me.pnlDateTo.SuspendLayout()
        Me.pnlDate.SuspendLayout()
        Me.pnlDepartment.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        CType(Me.dgvDailyReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuSelectAllViewLog
        '
        Me.mnuSelectAllViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllViewLog.Name = "mnuSelectAllViewLog"
        Me.mnuSelectAllViewLog.Size = New System.Drawing.Size(155, 30)
        Me.mnuSelectAllViewLog.Text = "Select All"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(155, 30)
        Me.mnuPrint.Text = "Print"
        '
        'mnuCopyViewLog
        '
        Me.mnuCopyViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyViewLog.Name = "mnuCopyViewLog"
        Me.mnuCopyViewLog.Size = New System.Drawing.Size(155, 30)
        Me.mnuCopyViewLog.Text = "Copy"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuViewLog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyViewLog, Me.mnuPrint, Me.ToolStripSeparator2, Me.mnuSelectAllViewLog})
        Me.mnuViewLog.Name = "mnuChatSend"
        Me.mnuViewLog.Size = New System.Drawing.Size(156, 100)
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(152, 6)
        '
        'lblExport
        '
        Me.lblExport.BackColor = System.Drawing.Color.White
        Me.lblExport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblExport.Image = My.Resources.Resources.csv_20
        Me.lblExport.IsSelected = False
        Me.lblExport.Location = New System.Drawing.Point(82, 14)
        Me.lblExport.Name = "lblExport"
        Me.lblExport.NormalImg = Nothing
        Me.lblExport.SelectedImg = Nothing
        Me.lblExport.Size = New System.Drawing.Size(30, 30)
        Me.lblExport.TabIndex = 74
        Me.ToolTip1.SetToolTip(Me.lblExport, "Export to CSV")
        '
        'lblLoading
        '
        Me.lblLoading.BackColor = System.Drawing.Color.Transparent
        Me.lblLoading.Location = New System.Drawing.Point(4, 608)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.TabIndex = 75
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.Visible = False
        '
        'lblNoRecords
        '
        Me.lblNoRecords.Location = New System.Drawing.Point(2, 31)
        Me.lblNoRecords.Name = "lblNoRecords"
        Me.lblNoRecords.TabIndex = 74
        Me.lblNoRecords.Text = "There is no information to display."
        Me.lblNoRecords.Visible = False
        '
        'btnGo
        '
        Me.btnGo.BackColor = System.Drawing.Color.Transparent
        Me.btnGo.BorderColor = System.Drawing.Color.Transparent
        Me.btnGo.BorderWidth = 0!
        Me.btnGo.CornerRadius = 5
        Me.btnGo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnGo.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.btnGo.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGo.ForeColor = System.Drawing.Color.White
        Me.btnGo.Image = Nothing
        Me.btnGo.Location = New System.Drawing.Point(6, 16)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(70, 26)
        Me.btnGo.TabIndex = 73
        Me.btnGo.Text = "GO"
        Me.btnGo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlUserSearch
        '
        Me.pnlUserSearch.Controls.Add(Me.pnlGo)
        Me.pnlUserSearch.Controls.Add(Me.pnlDateRange)
        Me.pnlUserSearch.Controls.Add(Me.pnlDate)
        Me.pnlUserSearch.Controls.Add(Me.pnlDepartment)
        Me.pnlUserSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlUserSearch.Location = New System.Drawing.Point(10, 54)
        Me.pnlUserSearch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlUserSearch.Name = "pnlUserSearch"
        Me.pnlUserSearch.Size = New System.Drawing.Size(1213, 55)
        Me.pnlUserSearch.TabIndex = 77
        '
        'pnlGo
        '
        Me.pnlGo.Controls.Add(Me.btnGo)
        Me.pnlGo.Controls.Add(Me.lblExport)
        Me.pnlGo.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlGo.Location = New System.Drawing.Point(627, 0)
        Me.pnlGo.Name = "pnlGo"
        Me.pnlGo.Size = New System.Drawing.Size(135, 55)
        Me.pnlGo.TabIndex = 81
        '
        'pnlDateRange
        '
        Me.pnlDateRange.Controls.Add(Me.lblDateSep)
        Me.pnlDateRange.Controls.Add(Me.pnlDateFrom)
        Me.pnlDateRange.Controls.Add(Me.pnlDateTo)
        Me.pnlDateRange.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlDateRange.Location = New System.Drawing.Point(383, 0)
        Me.pnlDateRange.Name = "pnlDateRange"
        Me.pnlDateRange.Size = New System.Drawing.Size(244, 55)
        Me.pnlDateRange.TabIndex = 79
        '
        'lblDateSep
        '
        Me.lblDateSep.Location = New System.Drawing.Point(116, 24)
        Me.lblDateSep.Name = "lblDateSep"
        Me.lblDateSep.Size = New System.Drawing.Size(8, 10)
        Me.lblDateSep.TabIndex = 79
        Me.lblDateSep.Text = "-"
        '
        'pnlDateFrom
        '
        Me.pnlDateFrom.BackColor = System.Drawing.Color.Transparent
        Me.pnlDateFrom.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.pnlDateFrom.BorderWidth = 1.0!
        Me.pnlDateFrom.Controls.Add(Me.dtpCustomDate1)
        Me.pnlDateFrom.CornerRadius = 5
        Me.pnlDateFrom.FillColor = System.Drawing.Color.White
        Me.pnlDateFrom.HideBottomBorder = False
        Me.pnlDateFrom.Location = New System.Drawing.Point(4, 16)
        Me.pnlDateFrom.Name = "pnlDateFrom"
        Me.pnlDateFrom.Size = New System.Drawing.Size(110, 26)
        Me.pnlDateFrom.TabIndex = 90
        '
        'dtpCustomDate1
        '
        Me.dtpCustomDate1.Checked = False
        Me.dtpCustomDate1.CustomFormat = "MM/dd/yyyy"
        Me.dtpCustomDate1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpCustomDate1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpCustomDate1.Location = New System.Drawing.Point(3, 1)
        Me.dtpCustomDate1.Name = "dtpCustomDate1"
        Me.dtpCustomDate1.Size = New System.Drawing.Size(104, 31)
        Me.dtpCustomDate1.TabIndex = 77
        '
        'pnlDateTo
        '
        Me.pnlDateTo.BackColor = System.Drawing.Color.Transparent
        Me.pnlDateTo.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.pnlDateTo.BorderWidth = 1.0!
        Me.pnlDateTo.Controls.Add(Me.dtpCustomDate2)
        Me.pnlDateTo.CornerRadius = 5
        Me.pnlDateTo.FillColor = System.Drawing.Color.White
        Me.pnlDateTo.HideBottomBorder = False
        Me.pnlDateTo.Location = New System.Drawing.Point(126, 16)
        Me.pnlDateTo.Name = "pnlDateTo"
        Me.pnlDateTo.Size = New System.Drawing.Size(110, 26)
        Me.pnlDateTo.TabIndex = 91
        '
        'dtpCustomDate2
        '
        Me.dtpCustomDate2.Checked = False
        Me.dtpCustomDate2.CustomFormat = "MM/dd/yyyy"
        Me.dtpCustomDate2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpCustomDate2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpCustomDate2.Location = New System.Drawing.Point(3, 1)
        Me.dtpCustomDate2.Name = "dtpCustomDate2"
        Me.dtpCustomDate2.Size = New System.Drawing.Size(104, 31)
        Me.dtpCustomDate2.TabIndex = 78
        '
        'pnlDate
        '
        Me.pnlDate.Controls.Add(Me.cboDate)
        Me.pnlDate.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlDate.Location = New System.Drawing.Point(235, 0)
        Me.pnlDate.Name = "pnlDate"
        Me.pnlDate.Size = New System.Drawing.Size(148, 55)
        Me.pnlDate.TabIndex = 80
        '
        'cboDate
        '
        Me.cboDate.BackColor = System.Drawing.Color.Transparent
        Me.cboDate.ComboBoxEnabled = True
        Me.cboDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDate.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboDate.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDate.HideBottomBorder = False
        Me.cboDate.Location = New System.Drawing.Point(7, 16)
        Me.cboDate.Margin = New System.Windows.Forms.Padding(0)
        Me.cboDate.Name = "cboDate"
        Me.cboDate.Size = New System.Drawing.Size(130, 37)
        Me.cboDate.TabIndex = 76
        '
        'pnlDepartment
        '
        Me.pnlDepartment.Controls.Add(Me.cboDepartment)
        Me.pnlDepartment.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlDepartment.Location = New System.Drawing.Point(0, 0)
        Me.pnlDepartment.Name = "pnlDepartment"
        Me.pnlDepartment.Size = New System.Drawing.Size(235, 55)
        Me.pnlDepartment.TabIndex = 82
        '
        'cboDepartment
        '
        Me.cboDepartment.BackColor = System.Drawing.Color.Transparent
        Me.cboDepartment.ComboBoxEnabled = True
        Me.cboDepartment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDepartment.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboDepartment.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDepartment.HideBottomBorder = False
        Me.cboDepartment.Location = New System.Drawing.Point(8, 16)
        Me.cboDepartment.Margin = New System.Windows.Forms.Padding(0)
        Me.cboDepartment.Name = "cboDepartment"
        Me.cboDepartment.Size = New System.Drawing.Size(220, 37)
        Me.cboDepartment.TabIndex = 78
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblLoading)
        Me.pnlStatus.Controls.Add(Me.lblNoRecords)
        Me.pnlStatus.Controls.Add(Me.dgvDailyReport)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStatus.Location = New System.Drawing.Point(10, 109)
        Me.pnlStatus.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(1213, 634)
        Me.pnlStatus.TabIndex = 78
        '
        'dgvDailyReport
        '
        Me.dgvDailyReport.AllowUserToAddRows = False
        Me.dgvDailyReport.AllowUserToDeleteRows = False
        Me.dgvDailyReport.AllowUserToResizeRows = False
        Me.dgvDailyReport.BackgroundColor = System.Drawing.Color.White
        Me.dgvDailyReport.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvDailyReport.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvDailyReport.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvDailyReport.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvDailyReport.ColumnHeadersHeight = 32
        Me.dgvDailyReport.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.StatusDate, Me.User, Me.LoginTime, Me.LogoutTime, Me.WorkingDuration, Me.BreakDuration})
        Me.dgvDailyReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvDailyReport.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgvDailyReport.GridColor = System.Drawing.Color.White
        Me.dgvDailyReport.Location = New System.Drawing.Point(0, 0)
        Me.dgvDailyReport.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.dgvDailyReport.MultiSelect = False
        Me.dgvDailyReport.Name = "dgvDailyReport"
        Me.dgvDailyReport.ReadOnly = True
        Me.dgvDailyReport.RowHeadersVisible = False
        Me.dgvDailyReport.RowTemplate.Height = 28
        Me.dgvDailyReport.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvDailyReport.Size = New System.Drawing.Size(1213, 634)
        Me.dgvDailyReport.TabIndex = 76
        '
        'StatusDate
        '
        Me.StatusDate.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.StatusDate.HeaderText = "Date"
        Me.StatusDate.Name = "StatusDate"
        Me.StatusDate.ReadOnly = True
        Me.StatusDate.Width = 80
        '
        'User
        '
        Me.User.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.User.HeaderText = "User"
        Me.User.Name = "User"
        Me.User.ReadOnly = True
        Me.User.Width = 300
        '
        'LoginTime
        '
        Me.LoginTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.LoginTime.DefaultCellStyle = DataGridViewCellStyle2
        Me.LoginTime.HeaderText = "Login Time"
        Me.LoginTime.Name = "LoginTime"
        Me.LoginTime.ReadOnly = True
        '
        'LogoutTime
        '
        Me.LogoutTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.LogoutTime.DefaultCellStyle = DataGridViewCellStyle3
        Me.LogoutTime.HeaderText = "Logout Time"
        Me.LogoutTime.Name = "LogoutTime"
        Me.LogoutTime.ReadOnly = True
        Me.LogoutTime.Width = 105
        '
        'WorkingDuration
        '
        Me.WorkingDuration.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.WorkingDuration.DefaultCellStyle = DataGridViewCellStyle4
        Me.WorkingDuration.HeaderText = "Working Duration"
        Me.WorkingDuration.Name = "WorkingDuration"
        Me.WorkingDuration.ReadOnly = True
        Me.WorkingDuration.Width = 135
        '
        'BreakDuration
        '
        Me.BreakDuration.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.BreakDuration.DefaultCellStyle = DataGridViewCellStyle5
        Me.BreakDuration.HeaderText = "Break Duration"
        Me.BreakDuration.Name = "BreakDuration"
        Me.BreakDuration.ReadOnly = True
        Me.BreakDuration.Width = 120
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "network1-16.png")
        Me.ImageList1.Images.SetKeyName(1, "network2-16.png")
        Me.ImageList1.Images.SetKeyName(2, "network3-16.png")
        Me.ImageList1.Images.SetKeyName(3, "network4-16.png")
        Me.ImageList1.Images.SetKeyName(4, "network5-16.png")
        Me.ImageList1.Images.SetKeyName(5, "network6-16.png")
        Me.ImageList1.Images.SetKeyName(6, "network7-16.png")
        Me.ImageList1.Images.SetKeyName(7, "network8-16.png")
        Me.ImageList1.Images.SetKeyName(8, "network9-16.png")
        Me.ImageList1.Images.SetKeyName(9, "network10-16.png")
        Me.ImageList1.Images.SetKeyName(10, "network11-16.png")
        Me.ImageList1.Images.SetKeyName(11, "network12-16.png")
        Me.ImageList1.Images.SetKeyName(12, "network13-16.png")
        Me.ImageList1.Images.SetKeyName(13, "network14-16.png")
        Me.ImageList1.Images.SetKeyName(14, "network15-16.png")
        Me.ImageList1.Images.SetKeyName(15, "network16-16.png")
        Me.ImageList1.Images.SetKeyName(16, "network17-16.png")
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.HeaderText = "Date"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = "Time"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn3.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn4.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn5.HeaderText = "Working Duration"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Width = 135
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn6.HeaderText = "Break Duration"
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        Me.DataGridViewTextBoxColumn6.Width = 120
        '
        'pnlTab
        '
        Me.pnlTab.BackColor = System.Drawing.Color.White
        Me.pnlTab.Controls.Add(Me.ctlReportTab)
        Me.pnlTab.Controls.Add(Me.lblTitle)
        Me.pnlTab.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTab.Location = New System.Drawing.Point(10, 8)
        Me.pnlTab.Name = "pnlTab"
        Me.pnlTab.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnlTab.Size = New System.Drawing.Size(1213, 46)
        Me.pnlTab.TabIndex = 81
        '
        'ctlReportTab
        '
        Me.ctlReportTab.Dock = System.Windows.Forms.DockStyle.Right
        Me.ctlReportTab.IsAllChatsTabSelected = False
        Me.ctlReportTab.IsAllWorkTimeTabSelected = False
        Me.ctlReportTab.IsMyChatTabSelected = False
        Me.ctlReportTab.IsMyWorkTimeTabSelected = False
        Me.ctlReportTab.Location = New System.Drawing.Point(599, 0)
        Me.ctlReportTab.Margin = New System.Windows.Forms.Padding(0)
        Me.ctlReportTab.Name = "ctlReportTab"
        Me.ctlReportTab.Size = New System.Drawing.Size(614, 41)
        Me.ctlReportTab.TabIndex = 81
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Padding = New System.Windows.Forms.Padding(10, 8, 0, 0)
        Me.lblTitle.Size = New System.Drawing.Size(194, 38)
        Me.lblTitle.TabIndex = 79
        Me.lblTitle.Text = "WorkTime Report"
        '
        'DailyReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 23.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1223, 753)
        Me.Controls.Add(Me.pnlStatus)
        Me.Controls.Add(Me.pnlUserSearch)
        Me.Controls.Add(Me.pnlTab)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "DailyReport"
        Me.Padding = New System.Windows.Forms.Padding(10, 8, 0, 10)
        Me.Text = "ChatLogReport"
        Me.mnuViewLog.ResumeLayout(False)
        Me.pnlUserSearch.ResumeLayout(False)
        Me.pnlGo.ResumeLayout(False)
        Me.pnlDateRange.ResumeLayout(False)
        Me.pnlDateFrom.ResumeLayout(False)
        Me.pnlDateTo.ResumeLayout(False)
        Me.pnlDate.ResumeLayout(False)
        Me.pnlDepartment.ResumeLayout(False)
        Me.pnlStatus.ResumeLayout(False)
        Me.pnlStatus.PerformLayout()
        CType(Me.dgvDailyReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTab.ResumeLayout(False)
        Me.pnlTab.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents mnuSelectAllViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblLoading As OM.Common.LoadingPill
    Friend WithEvents lblNoRecords As ReportEmptyState
    Friend WithEvents lblExport As OM.Common.LabelEx
    Friend WithEvents btnGo As OM.Common.RoundedLabel
    Friend WithEvents pnlUserSearch As Panel
    Friend WithEvents pnlStatus As Panel
    Friend WithEvents dgvDailyReport As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents cboDate As OM.Common.Roundedcombobox
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents dtpCustomDate1 As OM.Common.ThemedDateTimePicker
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents dtpCustomDate2 As OM.Common.ThemedDateTimePicker
    Friend WithEvents pnlDateRange As Panel
    Friend WithEvents lblDateSep As Label
    Friend WithEvents pnlDateFrom As OM.Common.RoundedPanel
    Friend WithEvents pnlDateTo As OM.Common.RoundedPanel
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents pnlDate As Panel
    Friend WithEvents pnlGo As Panel
    Friend WithEvents cboDepartment As OM.Common.Roundedcombobox
    Friend WithEvents StatusDate As DataGridViewTextBoxColumn
    Friend WithEvents User As DataGridViewTextBoxColumn
    Friend WithEvents LoginTime As DataGridViewTextBoxColumn
    Friend WithEvents LogoutTime As DataGridViewTextBoxColumn
    Friend WithEvents WorkingDuration As DataGridViewTextBoxColumn
    Friend WithEvents BreakDuration As DataGridViewTextBoxColumn
    Friend WithEvents pnlTab As Panel
    Friend WithEvents ctlReportTab As ReportTab
    Friend WithEvents lblTitle As Label
    Friend WithEvents pnlDepartment As Panel
End Class
