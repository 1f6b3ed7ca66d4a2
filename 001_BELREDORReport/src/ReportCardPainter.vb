' Static painting helpers for a list-style report view: table rows and heads, rounded cards,
' avatars, chips, caption bands, child rows with rails, chevrons and a minute-based timeline, all
' drawn onto a caller's Graphics. Fonts are created lazily on first access and cached in shared
' fields, so every caller shares one instance of each. Colours come from ReportCardStyle, and the
' plain list background comes from Template. The layout constants tie methods together: CardBounds
' turns a row rectangle into the rectangle DrawCard paints, DrawChildRow and ChildTextLeft share
' CHILD_INDENT, and DrawTimeline is meant to take its major step from AxisStep. Methods that
' switch smoothing or interpolation mode put the caller's previous mode back before returning.
Imports System.Drawing.Drawing2D
Imports OM.Common

''' <summary>
''' Shared renderer for the Report Card look: table rows and heads,
''' rounded card rows, avatars, chips, caption bands, chevrons and the
''' activity timeline.
''' </summary>
Public Class ReportCardPainter

    ''' 34px body rows, 30px head
    Public Const TABLE_ROW_HEIGHT As Int32 = 34
    Public Const TABLE_HEAD_HEIGHT As Int32 = 30
    Public Const TABLE_PAD_LEFT As Int32 = 2
    Public Const TABLE_PAD_RIGHT As Int32 = 8
    Public Const TABLE_CELL_PAD As Int32 = 10
    Public Const TABLE_AVATAR_SIZE As Int32 = 22
    ''' Rows
    Public Const ROW_HEIGHT As Int32 = 66
    Public Const CHILD_ROW_HEIGHT As Int32 = 30
    ''' Group caption band
    Public Const CAPTION_ROW_HEIGHT As Int32 = 32

    ''' Rounded card inside the row
    Public Const CARD_MARGIN_Y = 4
    ''' <summary>
    ''' With CARD_MARGIN_Y these feed CardBounds: a 300x66 row at (0,0) gives a card at (0,4) sized
    ''' 294x58, leaving a 6px gap on the right and 4px above and below.
    ''' </summary>
    Public Const CARD_INSET_LEFT = 0
    Public Const CARD_INSET_RIGHT = 6
    Public Const CARD_RADIUS = 8

    Public Const AVATAR_SIZE = 32
    ''' <summary>
    ''' One nesting step for both the rails in DrawChildRow and the text start in ChildTextLeft, so
    ''' changing it moves rails and text together.
    ''' </summary>
    Public Const CHILD_INDENT = 26
    ''' <summary>
    ''' The first rail sits 12px in from the row's left edge, which is left of the level-1 text
    ''' start at 26px.
    ''' </summary>
    Public Const RAIL_OFFSET = 12

    ''' <summary>
    ''' Font cache behind the read-only properties below; each is built on first read and kept for
    ''' the life of the process, since nothing here disposes them.
    ''' </summary>
    Private Shared _title As Font
    Private Shared _sub As Font
    Private Shared _figure As Font
    Private Shared _figureSmall As Font
    Private Shared _caption As Font
    Private Shared _chip As Font
    Private Shared _child As Font
    Private Shared _tick As Font
    Private Shared _row As Font
    Private Shared _rowBold As Font
    Private Shared _head As Font
    Private Shared _avatarSmall As Font


    Private Shared _pageTitle As Font

    Public Shared ReadOnly Property TitleFont As Font
        Get
            ' Lazy creation: the font is built on the first read and returned as the same instance
            ' afterwards.
            If _title Is Nothing Then _title = New Font("Segoe UI", 9.75F, FontStyle.Bold)
            Return _title
        End Get
    End Property

    Public Shared ReadOnly Property PageTitleFont As Font
        Get
            If _pageTitle Is Nothing Then _pageTitle = New Font("Segoe UI", 11.25F, FontStyle.Bold)
            Return _pageTitle
        End Get
    End Property


    Public Shared ReadOnly Property SubFont As Font
        Get
            If _sub Is Nothing Then _sub = New Font("Segoe UI", 8.25F)
            Return _sub
        End Get
    End Property

    ''' <summary>The bold right-hand headline figure.</summary>
    Public Shared ReadOnly Property FigureFont As Font
        Get
            If _figure Is Nothing Then _figure = New Font("Segoe UI", 11.25F, FontStyle.Bold)
            Return _figure
        End Get
    End Property

    Public Shared ReadOnly Property FigureSmallFont As Font
        Get
            If _figureSmall Is Nothing Then _figureSmall = New Font("Segoe UI", 9.0F)
            Return _figureSmall
        End Get
    End Property

    ''' <summary>Small caps group caption.</summary>
    Public Shared ReadOnly Property CaptionFont As Font
        Get
            If _caption Is Nothing Then _caption = New Font("Segoe UI", 8.25F, FontStyle.Bold)
            Return _caption
        End Get
    End Property

    ''' <summary>Small status / category chip text.</summary>
    Public Shared ReadOnly Property ChipFont As Font
        Get
            If _chip Is Nothing Then _chip = New Font("Segoe UI", 8.25F)
            Return _chip
        End Get
    End Property

    ''' <summary>Qualifier line of an expanded child row.</summary>
    Public Shared ReadOnly Property ChildFont As Font
        Get
            If _child Is Nothing Then _child = New Font("Segoe UI", 9.0F)
            Return _child
        End Get
    End Property

    ''' <summary>Tick glyphs / time labels under the timeline.</summary>
    Public Shared ReadOnly Property TickFont As Font
        Get
            If _tick Is Nothing Then _tick = New Font("Segoe UI", 7.5F)
            Return _tick
        End Get
    End Property

    Public Shared ReadOnly Property RowFont As Font
        Get
            If _row Is Nothing Then _row = New Font("Segoe UI", 9.0F)
            Return _row
        End Get
    End Property

    Public Shared ReadOnly Property RowBoldFont As Font
        Get
            If _rowBold Is Nothing Then _rowBold = New Font("Segoe UI", 9.0F, FontStyle.Bold)
            Return _rowBold
        End Get
    End Property

    Public Shared ReadOnly Property HeadFont As Font
        Get
            If _head Is Nothing Then _head = New Font("Segoe UI", 7.5F)
            Return _head
        End Get
    End Property

    Public Shared ReadOnly Property AvatarSmallFont As Font
        Get
            If _avatarSmall Is Nothing Then _avatarSmall = New Font("Segoe UI", 7.5F, FontStyle.Bold)
            Return _avatarSmall
        End Get
    End Property
