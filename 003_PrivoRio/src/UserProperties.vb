' Declares the child controls of the user profile window, which is built on the shared frmBorder
' form, and localizes its visible text. The control fields are declared WithEvents so that event
' handlers in this partial class can attach to them. ChangeLanguage always sets the window title,
' then translates the status history label and the grid headers only when the language is not
' English.
Imports OM.Common
Imports OM.Plugin

Partial Public Class UserProperties
    Inherits frmBorder

    ''' <summary>
    ''' WithEvents makes Handles clauses follow whatever instance is assigned to the field, so
    ''' replacing a control moves its handlers to the new instance.
    ''' </summary>
    Friend WithEvents PnlCenter As Panel
    Friend WithEvents splitUser As FlatSplitContainer
    Friend WithEvents PnlStatusHistory As System.Windows.Forms.Panel
    Friend WithEvents lblStatusHistory As System.Windows.Forms.Label
    Friend WithEvents pnlStatusHeader As Panel
    Friend WithEvents pnlDropdownRow As Panel
    Friend WithEvents pnlCustomTabs As Panel
    Friend WithEvents pnlStatusCard As OM.Common.RoundedPanel
    Friend WithEvents pnlStatusScroll As SlimScrollPanel
    Friend WithEvents pnlLeft As Panel
    Friend WithEvents pnlPhotoArea As Panel
    Friend WithEvents PnlPhoto As Panel
    Friend WithEvents lblPhoto As Label
    Friend WithEvents pnlNameArea As Panel
    Friend WithEvents lblDisplayName As Label
    Friend WithEvents lblGroupname As Label
    Friend WithEvents lblUserTitle As Label
    Friend WithEvents pnlDivider As Panel
    Friend WithEvents pnlContactRows As Panel
    Friend WithEvents pnlPhoneRow As Panel
    Friend WithEvents picPhoneIcon As Label
    Friend WithEvents lblPhone As Label
    Friend WithEvents pnlEmailRow As Panel
    Friend WithEvents picEmailIcon As Label
    Friend WithEvents lnkEmail As LinkLabel
    Friend WithEvents pnlMsgRow As Panel
    Friend WithEvents pnlPersonalMessage As Panel
    Friend WithEvents lblPersonalMessage As Label
    Friend WithEvents picEdit As Label
    Friend WithEvents lblPersonalMsgBottom As Label
    Friend WithEvents txtPersonalmsg As TextBox
    Friend WithEvents pnlDeviceRow As Panel
    Friend WithEvents picDeviceIcon As Label
    Friend WithEvents pnlDeviceInfo As SlimScrollPanel
    Friend WithEvents pnlVersionArea As Panel
    Friend WithEvents lblVersionInfo As Label
    Friend WithEvents pnlUserInfo As Panel
    Friend WithEvents pnlInfoArea As Panel
    Friend WithEvents pnlTwoCol As Panel
    Friend WithEvents pnlLeftCol As Panel
    Friend WithEvents pnlRightCol As Panel
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents dgvStatusHistory As DataGridView
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents TabStatusHistory As TabControl
    Friend WithEvents cboStatus As Roundedcombobox
    Friend WithEvents lblDateHeader As Label
    ''' <summary>
    ''' These four grid columns belong to dgvStatusHistory, and ChangeLanguage rewrites their
    ''' HeaderText in place.
    ''' </summary>
    Friend WithEvents StatusDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StatusTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UserStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StatusDuration As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents webDevices As WebBrowserEx
    Friend WithEvents mnuDevice As ContextMenuStrip
    Friend WithEvents mnuClearToken As ToolStripMenuItem
    Friend WithEvents ToolTipTimer As System.Windows.Forms.Timer
    Friend WithEvents lblLoading As Label
    Private WithEvents _scrollFillTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Each string is translated through ChangeLanguageForText, using the English text as the
    ''' lookup key, and the result is written straight onto the control.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            ' The title is set before the English check so every language gets it.
            lblTitle.Text = ChangeLanguageForText("User Profile") & " - " & PRODUCT_NAME

            ' This is an exact, case-sensitive String.Equals test, so for English the label and
            ' column headers keep their existing text.
            If (OM_LANGUAGE.Equals("English")) Then Exit Sub

            lblStatusHistory.Text = ChangeLanguageForText("Status History:")

            ' Each column's current HeaderText is the lookup key, so a second call would look up
            ' text that is already translated.
            For Each column As DataGridViewColumn In dgvStatusHistory.Columns
                column.HeaderText = ChangeLanguageForText(column.HeaderText)
            Next

        Catch ex As Exception
            ' Any exception is logged and swallowed, so a failure partway leaves earlier items
            ' translated and later ones unchanged.
            LogData(ex)
        End Try
    End Sub

End Class
