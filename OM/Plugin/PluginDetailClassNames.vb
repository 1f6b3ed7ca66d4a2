Namespace Plugin
    ''' <summary>
    ''' Detail forms the client opens for a plug-in when its assembly holds more than one Details
    ''' class (Obo also has its agent suggestion popup).
    ''' </summary>
    Public NotInheritable Class PluginDetailClassNames
        Public Const OboChat As String = "BELREDOR.Obo.OboChat"

        Private Sub New()
        End Sub
    End Class
End Namespace
