' Retries a connection to the main server until it answers. A 10-second System.Timers.Timer fires,
' stops itself, and asks a test XMPPClient aimed at MainServerIP and MainServerPort to connect.
' The client's status callback drives the loop: Closed schedules another attempt, and Connected
' discards the test client and raises ServerConnected. MainServerIP and MainServerPort must be set
' before the first tick, because they are read only when the test client is first built.
Imports OM.Client
Imports OM.Common.Func

Public Class ServerConnectionTimer
    Private _timer As System.Timers.Timer
    Private _testXmppCon As XMPPClient
    Public MainServerIP As String
    Public MainServerPort As Long
    Public Event ServerConnected()
    Public Sub StartTimer()
        ' Only a missing or stopped timer is replaced, so repeated calls while an attempt is
        ' pending don't stack timers.
        If _timer Is Nothing OrElse Not _timer.Enabled Then
            EndTimer()
            _timer = New System.Timers.Timer
            _timer.Enabled = True
            _timer.Interval = 10000
            AddHandler _timer.Elapsed, AddressOf TimerElapsed
        End If
    End Sub

    Public Sub EndTimer()
        If _timer IsNot Nothing Then
            _timer.Enabled = False
            _timer = Nothing
        End If
    End Sub

    Private Sub TimerElapsed()
        Try
            ' Stopping first makes each tick a single attempt; the next one is scheduled only when
            ' a Closed status arrives.
            EndTimer()
            CheckServerConnection()
        Catch ex As Exception
            LogData("TimerElapsed", ex)
        End Try
    End Sub

    Private Sub CheckServerConnection()
        Try
            ' The test client is reused across failed attempts and rebuilt only after a successful
            ' connect has cleared it.
            If _testXmppCon Is Nothing Then
                _testXmppCon = New XMPPClient()
                _testXmppCon.IsTestConnection = True
                _testXmppCon.ServerIPs = ExClient.Client.ServerIPs
                _testXmppCon.ServerIP = MainServerIP
                _testXmppCon.ServerPort = MainServerPort
                AddHandler _testXmppCon.ServerStatusChange, AddressOf OnServerStatusChange
            End If
            _testXmppCon.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseConnection()
        Try
            If _testXmppCon IsNot Nothing Then
                _testXmppCon.CloseConnection()
                _testXmppCon = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Try
            ServerStatusChange(sender, s, details)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Try
            Select Case s
                Case ConnectionState.Closed
                    StartTimer()
                    Exit Select
                Case ConnectionState.Connected
                    CloseConnection()
                    RaiseEvent ServerConnected()
                    Exit Select
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
