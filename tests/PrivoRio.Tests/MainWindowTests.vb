Imports System.IO
Imports OM.Common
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
