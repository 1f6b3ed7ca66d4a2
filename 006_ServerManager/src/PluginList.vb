''' <summary>The plug-in list screen, hosted in the main window's plug-in panel.</summary>
Public Class PluginList
    Inherits Form

    Public Sub New()
        Text = "Plugins"
        FormBorderStyle = FormBorderStyle.None
    End Sub

End Class
