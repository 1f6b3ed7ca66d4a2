Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    Friend WithEvents chkSaveLog As System.Windows.Forms.CheckBox
    Friend WithEvents picCustomGroupLoad As System.Windows.Forms.PictureBox
    Friend WithEvents lblRefreshCusGroup As System.Windows.Forms.Label
    Friend WithEvents lblChooseTheme As System.Windows.Forms.Label
    Friend WithEvents lblSaveLogNote As System.Windows.Forms.Label
    Friend WithEvents chkAutoSwitchNewTab As System.Windows.Forms.CheckBox
    Friend WithEvents chkDarkTheme As System.Windows.Forms.CheckBox
    Friend WithEvents cboChatView As OM.Common.Roundedcombobox
    Friend WithEvents lnkChatBackground As LinkLabel
    Friend WithEvents lblVideoRefresh As Label
    Private WithEvents cboMessageOutputDevices As OM.Common.Roundedcombobox
    Private WithEvents lblPlaySoundOn As Label
    Friend WithEvents lblTestVoiceChat As OM.Common.RoundedLabel
    Private WithEvents lblTextVoiceChatStatus As Label
    Friend WithEvents PanelEx1 As PanelEx
    Friend WithEvents picvideo As OM.Common.PictureBoxEx
    Friend WithEvents pnlVideoDevCard As OM.Common.RoundedPanel
    Friend WithEvents lblVideoDevSection As Label
    Friend WithEvents lblLivePreviewSection As Label
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents lbltestvideo As OM.Common.RoundedLabel
    Friend WithEvents lnkChatAppearance As LinkLabel
    Friend WithEvents lblChatAppearance As OM.Common.RoundedLabel
    Friend WithEvents lnkchatbottom As LinkLabel
    Friend WithEvents lblArrowChatBottom As System.Windows.Forms.Label
    Friend WithEvents mnuchatbottom As ContextMenuStrip
    Friend WithEvents mnuMessageNotification As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlertNotification As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblShowNewMessage As System.Windows.Forms.Label
    Friend WithEvents txtTitle As OM.Common.FlatRoundedTextBox
    Friend WithEvents lblUserTitle As System.Windows.Forms.Label
    Friend WithEvents chkDonotFileAutoDownload As System.Windows.Forms.CheckBox
    Friend WithEvents chkenterchat As System.Windows.Forms.CheckBox
    Friend WithEvents lblEmoji As Label
    Friend WithEvents webEditEmoji As WebBrowser
    Friend WithEvents lnkResetEmoji As LinkLabel
    Friend WithEvents pnlEmojiCard As OM.Common.RoundedPanel
    Friend WithEvents pnlStorageCard As OM.Common.RoundedPanel
    Friend WithEvents lblStorageIcon As Label
    Friend WithEvents txtHideUser As SearchRoundedTextBox
    Friend WithEvents PnlHideUsers As OM.Common.RoundedPanel
    Friend WithEvents FLPHideUser As FlowLayoutPanel
    Friend WithEvents PnlHidedepartments As OM.Common.RoundedPanel
    Friend WithEvents FLPhidegroup As FlowLayoutPanel
    Friend WithEvents txthidegroup As SearchRoundedTextBox
    Friend WithEvents lblHide1 As Label
    Friend WithEvents lblhidedepartment As Label
    Friend WithEvents flpCustomGroup As OM.Common.RoundedFlowLayoutPanel
    Friend WithEvents PnlBorderCustomgroup As OM.Common.RoundedPanel
    Friend WithEvents PnlBorderChatRooms As OM.Common.RoundedPanel
    Friend WithEvents flpChatRooms As OM.Common.RoundedFlowLayoutPanel

End Class
