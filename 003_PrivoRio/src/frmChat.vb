' A chat window built on ChatMaster, with one constructor for each kind of conversation: a
' one-to-one chat, a chat room, a group chat or a plugin. Every constructor builds the UI, sets
' the background and turns on double buffering. The one-to-one and plugin constructors also call
' ChatInit, which records the form in ChatForms under Key. FormClosed removes that Key again. The
' base class raises events, and the handlers here pass them on to shared routines: messages go to
' ProcessNewMessage and browser styling to AssignStyleSheet.
Imports OM.Packet
Imports OM.Common
Partial Public Class frmChat
    Inherits ChatMaster
#Region "Constructors"
    ''' <summary>
    ''' This constructor only builds the UI. It sets no Key, fills no ExtendsArgs and does not
    ''' register the form in ChatForms.
    ''' </summary>
    Public Sub New()
        Try

            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Opens a one-to-one chat with toU. isBlink is not passed to the base constructor; it only
    ''' reaches the tab button added at the end.
    ''' </summary>
    Public Sub New(ByVal toU As LUser, ByVal msg As protocol.client.Message, Optional autoSend As Boolean = False, Optional Open As Boolean = False, Optional Notes As Boolean = False, Optional AlertOnStatus As Boolean = False, Optional isBlink As Boolean = False)
        MyBase.New(toU, msg, autoSend, Open, Notes, AlertOnStatus)
        Try
            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
            ' Registers the form in ChatForms under Key unless ICHAT_TABS already reports a web
            ' chat form for that key.
            ChatInit()

            Me.Tag = "Chat"
            Me.Text = toU.Name & " - Chat"
            Me.lblOMicon.Image = My.Resources.chat_bubble
            ICHAT_TABS.AddChatTabButton(Me, toU, msg, autoSend, Open, Notes, AlertOnStatus, isBlink)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chat-room form. There is no base-class argument here, so Key and ChatRoomID1 are set
    ''' directly. There is no Try block, so exceptions reach the caller.
    ''' </summary>
    Public Sub New(ByVal roomKey As OM.Packet.Jid, ByVal chatRoomID As Long, ByVal roomTitle As String, Optional ByVal msg As protocol.client.Message = Nothing, Optional ByVal isBlinkWindow As Boolean = False, Optional ByVal isOpen As Boolean = False)

        InitializeComponent()
        SetBgColor()
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        ChatRoomID1 = chatRoomID
        Key = roomKey.Bare

        ' The send key is the room's bare ID plus the user's display name as the resource. For
        ' example, "lobby@rooms" with display name "guest1" gives "lobby@rooms/guest1".
        Me._sendKey = New OM.Packet.Jid(String.Format("{0}/{1}", roomKey.Bare, ExClient.Client.Displayname))

        ExtendsArgs.MessageType = protocol.client.MessageType.GroupChat
        ExtendsArgs.Key = Key
        ExtendsArgs.SendKey = _sendKey
        ExtendsArgs.ChatRoomID = chatRoomID
        ExtendsArgs.Name = roomTitle
        ExtendsArgs.IsChatRoom = True
        ExtendsArgs.NeedAddPresence = False
        ExtendsArgs.DefaultMessage = msg

        ExtendsArgs.Open = isOpen
        ExtendsArgs.ChatRoomTitle = roomTitle

        ImageKey = "ChatRoom"
        Me.Text = String.Format("{0} - Chat Room", roomTitle)
        Me.Icon = My.Resources.chat_bubble1
        lblTitle.Text = String.Format("{0} - {1}", roomTitle, ChangeLanguageForText("Chat Room"))

        ' GroupChatInit reads ExtendsArgs, so every field above must be set before this call.
        ExtendsGroupChat.GroupChatInit(Me, ExtendsArgs)
        Me.lblOMicon.Image = My.Resources.chat_bubble
    End Sub
    ''' <summary>
    ''' Group-chat form. Key is not assigned in this constructor, so ExtendsArgs.Key takes the value
    ''' already in Key after the base constructor runs with roomK.
    ''' </summary>
    Public Sub New(roomK As OM.Packet.Jid, toUserKey As OM.Packet.Jid, Optional isActiveTab As Boolean = True, Optional isRecentTab As Boolean = False, Optional needAddPresence As Boolean = False, Optional isBlink As Boolean = False, Optional isPluginGroupChat As Boolean = False, Optional tabName As String = "")
        MyBase.New(roomK)
        Try
            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            DoubleBufferedToAllControls(Me)

            Me._sendKey = New OM.Packet.Jid(String.Format("{0}/{1}", roomK.Bare, ExClient.Client.Displayname))

            Me.Text = "Group Chat"

            ExtendsArgs.IsRecentTab = isRecentTab
            ExtendsArgs.MessageType = protocol.client.MessageType.GroupChat
            ExtendsArgs.Key = Key
            ExtendsArgs.SendKey = _sendKey
            ExtendsArgs.Name = "Group Chat"
            ExtendsArgs.IsGroupChat = True
            ExtendsArgs.IsPluginGroupChat = isPluginGroupChat
            ExtendsArgs.NeedAddPresence = needAddPresence

            ' For a plugin group chat with tabName "Sales", the title becomes "Sales - Group
            ' Chat". An empty tabName, or one equal to "Group Chat", leaves the title unchanged.
            If isPluginGroupChat AndAlso Not String.IsNullOrEmpty(tabName) AndAlso tabName <> Me.Text Then
                Me.Text = String.Format("{0} - {1}", tabName, Me.Text)
            End If
            Me.lblOMicon.Image = My.Resources.chat_bubble
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plugin form. Key and _sendKey come from the plugin details and are set before ChatInit,
    ''' because ChatInit registers the form under Key.
    ''' </summary>
    Public Sub New(ByVal pluginFrm As OM.Plugin.Details)
        InitializeComponent()
        SetBgColor()
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        Key = pluginFrm.Key
        _sendKey = Modcommon.CreateJID(pluginFrm.Key)

        ChatInit()

        ExtendsArgs.MessageType = protocol.client.MessageType.normal

        ExtendsArgs.Key = Key
        ExtendsArgs.SendKey = _sendKey
        ExtendsArgs.IsPlugin = True
        ExtendsArgs.PluginName = pluginFrm.PluginName

    End Sub
