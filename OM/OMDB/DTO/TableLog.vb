Namespace OMDB.DTO

    ''' <summary>A monthly log table.</summary>
    Public Class TableLog
        Public Property MonthTableName As String
    End Class

End Namespace
