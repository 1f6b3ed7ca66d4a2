Imports OM.Packet.protocol.client

Namespace User
    ''' <summary>
    ''' A contact as the client keeps it live: presence, photo keys and the device details the
    ''' server sends on request. Setting Status raises OnLastStatus with the new value.
    ''' </summary>
    Public Class LUser
        Inherits UserInfo

        Private _status As String

        Public Event OnLastStatus(user As LUser, statusMessage As String)
        Public Event OnDeviceInfo(m As Message)
        Public Event OnDeviceHistory(m As Message)
        Public Event OnReadInfo(displayName As String)

        Public Property PersonalMessage As String
        Public Property PinMessage As String
        Public Property PhotoKey As String
        Public Property PhotoLetterKey As String
        Public Property StatusTime As Date
        Public Property IsStatusRequested As Boolean
        Public Property IsReadInfo As Boolean
        Public Property Phone As String
        Public Property Email As String
        Public Property Gender As String
        Public Property HostName As String
        Public Property HostIP As String
        Public Property HostIP4 As String
        Public Property SystemUserName As String
        Public Property ActiveDevice As String

        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                _status = value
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
