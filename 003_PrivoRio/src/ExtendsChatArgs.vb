' Holds the state of one open chat: its keys and target user, flags for the kind of chat, paging
' cursors for history and the gallery, and data for reply, edit, search, calls and remote desktop.
' Almost everything is a public field that other code reads and writes; only a few members add
' logic. Setting ToUser records the user's colour. Setting IsSeal registers or removes the user
' with SealHelper, switches MessageType and notifies the open chat form. SearchMessageId keeps
' IsSearchMessage in step, and the history helpers reset or set the paging cursors.
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Common.Modcommon

Public Class ExtendsChatArgs

    Public Key As String
    Public NewKey As String
    Public Name As String
    Public SendKey As Jid
    Private _toUser As LUser
    ''' <summary>
    ''' Every assignment, even of the same user again, runs SetUserColor.
    ''' </summary>
    Public Property ToUser As LUser
        Get
            Return _toUser
        End Get
        Set(ByVal value As LUser)
            _toUser = value
            SetUserColor()
        End Set
    End Property

    Public IsChatRoom As Boolean = False
    Public IsGroupChat As Boolean = False
    Public IsPluginGroupChat As Boolean
    Public IsReceivedBuzz As Boolean = False
    Public GroupChatSubject As String
    ''' <summary>
    ''' The history and gallery dates start at 1 January 1900, the same value that
    ''' ClearHistoryMessageIDs and ClearHistoryLatestMessageIDs write back.
    ''' </summary>
    Public HistoryFromDate As Date = New Date(1900, 1, 1)
    Public HistoryFirstMessageDate As Date = New Date(1900, 1, 1)
    Public HistoryFirstMessageID As String
    Public HistoryNextMessageDate As Date = New Date(1900, 1, 1)
    Public HistoryNextMessageID As String
    Public HistoryLatestMessageDate As Date = New Date(1900, 1, 1)
    Public HistoryLatestMessageID As String

    Public GalleryHistoryFirstMessageDate As Date = New Date(1900, 1, 1)
    Public GalleryHistoryFirstMessageID As String


    Public IsExpiredGroupChat As Boolean
    Public IsExitGroupChat As Boolean
    Public IsRSSingleChat As Boolean
    Public ActivatedShowPreviousMessages As Boolean
    Public IsActiveAcknowledgement As Boolean
    Public AutoDownloadForwardFiles As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public SendBox As String = ""
    Public _SendBuzz As Boolean = True
    Public ChatCloseInterval As Integer = 0
    Public chatshown As Boolean = False
    Public IsEdit As Boolean = False
    Public IsOboProcessing As Boolean = False
    Public GalleryView As GalleryType = GalleryType.None
    Public _editcontent As String
    Public _replyMessage As String
    Public _typingMessage As String = String.Empty
    Public PrevName As String = String.Empty
    Public PrevDate As Date = New Date(1900, 1, 1)
    Public GalleryPrevName As String = String.Empty
    Public GalleryPrevDate As Date = New Date(1900, 1, 1)
    Public TodayLogClick As Boolean = False
    Public ChatHistoryType As ChatHistoryType
    Public GalleryChatHistoryType As GalleryType
    Public NewChat As Boolean = False
    Public AutoSend As Boolean
    Public IsNotes As Boolean
    Public IsAPIGroupChat As Boolean
    ''' <summary>
    ''' Unlike most flags here, NeedAddPresence, IsNotification and ShowManage default to True.
    ''' </summary>
    Public NeedAddPresence As Boolean = True
    Public ChatRoomID As Long
    Public IsNotification As Boolean = True
    Public IsSnooze As Boolean = False
    Public SnoozeCount As Integer
    Public IsRecentTab As Boolean = False
    Public IsAdminOnlyChat As Boolean
    Public MessageType As MessageType
    ''' <summary>
    ''' Read-only mirror of MessageType, which the IsSeal setter switches between Message,
    ''' OTRSingleChat and OTRGroupChat.
    ''' </summary>
    Public ReadOnly Property SendMessageType As MessageType
        Get
            Return MessageType
        End Get
    End Property
    Public RemovedByOthers As Boolean
    Public Open As Boolean = False
    Public VoiceChatTag As String = ""
    Public MuteChatTag As String = ""
    Public remotedesktopTag As String = ""
    ''' <summary>RD-Pro screen-share icon state of the chat: "G" sharing/viewing, "R" ringing, "RE" rejoinable, "" idle.</summary>
    Public RDProTag As String = ""
    ''' <summary>Set when a view request rings on this chat.</summary>
    Public PlayRing As Boolean
    Public RD As OM.RD.RemoteDesktop
    Public RDB As OM.RD.RemoteDesktop
    Public RDV As OM.RD.RemoteDesktop
    Public RDVC As OM.RD.RemoteDesktop
    Public Videoconferencechannel As String = String.Empty
    Public Videoconferencesender As String = String.Empty
    Public Vchannel As String = String.Empty
    Public Vsender As String = String.Empty
    Public Dchannel As String = String.Empty
    Public Dsender As String = String.Empty
    Public ChatRoomTitle As String
    Public Iscallmsg As Boolean = False
    Public ShowManage As Boolean = True
    ''' <summary>
    ''' CallRequsers and Gcolor are untyped Hashtables created empty with the object; this class
    ''' puts no keys into them.
    ''' </summary>
    Public CallRequsers As New Hashtable
    Public CallStartTime As DateTime
    Public CallEndTime As DateTime
    Public SearchMessage As String = String.Empty
    Public Property _searchMessageId As String = String.Empty
    ''' <summary>
    ''' Setting the id also sets IsSearchMessage: "" or Nothing gives False, and any other text
    ''' gives True.
    ''' </summary>
    Public Property SearchMessageId As String
        Get
            Return _searchMessageId
        End Get
        Set(value As String)
            _searchMessageId = value
            IsSearchMessage = Not String.IsNullOrEmpty(value)
        End Set
    End Property
    Public SearchMessageDate As String = String.Empty
    Public IsCloseMeOnly As Boolean
    Public AmOwnerGroupChat As Boolean
    Public IsEnabledSelecteMessages As Boolean

    Public IsSearchMessage As Boolean
    Public vpnl As PanelEx
    Public _duration As Boolean = False
    Public VideoChatTag As String = ""
    Public audiorec As Boolean = False
    Public Gcolor As New Hashtable
    Public LastMessage As String
    Public reqPanel As Boolean = False
    Public IsOTRStarter As Boolean
    ''' <summary>
    ''' Without ToUser the getter returns False and the setter does nothing.
    ''' </summary>
    Public Property IsSeal As Boolean
        Get
            If ToUser Is Nothing Then
                Return False
            Else
                Return SealHelper.CheckUser(ToUser.UserId)
            End If
        End Get
        Set(ByVal value As Boolean)
            If ToUser IsNot Nothing Then
                If value Then
                    ' The OTR message type depends only on IsGroupChat; IsChatRoom has no effect
                    ' on it.
                    SealHelper.AddUser(ToUser.UserId, IsOTRStarter)
                    If IsGroupChat Then
                        MessageType = MessageType.OTRGroupChat
                    Else
                        MessageType = MessageType.OTRSingleChat
                    End If
                Else
                    SealHelper.RemoveUser(ToUser.UserId)
                    MessageType = MessageType.Message
                End If

                Dim mychat As ChatMaster
                ' The form is looked up by Key: in the group chat list for chat rooms and group
                ' chats, otherwise in the single chat list. It is then told about the change with
                ' this object.
                If IsChatRoom OrElse IsGroupChat Then
                    mychat = ICHAT_TABS.GetGroupChatForm(Key)
                Else
                    mychat = ICHAT_TABS.GetChatForm(Key)
                End If
                mychat.OTRNotification(Me)
            End If
        End Set
    End Property
    Public ScrollBot As Integer
    Public _editmsgid As String = String.Empty
    ''' <summary>
    ''' Wraps the public _editmsgid field, so both names read and write the same value.
    ''' </summary>
    Public Property EditMsgID As String
        Get
            Return _editmsgid
        End Get
        Set(ByVal value As String)
            _editmsgid = value
        End Set
    End Property
    Public IsEditFile As Boolean
    Public NewMessageExists As Boolean
    'Reply with selection
    Public replymessageID As String
    Public replydisplayName As String
    Public replymessageDate As String
    Public replycontent As String
    Public replyisFile As Boolean = False
    Public IsReplyLeave As Boolean = False
    Public IsQuoteSelection As Boolean = False
    Public isFiledrop As Boolean = False
    Public isreply As Boolean = False
    ''' <summary>
    ''' Both lists are created empty with the object, and nothing in this class empties them.
    ''' </summary>
    Public UnreadMessages As New List(Of UnreadMessageArg)
    Public AllUnreadMessages As New List(Of String)
    Public IsPlugin As Boolean
    Public PluginName As String

    Public ScrollTop As Long
    Public LastScrollBottom As Long
    Public IsBlinkingArrow As Boolean
    Public IsReplyMsgArrow As Boolean = False
    Public IsChatTabIcon As Boolean = False
    Public IsScrollBottomArrow As Boolean = False
    Public IsLoadMoreMessagesIfNotExists As Boolean
    Public IsRemoteServer As Boolean
    Public RemoteServerID As Long
    ''' <summary>
    ''' Created empty; as a Queue, messages come out in the order they were added.
    ''' </summary>
    Public MessageQueue As New Queue(Of protocol.client.Message)
    Public IsLoaded As Boolean
    Public CallingMessage As String = String.Empty
    Public SendBoxBackColor As Color

    Private _DefaultMessage As protocol.client.Message
    Public Property DefaultMessage As protocol.client.Message
        Get
            Return _DefaultMessage
        End Get
        Set(value As protocol.client.Message)
            _DefaultMessage = value
        End Set
    End Property
    Public ChatTime As System.DateTime
    Public GalleryChatTime As System.DateTime
    Public IsFilterFileTab As Boolean

    ''' <summary>
    ''' Wraps PrevDate, so PreviousDate and PrevDate always hold the same value.
    ''' </summary>
    Public Property PreviousDate As Date
        Get
            Return PrevDate
        End Get
        Set(value As Date)
            PrevDate = value
        End Set
    End Property

    Public Property PreviousName As String
        Get
            ' Returns "" instead of Nothing.
            Return If(PrevName Is Nothing, "", PrevName)
        End Get
        Set(value As String)
            If PrevName IsNot Nothing Then
                PrevName = value
            End If
        End Set
    End Property

    Public Property ReplyMessage As String
        Get
            Return _replyMessage
        End Get
        Set(ByVal value As String)
            _replyMessage = value
        End Set
    End Property

    Public Sub SetUserColor()
        Try
            If _toUser Is Nothing Then
                Return
            End If

            ' BrowserHelper receives this chat, the user and the user's name.
            BrowserHelper.AddUserColor(Me, _toUser, _toUser.Name)
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ClearSearchMessage()
        Try
            ' Goes through the property, so IsSearchMessage also becomes False.
            SearchMessageId = String.Empty
            SearchMessageDate = String.Empty
            SearchMessage = String.Empty
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Property EditContent As String
        Get
            Return _editcontent
        End Get
        Set(ByVal value As String)
            _editcontent = value
        End Set
    End Property


    ''' <summary>
    ''' Resets the first and next cursors, HistoryFromDate and the latest cursor. The gallery
    ''' cursors are not touched.
    ''' </summary>
    Public Sub ClearHistoryMessageIDs()
        Try
            HistoryFirstMessageID = String.Empty
            HistoryFirstMessageDate = New Date(1900, 1, 1)
            HistoryFromDate = New Date(1900, 1, 1)
            HistoryNextMessageID = String.Empty
            HistoryNextMessageDate = New Date(1900, 1, 1)
            ClearHistoryLatestMessageIDs()
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also callable alone, so that SetHistoryLatestMessageIDs accepts a new value without losing
    ''' the other cursors.
    ''' </summary>
    Public Sub ClearHistoryLatestMessageIDs()
        Try
            HistoryLatestMessageID = String.Empty
            HistoryLatestMessageDate = New Date(1900, 1, 1)
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetHistoryLatestMessageIDs(ByVal messageID As String, ByVal dt As Date)
        Try
            ' Only the first value after a clear is kept. Calls with ("m5", d5) and then ("m9",
            ' d9) leave m5 and d5 until ClearHistoryLatestMessageIDs runs.
            If Not String.IsNullOrEmpty(HistoryLatestMessageID) Then
                Exit Sub
            End If
            HistoryLatestMessageID = messageID
            HistoryLatestMessageDate = dt

        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
