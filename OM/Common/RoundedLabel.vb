Namespace Common
    ''' <summary>
    ''' A label on a rounded box: FillColor inside, a BorderColor line of BorderWidth, corners of
    ''' CornerRadius (PillShape rounds the ends fully). Text and image draw as on a Label.
    ''' </summary>
    Public Class RoundedLabel
        Inherits Label

        Private _fillColor As Color = Color.Transparent
        Private _borderColor As Color = Color.Transparent
        Private _borderWidth As Integer = 1
        Private _cornerRadius As Integer = 5
        Private _pillShape As Boolean

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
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

        Public Property PillShape As Boolean
            Get
                Return _pillShape
            End Get
            Set(value As Boolean)
                _pillShape = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            MyBase.OnPaintBackground(e)
            Try
                Dim radius As Integer = If(_pillShape, Height \ 2, _cornerRadius)
                Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
                If _fillColor.A > 0 Then
                    Using br As New SolidBrush(_fillColor)
                        GraphicsHelper.FillRoundedRectangle(e.Graphics, r, br, radius)
                    End Using
                End If
                If _borderWidth > 0 AndAlso _borderColor.A > 0 Then
                    Using pen As New Pen(_borderColor, _borderWidth)
                        GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, ClientRectangle, radius)
                    End Using
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
