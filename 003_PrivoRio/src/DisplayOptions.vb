' Holds the display preferences, each matched to stored rows by its SettingsAttribute key.
' UserSettings reads this class with checkMemory set, and InitMemorySettings preloads its keys.
' Lookups go by key rather than by property name, so Title is read and written under UserTitle.
Imports OM.OMDB
Friend Class DisplayOptions
  <SettingsAttribute(Type:="email")>
  Public Property Email() As String = String.Empty

  <SettingsAttribute(Type:="phone")>
  Public Property Phone() As String = String.Empty

  <SettingsAttribute(Type:="chkHidePhoto")>
  Public Property HidePhoto() As Boolean = False

  <SettingsAttribute(Type:="WindowView")>
  Public Property WindowView() As String = "Tabbed"

  <SettingsAttribute(Type:="chkFavouriteUsers")>
  Public Property FavouriteUsers() As Boolean = True

  <SettingsAttribute(Type:="chkRecentUsers")>
  Public Property RecentUsers() As Boolean = True

  <SettingsAttribute(Type:="AllUsersTab")>
  Public Property AllUsersTab() As Boolean = True

  <SettingsAttribute(Type:="RecentTab")>
  Public Property RecentTab() As Boolean = False

  <SettingsAttribute(Type:="CompactView")>
  Public Property CompactView() As Boolean = False

  <SettingsAttribute(Type:="UserTitle")>
  Public Property Title() As String = String.Empty

End Class
