Imports OM.Packet

Namespace User
    ''' <summary>
    ''' A contact of the signed-in user as plug-ins see it.
    ''' </summary>
    Public Class UserInfo
        Public Property UserId As Long
        Public Property Name As String
        Public Property Key As String
        Public Property JKey As Jid
        Public Property Groupname As String
        Public Property UserStatus As UserStatus = UserStatus.Offline
        Public Property NetworkID As Short
        Public Property Rank As Integer
        Public Property IsTerminalClient As Boolean
        Public Property IsHidden As Boolean
        Public Property IsFilterUser As Boolean
    End Class
End Namespace
