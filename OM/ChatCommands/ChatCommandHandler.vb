Namespace ChatCommands

    ''' <summary>
    ''' Runs a command typed in a chat: chatKey is the chat it was typed in, message the typed text
    ''' split into words (message(0) is the command), orgMessage the text as typed. True when handled.
    ''' </summary>
    Public Delegate Function ChatCommandHandler(chatKey As String, message() As String, orgMessage As String) As Boolean

End Namespace
