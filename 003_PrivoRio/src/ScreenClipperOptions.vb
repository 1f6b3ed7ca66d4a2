''' <summary>
''' Holds the screen clipper's font, colour and line defaults as auto-properties, each tagged with a
''' SettingsAttribute whose Type text matches the property name; colours are "#RRGGBB" text and
''' sizes are numeric text.
''' </summary>
Class ScreenClipperOptions
    <SettingsAttribute(Type:="snipcontrol")>
    Public Property snipcontrol As String = "lblPointer"
    <SettingsAttribute(Type:="FontName")>
    Public Property FontName As String = "Segoe UI"
    <SettingsAttribute(Type:="FontSize")>
    Public Property FontSize As String = "10"
    <SettingsAttribute(Type:="FontItalic")>
    Public Property FontItalic As Boolean = False
    <SettingsAttribute(Type:="FontUnderline")>
    Public Property FontUnderline As Boolean = False
    <SettingsAttribute(Type:="FontBold")>
    Public Property FontBold As Boolean = False
    <SettingsAttribute(Type:="Forecolor")>
    Public Property Forecolor As String = "#FF0000"
    <SettingsAttribute(Type:="Fillcolor")>
    Public Property Fillcolor As String = ""
    <SettingsAttribute(Type:="Textcolor")>
    Public Property Textcolor As String = "#000000"
    ''' <summary>
    ''' Width is also text, with "1" as the default.
    ''' </summary>
    <SettingsAttribute(Type:="Linewidth")>
    Public Property Linewidth As String = "1"

End Class
