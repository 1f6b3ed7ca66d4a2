Namespace OMDB.DTO

    ''' <summary>A message text that is not logged.</summary>
    Public Class EscapeMessage
        Public Property EscapeMessageID As Long
        Public Property EscapeMsg As String

        ''' <summary>The text, as the escape check reads it.</summary>
        Public ReadOnly Property Message As String
            Get
                Return EscapeMsg
            End Get
        End Property
    End Class

End Namespace
