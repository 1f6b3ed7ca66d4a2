''' <summary>
''' Declares six string settings for the output wall, each empty by default and keyed by its own
''' property name. Window state, position and size are all held as text rather than as numbers. The
''' OutputWallStandAlone key is the same one that StandAloneOutputPlugins declares on its own.
''' </summary>
Class OutputPluginAttributes
    <Settings(Type:="OutputWallStandAlone")> Public Property OutputWallStandAlone As String = String.Empty
    <Settings(Type:="OutputWallWindowState")> Public Property OutputWallWindowState As String = String.Empty
    <Settings(Type:="OutputWallTop")> Public Property OutputWallTop As String = String.Empty
    <Settings(Type:="OutputWallLeft")> Public Property OutputWallLeft As String = String.Empty
    <Settings(Type:="OutputWallWidth")> Public Property OutputWallWidth As String = String.Empty
    <Settings(Type:="OutputWallHeight")> Public Property OutputWallHeight As String = String.Empty
End Class
