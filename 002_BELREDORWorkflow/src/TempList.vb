''' <summary>
''' The Workflow plug-in's listing class: the left-rail icon, name and tooltip the client shows once
''' workflows are enabled (ToggleLocalPlugins). The client opens WorkflowMain in its own window
''' (openseparatewindow), not this list.
''' </summary>
Public Class TempList
    Inherits OM.Plugin.List

    Public Sub New()
        Icon = My.Resources.workflow_unsel_light
        DarkIcon = My.Resources.workflow_unsel
        SelectedIcon = My.Resources.workflow_sel
        Name = "Workflow"
        PluginName = Name
        ToolTipText = ChangeLanguageForText("Workflow")
        DoubleBuffered = True
    End Sub

End Class
