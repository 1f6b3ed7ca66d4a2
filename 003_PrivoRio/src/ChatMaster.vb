' Declares the fields of the ChatMaster partial class, a chat view deriving from
' OM.Plugin.Details. It holds the designer's WithEvents controls and menu items, the timers, and
' the state maps and constants for RDPro sharing, group sessions and P2P voice and video. It also
' declares the Win32 and winmm entry points. Instance fields keep per-window state, while Shared
' fields hold one value for every ChatMaster in the process. System.Timers.Timer fires on a
' thread-pool thread unless its SynchronizingObject is set, and System.Windows.Forms.Timer fires
' on the UI thread, so handlers of the first kind must marshal before touching controls.
Imports System.Windows.Forms.HtmlElement
Imports System.Linq.Enumerable
Imports System.ComponentModel
Imports mshtml
Imports OM.Packet
Imports OM.User
Imports OM.Plugin
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports NAudio.Wave
Imports System.Threading
Imports OM.Common
Imports OM.OMDB
Imports OM.ChatCommands

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ChatMaster : Inherits OM.Plugin.Details
    ''' <summary>
    ''' This will handle all chat messages
    ''' </summary>
    ''' <remarks></remarks>

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods bind through Handles clauses. Assigning a new control to one of
    ''' these fields unhooks the handlers from the old instance and hooks them to the new one, so
    ''' swapping a control at runtime keeps its Handles wiring.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblChatStatus As System.Windows.Forms.Label
    Friend WithEvents lblCallCancel As System.Windows.Forms.Label
    Friend WithEvents lblspellcheck As System.Windows.Forms.Label
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblSearchUp As System.Windows.Forms.Label
    Friend WithEvents lblViewLog As System.Windows.Forms.Label
    Friend WithEvents lblStarredMsg As System.Windows.Forms.Label
    Friend WithEvents lblSearchDown As System.Windows.Forms.Label
    Friend WithEvents lblSearchLog As System.Windows.Forms.Label
    Friend WithEvents txtSearchLog As System.Windows.Forms.TextBox
    Friend WithEvents mnuChatSend As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopySend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPasteSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChatReceive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCutSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsSepForward As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAllSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllowEnter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAIBot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAIBotReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAllChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsSepCreaeTask As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparatorAll As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDeleteSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPresetMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSendAsTable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyLastMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCustom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToday As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuYesterday As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Days As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast7Days As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast1Month As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Months As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtSend As OM.Common.UndoTextBox
    Friend WithEvents PnlCancelEdit As Panel
    Friend WithEvents CancelEdit As LinkLabel
    Friend WithEvents lstBooleanArg As ListBox
    Friend WithEvents GallerySeparator As ToolStripSeparator
    Friend WithEvents mnuCreateAsTask As ToolStripMenuItem
    Friend WithEvents mnuOutputDrive As ToolStripMenuItem
    Friend WithEvents mnuMyComputerFiles As ToolStripMenuItem
    Friend WithEvents mnuNewReminder As ToolStripMenuItem
    Friend WithEvents mnuNewLeave As ToolStripMenuItem
    Friend WithEvents mnuNewTask As ToolStripMenuItem
    Friend WithEvents mnuReactMessage As ToolStripMenuItem
    Friend WithEvents mnuReminderMessage As ToolStripMenuItem
    Friend WithEvents mnuReminderMsg5mins As ToolStripMenuItem
    Friend WithEvents mnuReminderMsg10mins As ToolStripMenuItem
    Friend WithEvents mnuReminderMsg15mins As ToolStripMenuItem
    Friend WithEvents mnuReminderMsg30mins As ToolStripMenuItem
    Friend WithEvents mnuReminderMsg1hr As ToolStripMenuItem
    Friend WithEvents mnuReminderMsgCustom As ToolStripMenuItem
    Friend WithEvents mnuPinMessage As ToolStripMenuItem
    Friend WithEvents mnuGoToMessage As ToolStripMenuItem
    Friend WithEvents mnuUnpinMessage As ToolStripMenuItem
    Friend WithEvents mnuReminderMsgOption As ContextMenuStrip
    Friend WithEvents picPoll As PictureBox
    Friend WithEvents mnuSelectMessages As ToolStripMenuItem
    Friend WithEvents sepViewPhoto As ToolStripSeparator
    Friend WithEvents mnuViewPhoto As ToolStripMenuItem
    Friend WithEvents mnuViewProfile As ToolStripMenuItem


    Private isHtml As Boolean
    Private _isEmojiMessage As Boolean
    Private _isimprovereply_selectedtext As Boolean
    Private lblOboStop As Label
    Public fdesktop As OM.RD.frmRDOption
    Public fdesktoptest As BELREDOR.RDPro.frmRDProOption

    ''' <summary>
    ''' Read as milliseconds, as the suffix says, 45000 is 45 seconds. The cooldown of 180000
    ''' further down is 3 minutes, four times this wait.
    ''' </summary>
    Private Const RDPRO_FALLBACK_WAIT_MS As Integer = 45000
    ''' <summary>
    ''' The timer has one companion String key field, so it can record only a single key at a time.
    ''' </summary>
    Private _rdProFallbackTimer As System.Windows.Forms.Timer
    Private _rdProFallbackTimerKey As String
    Private Const RDPRO_CAPABILITY_PROBE_MS As Integer = 10000
    Private _rdProProbeTimer As System.Windows.Forms.Timer
    Private _rdProProbeTimerKey As String
    ''' <summary>
    ''' Public, so code outside the class can compare against the same literal.
    ''' </summary>
    Public Const RDPRO_PEER_OFF As String = "rdpro-off"
    Private _rdProEventsHooked As Boolean
    Private Const RDPRO_DEAD_COOLDOWN_MS As Integer = 180000
    Private _rdProCursorImage As OM.RD.CursorUserImage
    Private Const RDPRO_MAX_DETAIL As Integer = 900
    ''' <summary>
    ''' Three distinct prompt results. BUSY is -1, so it can never be mistaken for the 0 or 1
    ''' answers.
    ''' </summary>
    Private Const RDPRO_PROMPT_NO As Integer = 0
    Private Const RDPRO_PROMPT_YES As Integer = 1
    Private Const RDPRO_PROMPT_BUSY As Integer = -1
    ''' <summary>
    ''' Shared, so one flag covers every ChatMaster window in the process rather than each window
    ''' separately.
    ''' </summary>
    Private Shared _rdProPromptOpen As Boolean
    ''' <summary>
    ''' ReadOnly fixes the dictionary instance, not its contents. Entries can be added and removed,
    ''' but the field can't point to a new dictionary, so a reset means calling Clear. Add throws on
    ''' an existing key, while the indexer overwrites it.
    ''' </summary>
    Private ReadOnly _rdProPendingViewOffers As New Dictionary(Of String, RdProPendingViewOffer)()
    Private ReadOnly _rdProPendingGroupViewOffers As New Dictionary(Of String, RdProGroupOffer)()
    Private ReadOnly _rdProHostTag As New Dictionary(Of String, String)()
    Private ReadOnly _rdProViewerTag As New Dictionary(Of String, String)()
    Private ReadOnly _rdProViewerAccepted As New Dictionary(Of String, Date)()
    ''' <summary>
    ''' 60000 is one minute if read as milliseconds.
    ''' </summary>
    Private Const RDPRO_FALLBACK_AUTOACCEPT_MS As Integer = 60000

    ''' <summary>
    ''' A single Shared slot, so the process holds at most one popup reference. Its owning window is
    ''' recorded beside it in the next field, so any instance can check whether another window holds
    ''' it.
    ''' </summary>
    Private Shared _rdProHostPopup As OM.RD.frmVideoIcon
    Private Shared _rdProHostPopupOwner As ChatMaster
    ''' <summary>
    ''' Shared position and call argument, so they keep the last values written by whichever window
    ''' set them.
    ''' </summary>
    Private Shared _rdProPopupX As Integer
    Private Shared _rdProPopupY As Integer
    Private Shared _rdProPopupCallArg As ExtendsChatArgs
    Private _rdProGroupHadViewer As Boolean
    Private ReadOnly _rdProGroupHostOffers As New Dictionary(Of String, RdProGroupOffer)()
    ''' <summary>
    ''' Four String-to-String maps follow, each keyed on its own, so removing a key from one leaves
    ''' the others untouched.
    ''' </summary>
    Private ReadOnly _rdProGroupLastOfferHost As New Dictionary(Of String, String)()
    Private ReadOnly _rdProGroupViewHost As New Dictionary(Of String, String)()
    Private ReadOnly _rdProGroupRejoinHost As New Dictionary(Of String, String)()
    Private ReadOnly _rdProGroupRequestHost As New Dictionary(Of String, String)()
    ''' <summary>
    ''' HashSet keeps each key once, and Add returns False for a key already present, so it can
    ''' serve as an in-progress guard.
    ''' </summary>
    Private ReadOnly _rdProGroupJoining As New HashSet(Of String)()
    Private ReadOnly _rdProGroupMembers As New Dictionary(Of String, RdProGroupMember)()
    Private _rdProGroupHostRoom As String
    Private _rdProGroupHostControl As Boolean
    Private _rdProGroupHostName As String
    Private _rdProGroupHostInfo As BELREDOR.RDPro.RdHostInfo
    Private _rdProGroupIdleTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Long is 64-bit, so a handle value from a 64-bit process fits without truncation.
    ''' </summary>
    Private ReadOnly _rdProGroupShareHwnd As New Dictionary(Of String, Long)()
    Private ReadOnly _rdProGroupTTFallbackSent As New HashSet(Of String)()
    ''' <summary>
    ''' Status texts. TipEstablishingP2P ends in a single ellipsis character, not three periods, so
    ''' comparing it against "..." won't match.
    ''' </summary>
    Private Const TipDirectP2P As String = "P2P Connected"
    Private Const TipVoipServer As String = "TeamTalk Connected"
    Private Const TipEstablishingP2P As String = "Establishing P2P connection…"
    Private _slimScrollUserArg As OM.Common.SlimGridScrollBar
    Private _slimScrollSend As OM.Common.SlimGridScrollBar
    Private _slimScrollPlugin As OM.Common.SlimGridScrollBar
    ''' <summary>
    ''' Shared hook flags: one window setting a flag is seen by all windows in the process.
    ''' </summary>
    Private Shared _p2pVoiceHooked As Boolean
    ''' <summary>
    ''' The left-cooldown of 25000 outlasts the join-answer wait of 15000 by 10 seconds in
    ''' milliseconds. The video-room pair further down uses the same two values.
    ''' </summary>
    Private Const P2PRoomJoinAnswerMs As Integer = 15000
    Private Const P2PRoomLeftCooldownMs As Integer = 25000
    Private Shared _p2pRoomHooked As Boolean
    Private Shared _rtcPeersLoaded As Boolean
    Private Shared _p2pVideoHooked As Boolean
    ''' <summary>
    ''' With 8 attempts spaced 500 apart, the retries span at most 8 × 500 = 4000, four seconds in
    ''' milliseconds.
    ''' </summary>
    Private Const P2PVideoIconMaxAttempts As Integer = 8
    Private Const P2PVideoIconRetryMs As Integer = 500
    Private Shared _mvHooked As Boolean
    Private Shared _mvDeviceId As String
    Private Const MvRingMs As Integer = 45000
    Private Const P2PVideoRoomJoinAnswerMs As Integer = 15000
    Private Const P2PVideoRoomLeftCooldownMs As Integer = 25000
    Private Shared _p2pVideoRoomHooked As Boolean

    'mp3
    Public Declare Sub mouse_event Lib "user32.dll" (ByVal dwFlags As UInt32, ByVal dx As UInt32, ByVal dy As UInt32, ByVal cButtons As UInt32, ByVal dwExtraInfo As UInt32)
    ''' <summary>
    ''' Sends a text command to the Windows Media Control Interface. The Integer result is an MCI
    ''' error code with 0 meaning success, so failures show up as return values rather than
    ''' exceptions.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("winmm.dll", EntryPoint:="mciSendString")>
    Private Shared Function mciSendString(ByVal command As String, ByVal buffer As String, ByVal bufferSize As Integer, ByVal hwndCallback As IntPtr) As Integer
    End Function
    Private outputMp3File As String






    Private _messageStatusIcon As String

    ''' <summary>
    ''' WaveInEvent raises DataAvailable on a background thread, so a handler that touches controls
    ''' must marshal to the UI thread.
    ''' </summary>
    Private waveIn As WaveInEvent
    ''' <summary>
    ''' WaveFileWriter writes the RIFF header lengths when it is disposed. A writer left undisposed
    ''' leaves a WAV file whose header does not match its data.
    ''' </summary>
    Private waveWriter As WaveFileWriter
    ''' <summary>
    ''' A Const with no access modifier is Private inside a class. A multiplier of 1 scales a sample
    ''' by itself, leaving levels unchanged.
    ''' </summary>
    Const VolumeMultiplier As Single = 1

    ''' <summary>
    ''' A COM interface from the mshtml interop library, so calls on it go through COM interop.
    ''' </summary>
    Private _htmlDocument As IHTMLDocument2
    Public dropFiles As String()
    Public _sendKey As Jid
    Private _sendBoxKey As String
    ''' <summary>
    ''' AutoReset defaults to True for System.Timers.Timer, so these fire repeatedly until stopped
    ''' unless set otherwise.
    ''' </summary>
    Private _chatstateTimer As System.Timers.Timer
    Private _buzzTimer As System.Timers.Timer
    Private _sendbuzzTimer As System.Timers.Timer
    Public _notificationTimer As System.Timers.Timer
    Public _rnotificationTimer As System.Timers.Timer
    Private _reqcmdTimer As System.Timers.Timer
    Private _closeTimer As System.Timers.Timer
    ''' <summary>
    ''' Only one argument is kept beside the close timer, so arming it again for another chat
    ''' overwrites the earlier argument.
    ''' </summary>
    Private _closeTimerArg As ExtendsChatArgs
    Private _oboErrorTimer As System.Timers.Timer
    ''' <summary>
    ''' RaiseEvent on an event with no subscribers does nothing, so raising these needs no null
    ''' check.
    ''' </summary>
    Public Event SetStyleSheet As SetStyleSheetEventHandler
    Public Event PMessage As PMessageEventHandler
    Public Event LoadUsers As LoadUsersEventHandler
    Public Event NotificationMessage As NotificationMessageEventHandler
    Public _tmrOrange As System.Timers.Timer 'to hide orange icon after calls ends
    Private _tmrScroll As System.Timers.Timer
    Private _tmrPrevMessage As System.Timers.Timer
    ''' <summary>
    ''' Forms timers tick through the message loop, so their ticks are delayed while the UI thread
    ''' is busy.
    ''' </summary>
    Private _loadDelayTimer As System.Windows.Forms.Timer
    Private _RefreshWebbrowserTimer As System.Windows.Forms.Timer
    Public _tmrvoicerequest As System.Timers.Timer
    Private _caretTimer As System.Windows.Forms.Timer
    Private _emoji As Emoji
    Private _req As Requestvideo
    Private _loopingSound As IPlaySound
    Private _replyControl As ReplyMessage
    Private _isTextSearch As Boolean
    ''' <summary>
    ''' VB's default overflow checking raises OverflowException instead of wrapping when this value
    ''' goes past its limit.
    ''' </summary>
    Private _roomMessageLoadCount As Int16
    Private _voipNotification As VoipNotification
    Private _requser As UserInfo
    Public Mnu As ToolStripMenuItem
    Public Mnutop As ToolStripMenuItem

    ''' <summary>
    ''' to detect whether alert for available is to be shown
    ''' </summary>
    ''' <remarks></remarks>
    Private _AlertOnStatus As Boolean

    Private _iChatArgType As IChatCommandArgType()

    Private _validCommand As Boolean
    ''' <summary>
    ''' Protected, so derived classes can see it. Public chatRoomID1 below is a separate field, so
    ''' writing one does not change the other.
    ''' </summary>
    Protected _chatRoomID As Long

    Public chatRoomID1 As Long
    ''' <summary>
    ''' Short is Int16, so the count is limited to 32767.
    ''' </summary>
    ''' <summary>
    ''' To indicate image scrolling is complete
    ''' </summary>
    ''' <remarks></remarks>
    Private _isScrollTimerEnd As Boolean

    ''' <summary>
    ''' Loaded is set to true when content has loaded happens because when new content is loaded, document is deleted and this will trigger loadcomplete event
    ''' </summary>
    ''' <remarks></remarks>
    Private _loaded As Boolean

    Private _activeElement As HtmlElement
    ''' <summary>The pinned message's id (its pin element's "mid") when the menu was last opened on a pin.</summary>
    Private _pinMessageID As String

    Private _buzztop As Integer
    Private _buzzleft As Integer
    Private _loadPrevMessageKey As String

    Private _shortCutUsers As UserInfo()


    Private _isDoubleClicked As Boolean
    Private _doubleClickTime As Date
    Private _mousePosition As Point


    ''' <summary>
    ''' Win32 CreateCaret gives the window a new caret and replaces any caret the thread already
    ''' owns. An hBitmap of IntPtr.Zero makes a solid block of nWidth by nHeight. The caret starts
    ''' hidden, so ShowCaret must follow before it appears.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="CreateCaret")>
    Private Shared Function CreateCaret(ByVal hWnd As IntPtr, ByVal hBitmap As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    End Function
    ''' <summary>
    ''' ShowCaret shows the caret only if this window owns it, it has a shape, and hide calls have
    ''' been balanced. It returns False otherwise, so it works only after CreateCaret on the same
    ''' hWnd.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowCaret")>
    Private Shared Function ShowCaret(ByVal hWnd As IntPtr) As Boolean
    End Function

End Class
