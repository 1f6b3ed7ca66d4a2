' Splitter whose constructor turns on buffered user painting, through a reflected call to
' Control's SetStyle, to reduce flicker while dragging.
Imports System.Windows.Forms

Public Class SplitterBorderlessEx
    Inherits Splitter

    Public Sub New()
        DoubleBuffered = True
        'No flickering
        Dim setstyle1 = GetType(Control).GetMethod("SetStyle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        setstyle1.Invoke(Me, New Object() {ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True})

    End Sub

End Class
