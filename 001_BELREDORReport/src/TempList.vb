''' <summary>
''' The Report plug-in's listing class: it gives the client the left-rail icon, name and tooltip.
''' The client opens the report in its own window (openseparatewindow), not this list.
''' </summary>
Public Class TempList
    Inherits OM.Plugin.List

    Public Sub New()
        ' Light, dark and selected icons for the plugin tab.
        Icon = My.Resources.report_unsel_light
        DarkIcon = My.Resources.report_unsel
        SelectedIcon = My.Resources.report_sel
        Name = "Report"
        ' The plugin name always equals the form name "Report".
        PluginName = Name
        ToolTipText = ChangeLanguageForText("Report")
        DoubleBuffered = True
    End Sub

End Class
