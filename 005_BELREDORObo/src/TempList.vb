' Sets up the plugin view's light, dark and selected icons, its name, and double buffering.
Imports OM.Common
Public Class TempList
    Public Sub New()
        InitializeComponent()
        Icon = My.Resources.bot_unsel_light
        DarkIcon = My.Resources.bot_unsel
        SelectedIcon = My.Resources.bot_sel
        Name = "Obo"
        PluginName = Name
        DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

End Class
