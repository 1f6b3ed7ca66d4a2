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

        ''' <summary>Raises OnLastStatus with each new value.</summary>
        Public Overrides Property Status As String
            Get
                Return MyBase.Status
            End Get
            Set(value As String)
                MyBase.Status = value
                RaiseEvent OnLastStatus(Me, value)
            End Set
        End Property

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
