Namespace Common
    ''' <summary>
    ''' A panel on a rounded box: FillColor inside, a BorderColor line of BorderWidth, corners of
    ''' CornerRadius. HideBottomBorder leaves the bottom edge open (for a box joined to the one
    ''' below it).
    ''' </summary>
    Public Class RoundedPanel
        Inherits Panel

        Private _fillColor As Color = Color.White
        Private _borderColor As Color = Color.Silver
        Private _borderWidth As Integer = 1
        Private _cornerRadius As Integer = 5
        Private _hideBottomBorder As Boolean

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property FillColor As Color
            Get
                Return _fillColor
            End Get
            Set(value As Color)
                _fillColor = value
                Invalidate()
            End Set
        End Property

        Public Property BorderColor As Color
            Get
                Return _borderColor
            End Get
            Set(value As Color)
                _borderColor = value
                Invalidate()
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return _borderWidth
            End Get
            Set(value As Integer)
                _borderWidth = value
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

        Public Property HideBottomBorder As Boolean
            Get
                Return _hideBottomBorder
            End Get
            Set(value As Boolean)
                _hideBottomBorder = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Try
                Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
                Using br As New SolidBrush(_fillColor)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, r, br, _cornerRadius)
                End Using
                If _borderWidth > 0 Then
                    Using pen As New Pen(_borderColor, _borderWidth)
                        GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, ClientRectangle, _cornerRadius)
                    End Using
                    If _hideBottomBorder Then
                        ' The bottom line is painted over in the fill colour, corners included.
                        Using pen As New Pen(_fillColor, _borderWidth + 1)
                            e.Graphics.DrawLine(pen, _cornerRadius, Height - 1, Width - 1 - _cornerRadius, Height - 1)
                        End Using
                    End If
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
