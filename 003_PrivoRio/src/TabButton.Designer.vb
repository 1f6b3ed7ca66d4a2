Partial Class TabButton
	Inherits PanelEx

	Private components As System.ComponentModel.IContainer

	Friend WithEvents mnuHistory As ContextMenuStrip
	Friend WithEvents mnuToday As ToolStripMenuItem
	Friend WithEvents mnuYesterday As ToolStripMenuItem
	Friend WithEvents mnuLast3days As ToolStripMenuItem
	Friend WithEvents mnuLast7Days As ToolStripMenuItem
	Friend WithEvents mnuLast1Month As ToolStripMenuItem
	Friend WithEvents mnuLast3Months As ToolStripMenuItem
	Friend WithEvents mnuAllHistory As ToolStripMenuItem
	Public WithEvents mnuCloseTabs As ContextMenuStrip
	Friend WithEvents mnuCloseTab As ToolStripMenuItem
	Friend WithEvents mnuCloseOtherTab As ToolStripMenuItem
	Friend WithEvents mnuMoreHistory As ContextMenuStrip
	Friend WithEvents mnuEarlierMessage As ToolStripMenuItem

	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.mnuCloseTabs = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuCloseTab = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuCloseOtherTab = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuYesterday = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuLast3days = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuLast7Days = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuLast1Month = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuLast3Months = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuAllHistory = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuMoreHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuEarlierMessage = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuCloseTabs.SuspendLayout()
		Me.mnuHistory.SuspendLayout()
		Me.mnuMoreHistory.SuspendLayout()
		'
		'mnuCloseTabs
		'
		Me.mnuCloseTabs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCloseTab, Me.mnuCloseOtherTab})
		Me.mnuCloseTabs.ShowImageMargin = False
		Me.mnuCloseTabs.Size = New System.Drawing.Size(140, 48)
		'
		'mnuCloseTab
		'
		Me.mnuCloseTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuCloseTab.Size = New System.Drawing.Size(139, 22)
		Me.mnuCloseTab.Text = "Close Tab"
		'
		'mnuCloseOtherTab
		'
		Me.mnuCloseOtherTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuCloseOtherTab.Size = New System.Drawing.Size(139, 22)
		Me.mnuCloseOtherTab.Text = "Close Other Tabs"
		'
		'mnuHistory
		'
		Me.mnuHistory.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.mnuHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToday, Me.mnuYesterday, Me.mnuLast3days, Me.mnuLast7Days, Me.mnuLast1Month, Me.mnuLast3Months, Me.mnuAllHistory})
		Me.mnuHistory.ShowCheckMargin = True
		Me.mnuHistory.ShowImageMargin = False
		Me.mnuHistory.Size = New System.Drawing.Size(149, 158)
		'
		'mnuToday
		'
		Me.mnuToday.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuToday.Text = ChangeLanguageForText("Today")
		'
		'mnuYesterday
		'
		Me.mnuYesterday.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuYesterday.Text = ChangeLanguageForText("From Yesterday")
		'
		'mnuLast3days
		'
		Me.mnuLast3days.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuLast3days.Text = ChangeLanguageForText("Last 3 Days")
		'
		'mnuLast7Days
		'
		Me.mnuLast7Days.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuLast7Days.Text = ChangeLanguageForText("Last 7 Days")
		'
		'mnuLast1Month
		'
		Me.mnuLast1Month.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuLast1Month.Text = ChangeLanguageForText("Last 1 Month")
		'
		'mnuLast3Months
		'
		Me.mnuLast3Months.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuLast3Months.Text = ChangeLanguageForText("Last 3 Months")
		'
		'mnuAllHistory
		'
		Me.mnuAllHistory.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuAllHistory.Text = ChangeLanguageForText("All")
		'
		'mnuMoreHistory
		'
		Me.mnuMoreHistory.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.mnuMoreHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEarlierMessage})
		Me.mnuMoreHistory.Name = "mnuHistory"
		Me.mnuMoreHistory.ShowCheckMargin = True
		Me.mnuMoreHistory.ShowImageMargin = False
		Me.mnuMoreHistory.Size = New System.Drawing.Size(190, 26)
		'
		'mnuEarlierMessage
		'
		Me.mnuEarlierMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuEarlierMessage.Name = "mnuEarlierMessage"
		Me.mnuEarlierMessage.Size = New System.Drawing.Size(189, 22)
		Me.mnuEarlierMessage.Text = ChangeLanguageForText("Load Earlier Messages")
		Me.mnuCloseTabs.ResumeLayout(False)
		Me.mnuHistory.ResumeLayout(False)
		Me.mnuMoreHistory.ResumeLayout(False)
	End Sub

End Class
