Imports System.IO
Imports OM.Common
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>The plug-ins found at sign-in (PluginServices.FindPlugins over the Plugins folder), as frmMain binds them to the left rail.</summary>
Public Class PluginRailTests

    <Fact>
    Public Sub ReportAndWorkflowAreFoundWithTheirListingAndModuleClasses()
        Dim root = Path.Combine(Path.GetTempPath(), "pr-plugins-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        PrivoRio.PluginServices.CopyDefaultPluginFiles(root)
        For Each t In {GetType(BELREDOR.Report.ReportModule), GetType(BELREDOR.Workflow.WorkflowModule)}
            File.Copy(t.Assembly.Location, Path.Combine(Modcommon.PLUGIN_PATH, Path.GetFileName(t.Assembly.Location)))
        Next

        Dim plugins = PrivoRio.PluginServices.FindPlugins()

        ' BindPlugins gives Report its icon (listing class) and module.
        Assert.Equal("BELREDOR.Report.TempList", plugins.Single(Function(p) p.IModuleClassName = "BELREDOR.Report.ReportModule").ListingClassName)
        ' ToggleLocalPlugins looks Workflow up by its module class.
        Assert.Equal("BELREDOR.Workflow.TempList", plugins.Single(Function(p) p.IModuleClassName = "BELREDOR.Workflow.WorkflowModule").ListingClassName)
    End Sub

End Class

''' <summary>A personal message set in one client (Actions.SetAndSendPersonalMessage) as the other client reads it.</summary>
Public Class PersonalMessageTests

    <Fact>
    Public Sub APersonalMessageTravelsAsAnAvailablePresenceAndTheListKeepsTheStatusApart()
        Dim sent As New Presence With {.Type = PresenceType.Presence, .Show = ShowType.dnd, .Status = "back at 2"}

        ' Actions.ProcessPresence takes only available presences as a status or message change.
        Dim received = DirectCast(StreamParser.ParseElement(sent.ToString()), Presence)
        Assert.Equal(PresenceType.available, received.Type)
        Assert.Equal("back at 2", received.Status)

        ' The list draws the message itself; the status beside it stays the status.
        Dim u As New OM.User.LUser With {.UserStatus = OM.User.UserStatus.DoNotDisturb, .PersonalMessage = received.Status}
        Assert.Equal("Do Not Disturb", Modcommon.GetUserListStatus(u, True))
    End Sub

End Class
