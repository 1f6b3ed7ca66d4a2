Imports OM.ChatCommands
Imports Xunit

Public Class ChatCommandsTests

    <Fact>
    Public Sub TypedCommandRunsItsHandlerWithTheWords()
        Dim got As String() = Nothing
        CommandFactory.Add("/tcx", "<b>/tcx</b>", True, Function(key, words, org)
                                                            got = words
                                                            Return key = "chat1"
                                                        End Function,
                           New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User})

        Assert.True(CommandService.ProcessChatCommand("chat1", "/tcx bob ""hello there"""))
        Assert.Equal({"/tcx", "bob", """hello there"""}, got)

        Dim cmd As String = Nothing
        Dim args As ChatCommandArgs() = Nothing
        Assert.True(CommandService.IsValidCmd("chat1", "/tcx bo", False, cmd, args))
        Assert.Equal("/tcx", cmd)
        Assert.Equal(ChatCommandArgsType.User, args(0).Type)
        ' A longer word that merely starts with the command is no command.
        Assert.False(CommandService.IsValidCmd("chat1", "/tcxy", False, cmd, args))
        Assert.False(CommandService.ProcessChatCommand("chat1", "just text"))
    End Sub

End Class
