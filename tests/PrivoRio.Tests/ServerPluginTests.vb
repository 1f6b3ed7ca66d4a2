Imports System.IO
Imports OM.Common
Imports OM.OMDB
Imports Xunit

''' <summary>The office wall: the server's plug-in list, as the client keeps it, makes the Output Wall known under its local name.</summary>
Public Class ServerPluginTests

    <Fact>
    Public Sub TheKeptServerListMakesTheOfficeWallKnown()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-sp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        ' the answer to cmd 180 as it is kept (ServerPluginServices.OnPluginDetails)
        PrivoRio.UserSettings.SetServerPluginAttributes(New PrivoRio.ServerPluginAttributes With {
            .ServerPlugins = "<OUM><Plugin><Name>Output Wall</Name><SortOrder>1</SortOrder></Plugin></OUM>"})

        PrivoRio.ServerPluginServices.LoadPluginsFromDB()

        Assert.Equal("OutputWall", PrivoRio.ServerPluginServices.GetServerPlugin("Output Wall").LocalName)
        Assert.Null(PrivoRio.ServerPluginServices.GetServerPlugin("Output Desk"))
    End Sub

End Class
