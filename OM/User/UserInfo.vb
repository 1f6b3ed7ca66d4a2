Imports OM.Packet

Namespace User
    ''' <summary>
    ''' A contact of the signed-in user as plug-ins see it.
    ''' </summary>
    Public Class UserInfo
        Public Property UserId As Long
        Public Property Name As String
        ''' <summary>The user's chat key: the bare address (id@server) of JKey unless set otherwise.</summary>
        Public Property Key As String
            Get
                Return If(_key, If(JKey Is Nothing, Nothing, JKey.Bare))
            End Get
            Set(value As String)
                _key = value
            End Set
        End Property
        Private _key As String
        Public Property JKey As Jid
        Public Property Groupname As String
        Public Property UserStatus As UserStatus = UserStatus.Offline
        Public Property NetworkID As Short
        Public Property Rank As Integer
        Public Property IsTerminalClient As Boolean
        Public Property IsHidden As Boolean
        Public Property IsFilterUser As Boolean
        Public Property PersonalMessage As String
        Public Property PinMessage As String
        Public Property PhotoKey As String
        Public Property PhotoLetterKey As String
        Public Property Phone As String
        Public Property Email As String
        ''' <summary>The device the user is active on.</summary>
        Public Property ActiveDevice As String
        ''' <summary>The last status line the server sent (time^text).</summary>
        Public Overridable Property Status As String

        ''' <summary>The bare address (id@server) of JKey, as lists of users in messages carry it.</summary>
        Public ReadOnly Property JID As String
            Get
                Return If(JKey Is Nothing, String.Empty, JKey.Bare)
            End Get
        End Property

        Public Function GetName() As String
            Return Name
        End Function
    End Class
End Namespace
