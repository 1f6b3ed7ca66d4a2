Namespace Plugin
    ''' <summary>
    ''' Called with the matched text when the user clicks a message link a plug-in registered.
    ''' </summary>
    Public Delegate Sub OpenPluginMessage(matchedmsg As String)
End Namespace
