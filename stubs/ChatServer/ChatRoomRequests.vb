' Stands in for the chat server's persistent chat rooms: the creating presence (attribute chatroom=1),
' the room form (iq set, muc#owner) that makes or changes a room in OMLS.db3 and is passed on to every
' member, and a member leaving (presence unavailable, chatroom=1), which the other members are told.
Imports OM.OMLSDB.DTO

''' <summary>Answers the client's chat-room requests; True when the packet was one and has been answered.</summary>
Public Class ChatRoomRequests

    Private Const MUC_OWNER As String = "http://jabber.org/protocol/muc#owner"

    Public Shared Function HandlePresence(server As ChatServer, session As ClientSession, pres As Presence) As Boolean
        If pres.To Is Nothing OrElse Not ChatServer.IsRoom(pres.To) OrElse pres.GetAttribute("chatroom") <> "1" Then Return False
        Dim roomKey = pres.To.Bare
        Dim room = server.Db(Function(r) r.GetChatRoomByRoomKey(roomKey))
        If pres.Type = PresenceType.unavailable Then
            If room IsNot Nothing Then
                Dim rest = room.ChatRoomUserList.Where(Function(m) m.UserID.HasValue AndAlso m.UserID.Value <> session.User.UserID)
                server.Db(Function(r)
                              r.AddChatRoomUser(room.ChatRoomID, String.Join(";", rest.Select(Function(m) m.UserID & "|" & m.UserKey & "|" & m.Role)))
                              Return True
                          End Function)
                ' the others drop him from their member lists (the resource names who left)
                For Each m In rest
                    For Each s In server.SessionsOf(m.UserID.Value)
                        Dim left As New Presence With {.Type = PresenceType.unavailable, .From = New Jid(roomKey & "/" & server.KeyOf(session.User)), .To = New Jid(s.FullJid)}
                        left.SetAttribute("chatroom", "1")
                        s.Send(left)
                    Next
                Next
            End If
            Return True
        End If
        ' the answer to the creating (or editing) presence: an error when another room has the name
        Dim reply As New Presence With {.Id = pres.Id, .To = New Jid(session.FullJid), .From = New Jid(roomKey & "/" & server.KeyOf(session.User))}
        reply.SetAttribute("chatroom", "1")
        Dim name = pres.GetAttribute("chatroomname")
        If Not String.IsNullOrEmpty(name) AndAlso server.Db(Function(r) r.CheckChatRoom(If(room Is Nothing, 0, room.ChatRoomID), name)) Then
            reply.AddChild(New [Error](409, "Chat Room already exists in server"))
        End If
        session.Send(reply)
        Return True
    End Function

    ''' <summary>The room form: name and members by role (owners O, admins A, members M, as user keys).</summary>
    Public Shared Function HandleIq(server As ChatServer, session As ClientSession, iq As IQ) As Boolean
        If iq.Type <> IqType.set OrElse iq.To Is Nothing OrElse Not ChatServer.IsRoom(iq.To) Then Return False
        Dim q = iq.Query
        If q Is Nothing OrElse q.Namespace <> MUC_OWNER Then Return False
        Dim form = q.SelectSingleElement(Of x.Data)()
        If form Is Nothing Then Return False
        Dim roomKey = iq.To.Bare
        Dim name As String = Nothing
        Dim members As New List(Of String)
        For Each f In form.SelectElements(Of x.Field)()
            Dim role As String = Nothing
            Select Case f.Var
                Case "muc#roomconfig_roomname" : name = f.FieldValue
                Case "muc#roomconfig_roomowners" : role = "O"
                Case "muc#roomconfig_roomadmins" : role = "A"
                Case "muc#roomconfig_roommembers" : role = "M"
            End Select
            If role Is Nothing Then Continue For
            For Each key In f.SelectElements("value").Select(Function(v) v.Value)
                Dim id = ChatServer.UserIdOf(New Jid(key))
                If id > 0 AndAlso Not members.Any(Function(m) m.StartsWith(id & "|")) Then members.Add(id & "|" & New Jid(key).Bare & "|" & role)
            Next
        Next
        Dim room = server.Db(Function(r) r.GetChatRoomByRoomKey(roomKey))
        Dim before = server.RoomMembers(iq.To)
        If room Is Nothing Then room = New ChatRoom With {.CompanyID = session.User.CompanyID, .RoomKey = roomKey, .OwnerName = session.User.DisplayName}
        If Not String.IsNullOrEmpty(name) Then room.RoomName = name
        room.UserCount = members.Count
        room.UpdatedDate = Now
        Dim saved = server.Db(Function(r)
                                  Dim c = r.AddChatRoom(room)
                                  r.AddChatRoomUser(c.ChatRoomID, String.Join(";", members))
                                  Return r.GetChatRoomByRoomID(c.ChatRoomID)
                              End Function)
        session.Send(New IQ(IqType.result) With {.Id = iq.Id, .To = New Jid(session.FullJid), .From = New Jid(roomKey)})
        ' every member's client takes the room (or its change) from the form
        For Each m In saved.ChatRoomUserList.Where(Function(cu) cu.UserID.HasValue AndAlso cu.UserID.Value <> session.User.UserID)
            For Each s In server.SessionsOf(m.UserID.Value)
                s.Send(server.RoomConfigIq(saved, s.FullJid))
            Next
        Next
        ' and the members it took out lose the room
        For Each id In before.Except(server.RoomMembers(iq.To))
            server.SendRoomRemoved(iq.To, id, False)
        Next
        Return True
    End Function

End Class
