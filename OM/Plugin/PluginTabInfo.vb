Namespace Plugin
    ''' <summary>
    ''' What a plug-in tells the host about one of its chat tabs.
    ''' </summary>
    Public Class PluginTabInfo
        Public Property ChatTabName As String
        Public Property ChatHeader As String
        Public Property ChatSubject As String
        Public Property Users As String
        Public Property RemoteServerID As Long
        Public Property Assignee As String
        Public Property AssigneeName As String
        Public Property TaskStatus As String
        Public Property TaskColor As String
        Public Property PluginImageName As String
    End Class
End Namespace
