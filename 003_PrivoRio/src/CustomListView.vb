''' <summary>
''' A ListView that drops the native border, enables double buffering and carries border color and
''' size settings.
''' </summary>
Public Class CustomListView
    Inherits ListView

    Public Property BorderClr As Color = Color.LightGray
    Public Property BorderSize As Integer = 1

    Public Sub New()
        BorderStyle = BorderStyle.None
        DoubleBuffered = True
    End Sub

End Class
