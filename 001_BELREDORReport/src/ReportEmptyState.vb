' Draws an empty-state placeholder: a round badge with a chat or clock glyph, a wrapped title
' taken from Text, an optional one-line detail and an optional clickable action pill. Relayout
' measures these parts, sizes the control to fit them as one block and positions it over the area
' HostBody returns. That area is either an attached control, followed through its SizeChanged and
' LocationChanged events, or the parent's display area. OnPaint draws from the sizes and pill
' bounds that Relayout caches, so every change that affects layout goes through Relayout first.
' Hit testing lets all points outside the pill through, so only the pill gets mouse input, and a
' left click on it raises ActionClick.
Imports System.Drawing.Drawing2D

Public Class ReportEmptyState
    Inherits Control

    ' ─────────────────────────────────────────────────────────────
    ' Sizes and spacing of the badge, glyph, title, detail and action.
    ' ─────────────────────────────────────────────────────────────
    Private Const BADGE_SIZE As Integer = 64
    ''' <summary>
    ''' Side of the square that holds the glyph inside the badge; Relayout also uses it as the
    ''' height of the action pill.
    ''' </summary>
    Private Const GLYPH_BOX As Integer = 28
    Private Const GLYPH_STROKE As Single = 1.8F
    Private Const GAP_BADGE_TITLE As Integer = 14
    Private Const GAP_TITLE_DETAIL As Integer = 4
    Private Const GAP_DETAIL_ACTION As Integer = 16
    ''' <summary>
    ''' Upper bound on the width given to the title, detail and pill; a wide host never stretches
    ''' the text past it.
    ''' </summary>
    Private Const MAX_TEXT_WIDTH As Integer = 380
    Private Const HOST_MARGIN As Integer = 12
    Private Const ACTION_PAD_X As Integer = 14
    Private Const ACTION_ICON As Integer = 12
    Private Const ACTION_ICON_GAP As Integer = 7
    ''' <summary>
    ''' Fraction of the free vertical space that goes above the block, which places it a little
    ''' above centre.
    ''' </summary>
    Private Const VERTICAL_BIAS As Single = 0.42F
    ''' <summary>
    ''' Used when measuring the title; WordBreak lets it wrap to the width Relayout allows, so the
    ''' height it reports covers every line.
    ''' </summary>
    Private Const TITLE_FLAGS As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.TextBoxControl Or _
                                                   TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding
    ''' <summary>
    ''' Detail and action text are measured as a single line, so their widths are those of the whole
    ''' unwrapped text.
    ''' </summary>
    Private Const LINE_FLAGS As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or _
                                                  TextFormatFlags.NoPadding

    ''' <summary>
    ''' Title face for this control: Segoe UI Semibold (Regular style)
    ''' when it is installed, otherwise bold Segoe UI.
    ''' </summary>
    Private Shared _titleFont As Font
    ''' <summary>
    ''' Built on first read at 10.5 points and then reused by every instance, since the field is
    ''' Shared.
    ''' </summary>
    Private Shared ReadOnly Property TitleFont() As Font
        Get
            If _titleFont Is Nothing Then
                _titleFont = CreateTitleFont(10.5F)
            End If
            Return _titleFont
        End Get
    End Property

    ''' <summary>
    ''' Returns Semibold Regular only when a family with a case-insensitive name match offers
    ''' Regular style. When no family matches, or enumeration throws (the exception goes to
    ''' LogData), it falls back to bold Segoe UI at the same size.
    ''' </summary>
    Private Shared Function CreateTitleFont(ByVal size As Single) As Font
        Try
            For Each family As FontFamily In System.Drawing.FontFamily.Families
                If String.Equals(family.Name, "Segoe UI Semibold", StringComparison.OrdinalIgnoreCase) AndAlso _
                   family.IsStyleAvailable(FontStyle.Regular) Then
                    Return New Font(family.Name, size, FontStyle.Regular)
                End If
            Next
        Catch ex As System.Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return New Font("Segoe UI", size, FontStyle.Bold)
    End Function

    ''' <summary>
    ''' Chat is the default, and any value other than Clock is painted as the chat glyph.
    ''' </summary>
    Public Enum EmptyGlyph
        Chat
        Clock
    End Enum

    Private _glyph As EmptyGlyph = EmptyGlyph.Chat
    Private _detail As String = String.Empty
    Private _actionText As String = String.Empty
    ''' <summary>
    ''' Control whose area is followed; Nothing means the parent's display area is used.
    ''' </summary>
    Private _target As Control
    Private _hover As Boolean
    ''' <summary>
    ''' Measured by Relayout and read by OnPaint, so painting always uses the sizes of the last
    ''' layout pass.
    ''' </summary>
    Private _titleSize As Size
    Private _detailSize As Size
    ''' <summary>
    ''' Pill rectangle in this control's client coordinates; Empty when there is no action text.
    ''' </summary>
    Private _actionBounds As Rectangle = Rectangle.Empty

    ''' <summary>Raised when the action pill is clicked.</summary>
    Public Event ActionClick As EventHandler

    ''' <summary>
    ''' Owner-drawn and double buffered. It is neither selectable nor a tab stop, so keyboard focus
    ''' never lands on it.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
    End Sub

    Public Property Glyph() As EmptyGlyph
        Get
            Return _glyph
        End Get
        Set(ByVal value As EmptyGlyph)
            ' The glyph has a fixed size, so changing it only needs a repaint, not a relayout.
            If _glyph <> value Then
                _glyph = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property Detail() As String
        Get
            Return _detail
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so HasDetail and the equality check treat the
            ' two alike; a real change relayouts because the block height depends on the detail.
            value = If(value, String.Empty)
            If _detail = value Then Return
            _detail = value
            Relayout()
        End Set
    End Property

    Public Property ActionText() As String
        Get
            Return _actionText
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty)
            If _actionText = value Then Return
            _actionText = value
            ' The pill may move, resize or vanish, so any hover state from the old bounds is
            ' cleared before the new layout.
            _hover = False
            Relayout()
        End Set
    End Property

    ''' <summary>
    ''' Composes the detail line: empty parts are skipped and the rest,
    ''' trimmed, are joined with the shared separator.
    ''' </summary>
    Public Shared Function JoinDetail(ByVal ParamArray parts() As String) As String
        ' Null and empty parts are dropped and the rest are trimmed; for example ("a ", Nothing,
        ' "", " b") gives "a  ·  b".
        Dim list As New List(Of String)
        For Each p As String In parts
            If Not String.IsNullOrEmpty(p) Then list.Add(p.Trim())
        Next
        Return String.Join("  ·  ", list.ToArray())
    End Function

    ''' <summary>
    ''' Binds the control to the cards area it sits over (or stops
    ''' following: pass Nothing). It keeps itself centred in that area
    ''' and redraws its backdrop in that host's color.
    ''' </summary>
    Public Sub AttachTo(ByVal list As Control)
        ' Always unhooks the old target first, so attaching again never stacks duplicate handlers;
        ' passing Nothing ends with the parent's display area as the host.
        DetachTarget()
        _target = list
        If _target IsNot Nothing Then
            AddHandler _target.SizeChanged, AddressOf OnTargetMoved
            AddHandler _target.LocationChanged, AddressOf OnTargetMoved
        End If
        Relayout()
    End Sub

    ''' <summary>Redraws under the host's current theme colors.</summary>
    Public Sub ApplyTheme()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Removes exactly the handlers AttachTo added and does nothing when there is no target.
    ''' </summary>
    Private Sub DetachTarget()
        If _target IsNot Nothing Then
            RemoveHandler _target.SizeChanged, AddressOf OnTargetMoved
            RemoveHandler _target.LocationChanged, AddressOf OnTargetMoved
            _target = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any move or resize of the host re-centres the block.
    ''' </summary>
    Private Sub OnTargetMoved(ByVal sender As Object, ByVal e As EventArgs)
        Relayout()
    End Sub

    ''' <summary>
    ''' The title is the control's Text, so a new text changes the measured title size.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        Relayout()
    End Sub

    ''' <summary>
    ''' A new parent means a new coordinate space and host area, so the position must be worked out
    ''' again.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        Relayout()
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Layout is refreshed only when the control becomes visible, because the host may have
        ' changed while it was hidden.
        If Visible Then Relayout()
    End Sub

    ''' <summary>
    ''' Bounds come only from Relayout, which measures the content again, instead of from scaling
    ''' the current bounds.
    ''' </summary>
    Protected Overrides Sub ScaleControl(ByVal factor As SizeF, ByVal specified As BoundsSpecified)
        Relayout()
    End Sub

    ''' <summary>
    ''' Rectangle, in our parent's coordinates, of the region we center
    ''' over: the target's bounds, less the column-header strip for a
    ''' DataGridView host; the parent's display area when there is no
    ''' usable target.
    ''' </summary>
    Private Function HostBody() As Rectangle
        ' Without a parent there is no coordinate space, so Empty is returned.
        If Parent Is Nothing Then Return Rectangle.Empty
        If _target Is Nothing OrElse _target.IsDisposed Then Return Parent.DisplayRectangle

        Dim r As Rectangle = _target.Bounds
        If _target.Parent Is Nothing Then Return Parent.DisplayRectangle
        ' A target under a different parent is mapped through screen coordinates into this
        ' control's parent space.
        If _target.Parent IsNot Parent Then
            r = Parent.RectangleToClient(_target.Parent.RectangleToScreen(r))
        End If

        Dim grid As DataGridView = TryCast(_target, DataGridView)
        If grid IsNot Nothing AndAlso grid.ColumnHeadersVisible Then
            ' Min keeps the height from going negative; for example, a 30 px header over a 200 px
            ' grid leaves a body 170 px high that starts 30 px lower.
            Dim band As Integer = Math.Min(grid.ColumnHeadersHeight, r.Height)
            r = New Rectangle(r.X, r.Y + band, r.Width, r.Height - band)
        End If
        Return r
    End Function

    ''' <summary>
    ''' The target grid's background color, or the theme's left
    ''' background color otherwise.
    ''' </summary>
    Private Function BackdropColor() As Color
        ' Matches a grid host's background so the placeholder blends in; any other host gets the
        ' template's LEFT_BG_COLOR.
        Dim grid As DataGridView = TryCast(_target, DataGridView)
        If grid IsNot Nothing Then Return grid.BackgroundColor
        Return OM.Common.Template.LEFT_BG_COLOR
    End Function

    Private Function HasDetail() As Boolean
        Return Not String.IsNullOrEmpty(_detail)
    End Function

    Private Function HasAction() As Boolean
        Return Not String.IsNullOrEmpty(_actionText)
    End Function

    ' ─────────────────────────────────────────────────────────────
    ' Layout — the whole state (badge, title, detail, action) is sized
    ' as one block, centred horizontally in the host area and placed
    ' about 42% of the free height down it.
    ' ─────────────────────────────────────────────────────────────

    Private Sub Relayout()
        Try
            ' Without a parent, bounds are left as they are and nothing is measured.
            If Parent Is Nothing Then Return

            Dim body As Rectangle = HostBody()
            ' Text width is the body width less 24 px, kept between 64 and 380; a 1000 px body
            ' gives 380, and a 50 px body gives 64.
            Dim w As Integer = Math.Max(BADGE_SIZE, Math.Min(MAX_TEXT_WIDTH, body.Width - 24))

            ' Height 0 with WordBreak measures the wrapped height at width w; the width is then
            ' clamped to w.
            _titleSize = TextRenderer.MeasureText(If(Me.Text, String.Empty), TitleFont, New Size(w, 0), _
                                                  TITLE_FLAGS)
            _titleSize.Width = Math.Min(_titleSize.Width, w)
            _detailSize = Size.Empty
            If HasDetail() Then
                ' Measured without a width limit and then clamped; OnPaint draws it with
                ' EndEllipsis, so text that is too long is cut with an ellipsis.
                _detailSize = TextRenderer.MeasureText(_detail, ReportCardPainter.SubFont, Size.Empty, _
                                                       LINE_FLAGS)
                _detailSize.Width = Math.Min(_detailSize.Width, w)
            End If

            Dim actionPill As Integer = 0
            If HasAction() Then
                ' Pill hugs the icon and text with 14px of padding either
                ' side, capped at the text width.
                Dim textW As Integer = TextRenderer.MeasureText(_actionText, ReportCardPainter.RowFont, _
                                                                Size.Empty, LINE_FLAGS).Width
                ' Example: text 100 px wide gives 14+12+7+100+14 = 147 px, which is then capped at
                ' w.
                actionPill = Math.Min(w, ACTION_PAD_X + ACTION_ICON + ACTION_ICON_GAP + textW + ACTION_PAD_X)
            End If
            ' The block is as wide as its widest part, and never narrower than the badge; 2 px are
            ' added to the control width.
            Dim content As Integer = Math.Max(BADGE_SIZE, Math.Max(_titleSize.Width, Math.Max(_detailSize.Width, actionPill)))
            Dim cw As Integer = content + 2
            ' Example: a title 19 px high and a detail 15 px high give 64+14+19+4+15 = 116. A pill
            ' then starts at 132, ends at 160, and ch becomes 161.
            Dim ch As Integer = BADGE_SIZE + GAP_BADGE_TITLE + _titleSize.Height
            If HasDetail() Then
                ch += GAP_TITLE_DETAIL + _detailSize.Height
            End If
            If HasAction() Then
                _actionBounds = New Rectangle((cw - actionPill) \ 2, ch + GAP_DETAIL_ACTION, actionPill, GLYPH_BOX)
                ch = _actionBounds.Bottom + 1
            Else
                _actionBounds = Rectangle.Empty
            End If

            ' Centred horizontally, but never left of the body when the block is wider than the
            ' body.
            Dim cx As Integer = body.Left + Math.Max(CInt(0), CInt((body.Width - cw) \ 2))

            ' Biased slightly above the geometric middle.
            Dim cy As Integer = body.Top + Math.Max(CInt(HOST_MARGIN), CInt((body.Height - ch) * VERTICAL_BIAS))
            Me.Bounds = New Rectangle(cx, cy, cw, ch)
            ' An explicit repaint is needed because setting the same size again would not trigger
            ' ResizeRedraw.
            Invalidate()
        Catch ex As System.Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ' ─────────────────────────────────────────────────────────────
    ' Interaction — only the action pill is clickable; elsewhere the
    ' mouse passes straight through to whatever lies behind.
    ' ─────────────────────────────────────────────────────────────

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H84 Then     ' WM_NCHITTEST
            ' LParam holds the screen point as two signed 16-bit words, low word x and high word
            ' y.
            Dim xy As Long = m.LParam.ToInt64
            Dim x As Integer = CInt(xy And &HFFFF)
            Dim y As Integer = CInt(xy >> 16 And &HFFFF)
            ' Sign extension for monitors left of or above the primary one; for example, 0xFFF6
            ' becomes -10.
            If x > &H7FFF Then x -= &H10000
            If y > &H7FFF Then y -= &H10000
            ' Any point off the pill, or every point when there is no action, is reported as
            ' transparent, so Windows sends the mouse message to the window beneath.
            If (Not HasAction()) OrElse (Not _actionBounds.Contains(Me.PointToClient(New Point(x, y)))) Then
                m.Result = New IntPtr(-1)     ' HTTRANSPARENT — pass it through
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Hover is on only while the pointer is inside the pill.
        SetHover(HasAction() AndAlso _actionBounds.Contains(e.Location))
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        SetHover(False)
    End Sub

    Private Sub SetHover(ByVal value As Boolean)
        ' The early return keeps each mouse move from resetting the cursor and repainting when
        ' nothing changed.
        If _hover = value Then Return
        _hover = value
        Cursor = If(value, Cursors.Hand, Cursors.Default)
        ' Only the pill area is repainted, grown by 1 px so its anti-aliased edge is included.
        Invalidate(Rectangle.Inflate(_actionBounds, 1, 1))
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Try
            ' Only a left click inside a present pill fires the event; an exception thrown by a
            ' handler goes to LogData and does not leave the mouse message.
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso HasAction() AndAlso _actionBounds.Contains(e.Location) Then
                RaiseEvent ActionClick(Me, EventArgs.Empty)
            End If
        Catch ex As System.Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The whole surface is cleared to the host's backdrop, so the control looks like part of the
    ''' host and not like a separate panel.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' Fill with the host's backdrop color.
        e.Graphics.Clear(BackdropColor())
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics
            Dim accent As Color = OM.Common.Template.SELECT_BLUE_COLOR

            ' Badge disc behind the glyph.
            Dim rim As Color = ReportCardStyle.Blend(BackdropColor(), accent, If(OM.Common.Template.IS_DARK_THEME, 0.18F, 0.1F))
            ' The badge sits at the top and is centred horizontally; drawing it 1 px smaller keeps
            ' the anti-aliased disc inside the 64 px square.
            Dim badge As New Rectangle((Width - BADGE_SIZE) \ 2, 0, BADGE_SIZE, BADGE_SIZE)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using brush As New SolidBrush(rim)
                g.FillEllipse(brush, badge.X, badge.Y, badge.Width - 1, badge.Height - 1)
            End Using

            ' The glyph box is centred in the badge at an offset of (64-28)\2 = 18 px.
            Dim box As New RectangleF(badge.X + (BADGE_SIZE - GLYPH_BOX) \ 2, badge.Y + (BADGE_SIZE - GLYPH_BOX) \ 2, _
                                      GLYPH_BOX, GLYPH_BOX)
            If _glyph = EmptyGlyph.Clock Then
                DrawClockGlyph(g, box, accent, rim)
            Else
                DrawChatGlyph(g, box, accent, rim)
            End If
            g.SmoothingMode = SmoothingMode.Default

            ' Title
            Dim y As Integer = badge.Bottom + GAP_BADGE_TITLE
            ' Drawn at y = 64+14 = 78 inside the cached title rectangle, so the wrapping matches
            ' what Relayout measured.
            TextRenderer.DrawText(g, Me.Text, TitleFont, _
                                  New Rectangle((Width - _titleSize.Width) \ 2, y, _titleSize.Width, _titleSize.Height), _
                                  ReportCardStyle.TitleColor, Color.Transparent, _
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.TextBoxControl Or _
                                  TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)
            y += _titleSize.Height
            If HasDetail() Then
                y += GAP_TITLE_DETAIL
                ' Uses the clamped detail width, so EndEllipsis cuts text that was wider than w.
                TextRenderer.DrawText(g, _detail, ReportCardPainter.SubFont, _
                                      New Rectangle((Width - _detailSize.Width) \ 2, y, _detailSize.Width, _detailSize.Height), _
                                      ReportCardStyle.SubColor, Color.Transparent, _
                                      TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or _
                                      TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
            End If

            ' Action pill with its calendar glyph.
            If HasAction() Then
                DrawAction(g, accent)
            End If
        Catch ex As System.Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub DrawAction(ByVal g As Graphics, ByVal accent As Color)
        ' The half-pixel inset puts the 1 px outline on pixel centres, inside _actionBounds.
        Dim r As New RectangleF(_actionBounds.X + 0.5F, _actionBounds.Y + 0.5F, _actionBounds.Width - 1, _
                                _actionBounds.Height - 1)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path As GraphicsPath = PillPath(r)
            If _hover Then
                Using b As New SolidBrush(ReportCardStyle.RowHoverBackColor)
                    g.FillPath(b, path)
                End Using
            End If
            ' On hover the border is mixed with the accent at a factor of 0.6.
            Dim edge As Color = If(_hover, ReportCardStyle.Blend(ReportCardStyle.CardBorderColor, accent, 0.6F), ReportCardStyle.CardBorderColor)
            Using p As New Pen(edge, 1)
                g.DrawPath(p, path)
            End Using
        End Using

        Dim iconX As Single = _actionBounds.X + ACTION_PAD_X
        ' The icon is centred vertically: (28-12)/2 = 8 px below the pill top.
        Dim iconY As Single = _actionBounds.Y + (_actionBounds.Height - ACTION_ICON) / 2.0F
        DrawCalendarGlyph(g, New RectangleF(iconX, iconY, ACTION_ICON, ACTION_ICON), accent)
        g.SmoothingMode = SmoothingMode.Default

        ' Text starts after the padding, icon and gap, 33 px in from the pill's left edge, and
        ' ends at the right padding.
        Dim textX As Integer = _actionBounds.X + ACTION_PAD_X + ACTION_ICON + ACTION_ICON_GAP
        TextRenderer.DrawText(g, _actionText, ReportCardPainter.RowFont, _
                              New Rectangle(textX, _actionBounds.Y, _actionBounds.Right - ACTION_PAD_X - textX + 2, _
                                            _actionBounds.Height - 1), _
                              accent, Color.Transparent, _
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or _
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>Chat glyph — a behind-bubble outline and the tailed front bubble carrying three dots.</summary>
    Private Shared Sub DrawChatGlyph(ByVal g As Graphics, ByVal box As RectangleF, ByVal ink As Color, ByVal badgeFill As Color)
        ' Offsets are in pixels inside the 28 px glyph box; the back bubble overlaps the upper
        ' right of the front one.
        Dim back As New RectangleF(box.X + 9, box.Y + 2, 18, 13)      ' outline only, offset up-right
        Dim front As New RectangleF(box.X + 1, box.Y + 8, 20, 14)     ' the tailed bubble that carries a mark

        ' The back bubble is drawn first with a lighter pen, so the front bubble can cover the
        ' overlap.
        Using p As New Pen(ReportCardStyle.Blend(ink, badgeFill, 0.5F), GLYPH_STROKE)
            p.LineJoin = LineJoin.Round
            Using path As GraphicsPath = BubblePath(back, 4, False)
                g.DrawPath(p, path)
            End Using
        End Using

        ' Filling with the badge colour hides the back outline where the two bubbles overlap,
        ' before the front outline is drawn.
        Using path As GraphicsPath = BubblePath(front, 4, True)
            Using b As New SolidBrush(badgeFill)
                g.FillPath(b, path)
            End Using
            Using p As New Pen(ink, GLYPH_STROKE)
                p.LineJoin = LineJoin.Round
                g.DrawPath(p, path)
            End Using
        End Using

        ' Three dots across the middle of the front bubble.
        Using b As New SolidBrush(ink)
            Dim cy As Single = front.Y + CSng(front.Height / 2)
            For i As Integer = -1 To 1
                ' Dot centres are 5 px apart around the front bubble's centre: front.X+6, +11 and
                ' +16.
                Dim cx As Single = CSng(front.X + front.Width / 2 + i * 5)
                g.FillEllipse(b, cx - 1.4F, cy - 1.4F, 2.8F, 2.8F)
            Next
        End Using
    End Sub

    ''' <summary>Rounded-rect path with a small tail at the left or right of its bottom edge.</summary>
    Private Shared Function BubblePath(ByVal r As RectangleF, ByVal radius As Single, ByVal tailLeft As Boolean) As GraphicsPath
        ' Corners are added clockwise from top-left; the tail is inserted between the bottom-right
        ' and bottom-left arcs, so it lies on the bottom edge.
        Dim d As Single = radius * 2
        Dim path As New GraphicsPath()
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        If tailLeft Then
            Dim tx As Single = r.X + radius
            ' The tail reaches 4.5 px below r, so the shape extends past the rectangle it was
            ' given.
            path.AddLine(tx + 6, r.Bottom, tx - 1.5F, r.Bottom + 4.5F)
            path.AddLine(tx - 1.5F, r.Bottom + 4.5F, tx, r.Bottom)
        Else
            Dim tx As Single = r.Right - radius
            path.AddLine(tx, r.Bottom, tx + 1.5F, r.Bottom + 4.5F)
            path.AddLine(tx + 1.5F, r.Bottom + 4.5F, tx - 6, r.Bottom)
        End If
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>Clock glyph — a face with tick marks at 3, 6 and 9, two hands and a centre dot.</summary>
    Private Shared Sub DrawClockGlyph(ByVal g As Graphics, ByVal box As RectangleF, ByVal ink As Color, ByVal badgeFill As Color)
        ' Inset by 2 px, the 28 px box gives a 24 px face with radius 12; the upright hand is then
        ' 6.5 px long.
        Dim r As New RectangleF(box.X + 2, box.Y + 2, box.Width - 4, box.Height - 4)
        Dim cx As Single = r.X + r.Width / 2
        Dim cy As Single = r.Y + r.Height / 2
        Dim rr As Single = r.Width / 2

        Using p As New Pen(ink, GLYPH_STROKE)
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            g.DrawEllipse(p, r)
            ' One hand up to 12, the other pointing down-right.
            g.DrawLine(p, cx, cy, cx, cy - rr + 5.5F)
            g.DrawLine(p, cx, cy, cx + 4.5F, cy + 3)
        End Using

        Using p As New Pen(ReportCardStyle.Blend(ink, badgeFill, 0.35F), 1.4F)
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            For i As Integer = 1 To 3
                ' i = 1 to 3 gives 90°, 180° and 270°, with direction vectors (1,0), (0,1) and
                ' (-1,0): the 3, 6 and 9 positions. No tick is drawn at 12, where the hand points.
                Dim ang As Double = i * Math.PI / 2
                Dim ux As Single = CSng(Math.Sin(ang))
                Dim uy As Single = CSng(-Math.Cos(ang))
                ' Each tick runs from 2.5 px to 4.5 px inside the rim, so it is 2 px long.
                g.DrawLine(p, cx + ux * (rr - 2.5F), cy + uy * (rr - 2.5F), cx + ux * (rr - 4.5F), cy + uy * (rr - 4.5F))
            Next
        End Using

        Using b As New SolidBrush(ink)
            g.FillEllipse(b, cx - 1.6F, cy - 1.6F, 3.2F, 3.2F)
        End Using
    End Sub

    Private Shared Sub DrawCalendarGlyph(ByVal g As Graphics, ByVal box As RectangleF, ByVal ink As Color)
        Dim r As New RectangleF(box.X + 0.5F, box.Y + 1.5F, box.Width - 1, box.Height - 2)
        Using p As New Pen(ink, 1.3F)
            p.LineJoin = LineJoin.Round
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            Using path As GraphicsPath = RoundedRect(r, 2)
                g.DrawPath(p, path)
            End Using
            g.DrawLine(p, r.X, r.Y + 3.5F, r.Right, r.Y + 3.5F)
            ' The two binding marks sit 3.5 px in from each side and rise above the rounded body.
            g.DrawLine(p, box.X + 3.5F, box.Y, box.X + 3.5F, box.Y + 2.5F)
            g.DrawLine(p, box.Right - 3.5F, box.Y, box.Right - 3.5F, box.Y + 2.5F)
        End Using
        ' Two day marks within the month grid.
        Using b As New SolidBrush(ink)
            g.FillRectangle(b, box.X + 3, box.Y + 7, 2, 2)
            g.FillRectangle(b, box.X + 7, box.Y + 7, 2, 2)
        End Using
    End Sub

    Private Shared Function RoundedRect(ByVal r As RectangleF, ByVal radius As Single) As GraphicsPath
        Dim d As Single = radius * 2
        Dim path As New GraphicsPath()
        ' The four corner arcs are added clockwise, and CloseFigure joins them with straight
        ' edges.
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>Fully rounded (stadium) path for the action pill.</summary>
    Private Shared Function PillPath(ByVal r As RectangleF) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The arc diameter equals the height, so each end is a full semicircle; a pill 27 px high
        ' has ends of radius 13.5.
        Dim d As Single = r.Height
        path.AddArc(r.X, r.Y, d, d, 90, 180)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 180)
        path.CloseFigure()
        Return path
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Handlers on the target are removed only on an explicit dispose, so the host no
            ' longer holds this control or calls Relayout on it.
            DetachTarget()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
