' Holds the remote desktop preferences keyed by their SettingsAttribute Type. colormode and
' updateinterval keep numbers as text, so callers must parse them.
Imports OM.OMDB
Friend Class RemoteDesktopOptions 
    <SettingsAttribute(Type:="colormode")>
    Public Property colormode() As String = "2"

    <SettingsAttribute(Type:="sharecursor")>
    Public Property sharecursor() As Boolean = True

    <SettingsAttribute(Type:="controldesktop")>
    Public Property controldesktop() As Boolean = True

    <SettingsAttribute(Type:="updateinterval")>
    Public Property updateinterval() As String = "700"

End Class
