Imports OM.Packet.protocol.client

Namespace User
    ''' <summary>
    ''' A contact as the client keeps it live: presence, photo keys and the device details the
    ''' server sends on request. Setting Status raises OnLastStatus with the new value.
    ''' </summary>
    Public Class LUser
        Inherits UserInfo

        Public Event OnLastStatus(user As LUser, statusMessage As String)
        Public Event OnDeviceInfo(m As Message)
        Public Event OnDeviceHistory(m As Message)
        Public Event OnReadInfo(displayName As String)

        Public Property StatusTime As Date
        Public Property IsStatusRequested As Boolean
        Public Property IsReadInfo As Boolean
        Public Property Gender As String
        Public Property HostName As String
        Public Property HostIP As String
        Public Property HostIP4 As String
        Public Property SystemUserName As String

        ''' <summary>
        ''' The show value of the user's last available presence ("" online, away, xa, dnd, chat,
        ''' invisible, RemoteMobile ...). Setting it also sets UserStatus, as the presence handler
        ''' reads UserStatus right after (an unavailable presence sets UserStatus itself), and
        ''' raises OnLastStatus with the new value.
        ''' </summary>
        Public Overrides Property Status As String
            Get
                Return MyBase.Status
            End Get
            Set(value As String)
                MyBase.Status = value
                UserStatus = StatusOfShow(value)
                RaiseEvent OnLastStatus(Me, value)
            End Set
        End Property

        ''' <summary>The list status for a presence show value; an empty or unknown value is online.</summary>
        Public Shared Function StatusOfShow(show As String) As UserStatus
            Select Case If(show, "").Trim().ToLowerInvariant()
                Case "away" : Return UserStatus.Away
                Case "xa" : Return UserStatus.SteppedOut
                Case "lunch" : Return UserStatus.Lunch
                Case "meeting" : Return UserStatus.Meeting
                Case "dnd" : Return UserStatus.DoNotDisturb
                Case "invisible" : Return UserStatus.Invisible
                Case "offline" : Return UserStatus.Offline
                Case "remotemobile", "mobile_online" : Return UserStatus.OnlineFromMobile
                Case Else : Return UserStatus.Online
            End Select
        End Function

        Public Sub RaiseEvent_OnDeviceInfo(m As Message)
            RaiseEvent OnDeviceInfo(m)
        End Sub

        Public Sub RaiseEvent_OnDeviceHistory(m As Message)
            RaiseEvent OnDeviceHistory(m)
        End Sub

        Public Sub RaiseEvent_OnReadInfo(displayName As String)
            RaiseEvent OnReadInfo(displayName)
        End Sub
    End Class
End Namespace
