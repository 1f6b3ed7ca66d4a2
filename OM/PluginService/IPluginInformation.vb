Namespace PluginService
    ''' <summary>
    ''' What a plug-in tells the server tools about itself.
    ''' </summary>
    Public Interface IPluginInformation
        ReadOnly Property Title As String
        ReadOnly Property URL As String
    End Interface
End Namespace
