''' <summary>
''' Attribute that pairs an option property with a settings key and size flag; SettingsType adds key
''' constants.
''' </summary>
Public Class SettingsAttribute
    Inherits Attribute
    Public Property Type As String
    Public Property IsBigValue As Boolean
End Class

Public Class SettingsType
    Public Const ReadMessageUpdatedDate As String = "ReadMessageUpdatedDate"
    Public Const IsMailPopup As String = "ismailpopup"
End Class
