' Keeps the client's connection in step with operating-system network and session events. Address
' changes are debounced through one shared timer before a reconnect is tried. Availability changes
' connect or close directly, and lock, unlock and remote-desktop switches update flags on
' ExClient.Client. Init must run to attach the handlers, and calling it again attaches them a
' second time. Reconnects go through DoConnect, which connects only when the client is
' unauthenticated, idle, and has a username plus a password or access key. Each handler catches
' and logs its own exceptions.
Imports System.Net.NetworkInformation
Imports System.Timers
Imports Microsoft.Win32
Imports OM.Common
Imports OM.Packet.protocol.client

Public Class NetworkSessionChanges
    ''' <summary>
    ''' Quiet period after the last address change: a burst of events closer together than 2.5 s
    ''' yields a single settled check.
    ''' </summary>
    Private Const ADDRESS_CHANGE_DEBOUNCE_MS As Integer = 2500
    ''' <summary>
    ''' Created lazily by the first address change and reused by every later one.
    ''' </summary>
    Private Shared _addressChangeTimer As System.Timers.Timer

    Public Shared Sub Init ()
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkChange_NetworkAvailabilityChanged
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf NetworkChange_NetworkAddressChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch
    End Sub

    Private Shared Sub NetworkChange_NetworkAddressChanged (ByVal sender As Object, ByVal e As EventArgs)
        Try
            If _addressChangeTimer Is Nothing Then
                _addressChangeTimer = New System.Timers.Timer
                ' AutoReset False makes it fire once per quiet period instead of repeating.
                _addressChangeTimer.AutoReset = False
                AddHandler _addressChangeTimer.Elapsed, AddressOf AddressChangeSettled
            End If
            ' Disabling and re-enabling restarts the countdown, so events at 0 ms and 1000 ms lead
            ' to one AddressChangeSettled call at about 3500 ms.
            _addressChangeTimer.Enabled = False
            _addressChangeTimer.Interval = ADDRESS_CHANGE_DEBOUNCE_MS
            _addressChangeTimer.Enabled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised by System.Timers.Timer on a thread-pool thread, not on the thread that received the
    ''' address change.
    ''' </summary>
    Private Shared Sub AddressChangeSettled (ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            ' With no client instance there is nothing to reconnect.
            If ExClient.Client() Is Nothing Then Exit Sub
            Dim val As Boolean = NetworkInterface.GetIsNetworkAvailable()
            LogData("NetworkChange_NetworkAddressChanged: available " & val & ", " & ExClient.Client.XmppConnectionState)
            If Not val Then Exit Sub
            ' The reset runs whenever the network is available, even if the client is still
            ' authenticated.
            ExClient.Client.ResetSuccessIpIndex()
            If Not ExClient.Client.Authenticated Then
                DoConnect(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub NetworkChange_NetworkAvailabilityChanged (ByVal sender As Object, ByVal e As NetworkAvailabilityEventArgs)
        Try
            LogData("NetworkChange_NetworkAvailabilityChanged: " & e.IsAvailable & ", " & ExClient.Client.XmppConnectionState)
            ' True attempts a reconnect through DoConnect's checks; False closes the connection if
            ' it is authenticated.
            DoConnect(e.IsAvailable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SystemEvents_SessionSwitch(sender As Object, e As SessionSwitchEventArgs)
        Try
            Select Case e.Reason
                Case SessionSwitchReason.SessionLock
                    ExClient.Client().IsSystemLocked = True
                    ' On lock, an idle status is sent only when the user status is already away or
                    ' offline.
                    If ExClient.Client().UserStatus = ShowType.away OrElse ExClient.Client().UserStatus = ShowType.offline Then
                        SystemIdleTimer.SendIdleStatus()
                    End If
                Case SessionSwitchReason.SessionUnlock
                    ExClient.Client().IsSystemLocked = False
                    If Not ExClient.Client().Authenticated Then
                        ExClient.Client().ResetSuccessIpIndex
                        DoConnect(True)
                    End If
                ' Remote connect and disconnect set the terminal flag and push it to the server;
                ' other switch reasons are ignored.
                Case SessionSwitchReason.RemoteConnect
                    LogData("SystemEvents_SessionSwitch-RemoteConnect")
                    SetAndSendTerminalClient(True)
                Case SessionSwitchReason.RemoteDisconnect
                    LogData("SystemEvents_SessionSwitch-RemoteDisconnect")
                    SetAndSendTerminalClient(False)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SetAndSendTerminalClient(val As Boolean)
        Try
            ExClient.Client().IsTerminalClient = val
            Actions.SendTerminalClientToServer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the flag from the current session type without sending it to the server, unlike
    ''' SetAndSendTerminalClient.
    ''' </summary>
    Public Shared Sub SetTerminalClientConnected()
        Try
            ExClient.Client().IsTerminalClient = Windows.Forms.SystemInformation.TerminalServerSession
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoConnect (val As Boolean)
        Try
            If val Then
                ' Connects only when not authenticated, the connection is idle, and a username
                ' exists with either a password or an access key.
                If Not ExClient.Client().Authenticated AndAlso ExClient.Client.IsConnectionIdle AndAlso Not String.IsNullOrEmpty(ExClient.Client.Username) AndAlso (Not String.IsNullOrEmpty(ExClient.Client.Password) OrElse Not String.IsNullOrEmpty(ExClient.Client.AccessKey)) Then
                    ' The reconnection flag is set before Connect so the attempt is marked as a
                    ' reconnection.
                    ExClient.Client().IsReconnection = True
                    ExClient.Client().Connect()
                End If
            Else
                If ExClient.Client().Authenticated Then
                    ExClient.Client().CloseConnection()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
