Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Friend WithEvents picReplyMsgArrow As System.Windows.Forms.PictureBox
    Friend WithEvents picScrollBottomArrow As System.Windows.Forms.PictureBox
    Public WithEvents picFileSend As System.Windows.Forms.PictureBox
    Public WithEvents picSnip As System.Windows.Forms.PictureBox
    Friend WithEvents mnuMoreHistory As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuEarlierMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NHunspellTextBoxExtender1 As NHunspellExtender.NHunspellTextBoxExtender
    Public WithEvents pnlChatToolContainer As System.Windows.Forms.Panel
    Public WithEvents SplitterEX1 As OM.Common.SplitterEX
    Friend WithEvents mnuShowToolbars As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuShowToolbar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyPrivately As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuoteSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForwardMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendClipboardImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendClipboard As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents lblnotifyRemind As System.Windows.Forms.Label
    Friend WithEvents mnuAcknowledgeMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendAcknowledgedMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picAcknowledgment As System.Windows.Forms.PictureBox
    Friend WithEvents mnustarredmsg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblSearchStatus As System.Windows.Forms.Label
    Friend WithEvents TmrChatclose As System.Windows.Forms.Timer
    Friend WithEvents mnuGroupChat As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssDeparments As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAllgcusers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlPluginContainer As PanelEx
    Public WithEvents mnuCloseTabs As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCloseTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseOtherTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFileFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picScreenClipper As System.Windows.Forms.PictureBox
    Public WithEvents pnlSendContainer As System.Windows.Forms.Panel
End Class
