Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Friend WithEvents mnuAllLog As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents pnlReceive As System.Windows.Forms.Panel
    Friend WithEvents pnlMoreIcons As System.Windows.Forms.Panel
    Public WithEvents pnlChatTool As System.Windows.Forms.Panel
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents mnuHistory As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuToday1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuYesterday1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Days1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast7Days1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast1Month1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Months1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TmrAutoCopy As System.Windows.Forms.Timer
    Friend WithEvents TmrArrowBlink As System.Windows.Forms.Timer
    Friend WithEvents tsSepDeleteMessage As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pnlViewLog As System.Windows.Forms.Panel
    Friend WithEvents lstUserArg As System.Windows.Forms.DataGridView
    Friend WithEvents webChat As WebBrowserEx
    Friend WithEvents reqPanel As System.Windows.Forms.Panel
    Public WithEvents ChatPanel As System.Windows.Forms.Panel
    Friend WithEvents picMicMute As System.Windows.Forms.PictureBox
    Friend WithEvents picVideoChat As System.Windows.Forms.PictureBox
    Friend WithEvents picVoiceChat As System.Windows.Forms.PictureBox
    Friend WithEvents picAudioRec As System.Windows.Forms.PictureBox
    Friend WithEvents picSmiley As System.Windows.Forms.PictureBox
    Friend WithEvents picVideoconference As System.Windows.Forms.PictureBox
    Friend WithEvents picViewDesktop As System.Windows.Forms.PictureBox
    Friend WithEvents picViewDesktopTest As System.Windows.Forms.PictureBox
    Friend WithEvents picText As System.Windows.Forms.PictureBox
    Friend WithEvents picMore As System.Windows.Forms.PictureBox
    Friend WithEvents picPresetMessage As System.Windows.Forms.PictureBox
    Friend WithEvents picBuzz As System.Windows.Forms.PictureBox
    Friend WithEvents picSeal As System.Windows.Forms.PictureBox
    Friend WithEvents picArrowBlink As System.Windows.Forms.PictureBox
    Friend WithEvents picChatTab As System.Windows.Forms.PictureBox
End Class
