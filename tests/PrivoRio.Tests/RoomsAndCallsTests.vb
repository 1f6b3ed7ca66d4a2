Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>A file to a signed-out user (with both sides' log rows), a new room, the room form's add-all, a renamed room in the contact list, a room with empty settings saved from the room form, a member leaving a room, a declined call and the note of a long call, between clients of the chat server stand-in.</summary>
Public Class RoomsAndCallsTests
    Implements IDisposable

    Private ReadOnly _sv As New StandIn()

    Private Sub UseLocalDatabases(owner As XMPPClient)
        _sv.UseAsProgramUser(owner)
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
    End Sub

    <Fact>
    Public Sub AFileSentToASignedOutUserArrivesWhenHeSignsIn()
        Dim ann = _sv.SignIn("ann")
        Dim source = Path.Combine(_sv.Dir, "plan.bin")
        Dim bytes(30000) As Byte
        Call New Random(3).NextBytes(bytes)
        IO.File.WriteAllBytes(source, bytes)
        Dim bobID = _sv.Repo.GetUserByLoginName("bob").UserID
        ExClient.Init(ann)
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(_sv.Dir, "annLog.db3"))
        Dim sent As New FileTransfer()
        sent.Init(New Jid(bobID & "@test.local"), source, "", True, "m1", False)
        ' the sender's row as FileWorker writes it, then the offer
        sent.SaveLog("Pending", 0, sent.CreatedTime, False)
        sent.ThreadSendSiIq()
        Assert.True(WaitFor(Function() sent.IsCompleted))
        Assert.True(WaitFor(Function() Modcommon.OMLOGDB.GetLogMessage("", messageID:=sent.SaveHash, searchAllTables:=True).FileMode = "file sent"))
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(_sv.Dir, "bobLog.db3"))

        ' bob signs in: his client takes the offer as ActionsNew does (Init only)
        Dim bob = _sv.Client("bob")
        Dim received As FileTransfer = Nothing
        AddHandler bob.OnIq, Sub(s, iq)
                                 If iq.Type = IqType.set AndAlso iq.HasTag(GetType(SI)) Then
                                     received = New FileTransfer()
                                     received.Init(iq)
                                 End If
                             End Sub
        Modcommon.FILE_PATH = Path.Combine(_sv.Dir, "bob")
        bob.Connect()
        Assert.True(WaitFor(Function() bob.Authenticated))
        ExClient.Init(bob)
        bob.Send(New Presence(ShowType.NONE, ""))

        Assert.True(WaitFor(Function() received IsNot Nothing AndAlso received.IsCompleted))
        Assert.True(received.UserOfflineFile)
        Assert.Equal(bytes, IO.File.ReadAllBytes(received.GetFullPath(received.CreatedTime)))
        ' CloseFile marks the transfer completed before it writes the row
        Dim row As OM.OMDB.DTO.UserLog = Nothing
        Assert.True(WaitFor(Function()
                                row = Modcommon.OMLOGDB.GetLogMessage("", messageID:=sent.SaveHash, searchAllTables:=True)
                                Return row IsNot Nothing
                            End Function))
        Assert.Equal("R", row.Type)
        Assert.Equal("file received", row.FileMode)
        Assert.True(row.IsUnread.Value)
    End Sub

    <Fact>
    Public Sub ANewRoomOpensForItsCreator()
        UseLocalDatabases(New XMPPClient With {.UserId = 1, .Displayname = "ANN", .MyJid = New Jid("1@test.local")})
        Dim key = "r9@conference.test.local"
        ' the record as the room form writes it
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Plans", .ChatRoomKey = key, .NewChatRoomName = "Plans", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                                  .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})

        Modcommon.ICHAT_TABS.OpenChatRoom(Modcommon.OMDB.GetChatRoom(key))

        Dim xArg = PrivoRio.BrowserChatCollection.GetExtendsChatArg(key)
        Assert.NotNull(xArg)
        Assert.True(xArg.IsChatRoom)
        Assert.False(xArg.IsRemoteServer)
    End Sub

    <Fact>
    Public Sub TheRoomFormsAddAllMovesEveryContactIntoTheRoom()
        UseLocalDatabases(New XMPPClient With {.UserId = 9100, .Displayname = "ANN", .MyJid = New Jid("9100@test.local")})
        For Each u In {(9100L, "ANN"), (9101L, "BOB"), (9102L, "CARL")}
            OM.User.UserCollection.Add(u.Item1, New OM.User.LUser With {.UserId = u.Item1, .Name = u.Item2, .Groupname = "Sales", .Key = u.Item1 & "@test.local", .UserStatus = OM.User.UserStatus.Online})
        Next
        Using f As New PrivoRio.frmCustomGroups(False, True)
            f.Show()
            Dim names = Function(g As DataGridView) g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToList()
            ' the contacts the form lists (other tests' contacts are in the program's list too)
            Dim listed = names(f.dgvGUsers)
            Assert.NotEmpty(listed)

            Click(f.lblAddAllUsers)

            Assert.Empty(f.dgvGUsers.Rows)
            Assert.Subset(names(f.dgvGroupusers).ToHashSet(), listed.ToHashSet())
        End Using
    End Sub

    <Fact>
    Public Sub ARoomRenamedAndListedAgainShowsOnceInTheContactList()
        UseLocalDatabases(New XMPPClient With {.UserId = 9100, .Displayname = "ANN", .MyJid = New Jid("9100@test.local")})
        Dim key = "r7@conference.test.local"
        Dim room = Function(name As String) New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = name, .ChatRoomKey = key, .NewChatRoomName = name, .NewChatRoomKey = key, .UpdatedDate = Now}
        Modcommon.OMDB.AddChatRoom(room("Plans"))
        Dim list = PrivoRio.My.MyProject.Forms.frmUsers
        list.Show()
        Dim logged = LogText().Length
        list.AddChatRooms()

        ' renamed (the room sync writes the new name), then the roster's refresh lists the rooms again
        Modcommon.OMDB.AddChatRoom(room("Plans 2"))
        list.AddChatRooms()

        Assert.Single(list.userstable.Rows.Cast(Of DataRow)(), Function(r) CStr(r(0)).Contains(key))
        ' the "Chat Rooms" header, listed already, is not added again
        Assert.DoesNotContain("ConstraintException", LogText().Substring(logged))
    End Sub

    Private Shared Function LogText() As String
        Return If(File.Exists(Func.GetLogFilePath()), File.ReadAllText(Func.GetLogFilePath()), "")
    End Function

    <Fact>
    Public Sub ARoomListedAtSignInCountsAllItsMembers()
        UseLocalDatabases(New XMPPClient With {.UserId = 9100, .Displayname = "ANN", .MyJid = New Jid("9100@test.local")})
        Dim key = "r6@conference.test.local"
        Dim id = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Plans", .ChatRoomKey = key, .NewChatRoomName = "Plans", .NewChatRoomKey = key, .UpdatedDate = Now})
        ' Ann (admin), Bob and Carl, as the room sync keeps them
        Modcommon.OMDB.AddChatRoomUsers(id, "9100|A;9101|M;9102|M", False)
        Dim list = PrivoRio.My.MyProject.Forms.frmUsers
        list.Show()
        ' as the sign-in starts it
        PrivoRio.RecentCollection.Init()

        list.AddChatRooms()

        Assert.Equal("3", PrivoRio.RecentCollection.GetRecent(key).chatroomUserscount)
    End Sub

    <Fact>
    Public Sub AReadReceiptInAnOpenRoomIsTakenWithoutError()
        UseLocalDatabases(_sv.SignIn("ann"))
        ' a room made in the client (its key is not a number)
        Dim key = Modcommon.CreateRoomKey().Bare
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Plans", .ChatRoomKey = key, .NewChatRoomName = "Plans", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                              .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})
        Modcommon.ICHAT_TABS.OpenChatRoom(Modcommon.OMDB.GetChatRoom(key))
        Dim logged = LogText().Length
        ' bob has read a message of the room, as the server relays his receipt
        Dim seen As New Message With {.Type = MessageType.groupchat, .From = New Jid(key & "/BOB"), .To = ExClient.Client().MyJid}
        seen.XEvent = New OM.Packet.protocol.x.Event With {.Id = "m1", .Displayed = True}
        seen.SetAttribute("chatroom", "1")

        PrivoRio.Actions.ProcessMessage(ExClient.Client(), seen)

        Assert.DoesNotContain("InvalidCastException", LogText().Substring(logged))
    End Sub

    <Fact>
    Public Sub AMemberWhoLeavesARoomDropsFromTheOthersMemberList()
        Dim key = "r1@conference.test.local"
        Dim annID = _sv.Repo.GetUserByLoginName("ann").UserID, bobID = _sv.Repo.GetUserByLoginName("bob").UserID
        Dim room = _sv.Repo.AddChatRoom(New OM.OMLSDB.DTO.ChatRoom With {.CompanyID = 1, .RoomKey = key, .RoomName = "Room1", .UpdatedDate = Now})
        _sv.Repo.AddChatRoomUser(room.ChatRoomID, annID & "|" & annID & "@test.local|O;" & bobID & "|" & bobID & "@test.local|M")
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        UseLocalDatabases(ann)
        ann.IsRosterEnd = True
        Dim localID = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Room1", .ChatRoomKey = key, .NewChatRoomName = "Room1", .NewChatRoomKey = key, .UpdatedDate = Now})
        Modcommon.OMDB.AddChatRoomUsers(localID, annID & "|O;" & bobID & "|M", False)
        AddHandler ann.OnPresence, Sub(s, p) PrivoRio.Actions.ProcessPresence(ann, p)

        ' bob leaves as ChatRoom.RequestDeleteChatRoom sends it
        Dim leave As New Presence With {.To = New Jid(key), .Type = PresenceType.unavailable}
        leave.SetAttribute("chatroom", "1")
        bob.Send(leave)

        Assert.True(WaitFor(Function() Not Modcommon.OMDB.GetChatRoomUsers(localID).Any(Function(u) u.ServerUserID = bobID)))
        Assert.Contains(Modcommon.OMDB.GetChatRoomUsers(localID), Function(u) u.ServerUserID = annID)
    End Sub

    <Fact>
    Public Sub AMemberRemovedFromARoomLosesIt()
        Dim key = "r2@conference.test.local"
        Dim ann = _sv.SignIn("ann")
        UseLocalDatabases(ann)
        ann.IsRosterEnd = True
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Room2", .ChatRoomKey = key, .NewChatRoomName = "Room2", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                              .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})
        ' the server's word that ann was taken out of the room in ServerManager
        Dim removed As New Presence With {.From = New Jid(key), .Type = PresenceType.unavailable}
        removed.SetAttribute("chatroom", "1")

        PrivoRio.Actions.ProcessPresence(ann, removed)

        Assert.Null(Modcommon.OMDB.GetChatRoom(key))
    End Sub

    <Fact>
    Public Sub AMemberTakenOutInTheRoomFormLosesTheRoom()
        Dim key = "r3@conference.test.local"
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        Dim atBob = _sv.Received(bob)
        Dim room = _sv.Repo.AddChatRoom(New OM.OMLSDB.DTO.ChatRoom With {.CompanyID = 1, .RoomKey = key, .RoomName = "Planning", .UpdatedDate = Now})
        _sv.Repo.AddChatRoomUser(room.ChatRoomID, ann.UserId & "|" & ann.UserId & "@test.local|O;" & bob.UserId & "|" & bob.UserId & "@test.local|M")
        Dim planning = Function() New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Planning", .ChatRoomKey = key, .NewChatRoomName = "Planning", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                                  .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""}
        UseLocalDatabases(bob)
        Modcommon.OMDB.AddChatRoom(planning())
        UseLocalDatabases(ann)
        Dim localID = Modcommon.OMDB.AddChatRoom(planning())
        Modcommon.OMDB.AddChatRoomUsers(localID, ann.UserId & "|O;" & bob.UserId & "|M", False)
        Dim host As New PrivoRio.UserHost()
        For Each c In {ann, bob}
            OM.User.UserCollection.Add(c.UserId, New OM.User.LUser With {.UserId = c.UserId, .Name = c.Username.ToUpper(), .Key = c.UserId & "@test.local", .JKey = New Jid(c.UserId & "@test.local"), .UserStatus = OM.User.UserStatus.Online})
        Next

        ' ann's Edit Chat Room: bob taken out, then Save
        Dim f As New PrivoRio.frmCustomGroups(False, True, "", "Planning", localID)
        f.Show()
        f.dgvGroupusers.ClearSelection()
        f.dgvGroupusers.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "BOB").Selected = True
        Click(f.lblRemove)
        Click(f.lblSaveSettings)
        Assert.True(PumpUntil(Function() f.IsDisposed))

        ' bob's client takes what the server told him
        UseLocalDatabases(bob)
        bob.IsRosterEnd = True
        PrivoRio.Actions.ProcessPresence(bob, FirstReceived(Of Presence)(atBob, Function(p) p.Type = PresenceType.unavailable AndAlso p.From.Bare = key))
        Assert.Null(Modcommon.OMDB.GetChatRoom(key))
    End Sub

    <Fact>
    Public Sub ARoomEditedByAUserWithoutAStoredRoleIsSavedAndTheFormCloses()
        Dim key = "r9@conference.test.local"
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        Dim room = _sv.Repo.AddChatRoom(New OM.OMLSDB.DTO.ChatRoom With {.CompanyID = 1, .RoomKey = key, .RoomName = "Budget", .UpdatedDate = Now})
        _sv.Repo.AddChatRoomUser(room.ChatRoomID, ann.UserId & "|" & ann.UserId & "@test.local|O;" & bob.UserId & "|" & bob.UserId & "@test.local|M")
        UseLocalDatabases(ann)
        ' ann's copy of the room holds bob's row only
        Dim localID = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Budget", .ChatRoomKey = key, .NewChatRoomName = "Budget", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                                              .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})
        Modcommon.OMDB.AddChatRoomUsers(localID, bob.UserId & "|M", False)
        Dim host As New PrivoRio.UserHost()
        For Each c In {ann, bob}
            OM.User.UserCollection.Add(c.UserId, New OM.User.LUser With {.UserId = c.UserId, .Name = c.Username.ToUpper(), .Key = c.UserId & "@test.local", .JKey = New Jid(c.UserId & "@test.local"), .UserStatus = OM.User.UserStatus.Online})
        Next

        ' ann's Edit Chat Room: the name changed, then Save
        Dim f As New PrivoRio.frmCustomGroups(False, True, "", "Budget", localID)
        f.Show()
        f.txtCusGroup.TBox.Text = "Budget 2027"
        Click(f.lblSaveSettings)

        Assert.True(PumpUntil(Function() f.IsDisposed))
        Assert.NotNull(Modcommon.OMDB.GetChatRoomUser(localID, bob.UserId))
    End Sub

    <Fact>
    Public Sub ARoomStoredWithoutItsSettingsOrTheEditorsRoleIsSavedFromTheNewRoomForm()
        Dim key = "r8@conference.test.local"
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        Dim room = _sv.Repo.AddChatRoom(New OM.OMLSDB.DTO.ChatRoom With {.CompanyID = 1, .RoomKey = key, .RoomName = "Budget", .UpdatedDate = Now})
        _sv.Repo.AddChatRoomUser(room.ChatRoomID, ann.UserId & "|" & ann.UserId & "@test.local|O;" & bob.UserId & "|" & bob.UserId & "@test.local|M")
        UseLocalDatabases(ann)
        ' ann's copy of the room has empty notification, leave-room and admin-only settings, and holds bob's row only
        Dim localID = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Budget", .ChatRoomKey = key, .NewChatRoomName = "Budget", .NewChatRoomKey = key, .UpdatedDate = Now, .PhotoKey = ""})
        Modcommon.OMDB.AddChatRoomUsers(localID, bob.UserId & "|M", False)
        Dim host As New PrivoRio.UserHost()
        For Each c In {ann, bob}
            OM.User.UserCollection.Add(c.UserId, New OM.User.LUser With {.UserId = c.UserId, .Name = c.Username.ToUpper(), .Key = c.UserId & "@test.local", .JKey = New Jid(c.UserId & "@test.local"), .UserStatus = OM.User.UserStatus.Online})
        Next

        ' ann's Edit Chat Room (frmCustomGroupsNew): the name changed, then Save
        Dim f As New PrivoRio.frmCustomGroupsNew(False, True, "", "Budget", localID)
        f.Show()
        f.txtCusGroup.TBox.Text = "Budget 2027"
        Click(f.lblSaveSettings)
        Assert.True(PumpUntil(Function() f.IsDisposed))

        Dim saved = Modcommon.OMDB.GetChatRoom(key)
        Assert.Equal("Budget 2027", saved.ChatRoomName)
        Assert.True(saved.ChatRoomNotification)
        Assert.True(saved.LeaveRoom)
        Assert.False(saved.AdminOnlyChat)
        Assert.NotNull(Modcommon.OMDB.GetChatRoomUser(localID, bob.UserId))
    End Sub

    <Fact>
    Public Sub ADeclinedCallIsAnsweredToTheCaller()
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        Dim answer As Message = Nothing
        AddHandler bob.OnMessage, Sub(s, m) If m.GetAttribute("cmd") = "56" Then answer = m
        UseLocalDatabases(ann)
        Dim bobJid As New Jid(bob.UserId & "@test.local")
        ' ann's chat with bob as the contact list opens it (the main window it loads starts a client of its own)
        Dim chat = PrivoRio.Actions.OpenChatWindow(New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bobJid.Bare, .JKey = bobJid, .UserStatus = OM.User.UserStatus.Online})
        ExClient.Init(ann)

        ' the call pop-up's Decline (MessageNotification.AnswerCall)
        chat.CancelVideoVoiceRequest(Modcommon.ICHAT_TABS.GetExtendsArg(bobJid.Bare), "voice", "BOB")

        Assert.True(WaitFor(Function() answer IsNot Nothing))
        Assert.Equal("0", answer.GetAttribute("A"))
        Assert.Equal(ann.UserId.ToString(), answer.From.User)
    End Sub

    <Fact>
    Public Sub ACallOfOverAnHourShowsItsWholeLengthInItsNote()
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        Dim note As Message = Nothing
        AddHandler bob.OnMessage, Sub(s, m) If m.HasAttribute("call") Then note = m
        UseLocalDatabases(ann)
        Dim bobJid As New Jid(bob.UserId & "@test.local")
        Dim chat = PrivoRio.Actions.OpenChatWindow(New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bobJid.Bare, .JKey = bobJid, .UserStatus = OM.User.UserStatus.Online})
        ExClient.Init(ann)
        ' a call ann started 1 h 3 min 7 s ago ends (as Actions.ProcessMessage starts and ends it)
        Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(bobJid.Bare)
        xArg.Vsender = "ANN"
        xArg.CallStartTime = Now.ToLocalTime().AddSeconds(-3787)

        chat.SendVoiceVideocallMessage(True, "ANN")

        Assert.True(WaitFor(Function() note IsNot Nothing))
        Assert.StartsWith("Call from ANN (63:0", note.Body)
    End Sub

    <Fact>
    Public Sub AMemberRemovedFromAnOpenRoomIsNotAddedToItsList()
        Dim ann = _sv.SignIn("ann"), bob = _sv.SignIn("bob")
        UseLocalDatabases(ann)
        Dim key = "r5@conference.test.local"
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Plans", .ChatRoomKey = key, .NewChatRoomName = "Plans", .NewChatRoomKey = key, .UpdatedDate = Now,
                                                                  .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})
        Modcommon.ICHAT_TABS.OpenChatRoom(Modcommon.OMDB.GetChatRoom(key))
        Dim bobJid As New Jid(bob.UserId & "@test.local")
        OM.User.UserCollection.Add(bob.UserId, New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bobJid.Bare, .JKey = bobJid, .UserStatus = OM.User.UserStatus.Online})
        ' the room's word that bob was removed, handled once the room's window is open
        Dim removed As New Message With {.Type = MessageType.groupchat, .From = New Jid(key), .To = bobJid}
        removed.SetAttribute("cmd", CInt(OM.Common.Commands.CAD.RemoveChatRoomUsers))

        PrivoRio.ToDoTask.Add(ann, key, removed)
        PrivoRio.ToDoTask.DoTask(key)

        ' a member put in the room's list gets his colour there
        Assert.False(PrivoRio.BrowserChatCollection.GetExtendsChatArg(key).Gcolor.ContainsKey("BOB"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _sv.Dispose()
    End Sub

End Class
