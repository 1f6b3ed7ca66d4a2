''' <summary>A contact in a sealed (off-the-record) chat with the user, and whether this side started it.</summary>
Public Class OTRUser
    Public Property UserID As Long
    Public Property IsStarter As Boolean
End Class
