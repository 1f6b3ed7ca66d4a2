''' <summary>
''' Holds a room's display name and key as two settable properties.
''' </summary>
Public Class ServerRoom

    Public Property Name As String
    Public Property Key As String

End Class
