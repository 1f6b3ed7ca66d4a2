Imports OM.Common
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

'==============================================================================================
' Menu renderer for the pill filter's dropdown:
' - Selected row gets a rounded hover tint, inset from the margins.
' - The drop-down has rounded corners (Region clip + border), antialiased so they read smooth.
' - The checked row gets a chunky ✓ at the far right, with text padded for even left/right gaps.
'==============================================================================================
Public Class PillMenuRenderer
    Inherits ToolStripRenderer

    '--------------------------------------------------
    ' Gap between a selected row's hover edge and the menu's left / right margin (x)
    '--------------------------------------------------
    Public Const ROW_INSET As Integer = 4

    '--------------------------------------------------
    ' Gap between the item text and the row edges (x)
    '--------------------------------------------------
    Public Const TEXT_PAD As Integer = 12

    '--------------------------------------------------
    ' Width reserved at the far right of a row for the check tick (px)
    '--------------------------------------------------
    Public Const TICK_WIDTH As Integer = 11

    '--------------------------------------------------
    ' Right padding between the tick and the row's right edge (x) — keeps the tick off the edge
    '--------------------------------------------------
    Public Const TICK_PAD As Integer = 12

    '--------------------------------------------------
    ' Corner radius of a row's rounded hover tint (px)
    '--------------------------------------------------
    Friend Const ROW_RADIUS As Integer = 5

    '--------------------------------------------------
    ' Corner radius of the rounded drop-down itself (px)
    '--------------------------------------------------
    Friend Const MENU_RADIUS As Integer = 6

    ''' <summary>
    ''' Colors are read from the theme on every paint, so a theme change shows on the next
    ''' repaint without a new renderer.
    ''' </summary>
    Public Sub New()
    End Sub

    Private Shared ReadOnly Property SurfaceColor As Color
        Get
            Return Template.BACKGROUND_COLOR
        End Get
    End Property

    Private Shared ReadOnly Property BorderInk As Color
        Get
            Return ReportCardStyle.CardBorderColor
        End Get
    End Property

    Private Shared ReadOnly Property HoverColor As Color
        Get
            Return ReportCardStyle.RowHoverBackColor
        End Get
    End Property

    Private Shared ReadOnly Property AccentColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    '=================================================================================================
    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        Try
            Using b As New SolidBrush(SurfaceColor)
                e.Graphics.FillRectangle(b, e.AffectedBounds)
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Left empty so that no icon column is painted.
    ''' </summary>
    Protected Overrides Sub OnRenderImageMargin(ByVal e As ToolStripRenderEventArgs)
        ' Pills have no icon margin — skip base default
    End Sub

    '=================================================================================================
    ' Rounded border: smoothing applied so the corners antialias (no stair-step).
    ' Base.OnRenderToolStripBorder is intentionally NOT called so the default square border is skipped.
    '=================================================================================================
    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        Try
            ' Width - 1 and Height - 1 keep the right and bottom path edges on the strip's
            ' last pixel rather than one past it.
            Dim rect As Rectangle = New Rectangle(0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)

            ' Antialiasing is turned back to Default below, so it does not carry into later
            ' drawing on this Graphics.
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

            Using path As GraphicsPath = BuildRoundedPath(rect, MENU_RADIUS)
                Using pen As New Pen(BorderInk)
                    ' Inset keeps the stroke inside the path, where the rounded Region set by
                    ' RoundMenu will not clip it.
                    pen.Alignment = PenAlignment.Inset
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using

            e.Graphics.SmoothingMode = SmoothingMode.Default
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    '=================================================================================================
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        Try
            Dim mi As ToolStripMenuItem = TryCast(e.Item, ToolStripMenuItem)

            ' Example: an item 200 wide and 24 high gives X 4, width 191 and height 23, so the
            ' tint clears both margins.
            Dim rowRect As Rectangle = New Rectangle(ROW_INSET, 0, e.Item.Width - ROW_INSET * 2 - 1, e.Item.Height - 1)
            ' Very narrow items would give a negative width. Exiting here also skips the tick
            ' for that row.
            If rowRect.Width <= 0 OrElse rowRect.Height <= 0 Then Exit Sub

            ' Disabled rows never get the hover tint, even when they are selected.
            If e.Item.Selected AndAlso e.Item.Enabled Then
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                Using path As GraphicsPath = BuildRoundedPath(rowRect, ROW_RADIUS)
                    Using brush As New SolidBrush(HoverColor)
                        e.Graphics.FillPath(brush, path)
                    End Using
                End Using
                e.Graphics.SmoothingMode = SmoothingMode.Default
            End If

            ' "Checked" is always a normal item (never a check option) — render it as a tick at the right
            If mi IsNot Nothing AndAlso mi.Checked Then
                ' Example: an item 200 wide puts the tick slot at x 177 (200 - 12 - 11), 11
                ' wide and full height. DrawTick uses only its left edge and its vertical
                ' centre.
                DrawTick(e.Graphics, New Rectangle(e.Item.Width - TICK_PAD - TICK_WIDTH, 0, TICK_WIDTH, e.Item.Height))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ' No image margin, so no official checkbox slot — the tick above replaces it
    Protected Overrides Sub OnRenderItemCheck(ByVal e As ToolStripItemImageRenderEventArgs)
    End Sub

    '=================================================================================================
    ' Currently-checked item reads in accent blue so "which is checked" is obvious; padded text.
    '=================================================================================================
    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        Try
            Dim mi As ToolStripMenuItem = TryCast(e.Item, ToolStripMenuItem)
            Dim isChecked As Boolean = (mi IsNot Nothing AndAlso mi.Checked)

            ' Disabled takes priority over checked, so a disabled checked row reads as a
            ' caption, not in accent blue.
            If Not e.Item.Enabled Then
                e.TextColor = ReportCardStyle.CaptionColor
            ElseIf isChecked Then
                e.TextColor = AccentColor
            Else
                e.TextColor = Template.FORE_COLOR
            End If

            ' Inset the text rect — even left/right gaps, and room for the tick on the right
            e.TextRectangle = New Rectangle(TEXT_PAD, 0,
                Math.Max(0, e.Item.Width - TEXT_PAD - TICK_PAD - TICK_WIDTH), e.Item.Height)
            ' Example: an item 200 wide gets a text box from x 12 that is 165 wide (200 - 12 -
            ' 12 - 11). NoPrefix shows "&" literally instead of underlining the next
            ' character.
            e.TextFormat = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter

            ' The base class draws the text using the color, rectangle and flags set above.
            MyBase.OnRenderItemText(e)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    '=================================================================================================
    ' Separator: a thin rule inset from the margins (no base call = no etched line).
    '=================================================================================================
    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        Try
            ' Integer division gives the vertical middle; an odd height rounds it up.
            Dim y As Integer = e.Item.Height \ 2
            Using pen As New Pen(ReportCardStyle.HeadRuleColor)
                ' Both ends are 8px in (Width - 4 - 4), so the rule sits evenly between the
                ' margins.
                e.Graphics.DrawLine(pen, 8, y, e.Item.Width - ROW_INSET - 4, y)
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    '=================================================================================================
    ' Paint a crisp anti-aliased check tick (✓) from the bounds' left edge, vertically centered.
    '=================================================================================================
    Private Shared Sub DrawTick(ByVal g As Graphics, ByVal bounds As Rectangle)
        ' The tick spans cx to cx + 10 and cy - 4 to cy + 4, which fits the 11px TICK_WIDTH
        ' slot.
        Dim cx As Integer = bounds.X
        Dim cy As Integer = bounds.Y + bounds.Height \ 2

        ' The caller's mode is restored, not reset to Default, so callers that had already
        ' turned on antialiasing keep it.
        Dim prev As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using pen As New Pen(AccentColor, 1.6F)
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.LineJoin = LineJoin.Round
            g.DrawLine(pen, cx, cy + 1, cx + 4, cy + 4)       ' short stroke down
            g.DrawLine(pen, cx + 4, cy + 4, cx + 10, cy - 4)   ' long stroke up
        End Using

        g.SmoothingMode = prev
    End Sub

    '=================================================================================================
    ' Round the owner-drawn drop-down's own corners by clipping it to a rounded Region.
    ' Call after the menu has actual dimensions (e.g. when it opens).
    '=================================================================================================
    Public Shared Sub RoundMenu(ByVal menu As ToolStripDropDown)
        Try
            ' Before layout the menu can be zero-sized, and there is nothing to clip.
            If menu Is Nothing OrElse menu.Width <= 0 OrElse menu.Height <= 0 Then Exit Sub

            ' Full Width and Height here, unlike the border's - 1: the Region covers whole
            ' pixels, and the inset border runs along its edge.
            Using path As GraphicsPath = BuildRoundedPath(New Rectangle(0, 0, menu.Width, menu.Height), MENU_RADIUS)
                menu.Region = New Region(path)
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    '=================================================================================================
    Friend Shared Function BuildRoundedPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' d is the corner diameter, clamped to the shorter side so opposite arcs never
        ' overlap. Example: radius 6 on a 20x10 rect gives d 10.
        Dim d As Integer = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))

        ' A zero radius or an empty rect gives a plain rectangle instead of degenerate arcs.
        If d <= 0 Then
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End If

        ' Arcs run clockwise from the left side. CloseFigure adds the straight edge back to
        ' the start, and AddArc joins the others.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)           ' top-left
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)   ' top-right
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)    ' bottom-right
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)   ' bottom-left
        path.CloseFigure()

        Return path
    End Function

End Class
