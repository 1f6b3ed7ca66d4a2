''' <summary>
''' The plug-in list screen, hosted in the main window's plug-in panel: one PluginBox for each
''' plug-in assembly in PLUGIN_PATH (a class implementing IPluginInformation, and its Configuration
''' form if it has one), carrying the PluginID of its row in gLS.GetPlugins when it is enabled.
''' </summary>
Public Class PluginList
    Inherits Form

    Public Sub New()
        Text = "Plugins"
        FormBorderStyle = FormBorderStyle.None
        AutoScroll = True
    End Sub

    Private Sub PluginList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim enabled = gLS.GetPlugins()
            For Each dll In IO.Directory.GetFiles(PLUGIN_PATH, "*.dll")
                Dim types As Type()
                Try
                    types = Reflection.Assembly.LoadFrom(dll).GetExportedTypes()
                Catch ex As Exception
                    AppendFile("PluginList_Load " & dll, ex)
                    Continue For
                End Try
                Dim infoType = types.FirstOrDefault(Function(t) Not t.IsAbstract AndAlso GetType(OM.PluginService.IPluginInformation).IsAssignableFrom(t))
                If infoType Is Nothing Then Continue For
                Dim configType = types.FirstOrDefault(Function(t) t.IsSubclassOf(GetType(OM.PluginService.Configuration)))

                Dim box As New PluginBox()
                box.PluginPathInfo = New OM.PluginService.PluginPathInfo With {.AssemblyPath = dll, .ConfigurationClassName = configType?.FullName}
                box.PluginInfo = CType(OM.PluginService.PluginServices.CreateInstance(dll, infoType.FullName), OM.PluginService.IPluginInformation)
                Dim row = enabled.FirstOrDefault(Function(p) p.Title = box.PluginInfo.Title)
                If row IsNot Nothing Then box.PluginID = row.PluginID
                box.lblTitle.Text = box.PluginInfo.Title
                box.lblDescription.Text = FileVersionInfo.GetVersionInfo(dll).Comments
                box.lnkURL.Text = box.PluginInfo.URL
                box.lnkURL.Visible = Not String.IsNullOrEmpty(box.PluginInfo.URL)
                box.Dock = DockStyle.Top
                Controls.Add(box)
                ' The docked boxes stack in the order the files are found.
                box.BringToFront()
            Next
        Catch ex As Exception
            AppendFile("PluginList_Load", ex)
        End Try
    End Sub

End Class
