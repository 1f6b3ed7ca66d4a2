Namespace Common
    ''' <summary>
    ''' A one-pixel line across the middle of the control in LineColor.
    ''' </summary>
    Public Class Separator
        Inherits Control

        Private _lineColor As Color = Color.FromArgb(220, 220, 225)

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.Selectable, False)
            Height = 1
        End Sub

        Public Property LineColor As Color
            Get
                Return _lineColor
            End Get
            Set(value As Color)
                _lineColor = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            Using pen As New Pen(_lineColor)
                e.Graphics.DrawLine(pen, 0, Height \ 2, Width, Height \ 2)
            End Using
        End Sub
    End Class
End Namespace
