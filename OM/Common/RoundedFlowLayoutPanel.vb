Namespace Common
    ''' <summary>
    ''' A flow layout panel framed by a rounded BorderColor line with corners of CornerRadius.
    ''' </summary>
    Public Class RoundedFlowLayoutPanel
        Inherits FlowLayoutPanel

        Private _borderColor As Color = Color.Silver
        Private _cornerRadius As Integer = 5

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Property BorderColor As Color
            Get
                Return _borderColor
            End Get
            Set(value As Color)
                _borderColor = value
                Invalidate()
            End Set
        End Property

        Public Property CornerRadius As Integer
            Get
                Return _cornerRadius
            End Get
            Set(value As Integer)
                _cornerRadius = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Try
                Using pen As New Pen(_borderColor)
                    GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, ClientRectangle, _cornerRadius)
                End Using
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
