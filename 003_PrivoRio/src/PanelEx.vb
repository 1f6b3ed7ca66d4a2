' Panel that paints everything itself into an off-screen buffer, which cuts redraw flicker.
Imports System.Windows.Forms
Public Class PanelEx
    Inherits System.Windows.Forms.Panel

    Public Sub New()

        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)

    End Sub

End Class
