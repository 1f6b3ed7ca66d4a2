Imports OM.Packet.protocol.client

''' <summary>
''' Counts the seconds without mouse or keyboard input in the client (IDLECOUNT). After the idle
''' time set (IDLE_MIN minutes) the user's status goes to Idle (away) and is sent; input sets it
''' back to the status before.
''' </summary>
Friend NotInheritable Class SystemIdleTimer
    Implements IMessageFilter

    Private Shared _timer As Timer
    Private Shared _isIdleSent As Boolean
    Private Shared _statusBeforeIdle As ShowType = ShowType.NONE

    Public Shared ReadOnly Property IsTimerRunning As Boolean
        Get
            Return _timer IsNot Nothing AndAlso _timer.Enabled
        End Get
    End Property

    ''' <summary>Starts counting (after sign-in).</summary>
    Public Shared Sub Start()
        If _timer IsNot Nothing Then Return
        Application.AddMessageFilter(New SystemIdleTimer())
        _timer = New Timer With {.Interval = 1000}
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Public Shared Sub [Stop]()
        If _timer Is Nothing Then Return
        _timer.Stop()
        _timer.Dispose()
        _timer = Nothing
    End Sub

    Private Shared Sub Tick(sender As Object, e As EventArgs)
        IDLECOUNT += 1
        If Not _isIdleSent AndAlso (IsUserIdle() OrElse (String.IsNullOrEmpty(IDLE_MIN) AndAlso _idleMinutes > 0 AndAlso IDLECOUNT >= _idleMinutes * 60)) Then SendIdleStatus()
    End Sub

    Private Shared _idleMinutes As Short

    ''' <summary>The user's idle time from the settings (minutes, 0 = off); a server-set IDLE_MIN goes first.</summary>
    Public Shared Sub SetIdleInterval(minutes As Short)
        _idleMinutes = minutes
    End Sub

    ''' <summary>Sets the status to Idle (away) and sends it, keeping the status to come back to.</summary>
    Public Shared Sub SendIdleStatus()
        Try
            Dim client = ExClient.Client()
            If client Is Nothing OrElse Not client.Authenticated Then Return
            If Not _isIdleSent Then _statusBeforeIdle = client.UserStatus
            _isIdleSent = True
            client.UserStatus = ShowType.away
            Actions.SendPresence()
        Catch ex As Exception
            LogData("SystemIdleTimer-SendIdleStatus", ex)
        End Try
    End Sub

    ''' <summary>The user is back: the count starts again and the status before idle is sent.</summary>
    Public Shared Sub ResetIdle()
        Try
            ResetIdleValue()
            If Not _isIdleSent Then Return
            _isIdleSent = False
            Dim client = ExClient.Client()
            If client Is Nothing OrElse Not client.Authenticated Then Return
            client.UserStatus = _statusBeforeIdle
            Actions.SendPresence()
        Catch ex As Exception
            LogData("SystemIdleTimer-ResetIdle", ex)
        End Try
    End Sub

    Public Shared Sub ResetIdleValue()
        IDLECOUNT = 0
    End Sub

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Const WM_MOUSEWHEEL As Integer = &H20A

    ''' <summary>Input in any window of the client counts as activity.</summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Select Case m.Msg
            Case WM_KEYDOWN, WM_MOUSEMOVE, WM_LBUTTONDOWN, WM_RBUTTONDOWN, WM_MOUSEWHEEL
                If _isIdleSent Then ResetIdle() Else ResetIdleValue()
        End Select
        Return False
    End Function

End Class
