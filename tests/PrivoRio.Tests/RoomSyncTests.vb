Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Chat rooms: a member's message comes back to him, and the ones of a member's signed-out time come with his sign-in sync.</summary>
Public Class RoomSyncTests

    <Fact>
    Public Sub RoomMessagesOfTheSignedOutTimeComeInWithTheRoomSync()
        Using sv As New StandIn()
            Dim dir = sv.Dir
            Dim roomKey = "r1@conference.test.local"
            Dim annID = sv.Repo.GetUserByLoginName("ann").UserID, bobID = sv.Repo.GetUserByLoginName("bob").UserID
            Dim room = sv.Repo.AddChatRoom(New OM.OMLSDB.DTO.ChatRoom With {.CompanyID = 1, .RoomKey = roomKey, .RoomName = "Room1", .UpdatedDate = Now})
            sv.Repo.AddChatRoomUser(room.ChatRoomID, annID & "|" & annID & "@test.local|O;" & bobID & "|" & bobID & "@test.local|M")
            Dim bob = sv.SignIn("bob")
            Dim echo As Message = Nothing
            AddHandler bob.OnMessage, Sub(s, m) If m.Type = MessageType.groupchat Then echo = m
            ' bob writes in the room while ann is signed out (a room message as ChatMaster sends it)
            Dim sent As New Message(New Jid(roomKey), MessageType.groupchat, "while you were away") With {.Id = "rm1"}
            sent.SetAttribute("chatroom", "1")
            bob.Send(sent)
            Assert.True(WaitFor(Function() echo IsNot Nothing))
            Assert.Equal("BOB", echo.From.Resource)

            Dim ann = sv.SignIn("ann")
            sv.UseAsProgramUser(ann)
            PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
            Modcommon.CHATLOG_SAVE = True
            Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = roomKey, .ChatRoomName = "Room1", .NewChatRoomKey = roomKey, .NewChatRoomName = "Room1", .UpdatedDate = Now})
            AddHandler ann.OnMessage, Sub(s, m) PrivoRio.Actions.ProcessMessage(ann, m)

            ' the room request of the sign-in (Actions.RequestViewLog)
            PrivoRio.ChatRoom.RequestChatroomMessage()

            Dim table = Modcommon.OMLOGDB.CTableName(Now)
            Assert.True(WaitFor(Function() Modcommon.OMLOGDB.GetGroupChatMessageIDs(table, roomKey, {"rm1"}).Contains("rm1")))
        End Using
    End Sub

    <Fact>
    Public Sub AReactionInARoomNotKnownHereDoesNotKeepTheNextRoomOfTheSyncShut()
        Using sv As New StandIn()
            sv.UseAsProgramUser(sv.SignIn("ann"))
            Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
            Modcommon.CHATLOG_SAVE = True
            Dim unknownKey = "r0@conference.test.local", roomKey = "r1@conference.test.local"
            Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = roomKey, .ChatRoomName = "Room1", .NewChatRoomKey = roomKey, .NewChatRoomName = "Room1", .UpdatedDate = Now,
                                                                      .ChatRoomNotification = True, .LeaveRoom = True, .AdminOnlyChat = False, .PhotoKey = ""})
            ' the sync's room entries: bob's reaction in a room this client has no record of (so no window can open for it), then his message in Room1
            Dim reaction As New Message With {.Type = MessageType.groupchat, .From = New Jid(unknownKey & "/BOB"), .Id = "x1"}
            reaction.XEvent = New OM.Packet.protocol.x.Event With {.Id = "m0", .Reacted = True}
            reaction.SetAttribute("rm", "1F44D")
            Dim text As New Message With {.Type = MessageType.groupchat, .From = New Jid(roomKey & "/BOB"), .Id = "m1", .Body = "while you were away"}
            For Each m In {reaction, text}
                m.SetAttribute("chatroom", "1")
                m.SetAttribute("dt", PrivoRio.StringHelper.UTCFormatDate(Now.AddMinutes(-1)))
            Next
            PrivoRio.NewMessageChatroomHelper.InitQueue()
            PrivoRio.NewMessageChatroomHelper.AddChatroom(unknownKey)
            PrivoRio.NewMessageChatroomHelper.AddChatroom(roomKey)
            PrivoRio.NewMessageChatroomHelper.AddQueue(reaction)
            PrivoRio.NewMessageChatroomHelper.AddQueue(text)

            PrivoRio.NewMessageChatroomHelper.TreadProcessQueue()
            ' with a 1.4.3 or later server the rooms open on its answer to the read-receipts request (ChatRoom)
            PrivoRio.NewMessageChatroomHelper.OpenChatroom()

            Assert.True(Modcommon.ICHAT_TABS.IsGroupChatFormExsits(roomKey))
        End Using
    End Sub

End Class
