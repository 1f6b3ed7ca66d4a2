Namespace Plugin
    ''' <summary>
    ''' The chat-log messages the Obo assistant found for a search.
    ''' </summary>
    Public Class OboMatchLogDetails
        Public Property r As List(Of OboMatchLogArgs)
        ''' <summary>"True" when more matches can be shown.</summary>
        Public Property m As String
        ''' <summary>"True" when the search failed.</summary>
        Public Property [error] As String
    End Class
End Namespace
