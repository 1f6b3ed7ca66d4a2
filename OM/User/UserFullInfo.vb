Imports OM.Packet

Namespace User
    ''' <summary>
    ''' The signed-in user's own details, with contact fields the user list does not carry.
    ''' </summary>
    Public Class UserFullInfo
        Public Property UserId As Long
        Public Property Name As String
        Public Property CompanyName As String
        Public Property Email As String
        Public Property Phone As String
        Public Property UserStatus As UserStatus
        Public Property Key As String
        Public Property JKey As Jid
        Public Property NetworkID As Short
        Public Property PersonalMessage As String
        Public Property Status As String
        Public Property Groupname As String
        Public Property StatusTime As Date
    End Class
End Namespace
