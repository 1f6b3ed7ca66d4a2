Namespace ChatCommands

    ''' <summary>What kind of value a chat command argument takes (decides the picker the chat box shows).</summary>
    Public Enum ChatCommandArgsType
        Text
        User
        ' The chat box names the same two kinds by their pickers: a text tooltip, a user list.
        [String] = Text
        DataGridView = User
    End Enum

End Namespace
