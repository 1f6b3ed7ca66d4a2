Namespace Plugin
    ''' <summary>
    ''' One chat-log message the Obo assistant found: its text, id and date.
    ''' </summary>
    Public Class OboMatchLogArgs
        Public Property m As String
        Public Property i As String
        Public Property d As String
    End Class
End Namespace
