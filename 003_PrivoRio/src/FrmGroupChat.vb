' Implements a chat window for ad-hoc group chats and for stored chat rooms over an XMPP
' connection, built on the ChatMaster base form. Constructors pick the mode, set the room key and
' the full send JID (room bare JID plus own display name), then call GchatInit, which registers
' the form in Util.GroupChatForms, sets up the member grid and, when allowed, sends the join
' presence. Incoming presences flow through ProcessPresence, which adds or removes grid rows; each
' change is followed by SetTotalMembers, DisableSend and ChangeUserNameList so the count, the send
' box and the name summary stay in step with the grid. Invitations, removals, role changes and
' notification toggles go out as messages, presences or IQs on the shared connection, with local
' copies kept through OMDB and OMLOGDB. The grid's row count is mirrored in _usersCount by the
' RowsAdded and RowsRemoved handlers and is read on close to decide whether to leave the room.
Imports OM
Imports OM.Packet
Imports OM.Packet.protocol.XElement
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports System.Threading
Imports System.Text
Imports System.ComponentModel
Imports OM.User
Imports OM.Common
Imports OM.Plugin
Imports OM.Tab
Imports OM.Client
Imports System.Drawing.Drawing2D

Public Class frmGroupChat
    Inherits PrivoRio.ChatMaster

    ''' <summary>
    ''' Parameterless constructor sets up only the designer controls and double buffering; it sends
    ''' nothing, registers nothing, and any failure is ignored.
    ''' </summary>
    Public Sub New()
        Try
            InitializeComponent()
            SetDoubleBuffered()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Chat room constructor: opens a stored room identified by chatRoomID, with an optional first
    ''' message that the Load handler shows once members are loaded.
    ''' </summary>
    Public Sub New(ByVal xConn As XMPPClient, ByVal roomKey As Jid, ByVal chatRoomID As Long, ByVal roomTitle As String, ByVal Optional msg As OM.Packet.protocol.client.Message = Nothing)
        MyBase.New()

        Try
            InitializeComponent()
            SetDoubleBuffered()
            IsChatRoom = True
            _xmppCon = xConn
            _chatRoomID = chatRoomID
            chatRoomID1 = chatRoomID
            ' _needAddPresence must be False before GchatInit, because GchatInit is what decides
            ' whether EnterRoom sends the join presence.
            _messageType = MessageType.chatRoom : _needAddPresence = False
            ' Key must be set before GchatInit, because the form is registered in
            ' Util.GroupChatForms under it.
            Key = roomKey.Bare

            ' Full address used for room-level sends: the room bare JID, a slash, then own display
            ' name.
            _sendKey = New Jid(String.Format("{0}/{1}", roomKey.Bare, xConn.Displayname))
            _defaultMessage = msg
            Chatroomtitle = roomTitle
            MyBase.ImageKey = "ChatRoom"
            Me.Text = String.Format("{0} - Chat Room", roomTitle)
            Me.Icon = My.Resources.balloons1
            MyBase.lblTitle.Text = String.Format("{0} - {1}", roomTitle, ChangeLanguageForText("Chat Room"))
            ' Loads IsNotification from OMDB for this room before the Load handler draws the bell
            ' image.
            SetChatRoomNotification()
            GchatInit()

            Me.lblOMicon.Image = My.Resources.balloons

            pnlgcTop.Height = 40
            ' With a pending first message the tab is added inactive; otherwise it becomes the
            ' active tab.
            If _defaultMessage IsNot Nothing Then
                Me.AddGroupChatTab(Me.Text, My.Resources.hash_22, False)
            Else
                Me.AddGroupChatTab(Me.Text, My.Resources.hash_22, True)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group chat constructor for starting a conversation with one user: the base form is created
    ''' for roomK, the room is joined in GchatInit, then toUserKey is invited unless it resolves to
    ''' the signed-in user's own id.
    ''' </summary>
    Public Sub New(ByVal xConn As XMPPClient, ByVal roomK As Jid, ByVal toUserKey As Jid, Optional ByVal isActiveTab As Boolean = True, Optional isRecentTab As Boolean = False)

        MyBase.New(xConn, roomK)

        Try
            InitializeComponent()
            SetDoubleBuffered()
            Me.IsRecentTab = isRecentTab
            Me.Text = "Group Chat"
            lblPhoto.Image = My.Resources.GC1
            GchatInit()

            ' Inner Try keeps an invite failure from stopping the header setup and the tab from
            ' being added below.
            Try
                If (toUserKey IsNot Nothing) AndAlso (ExClient.Client.UserId <> UserID(toUserKey)) Then
                    InviteUser(toUserKey)
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            Me.lblOMicon.Image = My.Resources.balloons
            pnlgcTop.Height = 40
            AddGroupChatTab("", , isActiveTab)
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub


    Public Sub SetOpen(ByVal open As Boolean)
        Me._open = open
    End Sub

    ''' <summary>
    ''' Shadows the base version: runs it first, then reapplies the chat room visibility rules and
    ''' translates the trailing 'Group Chat' part of the title.
    ''' </summary>
    Public Shadows Sub ChangeChatLanguage()
        Try
            MyBase.ChangeChatLanguage()
            Me.lblTotal.Text = lblTotal.Text.Replace(ChangeLanguageForText("Members"), ChangeLanguageForText("Members"))
            If IsChatRoom Then
                Me.lblExit.Visible = False
                If Me._showmanage = False Then
                    Me.LblAdd.Visible = False
                End If
                Me.pnlNotify.Size = New Size(20, 40)
            End If
            ' sep is one past the start of the last ' - ', so for 'Team - Group Chat' it is 5:
            ' 'Team ' is kept and only '- Group Chat' is translated. With no ' - ', LastIndexOf
            ' gives -1, sep is 0 and the whole title is searched.
            Dim sep As Integer = MyBase.lblTitle.Text.LastIndexOf(" - ") + 1
            MyBase.lblTitle.Text = MyBase.lblTitle.Text.Substring(0, sep) & MyBase.lblTitle.Text.Substring(sep).Replace("Group Chat", ChangeLanguageForText("Group Chat"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group chat constructor for an existing room; needAddPresence is copied before GchatInit so a
    ''' caller can open the window without sending the join presence.
    ''' </summary>
    Public Sub New(ByVal xConn As XMPPClient, ByVal roomK As Jid, Optional ByVal needAddPresence As Boolean = True, Optional ByVal isActiveTab As Boolean = True)
        MyBase.new(xConn, roomK)

        InitializeComponent()
        SetDoubleBuffered()
        lblPhoto.Image = My.Resources.GC1
        Me.Text = "Group Chat"
        _needAddPresence = needAddPresence
        GchatInit()

        Me.lblOMicon.Image = My.Resources.balloons

        pnlgcTop.Height = 40
        AddGroupChatTab("", , isActiveTab)
    End Sub

    ''' <summary>
    ''' Group chat constructor that joins the room in GchatInit, invites each given user and then
    ''' sends msg as-is on the connection.
    ''' </summary>
    Public Sub New(ByVal xConn As XMPPClient, ByVal roomK As Jid, ByVal toUserKeys() As Jid, ByVal msg As OM.Packet.protocol.client.Message)
        MyBase.new(xConn, roomK)

        InitializeComponent()
        SetDoubleBuffered()
        lblPhoto.Image = My.Resources.GC1
        Me.Text = "Group Chat"
        GchatInit()

        Me.lblOMicon.Image = My.Resources.balloons

        pnlgcTop.Height = 40

        ' Each invite also runs InviteVideoforGC, so invitees receive call notices when a voice,
        ' video or RD session is open in this window.
        For Each userKey As Jid In toUserKeys
            InviteUser(userKey)
        Next

        _xmppCon.Send(msg)
        AddGroupChatTab(msg.Body, , True)
    End Sub

    ''' <summary>
    ''' Enables double buffering on the form, the main panels and the member grid, then on all child
    ''' controls, to reduce flicker while rows and labels are redrawn often.
    ''' </summary>
    Private Sub SetDoubleBuffered()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBuffered(Me.pnlSplitter)
        Moddoublebuffer.DoubleBuffered(Me.pnlgcTop)
        Moddoublebuffer.DoubleBuffered(Me.dgvGroupChatUsers)
        Moddoublebuffer.DoubleBuffered(Me.pnlTleft)
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

#Region "Properties"
    Dim _lvwroster As ListView

    Dim _chatsplitter As Splitter
    ''' <summary>
    ''' True unless AddChatRoomUsers finds the signed-in user has role 'M'; decides whether LblAdd
    ''' may be shown.
    ''' </summary>
    Dim _showmanage As Boolean = True
    ''' <summary>
    ''' Set when a presence says the signed-in user is out of the room; stops GChat_FormClosed from
    ''' sending another unavailable presence.
    ''' </summary>
    Dim _removedByOthers As Boolean
    ''' <summary>
    ''' The default True is overwritten by the constructors; GchatInit reads it to decide whether to
    ''' send the join presence.
    ''' </summary>
    Dim _needAddPresence As Boolean = True
    ''' <summary>
    ''' Row index from the last mouse-down hit test in the member grid, -1 when the click missed all
    ''' rows; RemoveUser acts on it.
    ''' </summary>
    Dim _selrow As Integer
    Dim _FrmCusgroup As frmCustomGroups
    ''' <summary>
    ''' Mirror of the grid's row count, kept current by the RowsAdded and RowsRemoved handlers.
    ''' </summary>
    Dim _usersCount As Short

    ''' <summary>
    ''' Resources of offline-message senders, collected until AddOfflineGroupChatUsers runs and
    ''' clears the list.
    ''' </summary>
    Dim _offlineUsers As New List(Of String)

