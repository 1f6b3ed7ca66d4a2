Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    Friend WithEvents dgvUsers As DataGridView
    Friend WithEvents mnuUser As ContextMenuStrip
    Friend WithEvents mnuChat As ToolStripMenuItem
    Friend WithEvents mnuGroupChat As ToolStripMenuItem
    Friend WithEvents mnuSetting As ContextMenuStrip
    Friend WithEvents mnuSetttings As ToolStripMenuItem
    Friend WithEvents mnuSsettings As ToolStripMenuItem
    Friend WithEvents mnuViewLog As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuSignout As ToolStripMenuItem
    Friend WithEvents dgvFilterUsers As DataGridView
    Friend WithEvents mnuGroupAnnouncement As ToolStripMenuItem
    Friend WithEvents mnuGroupMail As ToolStripMenuItem
    Friend WithEvents mnuOpenReceivedFolder As ToolStripMenuItem
    Friend WithEvents mnuCustomStatus As ContextMenuStrip
    Friend WithEvents mnuPresetMsg As ContextMenuStrip
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuSendClipboardText As ToolStripMenuItem
    Friend WithEvents mnuUserProperties As ToolStripMenuItem
    Friend WithEvents mnuAlertOnStatusChange As ToolStripMenuItem
    Friend WithEvents mnuPauseNotifications As ToolStripMenuItem
    Friend WithEvents mnuFor30minutes As ToolStripMenuItem
    Friend WithEvents mnuFor1hour As ToolStripMenuItem
    Friend WithEvents mnuFor2hours As ToolStripMenuItem
    Friend WithEvents mnuUntilTomorrow As ToolStripMenuItem
    Friend WithEvents mnuSortBy As ToolStripMenuItem
    Friend WithEvents mnuSortGroups As ToolStripMenuItem
    Friend WithEvents mnuSortName As ToolStripMenuItem
    Friend WithEvents mnuSortGender As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents mnuFavoriteGroup As ToolStripMenuItem
    Friend WithEvents mnuAddChatRooms As ToolStripMenuItem
    Friend WithEvents mnuEditChatRoom As ToolStripMenuItem
    Friend WithEvents mnuDeleteChatRoom As ToolStripMenuItem
    Friend WithEvents mnuSend As ToolStripMenuItem
    Friend WithEvents mnuMailS As ToolStripMenuItem
End Class
