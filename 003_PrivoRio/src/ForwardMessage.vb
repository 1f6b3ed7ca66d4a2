Imports OM.Common
Imports OM.Packet.protocol.Data
Imports OM.Packet.protocol.client
Imports OM.Common.Modcommon
Imports OM.Packet
Imports OM.Client.ExClient
Imports OM.User
Imports OM.Packet.protocol.user
Imports OM.File
Imports OM.OMDB
Imports System.Collections.Generic
Imports OM.Plugin
Imports System.IO

Public Class ForwardMessage
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' User ID left out of the recipients: Load hands it to ToUserBox as a filter, and
    ''' AddUserToCollection skips it. A value of 0 means no filter, because Load acts only when it
    ''' is greater than zero.
    ''' </summary>
    Private Property _filterUser As Long
    ''' <summary>
    ''' Parent hash for a single-message forward, written both into the reply JSON and into
    ''' peer-to-peer file transfers.
    ''' </summary>
    Private Property _parentHash As String
    ''' <summary>
    ''' Parent key sent as parKey for a single-message forward. The batch path works out its own key
    ''' for each message instead.
    ''' </summary>
    Public Property ParentKey() As String
    ''' <summary>
    ''' The one select-users window that can be open at a time. It is Nothing until first opened and
    ''' is reset to Nothing by OnSelectedUsersClose.
    ''' </summary>
    Dim _fSelectUsers As OM.Common.SelectedUsersMaster
    ''' <summary>
    ''' Set only by the batch Init. SendFowardToSelectedMessages reads the chat's extended arguments
    ''' and each message's details through it.
    ''' </summary>
    Private _cMaster As ChatMaster
    Public Sub New()
        InitializeComponent()
        ' Background colours are applied before Load so the border is drawn in the theme from the
        ' first paint.
        SetBGColor()
        DoubleBuffered = True
        ' Double-buffers every child control, then a few named controls again explicitly, to cut
        ' flicker while the form repaints.
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(parentMessageCtrl)
        Moddoublebuffer.DoubleBuffered(pnlTitlebar)
        Moddoublebuffer.DoubleBuffered(lblClose)
        Moddoublebuffer.DoubleBuffered(lblMax)
        Moddoublebuffer.DoubleBuffered(lblMin)
        Moddoublebuffer.DoubleBuffered(txtMessage)
        Moddoublebuffer.DoubleBuffered(ToUserBox)
        ' Department names show up in recipient search only when CanShowDepartments allows it,
        ' matching the visibility of the Departments menu.
        ToUserBox.ShowGroupInSearch = CanShowDepartments()
        ' UserPaint with AllPaintingInWmPaint and OptimizedDoubleBuffer makes the form paint
        ' itself off-screen, and ResizeRedraw repaints it fully on every resize.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor _
            Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

    End Sub

#Region "Font Change"
    ''' <summary>
    ''' The designer text is already English, so English returns at once. Any other language
    ''' translates each caption, and the punctuation suffixes are appended after translation.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then
                Return
            End If
            lblTitle.Text = ChangeLanguageForText("Forward Message")
            mnuSelectUsers.Text = ChangeLanguageForText("Selected Users") + "..."
            lblTo.Text = ChangeLanguageForText("To") + ":"
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuToGroup.Text = ChangeLanguageForText("Departments")
            mnuAllusers.Text = ChangeLanguageForText("All Users")
            ToolTip1.SetToolTip(picSend, ChangeLanguageForText("Send"))
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Order matters here: colours and language are set first, the filter user is applied before
    ''' the first focus, and menus are queued rather than built inline. Every failure is logged and
    ''' the form still opens.
    ''' </summary>
    Private Sub ForwardMessage_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            SetTemplateColor()
            ChangeLanguage()
            ' Only a positive ID installs a filter. RefilterUser then re-applies the filter to the
            ' list ToUserBox already holds.
            If _filterUser > 0 Then
                ToUserBox.AddFilterUser(_filterUser)
                ToUserBox.RefilterUser()
            End If
            ToUserBox.ParentXLocation = lblTitle.Height
            ToUserBox.SetFocus()
            ' An empty tag means lblTo_Paint draws no button image, and an empty text leaves the
            ' "To:" caption to the paint handler alone.
            lblTo.Tag = String.Empty
            lblTo.Text = String.Empty
            ToDoIntervalTask.Add("FORWARD_CUSTOM_GROUP", AddressOf LoadCustomGroupsMenu, 1)
            parentMessageCtrl.SetColor(ICHAT_DESIGN.GetForwardMessageColor(True))
            CheckSendBoxRTL()
            AddHandlers()
            ' The focus timer gives ToUserBox focus once more after the form appears, then stops
            ' itself.
            StartFocusTimer()
            parentMessageCtrl.AdjustHeight()
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Sets up a single-message forward. A drive file takes priority over isFile, and only the
    ''' drive path passes the display name to AssignFile. The file description is always passed to
    ''' SetChildMessage, even when it is empty.
    ''' </summary>
    Public Sub Init(ByVal displayName As String, ByVal message As String, ByVal messageDate As String, _
                    Optional ByVal isFile As Boolean = False, Optional filterUser As Long = 0, _
                    Optional parentHash As String = "", Optional isHtml As Boolean = False, _
                    Optional messageid As String = "", Optional fileDescription As String = "", Optional isDriveFile As Boolean = False)
        Try
            parentMessageCtrl.lblName.Text = displayName
            parentMessageCtrl.lblMessage.Text = message
            parentMessageCtrl.MessageDate = messageDate
            parentMessageCtrl.IsDriveFile = isDriveFile
            ' Saved for Load and for the send path, so this Init has to run before the form is
            ' shown.
            _filterUser = filterUser
            _parentHash = parentHash
            If isDriveFile Then
                parentMessageCtrl.AssignFile(message, displayName, isDriveFile)
            ElseIf isFile Then
                parentMessageCtrl.AssignFile(message)
            End If
            parentMessageCtrl.SetChildMessage(fileDescription)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Switches the form to batch mode. Setting _selectedMessages is what makes picSend_Click take
    ''' the batch path, and the single-message preview is hidden in favour of a count label.
    ''' </summary>
    Public Sub Init(ByVal cMaster As ChatMaster, ByVal sMessages As String())
        Try
            _cMaster = cMaster
            _selectedMessages = sMessages
            lblSelectedMessages.Visible = True
            parentMessageCtrl.Visible = False
            lblSelectedMessages.Text = $"{sMessages.Count} Foward Messages"
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub


    ''' <summary>
    ''' The tag set by the mouse handlers picks the background: "MD" draws the pressed image, "MH"
    ''' the hover image, and any other tag (such as "ML" or empty) draws none. The image is inset
    ''' from the clip rectangle. For example, a 40x24 clip at (0,0) gives the rectangle (2,3,32,18).
    ''' The caption is always drawn at (0,2) in a regular-style copy of the label's font.
    ''' </summary>
    Private Sub lblTo_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles lblTo.Paint
        Using fnt As New Font(lblTo.Font.Name, lblTo.Font.Size, FontStyle.Regular)
            Select Case lblTo.Tag
                Case "MD"
                    e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, _
                    e.ClipRectangle.Y + 3, _
                    e.ClipRectangle.Width - 8, _
                    e.ClipRectangle.Height - 6))
                Case "MH"
                    e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, _
                     e.ClipRectangle.Y + 3, _
                    e.ClipRectangle.Width - 8, _
                    e.ClipRectangle.Height - 6))
            End Select
            TextRenderer.DrawText(e.Graphics, ChangeLanguageForText("To") + ":", fnt, New Point(0, 2), lblTo.ForeColor)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the recipient menu 30 px below the label's top-left corner. Once "All Users" is
    ''' selected, the group menus are disabled, because that choice already covers everyone.
    ''' </summary>
    Private Sub lblTo_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblTo.MouseDown
        Try
            lblTo.Tag = "MD"
            lblTo.Refresh()
            If ToUserBox.CheckSelectedUserExists("All Users") Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            ' When departments can't be shown, both All Users and Departments are hidden. This
            ' handler never makes them visible again.
            If Not CanShowDepartments() Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If
            mnuMail.Show(lblTo, New Point(0, 30))
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Hover and leave only change the tag; the repaint in lblTo_Paint turns it into the button
    ''' image.
    ''' </summary>
    Private Sub lblTo_MouseHover(sender As Object, e As System.EventArgs) Handles lblTo.MouseHover
        lblTo.Tag = "MH"
        lblTo.Refresh()
    End Sub

    Private Sub lblTo_MouseLeave(sender As Object, e As System.EventArgs) Handles lblTo.MouseLeave
        lblTo.Tag = "ML"
        lblTo.Refresh()
    End Sub


