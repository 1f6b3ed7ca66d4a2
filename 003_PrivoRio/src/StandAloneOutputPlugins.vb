''' <summary>
''' Declares only the OutputWallStandAlone string setting, which uses the same key as
''' OutputPluginAttributes.
''' </summary>
Class StandAloneOutputPlugins
    <Settings(Type:="OutputWallStandAlone")> Public Property OutputWallStandAlone As String = String.Empty
End Class
