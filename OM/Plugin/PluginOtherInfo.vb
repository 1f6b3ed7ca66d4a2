Namespace Plugin
    ''' <summary>
    ''' Free text a plug-in shows on the host's plug-in information screen.
    ''' </summary>
    Public Class PluginOtherInfo
        Public Property Information As String
    End Class
End Namespace
