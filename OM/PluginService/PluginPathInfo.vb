Namespace PluginService
    ''' <summary>
    ''' Where a plug-in's assembly lies and which of its classes is the settings screen.
    ''' </summary>
    Public Class PluginPathInfo
        Public Property AssemblyPath As String
        Public Property ConfigurationClassName As String
    End Class
End Namespace
