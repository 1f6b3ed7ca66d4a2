Imports System.Drawing.Drawing2D

Namespace Common
    ''' <summary>
    ''' A label drawn as a pill: an optional caption, the text and a drop-down caret. The owner
    ''' shows its menu at DropDownOrigin when the pill is clicked.
    ''' </summary>
    Public Class PillDropDownLabel
        Inherits Label

        Public Enum PillFillStyle
            Solid
            Outline
        End Enum

        Private Const PAD_X As Integer = 10
        Private Const CARET_W As Integer = 8
        Private Const GAP As Integer = 5

        Private _pillStyle As PillFillStyle = PillFillStyle.Solid
        Private _caption As String = String.Empty
        Private _showCaret As Boolean = True
        Private _pillHeight As Integer = 24
        Private _pillColor As Color = Color.FromArgb(49, 140, 231)
        Private _pillBorderColor As Color = Color.Silver
        Private _captionColor As Color = Color.Gray
        Private _caretColor As Color = Color.Gray

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
            BackColor = Color.Transparent
            Cursor = Cursors.Hand
        End Sub

        Public Property PillStyle As PillFillStyle
            Get
                Return _pillStyle
            End Get
            Set(value As PillFillStyle)
                _pillStyle = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Muted text drawn before the value, e.g. "Period:".</summary>
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        Public Property ShowCaret As Boolean
            Get
                Return _showCaret
            End Get
            Set(value As Boolean)
                _showCaret = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Height of the pill itself; it is centred in the control.</summary>
        Public Property PillHeight As Integer
            Get
                Return _pillHeight
            End Get
            Set(value As Integer)
                _pillHeight = value
                Invalidate()
            End Set
        End Property

        Public Property PillColor As Color
            Get
                Return _pillColor
            End Get
            Set(value As Color)
                _pillColor = value
                Invalidate()
            End Set
        End Property

        Public Property PillBorderColor As Color
            Get
                Return _pillBorderColor
            End Get
            Set(value As Color)
                _pillBorderColor = value
                Invalidate()
            End Set
        End Property

        Public Property CaptionColor As Color
            Get
                Return _captionColor
            End Get
            Set(value As Color)
                _captionColor = value
                Invalidate()
            End Set
        End Property

        Public Property CaretColor As Color
            Get
                Return _caretColor
            End Get
            Set(value As Color)
                _caretColor = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Where a drop-down menu opens: under the pill's left edge.</summary>
        Public ReadOnly Property DropDownOrigin As Point
            Get
                Return New Point(0, PillRect.Bottom + 2)
            End Get
        End Property

        Private ReadOnly Property PillRect As Rectangle
            Get
                Dim h As Integer = Math.Min(_pillHeight, Height - 1)
                Return New Rectangle(0, (Height - h) \ 2, Width - 1, h)
            End Get
        End Property

        ''' <summary>The width that fits caption, text and caret.</summary>
        Public Function GetPreferredWidth() As Integer
            Dim w As Integer = PAD_X * 2 + TextRenderer.MeasureText(Text, Font, Size.Empty, TextFormatFlags.NoPadding).Width
            If _caption.Length > 0 Then w += TextRenderer.MeasureText(_caption, Font, Size.Empty, TextFormatFlags.NoPadding).Width + GAP
            If _showCaret Then w += CARET_W + GAP
            Return w
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Try
                Dim g As Graphics = e.Graphics
                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim r As Rectangle = PillRect
                Using path As GraphicsPath = GraphicsHelper.RoundedRectangle(r, r.Height \ 2)
                    If _pillStyle = PillFillStyle.Solid Then
                        Using br As New SolidBrush(_pillColor)
                            g.FillPath(br, path)
                        End Using
                    Else
                        Using pen As New Pen(_pillBorderColor)
                            g.DrawPath(pen, path)
                        End Using
                    End If
                End Using
                Dim x As Integer = PAD_X
                Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
                If _caption.Length > 0 Then
                    Dim cw As Integer = TextRenderer.MeasureText(_caption, Font, Size.Empty, TextFormatFlags.NoPadding).Width
                    TextRenderer.DrawText(g, _caption, Font, New Rectangle(x, r.Top, cw, r.Height), _captionColor, flags)
                    x += cw + GAP
                End If
                Dim textRight As Integer = r.Right - PAD_X - If(_showCaret, CARET_W + GAP, 0)
                TextRenderer.DrawText(g, Text, Font, New Rectangle(x, r.Top, Math.Max(0, textRight - x), r.Height), ForeColor, flags Or TextFormatFlags.EndEllipsis)
                If _showCaret Then
                    Dim cx As Integer = r.Right - PAD_X - CARET_W
                    Dim cy As Integer = r.Top + r.Height \ 2 - 2
                    Using br As New SolidBrush(_caretColor)
                        g.FillPolygon(br, New Point() {New Point(cx, cy), New Point(cx + CARET_W, cy), New Point(cx + CARET_W \ 2, cy + 4)})
                    End Using
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