#End Region

    Private Sub ChatInit()
        Try
            MyBase.Init()

            If Not ICHAT_TABS.IsWebChatFormExsits(Key) Then
                ChatForms.Add(Key, Me)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Events"
    Private Sub frmChat_Initiate() Handles Me.Initiate
        Try
            MasterInitiate()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ChangeChatLanguage()
        Try
             MyBase.ChangeChatLanguage()

            ' Only the part after the last " - " is translated, so a "Chat" inside the user or
            ' room name, as in "Chat Team - Chat", stays as it is.
            Dim sep As Integer = lblTitle.Text.LastIndexOf(" - ") + 1
            ' Example: for "Team - Chat", the " - " begins at index 4, so sep is 5. The kept
            ' prefix is "Team " and only "- Chat" is translated. With no " - " in the title,
            ' LastIndexOf gives -1, sep is 0 and the whole title is translated.
            lblTitle.Text = lblTitle.Text.Substring(0, sep) & lblTitle.Text.Substring(sep).Replace("Chat", ChangeLanguageForText("Chat"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmChat_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' GetExtendsArg runs first, then the title translation, then the user list.
            GetExtendsArg()
            ChangeChatLanguage()
            frmChat_LoadUsers()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmChat_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Removes the entry that ChatInit added. This also runs for forms built by
            ' constructors that never registered.
            ChatForms.Remove(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmChat_SetStyleSheet(ByVal wBrowser As System.Windows.Forms.WebBrowser) Handles Me.SetStyleSheet
        Try
            AssignStyleSheet(wBrowser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub frmChat_PMessage(ByVal m As protocol.client.Message) Handles Me.PMessage
        Try
            ' Incoming messages raised by the base class are handled by the shared
            ' ProcessNewMessage routine.
            ProcessNewMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub frmChat_LoadUsers() Handles Me.LoadUsers

    End Sub

#End Region


    
End Class
