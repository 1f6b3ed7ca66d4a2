Namespace Plugin
    ''' <summary>
    ''' Called with the server's answer to a request a plug-in made through the host.
    ''' </summary>
    Public Delegate Sub PluginArgDelegate(arg As Object)
End Namespace
