' Paints a Splitter entirely in its own code with one of two colour layouts. The constructor turns
' on user painting and double buffering. OnPaint then picks a layout: the banded one when
' NoTemplateFile is set or the shared OM.Common.Template.TEMPLATE_FILE_NAME is empty, and the
' edge-strip one otherwise. Both layouts read shared Template values, so changing them affects how
' every instance paints.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Windows.Forms

Namespace Common
Public Class SplitterEX : Inherits Splitter
    ''' <summary>
    ''' Used only in the template branch of OnPaint. The banded branch uses
    ''' Template.CHAT_TOOLBAR_COLOR instead.
    ''' </summary>
    Private _mainColor As Color = Color.White

    <Category("Appearance"), RefreshProperties(RefreshProperties.All)>
    Public Property MainColor As Color
        Get
            Return _mainColor
        End Get
        Set(value As Color)
            _mainColor = value
        End Set
    End Property

    ''' <summary>
    ''' Paints as when no template file is set, whatever the theme says.
    ''' </summary>
    Public Property NoTemplateFile As Boolean

    Public Sub New()
        Me.DoubleBuffered = True

        'Avoid flicker
        Dim setStyle As MethodInfo = GetType(Control).GetMethod("SetStyle", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim parameters() As Object = {ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True}
        setStyle.Invoke(Me, parameters)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim mainRectangle As Rectangle = New Rectangle()
        Dim leftSideRectangle As Rectangle = New Rectangle()
        Dim rightSideRectangle As Rectangle = New Rectangle()
        Dim clipRectangle As Rectangle = e.ClipRectangle

        ' With no template file (or NoTemplateFile), the toolbar colour shows as 2-pixel bands at top and bottom,
        ' e.g. Height 10 gives a BackColor fill of height 6 starting 2 pixels down.
        If NoTemplateFile OrElse String.IsNullOrEmpty(OM.Common.Template.TEMPLATE_FILE_NAME) = True Then
            mainRectangle = New Rectangle(clipRectangle.X, clipRectangle.Y, clipRectangle.Width, Me.Height)
            leftSideRectangle = New Rectangle(0, 2, Me.Width, Me.Height - 4)

            Using b = New SolidBrush(OM.Common.Template.CHAT_TOOLBAR_COLOR)
                e.Graphics.FillRectangle(b, mainRectangle)
            End Using

            Using b = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(b, leftSideRectangle)
            End Using
        Else
            ' With a template, BackColor covers two 5-pixel strips at the outer edges and
            ' MainColor fills the rest. For example, Width 100 gives BackColor at x 0–4 and 95–99.
            ' The MainColor fill spans the clip rectangle's width and runs the full control height
            ' down from the clip top.
            mainRectangle = New Rectangle(clipRectangle.X, clipRectangle.Y, clipRectangle.Width, Me.Height)
            leftSideRectangle = New Rectangle(0, 0, 5, Me.Height)
            rightSideRectangle = New Rectangle(Me.Width - 5, 0, 5, Me.Height)

            Using b = New SolidBrush(MainColor)
                e.Graphics.FillRectangle(b, mainRectangle)
            End Using

            Using b = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(b, leftSideRectangle)
            End Using

            Using b = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(b, rightSideRectangle)
            End Using
        End If
    End Sub

End Class
End Namespace
