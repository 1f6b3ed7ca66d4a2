Namespace Common
    ''' <summary>
    ''' A thin vertical scroll bar laid over the right edge of a grid, text box or panel. It reads
    ''' the target's scroll state (SyncBar) and scrolls the target when its thumb is dragged or
    ''' its track clicked. With AutoHide it is hidden while everything fits.
    ''' </summary>
    Public Class SlimGridScrollBar
        Inherits Control

        Private _grid As DataGridView
        Private _textBox As TextBox
        Private _panel As Panel
        Private _target As Control

        Private _first As Integer
        Private _visible As Integer
        Private _total As Integer
        Private _dragging As Boolean
        Private _dragOffset As Integer
        Private _hover As Boolean

        Private _thumbColor As Color
        Private _thumbHoverColor As Color
        Private _railColor As Color

        Public Property UseTheme As Boolean
        Public Property AutoHide As Boolean
        Public Property ShowTrackRail As Boolean
        Public Property ThumbWidth As Integer = 6

        ''' <summary>Width of the bar (the thumb is centred in it).</summary>
        Public Property BarWidth As Integer
            Get
                Return Width
            End Get
            Set(value As Integer)
                Width = value
                PlaceOverTarget()
            End Set
        End Property

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.Selectable, False)
            Width = 10
            ApplyTheme()
        End Sub

        ''' <summary>Takes over the vertical scrolling of a grid.</summary>
        Public Sub Attach(grid As DataGridView)
            Detach()
            _grid = grid
            grid.ScrollBars = If(grid.ScrollBars = ScrollBars.Both OrElse grid.ScrollBars = ScrollBars.Horizontal, ScrollBars.Horizontal, ScrollBars.None)
            AddHandler grid.Scroll, AddressOf Target_Changed
            AddHandler grid.RowsAdded, AddressOf Target_Changed
            AddHandler grid.RowsRemoved, AddressOf Target_Changed
            AddHandler grid.RowStateChanged, AddressOf Target_Changed
            AddHandler grid.MouseWheel, AddressOf Target_Changed
            AttachTarget(grid)
        End Sub

        Public Sub AttachTextBox(textBox As TextBox)
            Detach()
            _textBox = textBox
            textBox.ScrollBars = ScrollBars.None
            AddHandler textBox.TextChanged, AddressOf Target_Changed
            AddHandler textBox.KeyUp, AddressOf Target_Changed
            AddHandler textBox.MouseWheel, AddressOf TextBox_MouseWheel
            AddHandler textBox.MouseUp, AddressOf Target_Changed
            AttachTarget(textBox)
        End Sub

        Public Sub AttachPanel(panel As Panel)
            Detach()
            _panel = panel
            AddHandler panel.Scroll, AddressOf Target_Changed
            AddHandler panel.MouseWheel, AddressOf Target_Changed
            AddHandler panel.ControlAdded, AddressOf Target_Changed
            AddHandler panel.ControlRemoved, AddressOf Target_Changed
            AttachTarget(panel)
        End Sub

        Private Sub AttachTarget(target As Control)
            _target = target
            AddHandler target.Resize, AddressOf Target_Moved
            AddHandler target.LocationChanged, AddressOf Target_Moved
            AddHandler target.VisibleChanged, AddressOf Target_Moved
            AddHandler target.ParentChanged, AddressOf Target_Moved
            PlaceOverTarget()
            SyncBar()
        End Sub

        ''' <summary>Unhooks the target and leaves its parent.</summary>
        Public Sub Detach()
            Try
                If _grid IsNot Nothing Then
                    RemoveHandler _grid.Scroll, AddressOf Target_Changed
                    RemoveHandler _grid.RowsAdded, AddressOf Target_Changed
                    RemoveHandler _grid.RowsRemoved, AddressOf Target_Changed
                    RemoveHandler _grid.RowStateChanged, AddressOf Target_Changed
                    RemoveHandler _grid.MouseWheel, AddressOf Target_Changed
                End If
                If _textBox IsNot Nothing Then
                    RemoveHandler _textBox.TextChanged, AddressOf Target_Changed
                    RemoveHandler _textBox.KeyUp, AddressOf Target_Changed
                    RemoveHandler _textBox.MouseWheel, AddressOf TextBox_MouseWheel
                    RemoveHandler _textBox.MouseUp, AddressOf Target_Changed
                End If
                If _panel IsNot Nothing Then
                    RemoveHandler _panel.Scroll, AddressOf Target_Changed
                    RemoveHandler _panel.MouseWheel, AddressOf Target_Changed
                    RemoveHandler _panel.ControlAdded, AddressOf Target_Changed
                    RemoveHandler _panel.ControlRemoved, AddressOf Target_Changed
                End If
                If _target IsNot Nothing Then
                    RemoveHandler _target.Resize, AddressOf Target_Moved
                    RemoveHandler _target.LocationChanged, AddressOf Target_Moved
                    RemoveHandler _target.VisibleChanged, AddressOf Target_Moved
                    RemoveHandler _target.ParentChanged, AddressOf Target_Moved
                End If
                If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            _grid = Nothing
            _textBox = Nothing
            _panel = Nothing
            _target = Nothing
        End Sub

        ''' <summary>Colours from the theme (UseTheme) or the light defaults.</summary>
        Public Sub ApplyTheme()
            If UseTheme AndAlso Template.IS_DARK_THEME Then
                _thumbColor = Color.FromArgb(90, 90, 90)
                _thumbHoverColor = Color.FromArgb(120, 120, 120)
                _railColor = Color.FromArgb(45, 45, 45)
            Else
                _thumbColor = Color.FromArgb(193, 193, 193)
                _thumbHoverColor = Color.FromArgb(160, 160, 160)
                _railColor = Color.FromArgb(241, 241, 241)
            End If
            If _target IsNot Nothing Then BackColor = _target.BackColor
            Invalidate()
        End Sub

        ''' <summary>Reads the target's scroll position and redraws.</summary>
        Public Sub SyncBar()
            Try
                If _grid IsNot Nothing Then
                    _total = _grid.Rows.GetRowCount(DataGridViewElementStates.Visible)
                    _visible = _grid.DisplayedRowCount(False)
                    _first = VisibleIndexOf(_grid.FirstDisplayedScrollingRowIndex)
                ElseIf _textBox IsNot Nothing Then
                    Dim lineHeight As Integer = Math.Max(1, _textBox.Font.Height)
                    _total = _textBox.GetLineFromCharIndex(_textBox.TextLength) + 1
                    _visible = Math.Max(1, _textBox.ClientSize.Height \ lineHeight)
                    _first = _textBox.GetLineFromCharIndex(_textBox.GetCharIndexFromPosition(New Point(1, 1)))
                ElseIf _panel IsNot Nothing Then
                    _total = _panel.DisplayRectangle.Height
                    _visible = _panel.ClientSize.Height
                    _first = -_panel.AutoScrollPosition.Y
                Else
                    Return
                End If
                If AutoHide Then Visible = _target.Visible AndAlso _total > _visible
                Invalidate()
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Private Function VisibleIndexOf(rowIndex As Integer) As Integer
            If rowIndex < 0 Then Return 0
            Dim n As Integer = 0
            For i As Integer = 0 To rowIndex - 1
                If _grid.Rows(i).Visible Then n += 1
            Next
            Return n
        End Function

        Private Sub ScrollTo(first As Integer)
            Try
                first = Math.Max(0, Math.Min(first, _total - _visible))
                If _grid IsNot Nothing Then
                    Dim n As Integer = 0
                    For i As Integer = 0 To _grid.Rows.Count - 1
                        If Not _grid.Rows(i).Visible Then Continue For
                        If n = first Then
                            _grid.FirstDisplayedScrollingRowIndex = i
                            Exit For
                        End If
                        n += 1
                    Next
                ElseIf _textBox IsNot Nothing Then
                    Dim target As Integer = If(first > _first, Math.Min(_total - 1, first + _visible - 1), first)
                    Dim charIndex As Integer = _textBox.GetFirstCharIndexFromLine(target)
                    If charIndex >= 0 Then
                        _textBox.SelectionStart = charIndex
                        _textBox.SelectionLength = 0
                        _textBox.ScrollToCaret()
                    End If
                ElseIf _panel IsNot Nothing Then
                    _panel.AutoScrollPosition = New Point(-_panel.AutoScrollPosition.X, first)
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            SyncBar()
        End Sub

        Private Function ThumbRect() As Rectangle
            If _total <= 0 OrElse _total <= _visible Then Return Rectangle.Empty
            Dim h As Integer = Math.Max(20, CInt(Height * _visible / _total))
            Dim room As Integer = Height - h
            Dim maxFirst As Integer = Math.Max(1, _total - _visible)
            Dim y As Integer = CInt(room * Math.Min(_first, maxFirst) / maxFirst)
            Dim w As Integer = Math.Min(ThumbWidth, Width)
            Return New Rectangle((Width - w) \ 2, y, w, h)
        End Function

        Private Sub PlaceOverTarget()
            If _target Is Nothing OrElse _target.Parent Is Nothing Then Return
            If Parent IsNot _target.Parent Then _target.Parent.Controls.Add(Me)
            Bounds = New Rectangle(_target.Right - Width, _target.Top, Width, _target.Height)
            Anchor = _target.Anchor
            BringToFront()
            SyncBar()
        End Sub

        Private Sub Target_Changed(sender As Object, e As EventArgs)
            SyncBar()
        End Sub

        Private Sub Target_Moved(sender As Object, e As EventArgs)
            PlaceOverTarget()
        End Sub

        Private Sub TextBox_MouseWheel(sender As Object, e As MouseEventArgs)
            ' With its scroll bars off the text box no longer scrolls on the wheel by itself.
            SyncBar()
            ScrollTo(_first - Math.Sign(e.Delta) * 3)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim thumb As Rectangle = ThumbRect()
            If ShowTrackRail AndAlso Not thumb.IsEmpty Then
                Using br As New SolidBrush(_railColor)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(thumb.X, 0, thumb.Width, Height), br, thumb.Width \ 2)
                End Using
            End If
            If Not thumb.IsEmpty Then
                Using br As New SolidBrush(If(_hover OrElse _dragging, _thumbHoverColor, _thumbColor))
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, thumb, br, thumb.Width \ 2)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim thumb As Rectangle = ThumbRect()
            If thumb.IsEmpty OrElse e.Button <> MouseButtons.Left Then Return
            If e.Y >= thumb.Top AndAlso e.Y < thumb.Bottom Then
                _dragging = True
                _dragOffset = e.Y - thumb.Top
            Else
                ' A click on the track pages up or down.
                ScrollTo(If(e.Y < thumb.Top, _first - _visible, _first + _visible))
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not _dragging Then Return
            Dim thumb As Rectangle = ThumbRect()
            Dim room As Integer = Height - thumb.Height
            If room <= 0 Then Return
            Dim y As Integer = Math.Max(0, Math.Min(room, e.Y - _dragOffset))
            ScrollTo(CInt(y / room * (_total - _visible)))
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            _dragging = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            _hover = True
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            _hover = False
            Invalidate()
        End Sub
    End Class
End Namespace
