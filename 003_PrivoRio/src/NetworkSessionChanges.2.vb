' Reacts to network availability changes and Windows session switch events by connecting,
' disconnecting or updating flags on the shared ExClient.Client object. Init subscribes both
' static handlers, and nothing here runs until it is called. Network changes and session unlocks
' go through DoConnect, which connects only when the client is unauthenticated and has
' credentials, and disconnects only when it is authenticated. A lock sets IsSystemLocked and may
' send an idle status, while remote connects and disconnects set IsTerminalClient and report it to
' the server. Each handler catches exceptions and logs them instead of letting them propagate.
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports OM.Common

''' <summary>
''' This class is responsible to take actions when there is change in system session or network state.
''' </summary>
Public Class NetworkSessionChanges
#Region "Init"
    ''' <summary>
    ''' Registers the handlers for network availability and system session changes.
    ''' </summary>
    Public Shared Sub Init()
        ' Each call to Init adds another subscription, so calling it twice makes each event run
        ' its handler twice.
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkChange_NetworkAvailabilityChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch
    End Sub
#End Region

#Region "Network"
    Private Shared Sub NetworkChange_NetworkAvailabilityChanged(sender As Object, e As NetworkAvailabilityEventArgs)
        Try
            ' XmppConnectionState is logged as its integer value next to the new availability.
            Func.LogData("NetworkChange_NetworkAvailabilityChanged: " & e.IsAvailable & ", " & CInt(ExClient.Client().XmppConnectionState))
            ' True may reconnect and False may close the connection, but DoConnect decides whether
            ' either is needed.
            DoConnect(e.IsAvailable)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "System Session Changed"
    ''' <summary>
    ''' Handles the system session switch event.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="Microsoft.Win32.SessionSwitchEventArgs"/> instance containing the event data.</param>
    Private Shared Sub SystemEvents_SessionSwitch(sender As Object, e As SessionSwitchEventArgs)

        Try
            Select Case e.Reason
                Case SessionSwitchReason.SessionLock
                    ExClient.Client.IsSystemLocked = True
                    ' The idle status is sent only when the user status is Offline or -1 at the
                    ' moment of locking.
                    If ExClient.Client.UserStatus = OM.Packet.protocol.client.ShowType.Offline OrElse ExClient.Client.UserStatus = -1 Then
                        SystemIdleTimer.SendIdleStatus()
                    End If
                Case SessionSwitchReason.SessionUnlock
                    ExClient.Client.IsSystemLocked = False
                    If Not ExClient.Client.Authenticated Then
                        ' The index is reset before DoConnect, which still checks credentials, so
                        ' an unlock without a stored username connects nothing.
                        ExClient.Client.ResetSuccessIpIndex()
                        DoConnect(True)
                    End If
                Case SessionSwitchReason.RemoteConnect
                    ' remote connected
                    Func.LogData("SystemEvents_SessionSwitch-RemoteConnect")
                    SetAndSendTerminalClient(True)
                Case SessionSwitchReason.RemoteDisconnect
                    Func.LogData("SystemEvents_SessionSwitch-RemoteDisconnect")
                    SetAndSendTerminalClient(False)
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' If setting the flag throws, the send is skipped and only the exception is logged.
    ''' </summary>
    Private Shared Sub SetAndSendTerminalClient(ByVal val As Boolean)
        Try
            ExClient.Client.IsTerminalClient = val
            Actions.SendTerminalClientToServer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetTerminalClientConnected()
        Try
            ' Unlike SetAndSendTerminalClient, this sets the flag from the current session type
            ' and sends nothing to the server.
            ExClient.Client().IsTerminalClient = SystemInformation.TerminalServerSession
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Connect Or Disconnect"
    ''' <summary>
    ''' Connects or disconnects.
    ''' </summary>
    ''' <param name="val">if set to <c>true</c> connects, otherwise disconnects.</param>
    Private Shared Sub DoConnect(ByVal val As Boolean)
        Try
            If val Then
                ' Connects only when unauthenticated and a username plus either a password or an
                ' access key is present. For example, a username with an empty password and a set
                ' access key still connects. IsReconnection is set before Connect is called.
                If Not ExClient.Client.Authenticated AndAlso Not String.IsNullOrEmpty(ExClient.Client.Username) AndAlso (Not String.IsNullOrEmpty(ExClient.Client.Password) OrElse Not String.IsNullOrEmpty(ExClient.Client.AccessKey)) Then
                    ExClient.Client.IsReconnection = True
                    ExClient.Client.Connect()
                End If
            Else
                If ExClient.Client.Authenticated Then
                    ExClient.Client.CloseConnection()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
End Class
