Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM
Imports OM.Common
Imports OM.RD

Public Class AutoSendMessage

    ''' <summary>
    ''' Shared timer that StartTimer creates and EndTimer disables and releases; all calls share
    ''' this one field.
    ''' </summary>
    Private Shared _autoSendTimer As Timer
    ''' <summary>
    ''' Position in the name-sorted user list of the next user to act as sender; it persists between
    ''' ticks and wraps back to zero.
    ''' </summary>
    Private Shared _iCnt As Int16

    ''' <summary>
    ''' Creates a new timer that raises Tick every 10000 ms (10 seconds) and routes each tick to
    ''' TimerElapsed.
    ''' </summary>
    Public Shared Sub StartTimer()
        _autoSendTimer = New Timer()
        _autoSendTimer.Enabled = True
        _autoSendTimer.Interval = 10000
        AddHandler _autoSendTimer.Tick, AddressOf TimerElapsed
    End Sub

    ''' <summary>
    ''' Does nothing when StartTimer was never called; otherwise it stops the ticks and clears the
    ''' field, so a later StartTimer builds a fresh timer.
    ''' </summary>
    Public Shared Sub EndTimer()
        If _autoSendTimer IsNot Nothing Then
            _autoSendTimer.Enabled = False
            _autoSendTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each tick takes one user from the list sorted by name, in round-robin order, and injects a
    ''' generated chat message from that user; an empty list ends the tick without changing the
    ''' index.
    ''' </summary>
    Public Shared Sub TimerElapsed()
        Dim user As LUser
        For i As Integer = 1 To 1
            Console.WriteLine(Now & ": " & Modcommon.IDLECOUNT)
            Dim users As Object() = UserCollection.GetUsers().OrderBy(Function(u) u.Name).ToArray()
            If users.Length = 0 Then Exit For
            ' Resets the index if the list has shrunk since the last tick, so the array access
            ' cannot go past the end.
            If _iCnt >= users.Length Then _iCnt = 0
            user = CType(users(_iCnt), LUser)
            _iCnt += CShort(1)
            ' Wraps after the last user. For example, with 5 users and the index at 4, user 4 is
            ' picked, the index becomes 5 and is reset to 0.
            If _iCnt >= UserCollection.GetUsersCount() Then _iCnt = 0

            ' The local account is skipped, but its turn is still used up, so that tick sends
            ' nothing.
            If user.UserId <> ExClient.Client().UserId Then
                SendMessage(user.Key)
            End If

        Next

    End Sub

    Private Shared Sub SendOnlinePresence(userKey As String)
        SendPresence(CType(-1, PresenceType), userKey)
    End Sub

    Private Shared Sub SendOfflinePresence(userKey As String)
        SendPresence(PresenceType.unavailable, userKey)
    End Sub

    Private Shared Sub SendPresence(presType As PresenceType)
        SendPresence(presType, "66@a/om")
    End Sub

    ''' <summary>
    ''' Builds a presence that appears to come from toKey, with received set to "0", and hands it to
    ''' Actions.ProcessPresence; DoEvents then lets the UI process pending window messages before
    ''' returning.
    ''' </summary>
    Private Shared Sub SendPresence(presType As PresenceType, toKey As String)

        Dim pres As New Presence()
        pres.From = New Jid(toKey)
        pres.SetAttribute("received", "0")

        pres.Type = presType

        Actions.ProcessPresence(ExClient.Client(), pres)
        Application.DoEvents()
    End Sub

    Private Shared Sub SendMobilePresence()
        Dim pres As New Presence()
        pres.From = New Jid("66@a/om")
        pres.SetAttribute("received", "0")
        pres.Type = CType(-1, PresenceType)
        pres.Show = ShowType.message
        Actions.ProcessPresence(ExClient.Client(), pres)
    End Sub

    ''' <summary>
    ''' From is the chosen user and To is the local Jid, so the message looks like it was received;
    ''' it is passed straight to frmMain.OnMessage with no sender object. An empty msg is replaced
    ''' by a timestamped text that contains CR LF breaks.
    ''' </summary>
    Private Shared Sub SendMessage(toKey As String, Optional msg As String = "")
        Dim m As New Message()

        m.Type = MessageType.chat
        m.From = New Jid(toKey)
        m.To = ExClient.Client().MyJid

        If [String].IsNullOrEmpty(msg) Then
            msg = "Good " & vbCr & vbLf & " Morning " & vbCr & vbLf & "AutoMessage: " & Now
        End If
        m.Body = msg
        frmMain.OnMessage(Nothing, m)
    End Sub

    Private Shared Sub SendGroupchatMessage()
        Dim m As New Message()

        m.Type = MessageType.groupchat
        m.From = New Jid("a_133839@conference.203.0.113.195/Tester")
        m.Body = "AutoGroupchatMessage: " & Now
        m.SetAttribute("chatroom", "1")
        m.SetAttribute("received", "0")

        ' If a form for the room is already open, it processes the message directly; otherwise the
        ' message takes the general Actions.ProcessMessage path.
        If GroupChatForms("a_133839@conference.203.0.113.195") IsNot Nothing Then
            CType(GroupChatForms("a_133839@conference.203.0.113.195"), ChatMaster).ProcessMessage(m, "", Nothing)
        Else
            Actions.ProcessMessage(ExClient.Client(), m)
        End If
    End Sub
End Class
