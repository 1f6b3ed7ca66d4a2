Namespace OMLSDB.DTO

    ''' <summary>An enabled server plug-in.</summary>
    Public Class Plugins
        Public Property PluginID As Long
        Public Property CompanyID As Long
        Public Property Title As String
        Public Property PhysicalPath As String
    End Class

End Namespace
