''' <summary>
''' Holds one recent entry: its normalised key and OTR and group chat flags.
''' </summary>
Public Class NewRecentUserDetail
    Public Key As String
    Public IsOTR As Boolean
    Public IsGroupchat As Boolean
End Class
