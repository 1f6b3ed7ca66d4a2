Namespace ChatCommands

    ''' <summary>One argument of a chat command: its name (shown as a hint) and its kind.</summary>
    Public Class ChatCommandArgs
        Public Property Name As String = String.Empty
        Public Property Type As ChatCommandArgsType = ChatCommandArgsType.Text
    End Class

End Namespace
