''' <summary>A thin separator line drawn in its BackColor.</summary>
Public Class CustomLine
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
    End Sub

End Class
