Imports Xunit

''' <summary>The start (MainMod.Main → frmMain → frmLogin): the login screen's server comes from the ConfigOpt.xml shipped beside the program.</summary>
Public Class StartupConfigTests

    <Fact>
    Public Sub TheShippedConfigNamesTheServerTheLoginScreenConnectsTo()
        Assert.True(IO.File.Exists(PrivoRio.ConfigMaster.GetPath()), "ConfigOpt.xml is shipped beside the program: " & PrivoRio.ConfigMaster.GetPath())
        ' ConfigHelper reads it through CreateObject("Msxml2.DOMDocument"), as the client does.
        Dim config = PrivoRio.ConfigHelper.ReadAll()
        Assert.NotNull(config)
        Assert.Equal("127.0.0.1:14121", config.LinkserverIP)
        Assert.Equal("127.0.0.1:14121", PrivoRio.ConfigMaster.ReadByName("Linkserver", ""))
    End Sub

End Class

''' <summary>The chat box's commands: after the client registers its system commands, typing "/c bob hi" is the "open chat" command.</summary>
Public Class SystemCommandsTests

    <Fact>
    Public Sub TypedSlashCIsTheOpenChatCommandWithAUserArgument()
        PrivoRio.SystemCommands.Init()
        Dim cmd As String = Nothing
        Dim args As OM.ChatCommands.ChatCommandArgs() = Nothing
        Assert.True(OM.ChatCommands.CommandService.IsValidCmd("1@chat.local", "/c bob hi", False, cmd, args))
        Assert.Equal("/c", cmd)
        Assert.Equal(OM.ChatCommands.ChatCommandArgsType.User, args(0).Type)
        Assert.False(OM.ChatCommands.CommandService.IsValidCmd("1@chat.local", "/cx", False, cmd, args))
        Assert.Contains("/log", OM.ChatCommands.CommandService.GetCommandsHelp().ToString())
    End Sub

End Class
