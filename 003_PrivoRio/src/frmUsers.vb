' Holds the Windows Forms designer side of the user-list form. It declares the disposal override
' and the menu items, labels, panel and tooltips that raise events through WithEvents. It also
' declares the fields the form keeps for its lifetime: timers, fonts, slim scrollbar overlays,
' drag and click tracking, and the current row selection. The TabChanged event lets other objects
' react to tab switches without the form referencing them.
Imports OM.Common
Imports OM.OMDB.DTO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the component container throws,
        ' so the form's own handle and resources are still released.
        Try
            ' Components are released only on explicit disposal, when disposing is True; when
            ' called from the finalizer they are left alone. The Nothing check covers a form where
            ' the designer created no container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and assigning a new instance to a
    ''' field moves its handlers to that instance automatically.
    ''' </summary>
    Friend WithEvents mnuAnnouncementS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTabbed As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSingle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuviewsep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShowProfilePicture As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuviewsep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PnlFavouriteTab As System.Windows.Forms.Panel
    Friend WithEvents mnuFavoriteUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblNouser As System.Windows.Forms.Label
    Friend WithEvents lblSearchBottom As System.Windows.Forms.Label
    Friend WithEvents mnuFavoriteChatRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowOnlyOpenedChats As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRoomSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents UserToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSendClipboardImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMyGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMyFavoriteRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddAIChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditAIChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteAIChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepMnuGroup As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblCreateGroup As System.Windows.Forms.Label
    Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorU As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExpandall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCollapseall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblHideScrollbar As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDarkMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblMore As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip


    ' Global variable to set the CustomGroup form
    Public FrmCusgroup As CustomGroupMaster

    ' Global variables to have the changes in dgvSearchUsers


    ' Global Varible declaration for Chathistory bounds handling

    Dim _tmrPrevMsg As System.Timers.Timer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread unless SynchronizingObject is
    ''' set, so a handler that touches controls must marshal back to the UI thread.
    ''' </summary>
    Dim _tmrTypingMsg As System.Timers.Timer

    '---For Pause Notifications---
    Private _tmrPauseNotification As Timers.Timer
    '------Ends Here-----------------



    Private prevtablename As String

    Public userscounttotal As Integer  ' Total number of users in the list for to add one more user for summing


    Dim _fromIndex As Integer
    Dim _lastPos As Point
    Dim _doubleClickTime As DateTime

    Dim _selU As String


    'FONTS
    Private _cellFontName As Font
    Private _cellFontNameBold As Font
    ''' <summary>
    ''' Shared ReadOnly means one Calibri 8pt font is created once and used by every instance of the
    ''' form, so no single form should dispose it.
    ''' </summary>
    Private Shared ReadOnly _cellFontDate As Font = New Font("Calibri", 8.0!, FontStyle.Regular)
    Private _cellFontSubtitle As Font


    ''' <summary>Raised when the All / Favourite / Recent tab changes (StatusNotificationHelper listens).</summary>
    Public Event TabChanged As TabChangedEventHandler

    Private _recentRefreshTimer As Timer
    Private _scrollbarTimer As Timer
    Private _gridrowTimer As Timer

    Private _delayOpenChatTimer As Timer

    ' --- Slim scrollbar overlay ---
    Private _slimScrollUsers As SlimGridScrollBar
    Private _slimScrollFilterUsers As SlimGridScrollBar
    ''' <summary>
    ''' At 8 pixels the visible thumb is half the 16-pixel strip below, so the strip offers a wider
    ''' hit area than what is drawn.
    ''' </summary>
    Private Const SLIM_BAR_THUMB_WIDTH As Integer = 8
    Private Const SLIM_BAR_STRIP_WIDTH As Integer = 16


    Dim rowvalue As String

    Private _selectionRowValue As String
    Private _selectionRowKey As String
    ''' <summary>
    ''' Until assigned, this holds DateTime.MinValue, so any comparison against it sees a time far
    ''' in the past.
    ''' </summary>
    Private _PauseNotifyTime As DateTime
    Private _PauseNotifymenu As System.Windows.Forms.ToolStripMenuItem

End Class
