' Holds one text setting keyed voiceserverip; it stays empty until a stored value replaces it.
Imports OM.OMDB
Class ToolOptions
  <SettingsAttribute(Type:="voiceserverip")>
  Public Property voiceserverip() As String = String.Empty

End Class
