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
