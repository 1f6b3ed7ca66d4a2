Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    Friend WithEvents txtLogout As OM.Common.FlatRoundedTextBox
    Friend WithEvents txtLogin As OM.Common.FlatRoundedTextBox
    Friend WithEvents chkMessage As System.Windows.Forms.CheckBox
    Friend WithEvents chkSLogout As System.Windows.Forms.CheckBox
    Friend WithEvents chkSlogin As System.Windows.Forms.CheckBox
    Friend WithEvents chkRing As System.Windows.Forms.CheckBox
    Friend WithEvents lblRingBrowse As System.Windows.Forms.Label
    Friend WithEvents lblRingPlay As System.Windows.Forms.Label
    Friend WithEvents txtRing As OM.Common.FlatRoundedTextBox
    Friend WithEvents OFDSound As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblChangePassword As System.Windows.Forms.LinkLabel
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Public WithEvents cbovcap As OM.Common.Roundedcombobox
    Public WithEvents cbovdev As OM.Common.Roundedcombobox
    Friend WithEvents chkSpellCheck As System.Windows.Forms.CheckBox
    Friend WithEvents chkGenpopup As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowPhoto As System.Windows.Forms.CheckBox
    Friend WithEvents lblWindowView As System.Windows.Forms.Label
    Friend WithEvents chkClickChat As System.Windows.Forms.CheckBox
    Friend WithEvents lblRefreshSound As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkOfflineUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkFavouriteUsers As System.Windows.Forms.CheckBox
    Friend WithEvents chkStatusPopup As System.Windows.Forms.CheckBox
    Friend WithEvents PnlButton As System.Windows.Forms.Panel
    Friend WithEvents lblCancelSettings As OM.Common.RoundedLabel
    Friend WithEvents lblSaveSettings As OM.Common.RoundedLabel
    Friend WithEvents tblButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtBuzz As OM.Common.FlatRoundedTextBox
    Friend WithEvents chkBuzz As System.Windows.Forms.CheckBox
    Friend WithEvents lblBuzzBrowse As System.Windows.Forms.Label
    Friend WithEvents lblBuzzPlay As System.Windows.Forms.Label
    Friend WithEvents chkSignOut As System.Windows.Forms.CheckBox
    Friend WithEvents chkRecentUsers As System.Windows.Forms.CheckBox
    Friend WithEvents lblRecFolderPath As System.Windows.Forms.Label
    Friend WithEvents txtReceivedFolderPath As OM.Common.FlatRoundedTextBox
    Friend WithEvents lblResetFolder As OM.Common.RoundedLabel
    Friend WithEvents lblOpenFolder As OM.Common.RoundedLabel
    Friend WithEvents lblChangeFolder As OM.Common.RoundedLabel
    Friend WithEvents lblStoragefolder As System.Windows.Forms.Label
    Friend WithEvents ChkLeaveGC As System.Windows.Forms.CheckBox
    Friend WithEvents lblChatView As System.Windows.Forms.Label
    Friend WithEvents chkAddOffline As System.Windows.Forms.CheckBox
    Friend WithEvents chkChatclose As System.Windows.Forms.CheckBox
    Friend WithEvents lblchatclosemin As System.Windows.Forms.Label
    Friend WithEvents lnkDownloadLogs As OM.Common.RoundedLabel
    Friend WithEvents grbVoiceProcessing As System.Windows.Forms.GroupBox
    Friend WithEvents lblNoiseSuppression As System.Windows.Forms.Label
    Friend WithEvents cboNoiseSuppression As OM.Common.Roundedcombobox

End Class