#End Region

    ''' <summary>
    ''' Adds the single text-and-image column at index 0; every cell lookup in this class reads
    ''' column 0, and names are stored with three leading spaces and compared trimmed.
    ''' </summary>
    Private Sub InitUserGrid()
        Try
            dgvGroupChatUsers.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvGroupChatUsers.ShowCellToolTips = False
            dgvGroupChatUsers.AllowUserToAddRows = False

            Dc = New TextAndImageColumn
            Dc.Image = My.Resources.arrow1
            Dc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            Dc.ReadOnly = True
            Dc.DefaultCellStyle.BackColor = Color.FromArgb(247, 250, 253)
            Dc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvGroupChatUsers.Columns.Insert(0, Dc)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When a group chat closes with no text in its chat document, its entry is removed from the
    ''' recent users list.
    ''' </summary>
    Private Sub frmGroupChat_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If IsGroupChat AndAlso webChat.Document.Body.InnerText Is Nothing Then
            frmUsers.RemoveRecentUser(MyBase.Key, True)
        End If
    End Sub

    ''' <summary>
    ''' Column created in InitUserGrid with the arrow image and the light background used as the
    ''' default cell style.
    ''' </summary>
    Public Dc As TextAndImageColumn

    ''' <summary>
    ''' Builds a compact title from the first countt rows: other members' names are cut to six
    ''' characters and joined with commas, and the own display name, if among them, is appended
    ''' last. Rows 'Alexander', own 'Me', 'Bob' give 'Alexan,Bob,Me'; without the own name the
    ''' trailing comma is removed, so 'Alexander', 'Bob' give 'Alexan,Bob'.
    ''' </summary>
    Private Function CreateTitle(ByVal countt As Integer) As String
        Try
            Dim Eachuser As String = ""
            Dim username As Boolean = False
            Dim count As Integer = 0

            For count = 0 To countt - 1
                If dgvGroupChatUsers(0, count).Value.ToString.Trim.Equals(ExClient.Client.Displayname) = False Then
                    Eachuser = Eachuser & Strings.Left(dgvGroupChatUsers(0, count).Value.trim, 6) & ","
                Else
                    username = True
                End If
            Next

            If username Then
                Eachuser = Eachuser & Strings.Left(ExClient.Client.Displayname, 6)

            Else
                Eachuser = Strings.Left(Eachuser, Eachuser.Length - 1)

            End If

            Return Eachuser
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub ChangeGroupChatTitle()
        Try
            ' Chat rooms keep the fixed title set by their constructor.
            If IsChatRoom Then Exit Sub

            ' Counts above three are capped at four rows, so a ten-member chat shows four names in
            ' its title.
            Dim usercount As Short = dgvGroupChatUsers.Rows.Count
            If usercount = 1 Then
                Me.Text = CreateTitle(1)
            ElseIf usercount = 2 Then
                Me.Text = CreateTitle(2)

            ElseIf usercount = 3 Then
                Me.Text = CreateTitle(3)

            ElseIf usercount > 3 Then
                Me.Text = CreateTitle(4)

            End If

            ' When sending is enabled the new title goes to the recent list; when disabled (one
            ' row or fewer, see DisableSend) the title is taken from the recent tab instead.
            If txtSend.Enabled Then
                frmUsers.ChangeGroupChatTitleinRecentList(Me.Text, Key)
            Else
                Me.Text = frmUsers.CreateGroupChatTitleforRecentTab(Key)
            End If

            ' In tabbed view the tab caption is updated; otherwise the title appears in the header
            ' label.
            If DEFAULTVIEW Then
                frmMain.TabCon.ChangeGroupChatTabTitle(Key, Me.Text)
            Else
                lblUserName.Text = Me.Text
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Events"
    Private Sub frmGroupChat_Initiate() Handles MyBase.Initiate
        MyBase.MasterInitiate()
    End Sub

    ''' <summary>
    ''' Load handler: sets header visuals, fills chat room members from storage, shows a pending
    ''' first message, sets tooltips and, for group chats, reads stored notification settings.
    ''' </summary>
    Private Sub frmChat_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            MouseWheelRedirector.Attach(dgvGroupChatUsers)
            pnlSplitter.Visible = False
            pnlTleft.AutoSize = False

            pnlTleft.Width = 110

            ' Icons start at 70% opacity; the MouseHover handlers switch to full opacity and
            ' MouseLeave restores it.
            LblAdd.Image = Modcommon.ChangeOpacity(My.Resources.add_user1, 0.7F)
            lblChatNotify1.Image = Modcommon.ChangeOpacity(My.Resources.Notifyon2, 0.7F)
            lblExit.Image = Modcommon.ChangeOpacity(My.Resources.exit3, 0.7F)

            ' Selection colour equals the background so the grid draws no selection highlight;
            ' highlighting comes from RenderCellText using the cell's mrow flag.
            dgvGroupChatUsers.DefaultCellStyle.SelectionBackColor = dgvGroupChatUsers.BackgroundColor

            If IsChatRoom Then
                ChangeNotificationImage()
                ' Rows are cleared here only for room id 0; AddChatRoomUsers also clears before
                ' refilling.
                If _chatRoomID = 0 Then
                    dgvGroupChatUsers.Rows.Clear()
                End If
                AddChatRoomUsers()
                dgvGroupChatUsers.Sort(New ListViewSorter)
                ' The first message passed to the chat room constructor is displayed only now,
                ' after members are loaded.
                If _defaultMessage IsNot Nothing Then
                    IncomingMessage(_defaultMessage, False, False)
                End If
            End If

            ' Headline and announce windows hide the member header entirely.
            If _messageType = MessageType.headline OrElse _messageType = MessageType.announce Then
                pnlgcTop.Visible = False
            End If

            pnlSplitter.Visible = False

            ToolTip1.SetToolTip(Me.lblUsers, Me.lblUsers.Text)
            ToolTip1.SetToolTip(Me.lblChatNotify1, ChangeLanguageForText("Notification"))
            ToolTip1.SetToolTip(Me.lblExit, ChangeLanguageForText("Exit Group Chat"))
            If IsChatRoom Then
                ToolTip1.SetToolTip(Me.LblAdd, ChangeLanguageForText("Manage"))
            Else
                ToolTip1.SetToolTip(Me.LblAdd, ChangeLanguageForText("Add User"))
            End If
            AddChatToolIcons()
            ChangeChatLanguage()
            If IsGroupChat Then
                GetGroupChatSettings()
                ' When LEAVE_GROUP_CHAT is set and notifications are on, the setting is written
                ' back to OMLOGDB.
                If LEAVE_GROUP_CHAT AndAlso IsNotification Then
                    UpdateNotification()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the global VIDEOCALL and VOICECALL flags, leaves the room if needed and unregisters
    ''' the form, then disposes any custom groups window opened from here.
    ''' </summary>
    Private Sub frmChat_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            VIDEOCALL = False : VOICECALL = False
            GChat_FormClosed()
            If _FrmCusgroup IsNot Nothing Then _FrmCusgroup.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared tail of the constructors: base Init, registration in Util.GroupChatForms, grid setup,
    ''' then joining the room. It reads Key, _needAddPresence and IsRecentTab, so callers set those
    ''' first.
    ''' </summary>
    Private Sub GchatInit()
        Try
            MyBase.Init()

            Try
                ' Only the first form for a key is registered; a second form for the same room is
                ' not added, and lookups such as the one in ProcessPresence keep finding the
                ' first.
                If Not Util.GroupChatForms.ContainsKey(Me.Key) Then
                    Util.GroupChatForms.Add(Me.Key, Me)
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            InitUserGrid()

            ' A recent tab whose chat is marked exited in OMLOGDB is reopened without sending a
            ' join presence.
            If Not Me.Key Is Nothing AndAlso Me._needAddPresence Then
                If Me.IsRecentTab Then
                    If OMLOGDB.IsExitGroupChat(Me.Key) Then Exit Sub

                End If
                EnterRoom()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub EnterRoom()
        Try
            Dim joinPresence As protocol.client.Presence = New protocol.client.Presence
            'send room join request
            Dim rosterJid As New Jid(Me.Key)
            rosterJid.Resource = _xmppCon.Displayname
            joinPresence.To = rosterJid
            joinPresence.AddChild(New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            If Me.IsRecentTab Then
                joinPresence.SetAttribute("recent", "1")
            End If
            If END_SEARCH_LOG OrElse _xmppCon.IsPeerClient Then
                _xmppCon.Send(joinPresence)
            Else
                joinPresence.SetAttribute("send", "1")
                ToDoTask.Add(_xmppCon, "SENDELEMENTS", joinPresence, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AddGroupChatTab(Optional ByVal msg As String = "", Optional ByVal tabimg As Image = Nothing, Optional activetab As Boolean = True)
        Try
            ' Adds a tab only in tabbed view and only when the tab control already holds at least
            ' one button. Group chats use the photo and Me.Text as caption; chat rooms (ImageKey
            ' 'ChatRoom') use the hash icon and '<title> - Chat Room' translated.
            If DEFAULTVIEW AndAlso frmMain.TabCon IsNot Nothing AndAlso frmMain.TabCon.TabButtonsCol.Count >= 1 Then

                If Not Me.ImageKey.Equals("ChatRoom") Then
                    tabimg = Me.lblPhoto.Image
                    frmMain.TabCon.AddChatTabButton(Me.Key, tabimg, Me.Text, False, "", Now, activetab, False, False)
                Else
                    tabimg = My.Resources.hash_22
                    frmMain.TabCon.AddChatTabButton(Me.Key, tabimg, String.Format("{0} - " + ChangeLanguageForText("Chat Room"), Chatroomtitle), False, "", Now, activetab, False, False)
                End If
                frmMain.TabCon.ResizeTabPanel()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub AddDynamicControls()
        _chatsplitter = New Splitter

        _chatsplitter.Dock = DockStyle.Left
        _chatsplitter.Width = 4
        Me.Controls.Add(_chatsplitter)

        _lvwroster = New ListView
        _lvwroster.Columns.Clear()
        _lvwroster.Items.Clear()
        _lvwroster.Dock = DockStyle.Left

        _lvwroster.View = View.Details
        _lvwroster.Columns.Add("Nickname", 100, HorizontalAlignment.Left)
        _lvwroster.Columns.Add("Status", 100, HorizontalAlignment.Left)
        _lvwroster.Columns.Add("Role", 100, HorizontalAlignment.Left)
        _lvwroster.Columns.Add("Affiliation", 100, HorizontalAlignment.Left)
        Me.Controls.Add(_lvwroster)
    End Sub

    ''' <summary>
    ''' Rebuilds the custom groups submenu. Each item's tag is a pipe-separated member list, the
    ''' group name when set or the server user id otherwise, always ending in a pipe. The caption
    ''' count is the split length minus one, so '12|Sales|' splits into three parts and shows 2. An
    ''' empty group list gets a single disabled 'None' item.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        Try

            Me.mnuChatGroups.DropDownItems.Clear()
            Dim Cgrouplist As List(Of OM.OMDB.DTO.CustomGroupUser)
            Dim cguser As OM.OMDB.DTO.CustomGroupUser
            Dim cglist As List(Of OM.OMDB.DTO.CustomGroup) = OMDB.GetCustomGroup
            Dim cgr As OM.OMDB.DTO.CustomGroup
            Dim d As String = String.Empty

            If cglist.Count = 0 Then
                Me.mnuChatGroups.DropDownItems.Add(New GroupToolStripMenuItem("None", "None", False, New EventHandler(AddressOf CustomGroupName_click)))

            End If

            For Each cgr In cglist
                Cgrouplist = OMDB.GetCustomGroupUsers(cgr.CustomGroupID)
                For Each cguser In Cgrouplist
                    If String.IsNullOrEmpty(cguser.GroupName) Then
                        d = d & CStr(cguser.ServerUserID) & "|"
                    Else
                        d = d & cguser.GroupName & "|"
                    End If

                Next
                Me.mnuChatGroups.DropDownItems.Add(New GroupToolStripMenuItem(d, cgr.CustomGroupName & " (" & d.Split(CChar("|")).Count - 1 & ")", False, New EventHandler(AddressOf CustomGroupName_click)))
                ' Reset so each group's tag lists only its own members.
                d = String.Empty
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a room presence to the member grid. The sender is the resource of From: in chat
    ''' rooms it goes through GetUser and is ignored when UserID gives Nothing; in group chats
    ''' GetUserByName is used. Known users are matched by Name. An unavailable presence for a listed
    ''' row removes it; a type with integer value -1 adds the user and stores them in OMLOGDB; any
    ''' other type returns without touching the UI. Both handled paths end by refreshing count, send
    ''' state and summary.
    ''' </summary>
    Public Sub ProcessPresence(ByVal pres As protocol.client.Presence)
        Try
            Dim dispName As String = pres.From.Resource
            Dim row As Integer
            Dim presUser As User
            If IsChatRoom Then
                If UserID(dispName) = Nothing Then
                    Exit Sub
                End If
                presUser = UserCollection.GetUser(dispName)
            Else
                presUser = UserCollection.GetUserByName(dispName)
            End If

            If presUser IsNot Nothing Then
                dispName = presUser.Name
            End If
            row = FindRow(dispName)
            If row > -1 Then
                If pres.Type = PresenceType.unavailable Then
                    Me.dgvGroupChatUsers.Rows.RemoveAt(row)
                    ChangeGroupChatTitle()
                    ' When only one row remains after the removal, CloseRD is called on the form
                    ' registered for the room's bare JID.
                    If Me.dgvGroupChatUsers.Rows.Count = 1 Then
                        CType(Util.GroupChatForms(pres.From.Bare), frmGroupChat).CloseRD("", dispName.ToString, False, False)
                    End If

                    ' The 'leave' attribute marks a voluntary leave; such a leave shows no 'left
                    ' the Chat' line below.
                    Dim userleft As Boolean = pres.HasAttribute("leave")

                    ' A presence about the signed-in user means this user is out of the room:
                    ' _removedByOthers stops GChat_FormClosed from sending another unavailable
                    ' presence, and the tab and form are closed.
                    If dispName.Equals(_xmppCon.Displayname) Then
                        _removedByOthers = True

                        If Not userleft AndAlso Not IsChatRoom Then
                            Try
                                If pres.SelectSingleElement("x") IsNot Nothing Then
                                    Dim uname As String = String.Empty
                                    If pres.SelectSingleElement("x").SelectSingleElement("item") IsNot Nothing AndAlso _
                                            pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement("actor") IsNot Nothing Then
                                        uname = UserCollection.GetUser(UserID(CType(pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement("actor"), RoomActor).Jid)).Name
                                        If Not String.IsNullOrEmpty(uname) Then
                                            uname = String.Format(" [{0}]", uname)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                LogData("ProcessPresence1", ex)
                            End Try
                        End If


                        ' Unregisters the form before the tab and window are closed.
                        GChat_FormClosed()
                        If DEFAULTVIEW Then
                            Dim tabb As TabButton = CType(frmMain.TabCon.TabButtonsCol(Me.Key), TabButton)
                            If tabb IsNot Nothing Then tabb.CloseTab(False)
                            Me.Close()
                        Else
                            Me.Close()
                        End If
                        Exit Sub
                    End If

                    If Not userleft Then
                        ' An 'operator' attribute makes the notice name the signed-in user instead
                        ' of the sender.
                        If pres.HasAttribute("operator") Then
                            dispName = _xmppCon.Displayname
                        End If
                        ShowMessageToRightSide(dispName.ToString & " " & ChangeLanguageForText("left the Chat"))


                    End If

                End If

            ElseIf CInt(pres.Type) = -1 Then
                ' A missing resource becomes an empty name so AddUserToGrid and the log entry
                ' receive a string.
                If dispName Is Nothing Then dispName = String.Empty
                AddUserToGrid(dispName)

                OMLOGDB.AddGroupChatUser(New OM.OMDB.DTO.GroupChatUser() With {.GroupChatKey = Key, .DisplayName = dispName, .CreatedDate = Now})
            Else
                Exit Sub
            End If

            SetTotalMembers()
            DisableSend()
            ChangeUserNameList()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one member row unless the trimmed name is already present. The row gets height 20, a
    ''' status icon (the plain online icon for unknown users and API group chats), the user id when
    ''' known, Key as tag, and a colour from Gcolorarr.
    ''' </summary>
    Private Sub AddUserToGrid(ByVal displayName As String)
        Try
            Dim row As Short
            If displayName Is Nothing Then displayName = String.Empty

            If IsNameExists(displayName) Then Exit Sub


            row = dgvGroupChatUsers.Rows.Count
            Dim rw As String() = {"   " & displayName}
            dgvGroupChatUsers.Rows.Add(rw)
            dgvGroupChatUsers.Rows.Item(row).Height = 20
            dgvGroupChatUsers.RowTemplate.Height = 20

            dgvGroupChatUsers(0, row).ReadOnly = True
            Dim Etac As TextAndImageCell
            Etac = dgvGroupChatUsers(0, row)

            Dim usr As User = UserCollection.GetUserByName(displayName)
            If usr IsNot Nothing AndAlso Not IsAPIGroupChat Then
                Etac.Image = GetStatusImage(usr)
                Etac.UserId = CInt(usr.UserId.ToString)
            Else
                Etac.Image = My.Resources.useronline1
            End If

            Etac.Tag = Me.Key
            ' Colour index: with up to five rows it is rows minus one (first member 0, fifth 4);
            ' above five it is rows Mod 5, so the sixth gets 1, the seventh 2 and the tenth 0. A
            ' name keeps the colour it first received.
            If Not (Gcolor.ContainsKey(displayName)) Then
                If (dgvGroupChatUsers.Rows.Count > 5) Then
                    Gcolor.Add(displayName, Gcolorarr(dgvGroupChatUsers.Rows.Count Mod 5))
                Else
                    Gcolor.Add(displayName, Gcolorarr(dgvGroupChatUsers.Rows.Count - 1))
                End If
            End If
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Singular 'Member' only for exactly one row; any other count, zero included, uses the plural.
    ''' </summary>
    Private Sub SetTotalMembers()
        Try
            If dgvGroupChatUsers.Rows.Count = 1 Then
                Me.lblTotal.Text = dgvGroupChatUsers.Rows.Count & " " & ChangeLanguageForText("Member")

            Else
                Me.lblTotal.Text = dgvGroupChatUsers.Rows.Count & " " & ChangeLanguageForText("Members")

            End If
            pnlSplitter.Width = pnlSplitter.Width
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Compares trimmed first-cell values with name exactly, so case and inner spaces matter.
    ''' </summary>
    Private Function IsNameExists(ByVal name As String) As Boolean
        Dim found As Boolean
        Try
            If dgvGroupChatUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value.ToString.Trim.Equals(name)).FirstOrDefault IsNot Nothing Then
                found = True
            Else
                found = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return found
    End Function


    Private Function IsShowingEllipsis(ByVal label As Label) As Boolean
        Return label.PreferredWidth > label.DisplayRectangle.Width
    End Function

    ''' <summary>
    ''' Builds the header summary of member names, then refreshes the title. One row gives the name,
    ''' two give 'A and B'; longer lists are joined with ', ' and ' and ' before the last name, then
    ''' cut down when the measured text is wider than twice the label width.
    ''' </summary>
    Private Sub ChangeUserNameList()
        Dim userNames As String = String.Empty
        Dim i As Short = 0
        Dim tot As Short = dgvGroupChatUsers.Rows.Count


        Try
            lblUsers.Text = String.Empty
            If tot = 1 Then

                lblUsers.Text = dgvGroupChatUsers(0, 0).Value.trim
            ElseIf tot = 2 Then
                lblUsers.Text = dgvGroupChatUsers(0, 0).Value.Trim & " " & ChangeLanguageForText("and") & " " & dgvGroupChatUsers(0, 1).Value.Trim

            Else
                Dim row As DataGridViewRow
                For Each row In dgvGroupChatUsers.Rows
                    i += 1
                    ' i is 1-based, so i = tot-1 is the second-to-last row and is followed by '
                    ' and ' instead of a comma; with A, B, C, D the text becomes 'A, B, C and D, '
                    ' before the final two characters are trimmed.
                    If i = tot - 1 Then
                        lblUsers.Text = lblUsers.Text & dgvGroupChatUsers(0, row.Index).Value.Trim & " " & ChangeLanguageForText("and") & " "
                    Else
                        lblUsers.Text = lblUsers.Text & dgvGroupChatUsers(0, row.Index).Value.Trim & ", "
                    End If

                    Dim g As Graphics
                    Dim szTextp As SizeF
                    g = Me.lblUsers.CreateGraphics
                    Using g
                    Dim szText As SizeF
                    szTextp = g.MeasureString(" " & ChangeLanguageForText("and") & " " & ChangeLanguageForText("more"), lblUsers.Font)
                    szText = g.MeasureString(lblUsers.Text, lblUsers.Font)

                    ' Checked after each appended name: once the text exceeds two label widths,
                    ' names are removed from the end until the text plus ' and more' plus 30
                    ' pixels fits.
                    If szText.Width > 0 AndAlso lblUsers.Width > 0 AndAlso szText.Width > lblUsers.Width * 2 Then
                        Dim m As Integer = row.Index
                        Dim nn As Integer = 0

                        ' Example: ten rows, overflow found at i = 6 with 'A, B, C, D, E, F, '. If
                        ' removing F and E is enough, nn = 2, the trailing ', ' is cut and the
                        ' text ends 'A, B, C, D and 6 more', since 10 - (6 - 2) = 6.
                        While szText.Width + szTextp.Width + 30 > lblUsers.Width * 2
                            ' Any ' and ' already inserted is turned back into ', ' so the Replace
                            ' below can strip that name too.
                            If lblUsers.Text.Contains(" " & ChangeLanguageForText("and") & " ") Then
                                lblUsers.Text = lblUsers.Text.Replace(" " & ChangeLanguageForText("and") & " ", ", ")
                            End If
                            ' m below zero means every listed name has been removed, so the loop
                            ' stops instead of indexing before the first row.
                            If m < 0 Then Exit While
                            lblUsers.Text = lblUsers.Text.Replace(dgvGroupChatUsers(0, m).Value.Trim & ", ", "")
                            m -= 1
                            nn += 1

                            szText = g.MeasureString(lblUsers.Text, lblUsers.Font)

                        End While

                        If lblUsers.Text.Length > 0 Then

                            lblUsers.Text = Mid(lblUsers.Text, 1, lblUsers.Text.Length - 2)
                            lblUsers.Text = lblUsers.Text & " " & ChangeLanguageForText("and") & " " & dgvGroupChatUsers.Rows.Count - (i - nn) & " " & ChangeLanguageForText("more")

                        End If

                        Exit For
                    End If
                    End Using
                Next
                ' Without truncation the trailing ', ' is removed; a truncated summary already
                ' ends in 'more'.
                If lblUsers.Text.Length > 0 AndAlso lblUsers.Text.Contains(" " & ChangeLanguageForText("more")) = False Then
                    lblUsers.Text = Mid(lblUsers.Text, 1, lblUsers.Text.Length - 2)
                End If
            End If

            ChangeGroupChatTitle()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the room only for a group chat that was not ended by others and has at most one
    ''' member in _usersCount, then unregisters the form. Chat rooms are never left here.
    ''' </summary>
    Private Sub GChat_FormClosed()
        Try
            If Me.Key Is Nothing Then Exit Sub

            If Me._removedByOthers = False AndAlso Not IsChatRoom AndAlso GetUsersCount() <= 1 Then
                ExitGroupChat()
            End If

            Util.GroupChatForms.Remove(Me.Key)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends an unavailable presence to the full send JID, which is how an occupant leaves an XMPP
    ''' room.
    ''' </summary>
    Private Sub ExitGroupChat()
        Try
            Dim pres As New Packet.protocol.client.Presence
            pres.To = _sendKey
            pres.Type = PresenceType.unavailable
            _xmppCon.Send(pres)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub ShowLogforGroupChat(ByVal ckey As String)

    End Sub

    Private Sub ConvertChatToGroupChat()
        Dim roomKey As Jid = Modcommon.CreateRoomKey(Me._xmppCon)

        Dim tmp As New frmGroupChat(_xmppCon, roomKey, Me._sendKey, True, False)
        My.Forms.frmMain.ShowDetailForm(tmp, False)
    End Sub

    Public Function FinditemInListview(ByVal lsv As ListView, ByVal str As String) As ListViewItem
        Try
            For Each l As ListViewItem In lsv.Items
                If (l.Text.Trim.Equals(str.Trim)) Then Return l
            Next

            Return Nothing
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the group submenu from all users sorted by name: a group is listed once, when a user
    ''' of it is found who is not offline, not hidden by Actions.CheckHideUser, and whose group has
    ''' at least one user. The caption count comes from GroupCollection, not from the filtered
    ''' users. The custom groups submenu is rebuilt afterwards.
    ''' </summary>
    Private Sub ShowAllUsersInMenu()
        Dim init As Boolean = True
        Me.mnuUsers.DropDownItems.Clear()
        Me.mnuGroups.DropDownItems.Clear()
        Dim UserList As New List(Of UserInfo)(UserCollection.GetUsers)

        UserList.Sort(Function(x, y) x.Name.CompareTo(y.Name))
        For Each usr As UserInfo In UserList
            If usr.UserStatus <> UserStatus.Offline AndAlso Actions.CheckHideUser(CInt(usr.UserId), usr.Groupname) = False _
            AndAlso GroupCollection.GetGroup(usr.Groupname).UsersListCount > 0 Then

                init = True
                For Each Mnu In Me.mnuGroups.DropDownItems
                    ' Each item keeps its group name in Tag, which is how a group already listed
                    ' is detected.
                    If (Mnu.Tag.Equals(usr.Groupname)) Then init = False : Exit For
                Next

                If init Then
                    Me.mnuGroups.DropDownItems.Add(New GroupToolStripMenuItem(usr.Groupname, usr.Groupname & " (" & GroupCollection.GetGroup(usr.Groupname).UsersListCount & ")", False, New EventHandler(AddressOf GroupName_click)))

                End If

            End If
        Next
        LoadCustomGroupsMenu()
    End Sub


    ''' <summary>
    ''' Removes the row chosen by the last mouse-down: sends an admin IQ setting that nickname's
    ''' role to none with reason 'Removed', the multi-user chat way to kick an occupant, then
    ''' removes the row locally without waiting for the server's presence. The signed-in user's own
    ''' row is never removed.
    ''' </summary>
    Private Sub RemoveUser()
        Try

            Dim _selectedusernamevalue As TextAndImageCell = CType(dgvGroupChatUsers(0, Me._selrow), TextAndImageCell)
            If _selectedusernamevalue Is Nothing Then Exit Sub

            If _selectedusernamevalue.Value.Trim().Equals(_xmppCon.Displayname) Then Exit Sub
            dgvGroupChatUsers(0, _selrow).Selected = False

            Dim removeIq As New protocol.client.IQ
            removeIq.From = _sendKey
            removeIq.To = New Jid(Me.Key)
            removeIq.Type = protocol.client.IqType.set
            Dim adminQuery As New protocol.iq.Admin
            adminQuery.AddItem(New protocol.iq.AdminItem With {.Nickname = _selectedusernamevalue.Value.Trim, .Role = protocol.iq.RoomRole.none, .Reason = "Removed"})

            removeIq.AddChild(adminQuery)
            _xmppCon.Send(removeIq)
            Me.dgvGroupChatUsers.Rows.RemoveAt(Me._selrow)
            SetTotalMembers()
            ChangeGroupChatTitle()
            ' The name summary is rebuilt only while the member panel is closed, since only then
            ' is lblUsers shown.
            If Me.pnlSplitter.Visible = False Then
                ChangeUserNameList()
            End If

            DisableSend()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Switches the input area by member count: with one row or fewer, sending is disabled, the box
    ''' turns grey and the tools and bell are hidden, and a recent tab also hides LblAdd. With more
    ''' rows everything returns and LblAdd follows _showmanage.
    ''' </summary>
    Public Sub DisableSend()
        Try
            If Me.dgvGroupChatUsers.RowCount <= 1 Then
                txtSend.ReadOnly = True
                txtSend.Enabled = False
                If Me.IsRecentTab Then
                    Me.LblAdd.Visible = False
                End If
                Me.pnlNotify.Visible = False
                txtSend.BackColor = Color.FromArgb(248, 248, 248)

                pnlChatToolContainer.Visible = False
            Else
                Me.LblAdd.Visible = Me._showmanage
                txtSend.ReadOnly = False
                pnlNotify.Visible = True
                txtSend.Enabled = True
                txtSend.BackColor = Color.White
                pnlChatToolContainer.Visible = True

            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub UserName_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As DynamicToolStripMenuItem = DirectCast(sender, DynamicToolStripMenuItem)
        If Not item.Tag.ToString.Equals(_xmppCon.MyJid.ToString) Then
            If item.Checked = True Then
                InviteUser(CType(item.Tag, Jid))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Sends call invitations to one user. A voice picture tagged 'G' sends a notice with cmd 56
    ''' and the RDVC channel; otherwise a video picture tagged 'G' sends cmd 55 and the RDV channel.
    ''' Independently, when RD exists a further notice with cmd 54 carries the RD channel. Each adds
    ''' chatroom='1' in chat rooms. Exceptions are ignored.
    ''' </summary>
    Private Sub InviteVideoforGC(toUserKey As Jid)
        Try

            Dim msg As New Packet.protocol.client.Message

            If Me.picVoiceChat.Tag.Equals("G") Then

                msg.Type = protocol.client.MessageType.notice
                msg.To = toUserKey

                msg.SetAttribute("cmd", 56)
                msg.SetAttribute("R", "1")
                ' gkey is the room's bare JID here, while the RD notice below passes the full
                ' _sendKey.
                msg.SetAttribute("gkey", Me._sendKey.Bare)
                msg.SetAttribute("K", RDVC.Jchannel)
                If IsChatRoom Then

                    msg.SetAttribute("chatroom", "1")
                End If
                _xmppCon.Send(msg)

            ElseIf Me.picVideoChat.Tag.Equals("G") Then

                msg.Type = protocol.client.MessageType.notice
                msg.To = toUserKey

                msg.SetAttribute("cmd", 55)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", Me._sendKey.Bare)
                msg.SetAttribute("K", RDV.Jchannel)
                If IsChatRoom Then

                    msg.SetAttribute("chatroom", "1")
                End If
                _xmppCon.Send(msg)

            End If
            If Not RD Is Nothing Then
                msg = New Packet.protocol.client.Message
                msg.Type = protocol.client.MessageType.notice
                msg.To = toUserKey

                msg.SetAttribute("cmd", 54)
                msg.SetAttribute("D", "1")
                msg.SetAttribute("gkey", Me._sendKey)
                msg.SetAttribute("K", RD.Jchannel)
                If Me.IsChatRoom Then

                    msg.SetAttribute("chatroom", "1")
                End If
                _xmppCon.Send(msg)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Invites a user with a multi-user chat invite element inside an x child, sent to the room
    ''' bare JID, naming toUserKey as invitee and own JID as sender. For an invitee known to be
    ''' Offline or Mobile2 the display name is added as dname. Call invitations follow through
    ''' InviteVideoforGC.
    ''' </summary>
    Public Sub InviteUser(ByVal toUserKey As Jid)
        Try
            Dim invitee As LUser = UserCollection.GetUser(UserID(toUserKey))
            Dim msg As New Packet.protocol.client.Message()
            Dim GroupJid As New Jid(Key)
            ' Resource cleared so the invite is addressed to the room rather than to an occupant.
            GroupJid.Resource = Nothing
            msg.To = GroupJid

            Dim x As New Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}

            Dim inviteItem As New Packet.protocol.iq.Invite
            inviteItem.To = toUserKey
            inviteItem.From = ExClient.Client.MyJid
            inviteItem.Reason = String.Empty

            x.AddChild(inviteItem)
            msg.AddChild(x)

            If invitee IsNot Nothing Then
                If invitee.UserStatus = UserStatus.Offline OrElse invitee.UserStatus = UserStatus.Mobile2 Then
                    msg.SetAttribute("dname", invitee.Name)
                End If
            End If

            _xmppCon.Send(msg)
            Me.InviteVideoforGC(toUserKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites every user whose group name equals the clicked item's tag and who has no row yet;
    ''' FindRow returns -1 when the name is absent.
    ''' </summary>
    Private Sub GroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As GroupToolStripMenuItem = DirectCast(sender, GroupToolStripMenuItem)
        Dim UserList As New List(Of UserInfo)(UserCollection.GetUsers)
        For Each usr As UserInfo In UserList
            If usr.Groupname.Equals(item.Tag) AndAlso FindRow(usr.Name) < 0 Then
                InviteUser(usr.JKey)
            End If


        Next
    End Sub

    ''' <summary>
    ''' Splits the item's tag on pipes, dropping the empty part after the trailing pipe, and invites
    ''' users whose id or group name is in it and who have no row. The 'None' item is skipped.
    ''' </summary>
    Private Sub CustomGroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)

        If Not item.Text = "None" Then
            Dim UserList As New List(Of UserInfo)(UserCollection.GetUsers)
            Dim x() As String = item.Tag.ToString.Split(New Char() {CChar("|")}, StringSplitOptions.RemoveEmptyEntries)
            For Each usr As UserInfo In UserList
                If Array.IndexOf(x, usr.UserId.ToString) > -1 OrElse Array.IndexOf(x, usr.Groupname) > -1 Then
                    If FindRow(usr.Name) < 0 Then
                        InviteUser(usr.JKey)
                    End If
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Linear search by exact display name over UserServices; returns Nothing when no user matches.
    ''' </summary>
    Private Function GetUserKey(ByVal name As String) As Jid
        Dim UserList As List(Of UserInfo) = UserServices.GetUserList()
        For Each usr As UserInfo In UserList
            If usr.Name = name Then
                Return usr.JKey
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Invites every user of the named group except the signed-in user, compared by UserId.
    ''' </summary>
    Public Sub InviteGroup(gname As String)
        Try
            Dim usrs As List(Of UserInfo) = (From u As UserInfo In UserServices.GetUserList() Where u.Groupname = gname).ToList()
            For Each usr As UserInfo In usrs
                If usr.UserId <> _xmppCon.UserId Then
                    InviteUser(usr.JKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "UserMenu Items sub"
    ''' <summary>
    ''' Maps status to the grid icon: Online, Mobile2 and Offline have their own images; every other
    ''' status uses the idle image.
    ''' </summary>
    Private Function GetStatusImage(ByVal guser As LUser) As Image
        If guser.UserStatus = UserStatus.Online Then
            Return My.Resources.useronline1
        ElseIf guser.UserStatus = UserStatus.Mobile2 Then
            Return GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Offline Then
            Return My.Resources.useroffline1
        Else
            Return My.Resources.useridle3
        End If
    End Function
#End Region

#Region "GroupChatUserList Menu Sub"
    ''' <summary>
    ''' Toggles the member panel from the count label or its arrow. Opening shows the grid panel at
    ''' pnlTleft width and hides the summary; closing hides it and rebuilds the summary. Group chats
    ''' are re-sorted with ListViewSorter on each click, and LblAdd is shown only when management is
    ''' allowed and this is not a recent tab.
    ''' </summary>
    Private Sub lblGcImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTotal.Click, lblTotalArr.Click
        Try
            dgvGroupChatUsers.ClearSelection()

            If IsGroupChat Then
                dgvGroupChatUsers.Sort(New ListViewSorter)
            End If
            If Me._showmanage = False Then
                Me.LblAdd.Visible = False
            Else
                If Not Me.IsRecentTab Then
                    Me.LblAdd.Visible = True
                End If
            End If

            If pnlSplitter.Visible = False Then
                lblTotalArr.Image = My.Resources.arrow1
                lblUsers.Text = String.Empty
                lblTotalArr.Padding = New Padding(2, 6, 0, 0)
                pnlExit.Visible = True
                PnlHRight.Visible = True
                pnlSplitter.Width = pnlTleft.Width
                lblUsers.Visible = False
                pnlSplitter.Visible = True
            Else
                lblUsers.Visible = True
                pnlTRight.Visible = True
                lblTotalArr.Image = My.Resources.arrowb
                PnlHRight.Visible = False
                pnlSplitter.Visible = False
                lblTotalArr.Padding = New Padding(2, 3, 0, 0)
                ChangeUserNameList()

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends chosen files to the room: each file is logged in the recent tab as 'own name: file
    ''' name' and handed to a FileWorker with a FileTransfer addressed to the room's bare JID.
    ''' DoEvents between files lets the window process messages while the loop runs.
    ''' </summary>
    Private Sub picFileSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles picFileSend.Click
        Try
            Dim openDialog As New OpenFileDialog

            openDialog.Multiselect = True
            If openDialog.ShowDialog = DialogResult.OK Then
                Dim totusers As Short = dgvGroupChatUsers.Rows.Count - 1, sendJid As Jid = New Jid(_sendKey.Bare)

                For Each filename As String In openDialog.FileNames
                    frmUsers.ChangeRecentTabUserGrid(Key, True, String.Format("{0}: {1}", ExClient.Client.Displayname,
                                                                IO.Path.GetFileName(filename)), IsGroupChat, IsChatRoom,
                                                                True, False, ExClient.Client.Displayname, False, "", False)

                    Dim fobj As New OM.File.FileTransfer()
                    fobj.Init(sendJid, filename, "", False, "", IsChatRoom, "", "", 1S, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "")

                    Dim worker As New FileWorker(Me, fobj, "", False, #1/1/1900#)
                    Windows.Forms.Application.DoEvents()
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remembers the row under the mouse for removal and shows the remove menu on right-click.
    ''' Ignored in chat rooms and once the chat document has text. The previous row's highlight flag
    ''' is cleared first, and the own row gets no menu.
    ''' </summary>
    Private Sub dgvGroupChatUsers_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvGroupChatUsers.MouseDown
        Try
            If Me.IsChatRoom Then Exit Sub

            If String.IsNullOrEmpty(webChat.Document.Body.InnerText) Then
                Dim prevSelectedRow As Short = CShort(Me._selrow)
                Dim p As Point = New Point(e.X, e.Y)
                _selrow = dgvGroupChatUsers.HitTest(p.X, p.Y).RowIndex

                Me.DeselectedPreviousRow(prevSelectedRow)
                If Me._selrow = -1 Then Exit Sub

                Dim _selectedusername As TextAndImageCell = CType(dgvGroupChatUsers(0, Me._selrow), TextAndImageCell)

                If _selectedusername.Value.Trim.Equals(_xmppCon.Displayname) Then
                    mnuRemoveUser.Hide()
                    Exit Sub
                End If

                If e.Button = Windows.Forms.MouseButtons.Right Then
                    _selectedusername.mrow = True
                    mnuRemoveUser.Show(dgvGroupChatUsers, e.X, e.Y)
                End If

                dgvGroupChatUsers.Invalidate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the highlight flag on the previously chosen row; -1 or an index no longer in the grid
    ''' after removals is ignored.
    ''' </summary>
    Private Sub DeselectedPreviousRow(ByVal prevSelectedRow As Short)
        Try
            If prevSelectedRow = -1 OrElse dgvGroupChatUsers.Rows.Count <= prevSelectedRow Then Exit Sub
            Dim _prevSelectedUsername As TextAndImageCell = CType(dgvGroupChatUsers(0, CInt(prevSelectedRow)), TextAndImageCell)

            If _prevSelectedUsername Is Nothing Then Exit Sub
            _prevSelectedUsername.mrow = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuRemoveU_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveU.Click
        RemoveUser()
    End Sub


    ''' <summary>
    ''' Opens the custom groups editor for this chat room by title and id; the form is kept in
    ''' _FrmCusgroup so FormClosed can dispose it.
    ''' </summary>
    Private Sub EditChatroom()
        _FrmCusgroup = New frmCustomGroups(False, True, "", Me.Chatroomtitle, CInt(_chatRoomID), True)
        _FrmCusgroup.StartPosition = FormStartPosition.CenterScreen
        _FrmCusgroup.Show()
    End Sub

    Private Sub LblAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LblAdd.Click
        ' Group chats show the invite menu at LblAdd; chat rooms open the room editor instead.
        If IsGroupChat Then
            ShowAllUsersInMenu()
            mnuGroupChat.Show(LblAdd, New Point(-50, 30))
        Else
            EditChatroom()
        End If
    End Sub

    Private Sub lblTotal_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTotal.MouseMove
        If Me.pnlSplitter.Visible Then
            Me.dgvGroupChatUsers.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The summary depends on label width, so it is rebuilt on resize unless the window is
    ''' minimized or the summary is empty.
    ''' </summary>
    Private Sub frmChat_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState <> FormWindowState.Minimized AndAlso Not lblUsers.Text.Trim.Equals("") Then
            ChangeUserNameList()
        End If
    End Sub

    Private Sub lblUsers_MouseHover(sender As Object, e As EventArgs) Handles lblUsers.MouseHover
        Try
            ToolTip1.SetToolTip(Me.lblUsers, Me.lblUsers.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuUsers_Click(sender As Object, e As EventArgs) Handles mnuUsers.Click
        ' Opens the custom groups editor for this group chat's key, kept in _FrmCusgroup for
        ' disposal on close.
        _FrmCusgroup = New frmCustomGroups(False, False, Me.Key, "", 0, False)
        _FrmCusgroup.StartPosition = FormStartPosition.CenterScreen
        _FrmCusgroup.Show()
    End Sub

    ''' <summary>
    ''' Reloads chat room members from OMDB, replacing all rows. Before clearing it notes the own
    ''' row's index and the current summary, used to tell new members from earlier ones during a
    ''' call. Each member known to UserCollection gets a row with tag 'U', role, id and status icon;
    ''' an own role of 'M' hides management. Count, send state and summary are refreshed per member,
    ''' and ChangeChatLanguage applies visibility at the end.
    ''' </summary>
    Public Sub AddChatRoomUsers()
        Try
            Dim ListU As List(Of OM.OMDB.DTO.ChatRoomUser)
            Dim dbUser As OM.OMDB.DTO.ChatRoomUser
            Dim roomUser As User
            Dim Lvi As ListViewItem
            Dim roleManage As String
            Dim i As Integer
            Dim usrFirstIndex As Integer = -1
            Dim userAlreadyAdded As String
            Try
                ' If no row matches, f is Nothing, the exception is swallowed and usrFirstIndex
                ' stays -1.
                Dim f As DataGridViewRow = (From r As DataGridViewRow In dgvGroupChatUsers.Rows Where r.Cells(0).Value.Trim.ToString.Equals(ExClient.Client.Displayname)).FirstOrDefault
                usrFirstIndex = f.Index
            Catch ex As Exception
            End Try
            ' Snapshot of the summary from before the reload; names found in it count as already
            ' present.
            userAlreadyAdded = lblUsers.Text
            dgvGroupChatUsers.Rows.Clear()
            ListU = OMDB.GetChatRoomUsers(_chatRoomID)
            For Each dbUser In ListU
                Lvi = New ListViewItem
                roomUser = UserCollection.GetUser(dbUser.ServerUserID)
                If roomUser IsNot Nothing Then
                    If roomUser.Name.Equals(ExClient.Client.Displayname) Then
                        If dbUser.Role = "M" Then
                            _showmanage = False
                        Else
                            _showmanage = True
                        End If
                    End If
                    i = dgvGroupChatUsers.Rows.Count
                    Dim rw As String() = {"   " & roomUser.Name}
                    dgvGroupChatUsers.Rows.Add(rw)
                    dgvGroupChatUsers.Rows.Item(i).Height = 20
                    dgvGroupChatUsers.RowTemplate.Height = 20

                    dgvGroupChatUsers(0, i).ReadOnly = True
                    Dim etac As TextAndImageCell
                    etac = dgvGroupChatUsers(0, i)
                    etac.Image = GetStatusImage(roomUser)
                    etac.Tag = "U"
                    etac.UserId = CInt(UserID(roomUser.Key))
                    etac.role = dbUser.Role
                    etac.status = UserStatus.Online
                    etac.ToolTipText = String.Empty
                    If Not (Gcolor.ContainsKey(roomUser.Name)) Then
                        If (dgvGroupChatUsers.Rows.Count > 5) Then
                            Gcolor.Add(roomUser.Name, Gcolorarr(dgvGroupChatUsers.Rows.Count Mod 5))
                        Else
                            Gcolor.Add(roomUser.Name, Gcolorarr(dgvGroupChatUsers.Rows.Count - 1))
                        End If
                    End If
                    SetTotalMembers()
                    DisableSend()
                    'invite user only you join first in chat room
                    If VOICECALL OrElse VIDEOCALL OrElse (Not RD Is Nothing) Then
                        'when user join you chat room don't invite they user again for voicechat and webcam
                        If userAlreadyAdded.Contains(roomUser.Name + ",") OrElse userAlreadyAdded.Contains(roomUser.Name + " " + ChangeLanguageForText("and")) OrElse userAlreadyAdded.Contains(ChangeLanguageForText("and") + " " + roomUser.Name) Then
                            ' For a member already in the summary during a voice call whose RDVC
                            ' session lists them, the icon becomes the voice icon and tag 'VC'
                            ' marks the row for RemoveVoiceChatIcon.
                            If VOICECALL Then
                                If RDVC.CheckUserExists(roomUser.Name) Then
                                    CType(Me.dgvGroupChatUsers(0, i), TextAndImageCell).Image = My.Resources.voice_chat_small
                                    CType(Me.dgvGroupChatUsers(0, i), TextAndImageCell).Tag = "VC"
                                End If
                            End If
                        ElseIf usrFirstIndex = 0 Then
                            ' New members are invited to calls only when the own row was first
                            ' before the reload (index 0).
                            InviteVideoforGC(roomUser.JKey)
                        End If

                    End If
                    ChangeUserNameList()
                End If
            Next
            ChangeChatLanguage()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

    Private Sub frmGroupChat_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged

    End Sub

    ''' <summary>
    ''' Sets a member's role in the cell and in OMDB by user id, then repaints.
    ''' </summary>
    Private Sub SetRoleToListItem(r As Integer, ByVal role As String)
        CType(dgvGroupChatUsers(0, r), TextAndImageCell).role = role
        OMDB.UpdateChatRoomUserRole(Me._chatRoomID, CType(dgvGroupChatUsers(0, r), TextAndImageCell).UserId, role)
        dgvGroupChatUsers.Refresh()
    End Sub

    ''' <summary>
    ''' Both role menus apply to every selected row, then run ChatRoom.SendChatRoomForm with Key on
    ''' a thread pool thread.
    ''' </summary>
    Private Sub mnuremoveadmin_Click(sender As Object, e As EventArgs) Handles mnuremoveadmin.Click
        For Each row As DataGridViewRow In dgvGroupChatUsers.SelectedRows
            SetRoleToListItem(row.Index, "M")
        Next
        ThreadPool.QueueUserWorkItem(AddressOf ChatRoom.SendChatRoomForm, Key)
    End Sub

    Private Sub mnuAdmin_Click(sender As Object, e As EventArgs) Handles mnuAdmin.Click
        For Each row As DataGridViewRow In dgvGroupChatUsers.SelectedRows
            SetRoleToListItem(row.Index, "A")

        Next
        ThreadPool.QueueUserWorkItem(AddressOf ChatRoom.SendChatRoomForm, Key)
    End Sub

    Private Sub mnuAdmin_VisibleChanged(sender As Object, e As EventArgs) Handles mnuAdmin.VisibleChanged

    End Sub

    ''' <summary>
    ''' Restores the status icon for rows tagged 'VC'; a row whose tag is not set throws on Equals
    ''' and is skipped by the inner Catch.
    ''' </summary>
    Public Sub RemoveVoiceChatIcon()
        Try
            For Each row As Object In dgvGroupChatUsers.Rows
                Try
                    If row.Cells(0).Tag.Equals("VC") Then
                        CType(dgvGroupChatUsers(0, row.Index), TextAndImageCell).Image = GetStatusImage(UserCollection.GetUserByName(row.Cells(0).Value.Trim.ToString))

                    End If
                Catch ex As Exception

                End Try
            Next

            dgvGroupChatUsers.Refresh()

        Catch ex As Exception

        End Try

    End Sub

#Region "ListviewImage grid event"
    Private Sub RenderCellText(color1 As Color, color2 As Color, e As DataGridViewCellPaintingEventArgs, dgv As DataGridView, search As Boolean
                               )
        ' Custom paint for a member cell: a dotted border and light fill when mrow is set by
        ' mouse-over or the context menu, otherwise the row's default colours are reset. The icon
        ' goes at x+4, y+4, or y+7 for icons at most 5 pixels high; text starts at x+5, and the
        ' three leading spaces stored in each value move the name past the icon.
        Try

            Dim celData As String = e.FormattedValue.ToString
            Dim len = celData.Length()
            Dim textSize As SizeF

            Try
                Dim p As Point
                If CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell).mrow Then


                    Using p1 As Pen = New Pen(ColorTranslator.FromHtml("#a6c2e4"))
                        p1.DashStyle = DashStyle.Dot


                        Using b1 As Brush = New LinearGradientBrush(e.CellBounds, ColorTranslator.FromHtml("#e5f1fe"), ColorTranslator.FromHtml(" #e5f1fe"), LinearGradientMode.Vertical)
                            e.Graphics.DrawRectangle(p1, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
                            e.Graphics.FillRectangle(b1, New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 2, e.CellBounds.Height - 2))
                        End Using
                    End Using

                Else
                    dgv.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(247, 250, 253)
                    dgv.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.Black
                End If
                If CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell).Image.Height > 5 Then
                    e.Graphics.DrawImageUnscaled(CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell).Image, e.CellBounds.X + 4, e.CellBounds.Y + 4)
                Else
                    e.Graphics.DrawImageUnscaled(CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell).Image, e.CellBounds.X + 4, e.CellBounds.Y + 7)
                End If
                p = New Point(e.CellBounds.X + 5, e.CellBounds.Y + 2)

                If IsGroupChat Then
                    TextRenderer.DrawText(e.Graphics, celData, dgvGroupChatUsers.Font, p, Color.Black)
                Else
                    TextRenderer.DrawText(e.Graphics, celData, dgvGroupChatUsers.Font, p, System.Drawing.Color.Black)


                End If

            Catch ex As Exception
                LogData("RenderCellText1", ex)
            End Try

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the index of the first row whose trimmed value equals the given name, or -1.
    ''' </summary>
    Public Function FindRow(ByVal group As String) As Integer
        Try
            Dim row As DataGridViewRow = (From r As DataGridViewRow In dgvGroupChatUsers.Rows Where r.Cells(0).Value.ToString.Trim.Equals(group)).FirstOrDefault
            If row IsNot Nothing Then
                Return row.Index
            Else
                Return -1
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub dgvUsers_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvGroupChatUsers.CellPainting
        ' The grid paints background, border and selection but not the content foreground;
        ' RenderCellText then draws icon and text, and Handled stops the default painting.
        e.Paint(e.CellBounds, (DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground))
        Try
            RenderCellText(Color.Black, Color.Gray, e, CType(sender, DataGridView), False)
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a drop from the user list, whose text is left in USER_GRIDVIEW_DRAG_OVER. The first
    ''' field split by TEXT_SEPARATOR is a user name, or a group caption such as 'Sales (5)' when it
    ''' contains ' (' and no user has that name. For a group, Mid up to two characters before '('
    ''' yields 'Sales' (InStr gives 7, length 5). Other selected users are invited too, then the
    ''' selection and drag text are cleared.
    ''' </summary>
    Private Sub dgvUsers_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvGroupChatUsers.DragDrop

        Try
            If IsChatRoom Then Exit Sub

            If String.IsNullOrEmpty(USER_GRIDVIEW_DRAG_OVER) Then Exit Sub

            Dim str As String() = USER_GRIDVIEW_DRAG_OVER.Split(CChar(TEXT_SEPARATOR))
            Dim userkey As Jid = Nothing
            Dim luser As LUser = UserCollection.GetUserByName(str(0))
            If Not str(0).Contains(" (") OrElse luser IsNot Nothing Then
                userkey = GetUserKey(str(0).ToString)
                If userkey IsNot Nothing Then
                    InviteUser(userkey)
                End If
            Else
                InviteGroup(Mid(str(0).ToString, 1, InStr(str(0).ToString, "(") - 2))
            End If

            For Each selectedUser As Object In frmUsers.GetcontrolSelectionUsers()
                InviteUser(selectedUser)
            Next
            frmUsers.ClearSelectedUsers()
            USER_GRIDVIEW_DRAG_OVER = String.Empty
            DisableDragControls(True)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub dgvUsers_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvGroupChatUsers.DragEnter
        ' Only text data is accepted; other drags keep the default no-drop effect.
        If e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = DragDropEffects.Move
        End If

    End Sub

    Private Sub dgvUsers_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvGroupChatUsers.LostFocus
        dgvGroupChatUsers.ClearSelection()
    End Sub

#End Region
    ''' <summary>
    ''' Chooses the on or off bell icon, at 70% opacity, from IsNotification.
    ''' </summary>
    Public Sub ChangeNotificationImage()
        Try
            If Me.IsNotification Then
                lblChatNotify1.Image = Modcommon.ChangeOpacity(My.Resources.Notifyon2, 0.7F)

            Else
                lblChatNotify1.Image = Modcommon.ChangeOpacity(My.Resources.Notifyoff2, 0.7F)


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns notifications on or off for current chat room
    ''' </summary>
    ''' <param name="val">true = notifications on, false = notifications off</param>
    ''' <remarks></remarks>
    Public Sub ChangeGroupChatNotification(ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
        Try
            ' Chat rooms with sendToServer ignore val: the stored setting is read, inverted, saved
            ' and sent to the server; with sendToServer False the value is only set locally. Group
            ' chats take val and save it to OMLOGDB. In all cases a label based on val is shown
            ' until the notification timer hides it.
            If IsChatRoom Then
                'get current notification and reverse it 
                If sendToServer Then
                    Me.IsNotification = OMDB.GetChatRoomNotification(_chatRoomID)
                    Me.IsNotification = Not Me.IsNotification
                    OMDB.UpdateChatRoomNotification(_chatRoomID, Me.IsNotification)
                    UpdateNotificaitonToServer()
                Else
                    Me.IsNotification = val
                End If
            Else
                Me.IsNotification = val
                UpdateNotification()
            End If

            ChangeNotificationImage()

            If val Then
                Me.lblnotify.Text = "Notification On"

            Else
                Me.lblnotify.Text = "Notification Off"


            End If
            Me.lblnotify.TextAlign = ContentAlignment.MiddleLeft
            Me.lblnotify.Visible = True

            Me.lblnotify.Padding = New Padding(0, 0, 10, 0)
            Me.lblnotify.BringToFront()
            Me.lblnotify.Font = New Font("Segoe UI", 10.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))

            Me.lblnotify.ForeColor = Color.Gray
            Me.lblnotify.Invalidate()

            Me.StartNotificationTimer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the room's notification setting as a notice to the full send JID with mt 5, cmd 86 and
    ''' body Func.CBit(IsNotification), through ExClient.Client rather than _xmppCon.
    ''' </summary>
    Private Sub UpdateNotificaitonToServer()
        Try
            Dim msg As New Packet.protocol.client.Message
            msg.Type = MessageType.notice
            msg.To = Me._sendKey
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 86)
            msg.Body = Func.CBit(Me.IsNotification)
            ExClient.Client.Send(msg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub UpdateNotification()
        Try
            OMLOGDB.UpdateGroupChatNotification(Me.Key, Me.IsNotification)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ForeColor is made transparent so the standard label text does not show; a translucent grey
    ''' rounded box and the text in grey, shifted 6 pixels right, are drawn instead.
    ''' </summary>
    Private Sub lblnotify_Paint(sender As Object, e As PaintEventArgs) Handles lblnotify.Paint
        Try
            If lblnotify.Text.Contains("Notification") Then

                lblnotify.BackColor = Color.Transparent

                lblnotify.ForeColor = Color.Transparent


                Dim rect As RectangleF = New RectangleF(6, 1, lblnotify.Width, lblnotify.Height)

                Dim b As SolidBrush = New SolidBrush(Color.FromArgb(75, 215, 215, 215))
                Dim cBlack2 As SolidBrush = New SolidBrush(Color.FromArgb(255, 170, 170, 170))
                Dim s As StringFormat

                s = New StringFormat
                s.Alignment = StringAlignment.Near


                Using p1 As Pen = New Pen(Color.LightYellow, 1)

                    ChatMaster.FillRoundedRectangle(e.Graphics, New Rectangle(lblnotify.ClientRectangle.X, lblnotify.ClientRectangle.Y, lblnotify.ClientRectangle.Width, lblnotify.ClientRectangle.Height), b, 10)

                    e.Graphics.DrawString(lblnotify.Text, lblnotify.Font, cBlack2, rect, s)
                End Using
                b.Dispose()
                cBlack2.Dispose()
                s.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a worker thread, so the UI work is posted to the
    ''' form's thread with BeginInvoke; a disposed form is skipped.
    ''' </summary>
    Private Sub ThreadNotificationTimerElapsed()
        Try
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(AddressOf NotificationTimerElapsed))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a 5-second timer only when none exists, so a second toggle before it fires does not
    ''' restart it and the label hides 5 seconds after the first.
    ''' </summary>
    Protected Sub StartNotificationTimer()
        If _notificationTimer Is Nothing Then
            _notificationTimer = New System.Timers.Timer
            _notificationTimer.Enabled = True
            _notificationTimer.Interval = 5000
            AddHandler _notificationTimer.Elapsed, AddressOf ThreadNotificationTimerElapsed
        End If

    End Sub

    ''' <summary>
    ''' Stops, unhooks and drops the timer so the next StartNotificationTimer creates a fresh one.
    ''' </summary>
    Private Sub StopNotificationTimer()
        If _notificationTimer IsNot Nothing Then
            _notificationTimer.Stop()
            _notificationTimer.Enabled = False
            RemoveHandler _notificationTimer.Elapsed, AddressOf ThreadNotificationTimerElapsed
            _notificationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread: removes the timer, then empties and hides the label.
    ''' </summary>
    Private Sub NotificationTimerElapsed()
        Try
            StopNotificationTimer()
            Me.lblnotify.Text = ""
            Me.lblnotify.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored flag for chat rooms only; group chats read theirs in GetGroupChatSettings.
    ''' </summary>
    Public Sub SetChatRoomNotification()
        Try
            If Not IsChatRoom Then Exit Sub
            Me.IsNotification = OMDB.GetChatRoomNotification(_chatRoomID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvGroupChatUsers_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGroupChatUsers.CellMouseLeave
        Try
            ' While the remove menu is open the highlight stays on the row it was opened for.
            If mnuRemoveU.Visible = True Then Exit Sub
            CType(dgvGroupChatUsers(0, e.RowIndex), TextAndImageCell).mrow = False
            dgvGroupChatUsers.InvalidateCell(CType(dgvGroupChatUsers(0, e.RowIndex), TextAndImageCell))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvGroupChatUsers_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGroupChatUsers.CellMouseEnter
        Try
            CType(dgvGroupChatUsers(0, e.RowIndex), TextAndImageCell).mrow = True
            dgvGroupChatUsers.InvalidateCell(CType(dgvGroupChatUsers(0, e.RowIndex), TextAndImageCell))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites every user in UserCollection who has no row yet; anyone already listed, the own row
    ''' included, is skipped.
    ''' </summary>
    Private Sub mnuAllgcusers_Click(sender As Object, e As EventArgs) Handles mnuAllgcusers.Click
        Dim groupChatUsers As List(Of UserInfo)
        Try
            groupChatUsers = UserCollection.GetUsers().ToList()
            For Each u As UserInfo In groupChatUsers
                If FindRow(u.Name) < 0 Then
                    InviteUser(u.JKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub frmGroupChat_SetStyleSheet(wBrowser As System.Windows.Forms.WebBrowser) Handles Me.SetStyleSheet
        AssignStyleSheet(wBrowser)
    End Sub

    Private Sub frmGroupChat_PMessage(m As protocol.client.Message) Handles Me.PMessage
        Try
            If Me.IsGroupChat AndAlso m.HasAttribute("offmsg") AndAlso m.From IsNot Nothing Then
                Dim resource As String = m.From.Resource
                If Not String.IsNullOrEmpty(resource) AndAlso Not _offlineUsers.Contains(resource) Then
                    _offlineUsers.Add(resource)
                    If _offlineUsers.Count = 1 Then
                        ToDoDelegateTask.Add("OFFLINEGROUPCHATUSERS", AddressOf AddOfflineGroupChatUsers)
                    End If
                End If
            End If
            ProcessNewMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the grid has at most one row: asks the first listed user who is neither
    ''' Offline nor Mobile2 to add this chat (notice cmd 80 from the room key), stores all senders
    ''' in OMLOGDB and passes them to SendGroupChatUsers. The list is cleared in every case, so the
    ''' next offline message schedules a new run.
    ''' </summary>
    Public Sub AddOfflineGroupChatUsers()
        Try
            If _offlineUsers IsNot Nothing AndAlso _offlineUsers.Count > 0 AndAlso dgvGroupChatUsers.Rows.Count <= 1 Then
                Dim lu As LUser

                lu = UserCollection.GetUsers().Where(Function(u As UserInfo) _offlineUsers.Contains(u.Name) AndAlso u.UserStatus <> UserStatus.Offline AndAlso u.UserStatus <> UserStatus.Mobile2).FirstOrDefault

                If lu IsNot Nothing Then

                    SendAddGroupChatRequest(lu.JKey, Me._sendKey)

                End If

                Dim listGroupChatUsers As New List(Of OM.OMDB.DTO.GroupChatUser)
                For Each u As String In _offlineUsers
                    listGroupChatUsers.Add(New OM.OMDB.DTO.GroupChatUser With {.GroupChatKey = Key, .DisplayName = u, .CreatedDate = Now})
                Next
                OMLOGDB.AddGroupChatUser(listGroupChatUsers)
                SendGroupChatUsers(listGroupChatUsers)
            End If
            _offlineUsers.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SendAddGroupChatRequest(uJid As Jid, gJId As Jid)
        Try
            Dim msg As New protocol.client.Message
            msg.Type = MessageType.notice
            msg.To = uJid
            msg.From = gJId
            msg.SetAttribute("cmd", 80)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Count kept by the RowsAdded and RowsRemoved handlers; GChat_FormClosed reads it to decide
    ''' whether to leave.
    ''' </summary>
    Public Function GetUsersCount() As Short
        Return _usersCount
    End Function

    Private Sub SetUsersCount()
        _usersCount = CShort(dgvGroupChatUsers.Rows.Count)
    End Sub

    Private Sub dgvGroupChatUsers_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvGroupChatUsers.RowsAdded
        SetUsersCount()
    End Sub

    Private Sub dgvGroupChatUsers_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles dgvGroupChatUsers.RowsRemoved
        SetUsersCount()
    End Sub

    Private Sub lblChatNotify1_Click(sender As Object, e As EventArgs) Handles lblChatNotify1.Click
        ChangeGroupChatNotification(Not IsNotification)
    End Sub

    Private Sub lblExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblExit.Click
        Try
            ' Records the exit in OMLOGDB, which GchatInit checks through IsExitGroupChat before
            ' rejoining a recent tab, then leaves the room and closes.
            OMLOGDB.UpdateGroupChatExit(Key, True)
            ExitGroupChat()
            CloseChat(True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the stored notification flag; the icon is redrawn only when it is off, because the
    ''' Load handler starts with the 'on' icon.
    ''' </summary>
    Private Sub GetGroupChatSettings()
        Try
            If Not IsGroupChat Then Exit Sub
            Dim chatSettings As OM.OMDB.DTO.GroupChat = OMLOGDB.GetGroupChat(Key)
            If chatSettings IsNot Nothing Then
                IsNotification = chatSettings.IsNotification
                If IsNotification = False Then
                    ChangeNotificationImage()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the member list to the server as 'name||bareJid' entries joined by commas, e.g.
    ''' 'Ann||&lt;Ann's bare JID&gt;,Bob||&lt;Bob's bare JID&gt;', covering only rows whose names
    ''' are known users. When a list is passed, or this is a recent tab with at most one row,
    ''' members from that list or from OMLOGDB are first added to the grid, skipping self and
    ''' unknown names.
    ''' </summary>
    Sub SendGroupChatUsers(Optional groupChatUsers As List(Of OM.OMDB.DTO.GroupChatUser) = Nothing)
        Dim usersList As StringBuilder
        Dim userkey As String, chatUser As LUser
        Try
            usersList = New StringBuilder
            ' AndAlso binds tighter than OrElse, so this reads (IsRecentTab AndAlso rows <= 1)
            ' OrElse a list was given.
            If IsRecentTab AndAlso dgvGroupChatUsers.Rows.Count <= 1 OrElse groupChatUsers IsNot Nothing Then
                If groupChatUsers Is Nothing Then
                    groupChatUsers = OMLOGDB.GetGroupChatUsers(Key)
                End If
                If groupChatUsers IsNot Nothing Then
                    For Each u As OM.OMDB.DTO.GroupChatUser In groupChatUsers
                        If u.DisplayName <> _xmppCon.Displayname Then
                            chatUser = UserCollection.GetUserByName(u.DisplayName)
                            If chatUser IsNot Nothing Then
                                AddUserToGrid(u.DisplayName)
                            End If
                        End If
                    Next
                    SetTotalMembers()

                End If
            End If
            For i As Integer = 0 To dgvGroupChatUsers.Rows.Count - 1
                userkey = CType(dgvGroupChatUsers(0, i), Common.TextAndImageCell).Value.ToString.Trim
                chatUser = UserCollection.GetUserByName(userkey)
                If chatUser IsNot Nothing Then
                    usersList.AppendFormat("{0}||{1},", userkey, chatUser.JKey.Bare)
                End If
            Next

            ' Nothing is sent when no row maps to a known user; otherwise the trailing comma is
            ' dropped.
            If usersList.Length = 0 Then Exit Sub
            usersList.Remove(usersList.Length - 1, 1)
            Actions.SendGroupChatUsersToServer(_sendKey, usersList.ToString)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LblAdd_MouseHover(sender As Object, e As EventArgs) Handles LblAdd.MouseHover
        LblAdd.Image = My.Resources.add_user1
    End Sub

    Private Sub LblAdd_MouseLeave(sender As Object, e As EventArgs) Handles LblAdd.MouseLeave
        LblAdd.Image = Modcommon.ChangeOpacity(My.Resources.add_user1, 0.7F)
    End Sub

    Private Sub lblChatNotify1_MouseHover(sender As Object, e As EventArgs) Handles lblChatNotify1.MouseHover
        ' IIf picks the on or off image by IsNotification; hover shows it at full opacity and
        ' MouseLeave restores 70%.
        lblChatNotify1.Image = IIf(Me.IsNotification, My.Resources.Notifyon2, My.Resources.Notifyoff2)
    End Sub

    Private Sub lblChatNotify1_MouseLeave(sender As Object, e As EventArgs) Handles lblChatNotify1.MouseLeave
        lblChatNotify1.Image = Modcommon.ChangeOpacity(IIf(Me.IsNotification, My.Resources.Notifyon2, My.Resources.Notifyoff2), 0.7F)
    End Sub

    Private Sub lblExit_MouseHover(sender As Object, e As EventArgs) Handles lblExit.MouseHover
        lblExit.Image = My.Resources.exit3
    End Sub

    Private Sub lblExit_MouseLeave(sender As Object, e As EventArgs) Handles lblExit.MouseLeave
        lblExit.Image = Modcommon.ChangeOpacity(My.Resources.exit3, 0.7F)
    End Sub

    ''' <summary>
    ''' Appends a 'left the room' notice after a date header; the name is HTML-encoded before going
    ''' into the chat document, then the view scrolls down and the window is activated.
    ''' </summary>
    Public Sub DisplayUserRemovedMessage(fromUsername As String)
        Try
            DisplayDateHeader(Now, False)
            webChat.Document.Body.InnerHtml += "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(fromUsername) & " " & ChangeLanguageForText("left the room") & "</span></div></div><div id=""newmsg""  class=""msg_time"">" & Now.ToShortTimeString & "</div><br /><br />"

            ScrollToBottom(False)
            ActivateMyWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checkable menu item that carries a JID in Tag and wires the given click handler.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Public Sub New(ByVal value As Jid, ByVal text As String, ByVal checked As Boolean, ByVal handler As EventHandler)
            Me.Text = text
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            Me.Checked = checked
            Me.CheckOnClick = True
            AddHandler Me.Click, handler
        End Sub
    End Class

    ''' <summary>
    ''' Menu item for a group or custom group: the value is both Tag and Name, which the click
    ''' handlers read; an item captioned 'None' is disabled.
    ''' </summary>
    Public Class GroupToolStripMenuItem
        Inherits ToolStripMenuItem

        Public Sub New(ByVal value As String, ByVal text As String, ByVal checked As Boolean, ByVal handler As EventHandler)
            Me.Text = text
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            Me.Name = value
            Me.Checked = checked
            Me.CheckOnClick = True
            If Me.Text.Equals("None") Then
                Me.Enabled = False
            End If
            AddHandler Me.Click, handler
        End Sub
    End Class

    ''' <summary>
    ''' Orders member rows with users who are not offline first, then by trimmed name ascending.
    ''' </summary>
    Public Class ListViewSorter
        Implements IComparer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each row's status comes from UserCollection by the cell's UserId and is reduced to 'A'
        ''' (not offline) or 'B' (offline or unknown user). Example: online 'Zed' against offline
        ''' 'Amy': name1 &gt; name2 but 'A' &lt; 'B', so -1 and Zed comes first. Equal names are
        ''' ordered only by status. Any exception yields 0.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Try
                Dim name1, name2, status1, status2 As String
                Dim row1 As DataGridViewRow = CType(x, DataGridViewRow)
                Dim row2 As DataGridViewRow = CType(y, DataGridViewRow)
                name1 = CType(row1.Cells(0), TextAndImageCell).Value.trim
                name2 = CType(row2.Cells(0), TextAndImageCell).Value.trim
                Dim user1 As User = UserCollection.GetUser(CType(row1.Cells(0), TextAndImageCell).UserId)
                Dim user2 As User = UserCollection.GetUser(CType(row2.Cells(0), TextAndImageCell).UserId)
                If user1 IsNot Nothing Then
                    status1 = CStr(user1.UserStatus)
                Else
                    status1 = CStr(UserStatus.Offline)
                End If
                If user2 IsNot Nothing Then
                    status2 = CStr(user2.UserStatus)
                Else
                    status2 = CStr(UserStatus.Offline)
                End If

                ' status1 still holds the numeric status as text here and is compared with the
                ' enum through VB conversion before being replaced by its letter.
                If status1 = UserStatus.Offline Then
                    status1 = "B"
                Else
                    status1 = "A"
                End If
                Try
                    If status2 = UserStatus.Offline Then
                        status2 = "B"
                    Else
                        status2 = "A"
                    End If
                Catch ex As Exception
                    LogData("Compare2", ex)
                    status2 = "B"
                End Try

                If name1 = name2 Then
                    If status1 > status2 Then
                        Return 1
                    End If
                    Return 0
                End If
                If name1 > name2 Then
                    If status1 < status2 Then
                        Return -1
                    End If
                    Return 1
                End If
                If name1 < name2 Then
                    If status1 > status2 Then
                        Return 1
                    End If
                    Return -1
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function
    End Class
End Class