#Region "To Menu Items"

    ''' <summary>
    ''' "All Users" replaces every current recipient with one box of that name, and is ignored if it
    ''' is already present. CollectUserCollection recognises this name without regard to case.
    ''' </summary>
    Private Sub mnuAllusers_Click(sender As System.Object, e As System.EventArgs) Handles mnuAllusers.Click
        Try
            If ToUserBox.CheckSelectedUserExists("All Users") Then Return
            ToUserBox.ClearUsers()
            ToUserBox.RemoveAllUserBoxes()
            ToUserBox.AddUserBox("All Users", "", False)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' The picker is created lazily, and its type depends on frmMain.IsMaxUsers. Both types start
    ''' from the names already in ToUserBox, but only frmSelectUsersNew receives the filter user.
    ''' Handlers are wired only on creation, so later clicks just show the existing window and bring
    ''' it to the front.
    ''' </summary>
    Private Sub mnuSelectUsers_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectUsers.Click
        Try
            If _fSelectUsers Is Nothing Then
                If frmMain.IsMaxUsers() Then
                    _fSelectUsers = New OM.Common.frmSelectUsersNew(ToUserBox.GetSelectedDisplaynames(), CInt(SORT_VIEW), CStr(_filterUser), DISPLAY_MOBILE_STATUS_ONLINE, False)
                Else
                    _fSelectUsers = New OM.Common.frmSelectUsers(ToUserBox.GetSelectedDisplaynames(), frmMain.GetSortType(), CStr(DISPLAY_MOBILE_STATUS_ONLINE), False)
                End If
                AddHandler _fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                AddHandler _fSelectUsers.OnClose, AddressOf OnSelectedUsersClose
                _fSelectUsers.Show()
                Return
            End If
            _fSelectUsers.Show()
            _fSelectUsers.BringToFront()
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds three menus in separate Try blocks, so an error in one still lets the others fill.
    ''' It returns early when the form has been disposed before the queued task ran.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        If Me.IsDisposed Then Return
        Try
            mnuToGroup.DropDownItems.Clear()
            Dim groupList As List(Of GroupInfo) = GroupCollection.GetUserGroupsOnly()
            If groupList IsNot Nothing Then
                ' Only departments with members are listed, sorted by name. The fourth constructor
                ' argument sets each item's Name to the bare group name, while the text adds the
                ' count, e.g. "Sales (5)".
                Dim menuToGroups() = (From g In groupList Where g.UsersCount > 0 Order By g.Groupname Select New ToolStripMenuItem(g.Groupname + " (" & g.UsersCount & ")", Nothing, _
                                     AddressOf MyMenuItems_Click, _
                                     g.Groupname)).ToArray()
                mnuToGroup.DropDownItems.AddRange(menuToGroups)
            End If
        Catch ex As Exception
            ex.LogData
        End Try

        Try
            mnuChatGroups.DropDownItems.Clear()

            Dim customGroups As List(Of OM.OMDB.DTO.CustomGroup) = Modcommon.OMDB.GetCustomGroups()
            ' An empty or missing list gets a disabled "None" item; CustomGroup_click also ignores
            ' that text.
            If customGroups Is Nothing OrElse customGroups.Count = 0 Then
                Dim tm As New ToolStripMenuItem()
                tm.Name = "None"
                tm.Text = "None"
                tm.Tag = "None"
                tm.Enabled = False
                mnuChatGroups.DropDownItems.Add(tm)
                AddHandler tm.Click, AddressOf CustomGroup_click
            End If
            If customGroups IsNot Nothing Then
                Dim customGroupUsers As List(Of OM.OMDB.DTO.CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers()
                Dim gusers As List(Of OM.OMDB.DTO.CustomGroupUser)
                Dim gDisplayNames As New List(Of String)
                Dim groupCount As Int16
                ' Each custom group's Tag holds its members joined by "|": the group name when one
                ' is set, otherwise the server user ID. For example, members {ServerUserID 42, no
                ' name} and {GroupName "Sales"} give tag "42|Sales" and text "Team (2)".
                For Each customGroup In customGroups
                    gusers = customGroupUsers.Where(Function(u) u.CustomGroupID = customGroup.CustomGroupID).ToList()
                    gDisplayNames.Clear()
                    groupCount = 0
                    If gusers IsNot Nothing Then
                        gDisplayNames = gusers.Select(Function(cgu) IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString()).ToList()
                        groupCount = gDisplayNames.Count
                    End If
                    Dim toolMenu = New ToolStripMenuItem()
                    ' Name is set equal to Text because AddCustomGroupToCollection later finds
                    ' this item by the recipient box's text.
                    toolMenu.Name = customGroup.CustomGroupName & " (" & groupCount & ")"
                    toolMenu.Text = customGroup.CustomGroupName & " (" & groupCount & ")"
                    toolMenu.Tag = String.Join("|", gDisplayNames.ToArray())
                    mnuChatGroups.DropDownItems.Add(toolMenu)
                    AddHandler toolMenu.Click, AddressOf CustomGroup_click
                Next
            End If
        Catch ex As Exception
            ex.LogData
        End Try

        Try
            mnuChatRooms.DropDownItems.Clear()
            Dim chatroomList = Modcommon.OMDB.GetChatRoomsWithCount()
            ' Chat-room items carry the room key in Name through the fourth constructor argument,
            ' and ChatRoom_Click passes that key to ToUserBox. Rooms with no users are left out.
            If chatroomList Is Nothing OrElse chatroomList.Count = 0 Then
                Dim tm As New ToolStripMenuItem()
                tm.Name = "None"
                tm.Text = "None"
                tm.Tag = "None"
                tm.Enabled = False
                mnuChatRooms.DropDownItems.Add(tm)
            Else
                Dim menuChatrooms() = (From c In chatroomList Where c.ChatRoomUsersCount > 0 Order By c.ChatRoomName Select New ToolStripMenuItem(c.ChatRoomName & " (" & c.ChatRoomUsersCount & ")", Nothing, _
                                 AddressOf ChatRoom_Click, _
                                 c.ChatRoomKey)).ToArray()
                mnuChatRooms.DropDownItems.AddRange(menuChatrooms)
            End If
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Adds a department recipient using the full menu text, count included. CollectUserCollection
    ''' runs that text through ConvertToGroupName before matching users. Duplicates are skipped.
    ''' </summary>
    Private Sub MyMenuItems_Click(sender As System.Object, e As System.EventArgs)
        Try
            Dim tsm As System.Windows.Forms.ToolStripMenuItem = DirectCast(sender, System.Windows.Forms.ToolStripMenuItem)
            If ToUserBox.CheckSelectedUserExists(tsm.Text) Then Return
            ToUserBox.AddUserBox(tsm.Text, "", True)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Adds a custom-group recipient whose text equals the menu item's Name, so
    ''' AddCustomGroupToCollection can find the item and its member tag again. Clicks on "None" or
    ''' an already-chosen group do nothing.
    ''' </summary>
    Private Sub CustomGroup_click(sender As System.Object, e As System.EventArgs)
        Try
            Dim tsm As System.Windows.Forms.ToolStripMenuItem = DirectCast(sender, System.Windows.Forms.ToolStripMenuItem)
            If tsm.Text = "None" Then Return
            If ToUserBox.CheckSelectedUserExists(tsm.Text) Then Return
            ToUserBox.AddUserBox(tsm.Text, "", False, True)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Adds a chat-room recipient carrying the room key from the item's Name. CollectUserCollection
    ''' sends that key straight to AddUserToCollection.
    ''' </summary>
    Private Sub ChatRoom_Click(sender As System.Object, e As System.EventArgs)
        Try
            Dim tsm As System.Windows.Forms.ToolStripMenuItem = DirectCast(sender, System.Windows.Forms.ToolStripMenuItem)
            If ToUserBox.CheckSelectedUserExists(tsm.Text) Then Return
            ToUserBox.AddUserBox(tsm.Text, tsm.Name, False, False, "", True, True)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

