' Holds one text setting under the key ChatToolRecent; it stays empty until a non-empty stored
' value is loaded.
Imports OM.OMDB
Friend Class ChatToolOptions
  <SettingsAttribute(Type:="ChatToolRecent")>
  Public Property ChatToolRecent() As String = String.Empty

End Class
