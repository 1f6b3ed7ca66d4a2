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

End Class
