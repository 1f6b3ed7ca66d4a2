Namespace ChatCommands

    ''' <summary>What kind of value a chat command argument takes (decides the picker the chat box shows).</summary>
    Public Enum ChatCommandArgsType
        Text
        User
        [String]
        DataGridView
    End Enum

End Namespace
