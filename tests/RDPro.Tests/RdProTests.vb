Imports System.Threading
Imports BELREDOR.RDPro
Imports Newtonsoft.Json.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RdProTests

    Public Sub New()
        Environment.SetEnvironmentVariable("OM_RDAGENT_PATH", AppDomain.CurrentDomain.BaseDirectory)
        Environment.SetEnvironmentVariable("DISPLAY", ":99")
    End Sub

    Private Shared Sub AddLocked(list As List(Of String), item As String)
        SyncLock list
            list.Add(item)
        End SyncLock
    End Sub

    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 8000) As Boolean
        Dim until = DateTime.UtcNow.AddMilliseconds(ms)
        While DateTime.UtcNow < until
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    <Fact>
    Public Sub ShareScreen_ViewerConnects_ControlToggles_ViewerEnds_SharesAgain()
        Dim ended As New List(Of String)
        Dim handler As RdProSessions.SessionEndedEventHandler = Sub(k, r, why) AddLocked(ended, k & "/" & r.ToString())
        AddHandler RdProSessions.SessionEnded, handler
        Try
            Dim info = RdProSessions.StartHost("host@chat", True)
            Assert.Equal("127.0.0.1", info.Address)
            Assert.True(RdProSessions.HostAllowsControl("host@chat"))

            RdProSessions.StartViewer("viewer@chat", info.Address, info.Port, info.Pin, False)
            Assert.True(RdProSessions.IsViewing("viewer@chat"))
            Assert.Equal(RdProRole.Host, RdProSessions.RoleOf("host@chat"))

            Assert.True(RdProSessions.SetHostAllowControl("host@chat", False))
            Assert.False(RdProSessions.HostAllowsControl("host@chat"))

            RdProSessions.StopDirection("viewer@chat", RdProRole.Viewer)
            Assert.True(WaitFor(Function() ended.Contains("host@chat/Host")))
            Assert.False(RdProSessions.IsActive("host@chat"))
            ' the agent ended the share with its viewer, so the host shares again
            Assert.NotNull(RdProSessions.StartHost("host@chat", True))
        Finally
            RemoveHandler RdProSessions.SessionEnded, handler
            RdProSessions.ShutdownAll()
        End Try
    End Sub

    <Fact>
    Public Sub VoiceCall_Connects_MuteReachesPeer_HangUpEndsPeer()
        Dim events As New List(Of String)
        Dim handler As RdProVoice.VoiceEventEventHandler = Sub(s, n, p) AddLocked(events, s.Key & ":" & n & If(n = "call.muted", "=" & p("muted").ToString(), ""))
        AddHandler RdProVoice.VoiceEvent, handler
        Dim caller = RdProVoice.StartCaller("alice")
        Dim callee As RdProVoice = Nothing
        Try
            Assert.NotNull(caller)
            callee = RdProVoice.StartCallee("bob", caller.Pin, caller.Candidates)
            Assert.NotNull(callee)
            Assert.True(WaitFor(Function() caller.Connected AndAlso callee.Connected))

            caller.SetMuted(True)
            Assert.True(WaitFor(Function() events.Contains("bob:call.muted=True")))

            caller.HangUp()
            Assert.True(WaitFor(Function() callee.Ended))
            Assert.Equal("the peer hung up", callee.EndReason)
            Assert.Equal("hangup", caller.EndReason)
        Finally
            RemoveHandler RdProVoice.VoiceEvent, handler
            If callee IsNot Nothing Then callee.Dispose()
            If caller IsNot Nothing Then caller.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub VideoCall_CalleeDialsCaller_BothConnect()
        Dim caller = RdProVideo.StartCaller("v-alice", New RdProVideoOptions())
        Dim callee As RdProVideo = Nothing
        Try
            Assert.NotNull(caller)
            callee = RdProVideo.StartCallee("v-bob", caller.Pin, caller.Candidates, New RdProVideoOptions() With {.Title = "Bob ""B"""})
            Assert.NotNull(callee)
            Assert.True(WaitFor(Function() caller.Connected AndAlso callee.Connected))
            callee.HangUp()
            Assert.True(WaitFor(Function() caller.Ended))
        Finally
            If callee IsNot Nothing Then callee.Dispose()
            If caller IsNot Nothing Then caller.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub VideoCall_TitleEndingInABackslash_Starts()
        Dim caller = RdProVideo.StartCaller("v-carol", New RdProVideoOptions() With {.Title = "Carol\"})
        Try
            Assert.NotNull(caller)
        Finally
            If caller IsNot Nothing Then caller.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub VoiceRoom_MemberDialsListener_RoomEventsCarryPeer()
        Dim seen As New List(Of String)
        Dim handler As RdProVoiceRoom.RoomEventEventHandler = Sub(s, n, peer, p) AddLocked(seen, s.Key & ":" & n & ":" & peer)
        AddHandler RdProVoiceRoom.RoomEvent, handler
        Dim a As New RdProVoiceRoom("roomA"), b As New RdProVoiceRoom("roomB")
        Try
            Dim offer = a.Listen("bob")
            Assert.Equal(3, offer.Length)
            Assert.True(b.Connect("alice", offer(0), offer(1)))
            Assert.True(WaitFor(Function() seen.Contains("roomA:call.connected:bob") AndAlso seen.Contains("roomB:call.connected:alice")))
        Finally
            RemoveHandler RdProVoiceRoom.RoomEvent, handler
            a.Close() : b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub HasPublicCandidate_IgnoresPrivateLoopbackAndCgnat()
        Assert.False(RdProSessions.HasPublicCandidate("127.0.0.1:5,10.1.2.3:6,192.168.1.4:7,100.64.0.1:8,172.20.0.1:9"))
        Assert.True(RdProSessions.HasPublicCandidate("10.1.2.3:6, 8.8.8.8:4000"))
        Assert.False(RdProSessions.HasPublicCandidate("[2001:db8::1]:5"))
    End Sub

    <Fact>
    Public Sub VideoRoom_AdmitsUpToNineMembers()
        Assert.True(RdProVideoRoom.AdmitsNewMember(8))
        Assert.False(RdProVideoRoom.AdmitsNewMember(9))
    End Sub

End Class
