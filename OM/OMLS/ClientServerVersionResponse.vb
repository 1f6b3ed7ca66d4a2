Namespace OMLS

    ''' <summary>The newest server and client versions the vendor offers, with download and notes links.</summary>
    Public Class ClientServerVersionResponse
        Public Property ServerVersion As String
        Public Property ServerPath As String
        Public Property Server_Notes_Path As String
        Public Property ClientVersion As String
        Public Property ClientPath As String
        Public Property Client_Notes_Path As String
    End Class

End Namespace
