' Stands in for the chat server's ManageData service (message attribute mt=20): each user's own custom
' groups (the favourites are the default group "Favorites"), kept per user under DataDir/CustomGroups.
Imports System.IO

''' <summary>Answers GetCustomGroups (cmd 1), AddCustomGroup (cmd 2) and AddCustomGroupUsers (cmd 3).</summary>
Public Class CustomGroups

    Private Const MANAGE_DATA As String = "20"
    Private Const SEP As String = "||"
    Private Shared ReadOnly _lock As New Object

    ''' <summary>True when the message was a ManageData request and has been answered.</summary>
    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> MANAGE_DATA Then Return False
        Dim file = Path.Combine(server.DataDir, "CustomGroups", session.User.UserID & ".txt")
        SyncLock _lock
            Select Case msg.GetAttribute("cmd")
                Case "1" : Reply(session, msg, String.Join(";", ReadGroups(file).Select(Function(g) String.Join(SEP, g))), True, String.Join(";", ReadDeleted(file)))
                Case "2" : Reply(session, msg, AddGroup(file, Split(If(msg.Body, ""), SEP)))
                Case "3" : Reply(session, msg, AddMembers(file, Split(If(msg.Body, ""), SEP)))
                Case Else : Return False
            End Select
        End SyncLock
        Return True
    End Function

    ''' <summary>The answer carries the request's Id, mt and cmd; an empty body is a success, else the error text.</summary>
    Private Shared Sub Reply(session As ClientSession, request As Message, body As String, Optional isList As Boolean = False, Optional deleted As String = "")
        Dim r As New Message With {.Type = request.Type, .To = New Jid(session.FullJid), .Id = request.Id, .Body = body}
        r.SetAttribute("mt", MANAGE_DATA)
        r.SetAttribute("cmd", request.GetAttribute("cmd"))
        If isList Then
            ' every answer is the whole list, so the client also drops the groups deleted meanwhile
            r.SetAttribute("fullrefresh", "1")
            r.SetAttribute("customgroups", deleted)
            Dim now = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
            r.SetAttribute("updateddate", now)
            r.SetAttribute("refreshdate", now)
        End If
        session.Send(r)
    End Sub

    ''' <summary>Records: id, name, default (1/0), user ids, department names, room keys (","-joined), sort order.</summary>
    Private Shared Function ReadGroups(file As String) As List(Of String())
        If Not IO.File.Exists(file) Then Return New List(Of String())
        Return IO.File.ReadAllLines(file).Where(Function(l) l.Length > 0).Select(Function(l) Split(l, SEP)).ToList()
    End Function

    Private Shared Function ReadDeleted(file As String) As String()
        Dim f = file & ".deleted"
        If Not IO.File.Exists(f) Then Return New String() {}
        Return IO.File.ReadAllLines(f).Where(Function(l) l.Length > 0).ToArray()
    End Function

    Private Shared Sub WriteGroups(file As String, groups As List(Of String()))
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, groups.Select(Function(g) String.Join(SEP, g)))
    End Sub

    ''' <summary>id 0 makes a new group; a known id with no name (and not the default group) deletes it; else it is replaced.</summary>
    Private Shared Function AddGroup(file As String, f As String()) As String
        If f.Length < 3 Then Return "Invalid request."
        Dim groups = ReadGroups(file)
        Dim id As Long
        Long.TryParse(f(0), id)
        Dim isDefault = f(2) = "1"
        Dim record As String() = {"", f(1), If(isDefault, "1", "0"), Field(f, 3), Field(f, 4), Field(f, 5), If(Field(f, 6) = "", "0", Field(f, 6))}
        Dim existing = groups.FirstOrDefault(Function(g) g(0) = CStr(id))
        If id = 0 AndAlso isDefault Then existing = groups.FirstOrDefault(Function(g) g(2) = "1")
        If existing Is Nothing AndAlso id <> 0 Then Return "Custom group not found."
        If existing IsNot Nothing AndAlso String.IsNullOrEmpty(f(1)) AndAlso Not isDefault Then
            groups.Remove(existing)
            WriteGroups(file, groups)
            IO.File.AppendAllLines(file & ".deleted", {existing(0)})
            Return ""
        End If
        If String.IsNullOrWhiteSpace(f(1)) Then Return "Group name is required."
        If groups.Any(Function(g) g IsNot existing AndAlso g(1).Equals(f(1), StringComparison.OrdinalIgnoreCase)) Then Return "Group name already exists."
        If existing Is Nothing Then
            record(0) = CStr(If(groups.Count = 0, 0, groups.Max(Function(g) CLng(g(0)))) + 1)
            groups.Add(record)
        Else
            record(0) = existing(0)
            groups(groups.IndexOf(existing)) = record
        End If
        WriteGroups(file, groups)
        Return ""
    End Function

    ''' <summary>Adds (isAdd 1) or removes members: user ids, department names, room keys.</summary>
    Private Shared Function AddMembers(file As String, f As String()) As String
        If f.Length < 2 Then Return "Invalid request."
        Dim groups = ReadGroups(file)
        Dim g = groups.FirstOrDefault(Function(x) x(0) = f(0))
        If g Is Nothing Then Return "Custom group not found."
        Dim isAdd = f(1) = "1"
        For i = 0 To 2
            Dim current = g(3 + i).Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            For Each item In Field(f, 2 + i).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                If isAdd AndAlso Not current.Contains(item) Then current.Add(item)
                If Not isAdd Then current.Remove(item)
            Next
            g(3 + i) = String.Join(",", current)
        Next
        WriteGroups(file, groups)
        Return ""
    End Function

    Private Shared Function Field(f As String(), i As Integer) As String
        Return If(i < f.Length, f(i), "")
    End Function

End Class
