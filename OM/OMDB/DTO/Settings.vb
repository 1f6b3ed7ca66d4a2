Namespace OMDB.DTO

    ''' <summary>A client setting: Type is the name, Value (or BigValue for long text) the value.</summary>
    Public Class Settings
        Public Property Type As String
        Public Property Value As String
        Public Property BigValue As String
    End Class

End Namespace
