' Stands in for the server plug-in "Output Wall" (the office wall the clients show): what it tells ServerManager
' about itself, and its settings screen. ServerManager's build copies it into its Plugins folder.

''' <summary>The plug-in's title, under which Enable lists it for the chat server and the clients.</summary>
Public Class OutputWallInformation
    Implements OM.PluginService.IPluginInformation

    Public ReadOnly Property Title As String Implements OM.PluginService.IPluginInformation.Title
        Get
            Return "Output Wall"
        End Get
    End Property

    Public ReadOnly Property URL As String Implements OM.PluginService.IPluginInformation.URL
        Get
            Return String.Empty
        End Get
    End Property

End Class

''' <summary>The plug-in's settings screen: it has no settings of its own here.</summary>
Public Class OutputWallConfiguration
    Inherits OM.PluginService.Configuration

    Public Sub New()
        Text = "Output Wall - Configuration"
        ClientSize = New Size(320, 110)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Controls.Add(New Label With {.Text = "The office wall has no settings to change.", .AutoSize = True, .Location = New Point(12, 20)})
        Dim btnClose As New Button With {.Text = "Close", .DialogResult = DialogResult.OK, .Location = New Point(230, 70)}
        Controls.Add(btnClose)
        AcceptButton = btnClose
        CancelButton = btnClose
    End Sub

End Class