#Region " Text Flags "

    ''' <summary>single-line, end-ellipsis, no prefix parsing</summary>
    Public Const FLAGS As TextFormatFlags =
        TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
        TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
        TextFormatFlags.NoPadding

    ''' <summary>
    ''' Same as FLAGS plus right alignment; DrawHeadCell picks between the two on its alignRight
    ''' argument.
    ''' </summary>
    Public Const FLAGS_RIGHT As TextFormatFlags =
        TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
        TextFormatFlags.Right Or
        TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
        TextFormatFlags.NoPadding

#End Region

    ''' <summary>
    ''' Paints a flat table row background + bottom rule.
    ''' </summary>
    Public Shared Sub DrawTableRow(g As Graphics, bounds As Rectangle, selected As Boolean, hover As Boolean)
        ' Starts from the plain list background. Selected is tested first, so a row that is both
        ' selected and hovered gets the selection tint.
        Dim fill As Color = Template.LEFT_BG_COLOR

        If selected Then
            fill = ReportCardStyle.RowSelectedBackColor
        ElseIf hover Then
            fill = ReportCardStyle.RowHoverBackColor
        End If

        Using backBrush As New SolidBrush(fill)
            g.FillRectangle(backBrush, bounds)
        End Using

        Using pen As New Pen(ReportCardStyle.RowRuleColor)
            ' The rule sits on the last pixel row inside the bounds, because Bottom is exclusive,
            ' so the next row's fill does not paint over it.
            g.DrawLine(pen, bounds.X, bounds.Bottom - 1, bounds.Right, bounds.Bottom - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Paints the column header strip with a bottom rule.
    ''' </summary>
    Public Shared Sub DrawTableHead(g As Graphics, bounds As Rectangle)
        ' Same fill as an unselected table row, but the rule uses the stronger head rule colour.
        Using backBrush As New SolidBrush(Template.LEFT_BG_COLOR)
            g.FillRectangle(backBrush, bounds)
        End Using

        Using pen As New Pen(ReportCardStyle.HeadRuleColor)
            g.DrawLine(pen, bounds.X, bounds.Bottom - 1, bounds.Right, bounds.Bottom - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Draws an uppercase column-header label inside the supplied box.
    ''' </summary>
    Public Shared Sub DrawHeadCell(g As Graphics, box As Rectangle, text As String,
                                   Optional alignRight As Boolean = False)

        ' Nothing is drawn for null or empty text or for a box with no width.
        If String.IsNullOrEmpty(text) OrElse box.Width <= 0 Then Return

        ' The label is uppercased here, so callers pass ordinary text.
        TextRenderer.DrawText(g, text.ToUpper, HeadFont, box, ReportCardStyle.CaptionColor, Color.Transparent,
                              If(alignRight, FLAGS_RIGHT, FLAGS))

    End Sub

    ''' <summary>
    ''' Fills a row with the neutral list background without drawing a rule.
    ''' </summary>
    Public Shared Sub FillRowBackground(g As Graphics, bounds As Rectangle)
        ' Used by DrawCaptionRow, which needs the background without the separator rule.
        Using backBrush As New SolidBrush(Template.LEFT_BG_COLOR)
            g.FillRectangle(backBrush, bounds)
        End Using
    End Sub

    ''' <summary>The visible rounded-card rectangle inside a list row.</summary>
    Public Shared Function CardBounds(bounds As Rectangle) As Rectangle
        ' No clamping is done: a row less than 8px tall gives a card with negative height.
        Return New Rectangle(bounds.X + CARD_INSET_LEFT,
                             bounds.Y + CARD_MARGIN_Y,
                             bounds.Width - CARD_INSET_LEFT - CARD_INSET_RIGHT,
                             bounds.Height - (CARD_MARGIN_Y * 2))
    End Function

    ''' <summary>
    ''' Paints the rounded, lightly filled card a row lives in, with a
    ''' one-pixel border. Selection and hover use their own fill and border.
    ''' </summary>
    Public Shared Sub DrawCard(g As Graphics, card As Rectangle,
                               selected As Boolean, hover As Boolean)
        ' As in DrawTableRow, selection beats hover when both are set, and fill and border change
        ' together.
        Dim top As Color = ReportCardStyle.CardBackColor
        Dim border As Color = ReportCardStyle.CardBorderColor

        If selected Then
            top = ReportCardStyle.CardSelectedBackColor
            border = ReportCardStyle.CardSelectedBorderColor
        ElseIf hover Then
            top = ReportCardStyle.CardHoverBackColor
            border = ReportCardStyle.CardHoverBorderColor
        End If
        Using b As New SolidBrush(top)
            ' The fill is drawn before antialiasing is switched on, so it uses the caller's
            ' smoothing mode while only the border is antialiased.
            GraphicsHelper.FillRoundedRectangle(g, card, b, CARD_RADIUS)
        End Using

        Dim prevSmooth = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using bp As New Pen(border)
            ' The outline rectangle is one pixel smaller in width and height so the pen's right
            ' and bottom strokes fall inside the card rather than one pixel past it.
            Using path = GraphicsHelper.RoundedRectangle(New Rectangle(card.X, card.Y, card.Width - 1, card.Height - 1), CARD_RADIUS)
                g.DrawPath(bp, path)
            End Using
        End Using

        ' Restores the caller's mode so later drawing on the same Graphics is unaffected.
        g.SmoothingMode = prevSmooth

    End Sub

    ''' <summary>
    ''' Draws avatar — photo if available, coloured initials disc otherwise.
    ''' </summary>
    Public Shared Sub DrawAvatar(g As Graphics, box As Rectangle, photo As Image, name As String,
                                 Optional initialsFont As Font = Nothing)

        ' Antialiasing smooths both the clipped photo edge and the initials disc.
        Dim prevSmooth = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' With a photo the image is shown through a circular clip. Without one, a name-coloured
        ' disc carries the initials.
        If photo IsNot Nothing Then

            Dim prevInterp = g.InterpolationMode
            g.InterpolationMode = InterpolationMode.HighQualityBicubic

            Using path As New GraphicsPath()
                path.AddEllipse(box)
                ' Save and Restore wrap the clip so the ellipse does not stay on the caller's
                ' Graphics. Intersect keeps any clip the caller already had.
                Dim save = g.Save()
                g.SetClip(path, CombineMode.Intersect)
                ' The image is stretched to the box, so a non-square photo is distorted rather
                ' than cropped.
                g.DrawImage(photo, box)
                g.Restore(save)
            End Using

            g.InterpolationMode = prevInterp

        Else

            ' The colour depends only on the name, so the same person gets the same disc colour on
            ' every row and repaint.
            Using brush As New SolidBrush(ReportCardPainter.AvatarColor(name))
                g.FillEllipse(brush, box)
            End Using

            ' When no font is passed, TitleFont is used.
            TextRenderer.DrawText(g, ReportCardPainter.Initials(name), If(initialsFont, TitleFont), box, Color.White, Color.Transparent,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

        End If

        g.SmoothingMode = prevSmooth
    End Sub


    ''' <summary>
    ''' Eight colours; AvatarColor picks one of them by name.
    ''' </summary>
    Private Shared ReadOnly AVATAR_COLORS As Color() = {
            Color.FromArgb(91, 110, 168),
            Color.FromArgb(138, 109, 75),
            Color.FromArgb(79, 122, 82),
            Color.FromArgb(141, 90, 143),
            Color.FromArgb(164, 87, 77),
            Color.FromArgb(58, 110, 141),
            Color.FromArgb(122, 91, 168),
            Color.FromArgb(180, 50, 107)
        }

    ''' <summary>Deterministic, name-seeded avatar colour.</summary>
    Public Shared Function AvatarColor(name As String) As Color
        ' A null or empty name gets the first colour.
        If String.IsNullOrEmpty(name) Then Return AVATAR_COLORS(0)
        Dim acc As Integer = 0
        For i = 0 To name.Length - 1
            ' A position-weighted sum of character codes, masked to 24 bits so it stays
            ' non-negative. Example: "Al" gives 65*1 + 108*2 = 281, and 281 Mod 8 = 1 selects the
            ' second colour.
            acc = (acc + (AscW(name(i)) * (i + 1))) And &HFFFFFF
        Next
        Return AVATAR_COLORS(acc Mod AVATAR_COLORS.Length)
    End Function

    ''' <summary>One or two uppercase initials taken from a display name.</summary>
    Public Shared Function Initials(name As String) As String
        ' A blank or whitespace-only name shows as "?".
        If String.IsNullOrWhiteSpace(name) Then Return "?"
        ' Only spaces split words, so a tab-separated name counts as one word.
        Dim parts = name.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' "ada" gives "A". For "ada lovelace king" the next line gives "AL", and later words are
        ' ignored.
        If parts.Length = 1 Then Return parts(0).Substring(0, 1).ToUpper
        Return (parts(0).Substring(0, 1) & parts(1).Substring(0, 1)).ToUpper
    End Function

    ''' <summary>
    ''' Draws a small chip hugging the right edge at <paramref name="right"/>,
    ''' returns the rectangle it occupied.
    ''' </summary>
    Public Shared Function DrawChipRight(g As Graphics, text As String, right As Integer, centerY As Integer,
                                         Optional muted As Boolean = False) As Rectangle

        If String.IsNullOrEmpty(text) Then Return Rectangle.Empty

        ' The text width is measured within a 400px limit, plus 18px so the centred text gets 9px
        ' on each side.
        Dim w = TextRenderer.MeasureText(g, text, ChipFont, New Size(400, 0),
                TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
                TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
                TextFormatFlags.NoPadding).Width + 18

        ' The chip is 20px tall with its top at centerY - 10, so it is centred on centerY.
        ' TABLE_CELL_PAD serves as half the height and as the corner radius. Example: right=200
        ' with 40px text gives a box at x=142, 58 wide.
        Dim box As New Rectangle(right - w, centerY - TABLE_CELL_PAD, w, 20)

        ' A muted chip has no fill and uses the caption colour instead of the figure colour.
        If Not muted Then
            Using b As New SolidBrush(ReportCardStyle.ChipBackColor)
                GraphicsHelper.FillRoundedRectangle(g, box, b, TABLE_CELL_PAD)
            End Using
        End If

        TextRenderer.DrawText(g, text, ChipFont, box,
                              If(muted, ReportCardStyle.CaptionColor,
                                        ReportCardStyle.FigureColor),
                              Color.Transparent,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

        ' The returned rectangle is Rectangle.Empty when there was no text; otherwise its X is the
        ' chip's left edge.
        Return box

    End Function

    ''' <summary>
    ''' Paints a caption band — uppercase label with no card and no bullet.
    ''' </summary>
    Public Shared Sub DrawCaptionRow(g As Graphics, bounds As Rectangle, text As String)
        ' The band uses the plain background with no rule, unlike table rows.
        FillRowBackground(g, bounds)
        Dim x = bounds.X + TABLE_PAD_LEFT + TABLE_CELL_PAD
        ' caption sits along the lower edge of the band
        Dim box As New Rectangle(x, bounds.Bottom - 21, bounds.Right - x, 20)
        ' Null text is drawn as an empty caption instead of failing on ToUpper.
        TextRenderer.DrawText(g, (If(text, String.Empty)).ToUpper, CaptionFont, box,
                              ReportCardStyle.CaptionColor, Color.Transparent,
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>
    ''' Paints an expanded child row: a rail line at each nesting level
    ''' over a flat table row.
    ''' </summary>
    Public Shared Sub DrawChildRow(g As Graphics, bounds As Rectangle, level As Integer,
                                   Optional selected As Boolean = False, Optional hover As Boolean = False)

        ' The base row is painted first so the rails are drawn over its fill and rule.
        DrawTableRow(g, bounds, selected, hover)

        Using pen As New Pen(ReportCardStyle.RailColor)
            ' A level of 0 or below still draws one rail. Level 2 draws rails at X+12 and X+38.
            For l = 1 To Math.Max(1, level)
                Dim x = bounds.X + ReportCardPainter.RAIL_OFFSET + (l - 1) * ReportCardPainter.CHILD_INDENT
                g.DrawLine(pen, x, bounds.Y, x, bounds.Bottom - 1)
            Next
        End Using

    End Sub

    ''' <summary>Left edge where a child row's inline text begins, indented past its rails.</summary>
    Public Shared Function ChildTextLeft(bounds As Rectangle, level As Integer) As Integer
        ' Uses the same level floor of 1 as the rails. Level 2 gives X+52, which is 14px right of
        ' the last rail at X+38.
        Return bounds.X + CHILD_INDENT * Math.Max(1, level)
    End Function

    ''' <summary>
    ''' Facing codes for DrawChevronGlyph. Any value other than down or up draws a right-pointing
    ''' glyph.
    ''' </summary>
    Private Const CHEVRON_DOWN = 0
    Private Const CHEVRON_RIGHT = 1
    Private Const CHEVRON_UP = 2
    ''' <summary>
    ''' Paints a small antialiased chevron centered on <paramref name="center"/>,
    ''' pointing down when expanded and right otherwise.
    ''' </summary>
    Public Shared Sub DrawChevron(g As Graphics, center As Point, expanded As Boolean, ink As Color)

        ' Expanded points down and collapsed points right.
        DrawChevronGlyph(g, center, If(expanded, CHEVRON_DOWN, CHEVRON_RIGHT), ink)

    End Sub

    ''' <summary>
    ''' Same glyph, pointing down or up, for vertical toggles.
    ''' </summary>
    Public Shared Sub DrawChevronVertical(g As Graphics, center As Point, pointsDown As Boolean, ink As Color)

        DrawChevronGlyph(g, center, If(pointsDown, CHEVRON_DOWN, CHEVRON_UP), ink)

    End Sub

    Private Shared Sub DrawChevronGlyph(g As Graphics, center As Point, facing As Integer, ink As Color)

        Dim prevSmooth = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' A 1.6px pen with round caps softens the joint and the tips of the two strokes.
        Using pen As New Pen(ink, 1.6F)
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round

            Select Case facing
                Case CHEVRON_DOWN
                    ' Each glyph is two strokes meeting at the tip, 8px across and 4px deep around
                    ' the centre point.
                    g.DrawLine(pen, center.X - 4, center.Y - 2, center.X, center.Y + 2)
                    g.DrawLine(pen, center.X, center.Y + 2, center.X + 4, center.Y - 2)
                Case CHEVRON_UP
                    g.DrawLine(pen, center.X - 4, center.Y + 2, center.X, center.Y - 2)
                    g.DrawLine(pen, center.X, center.Y - 2, center.X + 4, center.Y + 2)
                Case Else
                    g.DrawLine(pen, center.X - 2, center.Y - 4, center.X + 2, center.Y)
                    g.DrawLine(pen, center.X + 2, center.Y, center.X - 2, center.Y + 4)
            End Select
        End Using

        g.SmoothingMode = prevSmooth

    End Sub

    ''' <summary>
    ''' Paints a rounded timeline track with hourly ticks (every
    ''' <paramref name="majorStep"/> minutes drawn stronger) and the span
    ''' from <paramref name="startMin"/> to <paramref name="endMin"/>,
    ''' coloured as live when <paramref name="open"/>.
    ''' </summary>
    Public Shared Sub DrawTimeline(g As Graphics, track As Rectangle,
                                   startMin As Integer, endMin As Integer,
                                   winStart As Integer, winEnd As Integer,
                                   open As Boolean, majorStep As Integer)

        ' Returns for tracks too small to draw and for an empty or reversed window, which would
        ' also cause a division by zero below.
        If track.Width <= 4 OrElse track.Height <= 0 Then Return
        Dim span = winEnd - winStart
        If span <= 0 Then Return

        ' A radius of half the height gives the track and the span pill-shaped ends.
        Dim radius = track.Height \ 2

        ' The track
        Using b As New SolidBrush(ReportCardStyle.TrackColor)
            GraphicsHelper.FillRoundedRectangle(g, track, b, radius)
        End Using

        ' Hourly ticks clipped to the rounded track
        Dim save = g.Save()
        ' The ticks are clipped to the rounded track so they do not stick out past its curved
        ' ends. The Graphics state saved above is restored after the loop.
        Using path = GraphicsHelper.RoundedRectangle(track, radius)
            g.SetClip(path, CombineMode.Intersect)
            ' Ticks fall every 60 minutes counted from winStart, not on clock hours, and skip both
            ' window edges. With winStart=480, winEnd=1080 and a 300px track, 540 maps to X+30 and
            ' 600 to X+60.
            For m = winStart + 60 To winEnd - 1 Step 60
                ' The offset uses floating-point division, then CInt rounds to the nearest pixel.
                Dim tx = track.X + CInt((m - winStart) / span * track.Width)
                ' A tick is major when its offset from winStart is a multiple of majorStep, so
                ' majorStep must be non-zero.
                Dim major = ((m - winStart) Mod majorStep = 0)
                Using p As New Pen(If(major, ReportCardStyle.TickMajorColor, _
                                   ReportCardStyle.TickColor))
                    g.DrawLine(p, tx, track.Y, tx, track.Bottom)
                End Using
            Next
        End Using
        g.Restore(save)

        ' The span, at least a full circle wide and cut at the track's end
        If startMin >= 0 AndAlso endMin > startMin Then
            Dim sx = track.X + CInt((startMin - winStart) / span * track.Width)
            ' The width is at least one full circle, so very short spans still show as a round
            ' dot. A 10px-high track gives a minimum of 10px.
            Dim sw = CInt(Math.Max(radius * 2, CInt((endMin - startMin) / span * track.Width)))
            ' A span that would overrun the track's right end is cut to end there.
            If sx + sw > track.Right Then sw = track.Right - sx
            ' The cut can leave no width when the span starts at or past the track's end, and then
            ' nothing is drawn.
            If sw > 0 Then
                Using b As New SolidBrush(If(open, ReportCardStyle.SpanOpenColor,
                                             ReportCardStyle.SpanColor))
                    GraphicsHelper.FillRoundedRectangle(
                        g, New Rectangle(sx, track.Y, sw, track.Height), b, radius)
                End Using
            End If
        End If

    End Sub

    ''' <summary>
    ''' Major tick spacing for the viewed window: every 2 hours when the
    ''' window is wider than 8 hours, otherwise every hour.
    ''' </summary>
    Public Shared Function AxisStep(winStart As Integer, winEnd As Integer) As Integer
        ' Windows longer than exactly 8 hours use a 2-hour major step. For example, 480 to 1080 is
        ' 600 minutes and gives 120, while a window of exactly 480 minutes gives 60.
        If winEnd - winStart > 8 * 60 Then Return 2 * 60 Else Return 60
    End Function

    ''' <summary>
    ''' Compact 12-hour tag (1a..12a / 1p..12p) for a minute-of-day value.
    ''' </summary>
    Public Shared Function HourTag(minutes As Integer) As String
        ' Hours wrap at 24. For example, 810 minutes gives hour 13, which is "1p".
        Dim h = (minutes \ 60) Mod 24
        Dim ampm = If(h < 12, "a", "p")

        ' Midnight and noon map to 12, so 0 gives "12a" and 720 gives "12p".
        Dim n = h Mod 12 : If n = 0 Then n = 12

        Return n.ToString() & ampm
    End Function

End Class
