''' <summary>
''' Declares a single string setting, empty by default, under the ServerPlugins key with IsBigValue
''' set.
''' </summary>
Class ServerPluginAttributes
    <Settings(Type:="ServerPlugins", IsBigValue:=True)> Public Property ServerPlugins As String = String.Empty
End Class
