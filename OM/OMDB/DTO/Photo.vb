Namespace OMDB.DTO

    ''' <summary>A user's photo key.</summary>
    Public Class Photo
        Public Property ServerUserID As Long
        Public Property PhotoKey As String
        Public Property PhotoFormat As String
    End Class

End Namespace
