' Split container that draws its splitter as a thin solid strip and uses buffered user painting to
' avoid flicker. NeedBorder turns the strip off. SplitterColor overrides the theme's color when it
' is set.
Imports System.ComponentModel
Imports System.Windows.Forms
Public Class SplitContainerEx
    Inherits System.Windows.Forms.SplitContainer

    Private _NeedBorder As Boolean = True
    <Category("Appearance"), RefreshProperties(RefreshProperties.All)>
    Public Property NeedBorder() As Boolean
        Get
            Return _NeedBorder
        End Get
        Set
            _NeedBorder = Value
        End Set
    End Property

    Private _Bordercolor As Color = Color.Transparent

    Public Property Bordercolor() As Color
        Get
            Return _Bordercolor
        End Get
        Set
            _Bordercolor = Value
        End Set
    End Property
    Private _SplitterColor As Color = Color.Empty

    Public Property SplitterColor() As Color
        Get
            Return _SplitterColor
        End Get
        Set
            _SplitterColor = Value
        End Set
    End Property

    Public Sub New()

        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)

        'No flickering
        Dim setstyle1 = GetType(Control).GetMethod("SetStyle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' SetStyle is protected on Control, so it is reached through reflection to give both child
        ' panels the same buffered painting styles as the container.
        setstyle1.Invoke(Panel1, New Object() {ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True})
        setstyle1.Invoke(Panel2, New Object() {ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True})
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Returning here skips all drawing by this override, including the strip.
        If (Not NeedBorder) Then
            Return
        End If
        Dim bordersplitter As New System.Drawing.Rectangle()
        ' The width is reset to 5 on every paint, so the strip is 5 - 4 = 1 pixel wide at x =
        ' SplitterDistance and spans the full height.
        Me.SplitterWidth = 5
        'Use the theme's splitter color unless a color is set

        Dim _splitbordercolor As Color = If(SplitterColor <> Color.Empty, SplitterColor, OM.Common.Template.PANEL_SPLIT_COLOR)

        ' A transparent color, whether assigned or from the theme, skips drawing the strip.
        If Not _splitbordercolor = Color.Transparent Then
            bordersplitter = New System.Drawing.Rectangle(SplitterDistance, 0, SplitterWidth - 4, Me.Height)
            Using bordercolorsplit As New SolidBrush(_splitbordercolor)
                e.Graphics.FillRectangle(bordercolorsplit, bordersplitter)
            End Using
        End If
    End Sub

End Class
