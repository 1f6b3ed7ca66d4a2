Namespace PluginService
    ''' <summary>
    ''' Base of a plug-in's settings screen, which the server tools open as a dialog.
    ''' </summary>
    Public Class Configuration
        Inherits Form
    End Class
End Namespace