#End Region
#Region "Select Users Form"
    ''' <summary>
    ''' The picker returns two parallel ";"-separated lists, and index i of each forms one
    ''' recipient. For example, "Ann;Bob" with "k1;k2" gives the boxes Ann/k1 and Bob/k2. All
    ''' earlier recipients are replaced, and the picker is then closed.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As OM.Common.SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            ToUserBox.ClearUsers()
            ToUserBox.RemoveAllUserBoxes()
            Dim dNames As String() = Split(displayNames, ";")
            Dim uKeys As String() = Split(userKeys, ";")
            For i = 0 To UBound(dNames)
                ToUserBox.AddUserBox(dNames(i), uKeys(i))
            Next
            OnSelectedUsersClose(_fSelectUsers)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the picker held in the field (not the argument) and clears the field, so the next
    ''' menu click creates a new one.
    ''' </summary>
    Private Sub OnSelectedUsersClose(ByVal fUsers As OM.Common.SelectedUsersMaster)
        _fSelectUsers.Dispose()
        _fSelectUsers = Nothing
    End Sub
#End Region

    Private Sub ForwardMessage_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    CloseForm()
            End Select
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Runs the "getemojiunicode" script in the main window's browser document. The original text
    ''' comes back when there is no document, when the script returns nothing, or when it throws.
    ''' </summary>
    Private Function ReplaceEmojiCodeToUniCode(ByVal htm As String) As String
        Dim original As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("getemojiunicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = original
                End If
            End If
        Catch ex As Exception
            ex.LogData
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Same fallback pattern as ReplaceEmojiCodeToUniCode, using the "emoconvertt2" script.
    ''' </summary>
    Private Function ReplaceEmojiSymbolToImage(ByVal htm As String) As String
        Dim original As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("emoconvertt2", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = original
                End If
            End If
        Catch ex As Exception
            ex.LogData
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Message IDs from the batch Init. When this holds any ID, sending goes through
    ''' SendFowardToSelectedMessages.
    ''' </summary>
    Private _selectedMessages As String()
    ''' <summary>
    ''' Requires at least one recipient. While sending, the button is disabled and the cursor shows
    ''' wait. Cursor reset, re-enabling and closing sit outside the Try, so the form closes after
    ''' every attempt, failed or not.
    ''' </summary>
    Private Sub picSend_Click(sender As System.Object, e As System.EventArgs) Handles picSend.Click
        Try
            If ToUserBox.SelectedUsers.Count = 0 Then
                MsgBox(Modcommon.ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information, PRODUCT_NAME)
                ToUserBox.SetFocus()
                Return
            End If
            Cursor = Cursors.WaitCursor
            picSend.Enabled = False
            If _selectedMessages IsNot Nothing AndAlso _selectedMessages.Count > 0 Then
                SendFowardToSelectedMessages()
            Else

                Dim isFile As Boolean = parentMessageCtrl.IsFile
                Dim serverList As New Microsoft.VisualBasic.Collection
                Dim toUsersWithStatus As String
                Dim toUsers As String
                Dim chatRoomList As New List(Of String)
                ' toUsers and toUsersWithStatus are filled only for a peer-to-peer file; otherwise
                ' they stay unset and SendFowardMessage does not read them.
                CollectUserCollection(isFile, parentMessageCtrl.IsDriveFile, serverList, toUsersWithStatus, toUsers, chatRoomList)

                SendFowardMessage(serverList, parentMessageCtrl.lblName.Text, parentMessageCtrl.lblMessage.Text, parentMessageCtrl.MessageDate, _
                              txtMessage.Text, isFile, parentMessageCtrl.lblChildMessage.Text, parentMessageCtrl.IsDriveFile, parentMessageCtrl.IsQuoteSelection,
                              parentMessageCtrl.FileFullPath, toUsers, toUsersWithStatus,
                               chatRoomList, _parentHash, ParentKey)
            End If
        Catch ex As Exception
            ex.LogData
        End Try
        Cursor = Cursors.Default
        picSend.Enabled = True
        CloseForm()
    End Sub

    ''' <summary>
    ''' Recipients are collected once, as if for a non-drive file, so the status strings are ready
    ''' for any file in the batch. The optional note goes first as a plain message. Each valid
    ''' message is then forwarded with its own parent hash and parent key.
    ''' </summary>
    Private Sub SendFowardToSelectedMessages()
        Try
            Dim serverList As New Microsoft.VisualBasic.Collection
            Dim toUsersWithStatus As String
            Dim toUsers As String
            Dim chatRoomList As New List(Of String)

            Dim extargs As ExtendsChatArgs = _cMaster.GetExtendsArg()

            Dim detail As SelectMessageArg
            CollectUserCollection(True, False, serverList, toUsersWithStatus, toUsers, chatRoomList)
            If Not String.IsNullOrEmpty(txtMessage.Text) Then
                SendNormalMessage(serverList, txtMessage.Text)
            End If
            For Each sm In _selectedMessages
                detail = _cMaster.GetSelectMessageDetailsByMessageID(sm)
                If detail.IsValid Then
                    Dim content As String = detail.Content
                    Dim displayName As String = detail.DisplayName
                    Dim messageDate As String = detail.MessageDate
                    Dim isFile As Boolean = detail.IsFile
                    Dim drivePath As String = String.Empty
                    content = StringHelper.ReplaceMessageForSave(content)
                    If Not String.IsNullOrEmpty(detail.FileDescription) Then
                        detail.FileDescription = StringHelper.ReplaceMessageForSave(detail.FileDescription)
                    End If
                    ' A local file is resolved from its URI to a path. If conversion fails the
                    ' path stays empty, File.Exists is false and the message is skipped. Otherwise
                    ' the content becomes the bare file name, and the full path travels as the
                    ' file to send.
                    If isFile AndAlso Not detail.IsDriveFile Then
                        Dim filePath As String = String.Empty
                        Try
                            filePath = OM.Common.Func.ConvertFileUriToLocalPath(content)
                        Catch ecp As Exception
                        End Try
                        If Not File.Exists(filePath) Then Continue For
                        content = IO.Path.GetFileName(filePath)
                        drivePath = filePath
                    End If
                    displayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
                    Dim userKey As String = String.Empty
                    ' In a chat room or group chat the parent key is the chat's key. Otherwise it
                    ' is the ID of the user found by the sender's display name, and stays empty
                    ' when none is found.
                    If extargs.IsChatRoom OrElse extargs.IsGroupChat Then
                        userKey = extargs.Key
                    Else
                        If Not String.IsNullOrEmpty(displayName) Then
                            Dim user = UserCollection.GetUserByName(displayName)
                            If user IsNot Nothing Then
                                userKey = user.UserId
                            End If
                        End If

                    End If
                    ' The hash is the message ID with "c_" removed, e.g. "c_ab12" becomes "ab12".
                    ' Replace strips every occurrence, not only a leading one.
                    Dim parentHash = sm.Replace("c_", "")
                    SendFowardMessage(serverList, displayName, content, messageDate, _
                              String.Empty, isFile, detail.FileDescription, detail.IsDriveFile, False, drivePath, toUsers, toUsersWithStatus,
                               chatRoomList, parentHash, userKey)
                End If
            Next
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub
    ''' <summary>
    ''' Fills serversList as a Collection keyed by server key, where each value is a Collection of
    ''' user keys keyed by themselves. "All Users" adds everyone and ends the loop, since nothing
    ''' more can be added. Chat rooms, custom groups, departments and single users each go through
    ''' their own helper.
    ''' </summary>
    Private Sub CollectUserCollection(ByVal isFile As Boolean, ByVal isDriveFile As Boolean, ByRef serversList As Microsoft.VisualBasic.Collection, _
                                      ByRef toUsersWithStatus As String, ByRef toUsers As String, ByRef chatRoomList As List(Of String))
        Try
            Dim userKey As String

            Dim uCollection As List(Of OM.User.UserInfo) = UserCollection.GetUsers.ToList()
            ' The sender's own server key, used by AddUserToCollection for keys that carry no
            ' server part.
            Dim cUserServerKey = ServerKey(Client.UserKey)
            Dim su As OM.Common.SearchUser
            Dim uStatus As UserStatus
            For i = 0 To ToUserBox.SelectedUsers.Count - 1
                su = ToUserBox.SelectedUsers(i)
                If su.Name.Trim().ToLower() = "all users" Then
                    AddAllUsersToCollection(serversList, uCollection, cUserServerKey)
                    Exit For
                End If
                If su.IsChatRoom Then
                    AddUserToCollection(serversList, su.UserKey, cUserServerKey)
                ElseIf su.IsCustomGroup Then
                    AddCustomGroupToCollection(serversList, uCollection, su.Name, cUserServerKey)
                ElseIf su.IsGroup Then
                    Dim group_name As String = ConvertToGroupName(su.Name)
                    AddGroupToCollection(serversList, uCollection, group_name, cUserServerKey)
                Else
                    userKey = su.UserKey

                    AddUserToCollection(serversList, userKey, cUserServerKey)

                End If
            Next
            ' Only for a peer-to-peer file, it flattens serversList. Chat-room keys (containing
            ' "conference.") go to chatRoomList; every other key gets "key|O" for online or
            ' "key|F" for offline or mobile-offline, plus "|1" when SealHelper flags the user. For
            ' example, "k1|O|1;k2|F" pairs with "k1;k2".
            If isFile AndAlso Not isDriveFile AndAlso Not SAVE_FILE_ON_SERVER Then
                Dim usersWS As New Text.StringBuilder()
                Dim users As New Text.StringBuilder()
                For Each myserverList In serversList
                    If myserverList.Count > 0 Then
                        For Each userKey In myserverList
                            If Not String.IsNullOrEmpty(userKey) Then
                                If userKey.Contains("conference.") Then
                                    chatRoomList.Add(userKey)
                                Else
                                    uStatus = -1
                                    Dim status As String = ""
                                    Dim isSealed As Boolean = False
                                    uStatus = uCollection.Where(Function(u) u.UserId = UserID(userKey)).FirstOrDefault().UserStatus

                                    If uStatus = OM.User.UserStatus.Offline OrElse uStatus = OM.User.UserStatus.Online_Mobile_Offline Then
                                        status = "F"
                                    Else
                                        status = "O"
                                    End If

                                    isSealed = SealHelper.CheckUser(UserID(userKey))
                                    usersWS.AppendFormat("{0}|{1}{2};", userKey, status, IIf(isSealed, "|1", ""))
                                    users.AppendFormat("{0};", userKey)
                                End If
                            End If
                        Next
                    End If
                Next
                ' Removes the trailing ";" from both builders together, since they always gain
                ' entries in step.
                If usersWS.Length > 0 Then
                    usersWS.Remove(usersWS.Length - 1, 1)
                    users.Remove(users.Length - 1, 1)
                    toUsersWithStatus = usersWS.ToString()
                    toUsers = users.ToString()
                End If
            End If
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub
    ''' <summary>
    ''' Builds one chat packet whose body is reply JSON holding the note, the forwarded sender, date
    ''' and text, a file flag and a fileID. The fileID is generated only for files and is shared by
    ''' the JSON and every transfer. The packet then follows one of two paths: peer-to-peer file
    ''' transfer, or a forward task.
    ''' </summary>
    Private Sub SendFowardMessage(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal forwardName As String, ByVal forwardMessage As String, ByVal forwardDate As String, _
                                  ByVal content As String, _
                                  Optional ByVal isFile As Boolean = False, Optional ByVal forwardChildMessage As String = "", Optional ByVal isDriveFile As Boolean = False, _
                                  Optional ByVal isQuoteSelection As Boolean = False, Optional fileFullPath As String = "", Optional toUsers As String = "", Optional toUsersWithStatus As String = "", _
                                  Optional chatRoomList As List(Of String) = Nothing, Optional parentHash As String = "", Optional parKey As String = "")
        Try
            Dim fileID As String = String.Empty
            Dim msg = New OM.Packet.protocol.client.Message()
            If isFile Then
                fileID = OM.Common.Func.GetUniqueAlphaNumericID()
            End If
            If Not String.IsNullOrEmpty(content) Then
                content = StringHelper.ReplaceMessageForSend(content)
            End If
            ' Emoji codes are converted to Unicode on the raw text before ReplaceMessageForSend
            ' runs.
            forwardMessage = ReplaceEmojiCodeToUniCode(forwardMessage)
            forwardMessage = StringHelper.ReplaceMessageForSend(forwardMessage)
            msg.Body = StringHelper.GetReplyJsonMessage(content, forwardName, forwardDate, forwardMessage, IIf(isFile, "1", "0"), fileID, parentHash, parKey, False, "", forwardChildMessage, isDriveFile, isQuoteSelection)
            msg.SetAttribute("rid", "1")
            msg.Type = MessageType.chat

            msg.From = Client.MyJid

            If isFile AndAlso Not isDriveFile AndAlso Not SAVE_FILE_ON_SERVER Then
                If Not String.IsNullOrEmpty(toUsersWithStatus) Then
                    Dim group_jid As OM.Packet.Jid = CreateGroupFileKey()
                    Dim t As New FileTransfer()
                    t.Init(group_jid, fileFullPath, "", True, fileID, False, toUsers, toUsersWithStatus, GroupType.Group, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, True, OM.Common.Modcommon.ToDateTime(forwardDate), fileID, parentHash)
                End If
                If chatRoomList.Count > 0 Then
                    For Each chat_jid In chatRoomList
                        Dim t As New FileTransfer()
                        t.Init(CreateJID(chat_jid), fileFullPath, "", True, fileID, True, "", "", GroupType.Group, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, True, OM.Common.Modcommon.ToDateTime(forwardDate), fileID, parentHash)
                    Next
                End If
                ToDoFileTask.Add(Client.UserKey, serversList, fileFullPath, msg)
            Else
                ' Text, drive files and server-saved files go through SendForwardMessage. Only
                ' server-saved files set autodownload and attach Files, split on ";", so one path
                ' string can name several files.
                Dim taskFileInfo = New TaskFileInfo()
                taskFileInfo.CurrentUserKey = Client.UserKey
                taskFileInfo.ServerList = serversList
                If isFile AndAlso Not isDriveFile AndAlso SAVE_FILE_ON_SERVER Then
                    msg.SetAttribute("autodownload", "1")
                    taskFileInfo.Files = fileFullPath.Split(";")
                End If
                taskFileInfo.UserMessage = msg
                ToDoFileTask.SendForwardMessage(taskFileInfo)
            End If
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Sends the note as a plain chat body without reply JSON, and with an empty ReplyMessageID, to
    ''' the same server grouping as the forwards.
    ''' </summary>
    Private Sub SendNormalMessage(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal content As String)
        Try
            Dim msg = New OM.Packet.protocol.client.Message()
            If Not String.IsNullOrEmpty(content) Then
                content = StringHelper.ReplaceMessageForSend(content)
            End If

            msg.Body = content
            msg.Type = MessageType.chat
            msg.From = Client.MyJid
            Dim taskFileInfo = New TaskFileInfo()
            taskFileInfo.CurrentUserKey = Client.UserKey
            taskFileInfo.ServerList = serversList
            taskFileInfo.UserMessage = msg
            taskFileInfo.ReplyMessageID = String.Empty
            ToDoFileTask.SendForwardMessage(taskFileInfo)
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Reads the member tag that LoadCustomGroupsMenu stored on the menu item whose Name matches,
    ''' searching sub-items too; without that item nothing is added. Entries with Val greater than 0
    ''' count as user IDs and are matched to UserInfo.UserId. Any other entry counts as a department
    ''' name, e.g. "42|Sales" adds user 42 and the whole Sales department.
    ''' </summary>
    Private Sub AddCustomGroupToCollection(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal users As List(Of UserInfo), ByVal customGroup As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(customGroup) Then Return
            Dim gTool = mnuChatGroups.DropDownItems.Find(customGroup, True).FirstOrDefault()
            If gTool IsNot Nothing Then
                Dim displayNames As String() = gTool.Tag.ToString().Split("|")
                For index = 0 To displayNames.Length - 1
                    If String.IsNullOrEmpty(displayNames(index)) Then Continue For
                    If Val(displayNames(index)) > 0 Then
                        Dim mUser = users.Where(Function(u) u.UserId = CDbl(displayNames(index))).FirstOrDefault()
                        If mUser IsNot Nothing Then
                            Dim uKey As String = mUser.Key
                            AddUserToCollection(serversList, uKey, curUserServerKey)
                        End If
                    Else
                        AddGroupToCollection(serversList, users, displayNames(index), curUserServerKey)
                    End If
                Next
            End If
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub
    ''' <summary>
    ''' Matches department members by Groupname, ignoring case, and adds each member's key.
    ''' </summary>
    Private Sub AddGroupToCollection(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal users As List(Of UserInfo), ByVal group As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(group) Then Return
            Dim mUserList = (From u In users Where u.Groupname.ToLower() = group.ToLower()).ToArray()
            If mUserList Is Nothing Then Return
            For i = 0 To mUserList.Count - 1
                Dim mUser = mUserList(i)
                If mUser Is Nothing Then Continue For
                Dim uKey As String = mUser.Key
                AddUserToCollection(serversList, uKey, curUserServerKey)
            Next
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Adds every known user. AddUserToCollection still drops the sender and the filter user.
    ''' </summary>
    Private Sub AddAllUsersToCollection(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal users As List(Of UserInfo), ByVal curUserServerKey As String)
        Try
            If users Is Nothing Then Return
            For index = 0 To users.Count - 1
                Dim mUser = users(index)
                If mUser Is Nothing Then Continue For
                Dim uKey As String = mUser.Key
                AddUserToCollection(serversList, uKey, curUserServerKey)
            Next
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' A chat-room key (containing "conference.") takes its server key from the part before the
    ''' first "_" and keeps uuid 0, so it skips the self and filter check. Other keys go through
    ''' ServerKey and UserID, and the sender and the filter user are dropped. A blank server key
    ''' falls back to the sender's. For example, k1 and k2 on server S give serversList("S") = {k1,
    ''' k2}, and adding k1 again changes nothing. Collection keys are compared without case.
    ''' </summary>
    Private Sub AddUserToCollection(ByVal serversList As Microsoft.VisualBasic.Collection, ByVal uKey As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(uKey) Then
                Return
            End If
            Dim userServerKey As String
            Dim uuid As Long

            If uKey.Contains("conference.") Then
                userServerKey = uKey.Split("_")(0)
            Else
                userServerKey = ServerKey(uKey)
                uuid = Modcommon.UserID(uKey)
            End If

            If uuid > 0 Then
                Select Case uuid
                    Case Client.UserId, _filterUser
                        Return
                End Select
            End If

            If String.IsNullOrEmpty(userServerKey.Trim()) Then
                userServerKey = curUserServerKey
            End If
            Dim uCollection As Microsoft.VisualBasic.Collection
            If Not serversList.Contains(userServerKey) Then
                uCollection = New Microsoft.VisualBasic.Collection
                uCollection.Add(uKey, uKey)
                serversList.Add(uCollection, userServerKey)
            Else
                If serversList(userServerKey).Contains(uKey) = False Then
                    serversList(userServerKey).Add(uKey, uKey)
                End If
            End If
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' Close raises FormClosed, which stops the focus timer and removes the theme handler.
    ''' </summary>
    Private Sub CloseForm()
        Close()
    End Sub


    ''' <summary>
    ''' Re-checks the text direction on every edit, so typing in a right-to-left script flips the
    ''' box.
    ''' </summary>
    Private Sub txtMessage_TextChanged(sender As Object, e As EventArgs) Handles txtMessage.TextChanged
        CheckSendBoxRTL()
    End Sub

    ''' <summary>
    ''' A change of input language forces the full right-to-left check.
    ''' </summary>
    Private Sub ForwardMessage_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        CheckSendBoxRTL(True)
    End Sub

    ''' <summary>
    ''' Flipping RightToLeft can leave text selected, so a selection is cleared when there was none
    ''' before. Any error here is swallowed without logging.
    ''' </summary>
    Private Sub CheckSendBoxRTL(Optional isFullRTL As Boolean = False)
        Try
            Dim rtl = CheckRTL(txtMessage.Text, isFullRTL)
            If txtMessage.RightToLeft <> rtl Then
                Dim currentSLength As Short = txtMessage.SelectionLength
                txtMessage.RightToLeft = rtl
                If currentSLength = 0 AndAlso txtMessage.SelectionLength > 0 Then
                    txtMessage.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A new key for a file sent to several users at once: a fresh group JID on the conference service.</summary>
    Private Shared Function CreateGroupFileKey() As Jid
        Return Modcommon.CreateRoomKey()
    End Function

    ''' <summary>
    ''' OnThemeChange is a shared event, so the subscription made here must be removed in
    ''' RemoveHandlers when the form closes, or the closed form keeps receiving theme calls.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub


#Region "Theme"
    ''' <summary>
    ''' A theme change re-applies both the border colours and the inner control colours.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
        Catch ex As Exception
            ex.LogData
        End Try
    End Sub

    ''' <summary>
    ''' ResumeLayout sits outside the Try so layout always resumes, even when a colour assignment
    ''' fails. The batch label takes the same forward-message palette the preview uses in Load.
    ''' </summary>
    Private Sub SetTemplateColor()
        SuspendLayout()
        Try
            pnlCenter.BackColor = Template.BACKGROUND_COLOR
            pnlToUser.BackColor = Template.BACKGROUND_COLOR
            ToUserBox.BackColor = Template.BACKGROUND_COLOR
            txtMessage.BackColor = Template.BACKGROUND_COLOR
            txtMessage.ForeColor = Template.FORE_COLOR
            parentMessageCtrl.BackColor = Template.REPLY_BG_COLOR
            txtMessage.ForeColor = Template.FORE_COLOR
            sepTo.BackColor = Template.BACKGROUND_COLOR
            sepTo.LineColor = Template.CONTROL_SEP_COLOR
            ToUserBox.SetThemeColor()
            Dim cc As ReplyMessageColorArguments = ICHAT_DESIGN.GetForwardMessageColor(True)
            lblSelectedMessages.BackColor = cc.BgColor.ToColor()
            lblSelectedMessages.ForeColor = cc.MessageColor.ToColor()
        Catch ex As Exception
            ex.LogData()
        End Try

        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Hands the current theme's dark flag and active and inactive colours to frmBorder. It is
    ''' called from the constructor and on every theme change.
    ''' </summary>
    Public Sub SetBGColor()
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub
#End Region

    ''' <summary>
    ''' Stops the focus timer and detaches from the shared theme event, so nothing fires against the
    ''' closed form.
    ''' </summary>
    Private Sub ForwardMessage_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            StopFocusTimer()
            RemoveHandlers()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' Swaps to the highlighted send image on hover; MouseLeave restores the normal one.
    ''' </summary>
    Private Sub picSend_MouseHover(sender As Object, e As EventArgs) Handles picSend.MouseHover
        picSend.Image = My.Resources.send_arrow2_b
    End Sub

    Private Sub picSend_MouseLeave(sender As Object, e As EventArgs) Handles picSend.MouseLeave
        picSend.Image = My.Resources.send_arrow2
    End Sub

    ''' <summary>
    ''' One-shot: gives ToUserBox focus, then disables the timer so it does not fire again.
    ''' </summary>
    Private Sub tmrFocusUser_Tick(sender As Object, e As EventArgs) Handles tmrFocusUser.Tick
        Try
            ToUserBox.SetFocus()
            StopFocusTimer()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' Enabling the designer timer starts its countdown toward the one-shot tick.
    ''' </summary>
    Private Sub StartFocusTimer()
        Try
            tmrFocusUser.Enabled = True
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' Called both from the tick and from FormClosed, so a tick cannot run after the form has
    ''' closed.
    ''' </summary>
    Private Sub StopFocusTimer()
        Try
            tmrFocusUser.Enabled = False
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

End Class
