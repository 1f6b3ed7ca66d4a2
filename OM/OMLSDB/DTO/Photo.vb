Namespace OMLSDB.DTO

    ''' <summary>A user's photo; the file is PHOTO_PATH\PhotoKey.jpg.</summary>
    Public Class Photo
        Public Property UserID As Long
        Public Property PhotoKey As String
        Public Property PhotoFormat As String
    End Class

End Namespace
