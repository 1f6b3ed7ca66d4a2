' Stands in for the chat server's sign-in sync: the central-log request (mt 15, type offline_message) and the rooms' one
' (mt 15, chatroom) answered from the month logs it keeps of the chats it relayed (PluginRequests.LogChat), and the
' activity-log request (mt 5, cmd 89).
Imports System.Globalization
Imports System.IO

''' <summary>Answers a client's sync requests from what the server recorded for its user.</summary>
Public Class ActivityLogRequests

    Private Class LogRow
        Public Time As Date
        Public Other As Long
        Public Type As String
        Public ID As String
        Public Text As String
        Public IsFile As Boolean
        Public Name As String
    End Class

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") = "15" AndAlso msg.Type = MessageType.offline_message AndAlso Not msg.HasAttribute("mcnt") Then
            CentralLog(server, session, msg)
        ElseIf msg.GetAttribute("mt") = "15" AndAlso msg.HasAttribute("chatroom") AndAlso Not msg.HasAttribute("tmsg") AndAlso Not msg.HasAttribute("mcnt") Then
            RoomLog(server, session, msg)
        ElseIf msg.GetAttribute("mt") = "5" AndAlso msg.GetAttribute("cmd") = "89" AndAlso Not msg.HasAttribute("chatroom") Then
            ActivityLog(server, session, msg)
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>A plain chat message the server logs: kept for a signed-out user, it reaches him with his next sync.</summary>
    Public Shared Function ComesWithSync(el As Element) As Boolean
        Dim m = TryCast(el, Message)
        Return m IsNot Nothing AndAlso m.Type = MessageType.chat AndAlso Not m.HasAttribute("mt") AndAlso Not String.IsNullOrEmpty(m.Body) AndAlso Not ChatServer.IsRoom(m.To)
    End Function

    ''' <summary>
    ''' The one-to-one messages of the user's log after the client's anchor (mid, else after tdt, else the last day; with
    ''' offline=1 the ones kept while he was signed out), each as a chat message with mt 15, its time (dt) and the count
    ''' (tcnt). With none, one empty entry tells the client the batch is complete.
    ''' </summary>
    Private Shared Sub CentralLog(server As ChatServer, session As ClientSession, msg As Message)
        Dim owner = session.User
        Dim entries As New List(Of Message)
        If msg.HasAttribute("offline") Then
            For Each f In KeptFiles(server, owner.UserID)
                Dim m = DirectCast(StreamParser.ParseElement(File.ReadAllText(f)), Message)
                m.SetAttribute("dt", OM.Packet.util.Time.ISO_8601Date(If(m.XDelay IsNot Nothing, m.XDelay.Stamp, Now)))
                entries.Add(m)
            Next
        Else
            Dim rows = ReadLog(server, owner.UserID)
            Dim i = rows.FindIndex(Function(r) r.ID = msg.GetAttribute("mid"))
            Dim since As Date = Date.UtcNow.AddDays(-1)
            If msg.HasAttribute("tdt") Then since = OM.Packet.util.Time.ISO_8601Date(msg.GetAttribute("tdt")).ToUniversalTime()
            Dim newer = If(i >= 0, rows.Skip(i + 1), rows.Where(Function(r) r.Time > since))
            Dim ownKey = server.KeyOf(owner)
            For Each r In newer
                Dim other = server.Db(Function(db) db.GetUser(r.Other))
                If other Is Nothing Then Continue For
                Dim otherKey = server.KeyOf(other)
                Dim m As New Message With {.Type = MessageType.chat, .Id = r.ID, .Body = r.Text,
                    .From = New Jid(If(r.Type = "S", ownKey, otherKey)), .To = New Jid(If(r.Type = "S", otherKey, ownKey))}
                m.SetAttribute("dt", OM.Packet.util.Time.ISO_8601Date(Date.SpecifyKind(r.Time, DateTimeKind.Utc)))
                If r.IsFile Then m.SetAttribute("fi", "1")
                entries.Add(m)
            Next
        End If
        ' the kept messages are in this answer now
        For Each f In KeptFiles(server, owner.UserID)
            File.Delete(f)
        Next
        server.Log(String.Format("Sync of {0}: {1} messages", owner.LoginName, entries.Count))
        If entries.Count = 0 Then entries.Add(New Message With {.Type = MessageType.chat})
        For n = 0 To entries.Count - 1
            Dim e = entries(n)
            e.To = If(e.To, New Jid(session.FullJid))
            e.SetAttribute("mt", "15")
            e.SetAttribute("tcnt", If(e.From Is Nothing, 0, entries.Count).ToString())
            e.SetAttribute("order_id", n.ToString())
            session.Send(e)
        Next
    End Sub

    ''' <summary>
    ''' The messages of the user's rooms after each room's anchor (mid "room key|last message id|...|date|...;" per room:
    ''' after that message, else after the date, else the last day), each as a room message with mt 15, chatroom, its
    ''' time (dt) and the count (tcnt).
    ''' </summary>
    Private Shared Sub RoomLog(server As ChatServer, session As ClientSession, msg As Message)
        Dim entries As New List(Of Message)
        For Each anchor In msg.GetAttribute("mid").Split(";"c)
            Dim f = anchor.Split("|"c)
            Dim room As New Jid(f(0))
            If Not server.RoomMembers(room).Contains(session.User.UserID) Then Continue For
            Dim rows = ReadLog(server, session.User.UserID, room.Bare)
            Dim i = If(f.Length > 1 AndAlso f(1) <> "", rows.FindIndex(Function(r) r.ID = f(1)), -1)
            Dim since As Date = Date.UtcNow.AddDays(-1)
            If f.Length > 3 AndAlso f(3) <> "" Then since = OM.Packet.util.Time.ISO_8601Date(f(3)).ToUniversalTime()
            For Each r In If(i >= 0, rows.Skip(i + 1), rows.Where(Function(x) x.Time > since))
                Dim m As New Message With {.Type = MessageType.groupchat, .Id = r.ID, .Body = r.Text, .From = New Jid(room.Bare & "/" & r.Name)}
                m.SetAttribute("chatroom", "1")
                m.SetAttribute("dt", OM.Packet.util.Time.ISO_8601Date(Date.SpecifyKind(r.Time, DateTimeKind.Utc)))
                If r.IsFile Then m.SetAttribute("fi", "1")
                entries.Add(m)
            Next
        Next
        server.Log(String.Format("Room sync of {0}: {1} messages", session.User.LoginName, entries.Count))
        For n = 0 To entries.Count - 1
            entries(n).To = New Jid(session.FullJid)
            entries(n).SetAttribute("mt", "15")
            entries(n).SetAttribute("tcnt", entries.Count.ToString())
            entries(n).SetAttribute("order_id", n.ToString())
            session.Send(entries(n))
        Next
    End Sub

    ''' <summary>
    ''' matched=1 when the client's last activity (mid "type|message id|...") is in the user's log (or its room's) or is an entry this
    ''' server gave; the body then lists an "UP|plug-in id|time" entry per enabled server plug-in (the client asks for the
    ''' list), unless the client's last activity was such an entry. lastsyncid names the newest message of the log.
    ''' </summary>
    Private Shared Sub ActivityLog(server As ChatServer, session As ClientSession, msg As Message)
        Dim last = msg.GetAttribute("mid").Split("|"c)
        Dim rows = ReadLog(server, session.User.UserID)
        Dim isUp = last(0) = "UP"
        ' a room message names its room in the 4th field
        Dim matched = isUp OrElse (last.Length > 1 AndAlso rows.Any(Function(r) r.ID = last(1))) OrElse
            (last.Length > 3 AndAlso ChatServer.IsRoom(New Jid(last(3))) AndAlso ReadLog(server, session.User.UserID, last(3)).Any(Function(r) r.ID = last(1)))
        Dim reply As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id}
        reply.SetAttribute("mt", "5")
        reply.SetAttribute("cmd", "89")
        reply.SetAttribute("matched", If(matched, "1", "0"))
        If matched AndAlso Not isUp Then
            Dim stamp = OM.Packet.util.Time.ISO_8601Date(Now)
            Dim ids = server.Db(Function(r) r.GetPlugins()).Select(Function(p) CStr(p.PluginID)).ToList()
            If server.OboPort > 0 Then ids.Add("Obo")
            reply.Body = String.Join(",", ids.Select(Function(id) String.Format("UP|{0}|{1}", id, stamp)))
        End If
        If rows.Count > 0 Then reply.SetAttribute("lastsyncid", rows.Last().Type & "|" & rows.Last().ID)
        server.Log(String.Format("Activity log of {0} after {1}: matched {2}", session.User.LoginName, msg.GetAttribute("mid"), reply.GetAttribute("matched")))
        session.Send(reply)
    End Sub

    ''' <summary>The user's one-to-one log rows, or a room's (PluginRequests.LogChat's columns), oldest first.</summary>
    Private Shared Function ReadLog(server As ChatServer, userID As Long, Optional room As String = "") As List(Of LogRow)
        Dim rows As New List(Of LogRow)
        Dim dir = server.ChatLogDir(If(room = "", userID.ToString(), room))
        If Not Directory.Exists(dir) Then Return rows
        For Each f In Directory.GetFiles(dir, "*.csv").OrderBy(Function(x) x)
            For Each line In File.ReadAllLines(f)
                Dim c = line.Split(","c).Select(AddressOf Unescape).ToArray()
                If c.Length < 10 OrElse c(7) <> room Then Continue For
                Dim t As Date
                Date.TryParseExact(c(0), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, t)
                rows.Add(New LogRow With {.Time = t, .Other = CLng(Val(c(1))), .Type = c(2), .ID = c(4), .Text = c(5), .IsFile = c(9) = "1", .Name = c(3)})
            Next
        Next
        Return rows
    End Function

    Private Shared Function Unescape(value As String) As String
        Return value.Replace(">C>", ",").Replace(">CRLF>", vbCrLf).Replace(">DOQS>", """")
    End Function

    ''' <summary>The plain chat messages kept for the signed-out user (ChatServer.StoreOffline), oldest first.</summary>
    Private Shared Function KeptFiles(server As ChatServer, userID As Long) As List(Of String)
        Dim dir = Path.Combine(server.DataDir, "OfflineMessages", userID.ToString())
        If Not Directory.Exists(dir) Then Return New List(Of String)
        Return Directory.GetFiles(dir, "*.xml").OrderBy(Function(x) x).Where(Function(f) ComesWithSync(StreamParser.ParseElement(File.ReadAllText(f)))).ToList()
    End Function

End Class
