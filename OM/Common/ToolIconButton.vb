Imports OM.Common.Func
Imports System.Drawing.Drawing2D

Namespace Common
''' <summary>
''' Nút hành động nhỏ không nền, chỉ vẽ icon bằng nét mảnh (tải xuống /
''' chạy lại / quay lại / đóng / tài liệu). Màu nét theo trạng thái: hover
''' sáng lên, đang bật tô xanh, disabled xám.
''' </summary>
Public Class ToolIconButton
    Inherits System.Windows.Forms.Control

    ''' <summary>Kích thước cố định vùng bấm (px, vuông).</summary>
    Public Const BUTTON_SIZE As Integer = 28
    ''' <summary>
    ''' Stroke width scales against this base size: a 30 px glyph gets a 1.4 * 30 / 15 = 2.8 px pen.
    ''' </summary>
    Private Const DEFAULT_GLYPH_SIZE As Integer = 15
    Private Const DEFAULT_STROKE As Single = 1.4F

    Public Enum IconKind
        Download
        Refresh
        Back
        Close
        Files
        SearchMark
        AdvancedOpen
        AdvancedClose
        FilterGallery
        Print
        Delete
    End Enum

    Private _kind As IconKind = IconKind.Download
    Private _hover As Boolean = False
    Private _isOn As Boolean = False
    Private _shown As Boolean = True
    Private _glyphSize As Integer = DEFAULT_GLYPH_SIZE

    ''' <summary>Loại icon vẽ. Đổi loại → vẽ lại.</summary>
    Public Property Kind As IconKind
        Get
            Return _kind
        End Get
        Set
            _kind = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Kích thước glyph (px). Mặc định 15, tối thiểu 8.
    ''' </summary>
    Public Property GlyphSize As Integer
        Get
            Return _glyphSize
        End Get
        Set
            ' Values below 8 are raised to 8, and an unchanged value does not repaint.
            If Value < 8 Then Value = 8
            If _glyphSize <> Value Then
                _glyphSize = Value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Trạng thái "bật/đang hoạt động" — giữ nền highlight + nét xanh cho tới
    ''' khi tắt. Đổi giá trị là vẽ lại.
    ''' </summary>
    Public Property IsOn As Boolean
        Get
            Return _isOn
        End Get
        Set
            If _isOn <> Value Then
                _isOn = Value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Giá trị hiện/ẩn được gán gần nhất cho chính nút này.
    ''' </summary>
    Public ReadOnly Property Shown As Boolean
        Get
            Return _shown
        End Get
    End Property

#Region " Gắn nút icon thay nhãn "

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        ' Visible reads false whenever a parent is hidden, so this flag keeps the button's own
        ' last requested value.
        _shown = value
        MyBase.SetVisibleCore(value)
    End Sub

    ''' <summary>
    ''' Tạo một ToolIconButton đặt vào host (mặc định là control cha của nhãn),
    ''' xóa hình/chữ của nhãn và thu nhãn về kích thước 0. Nút chuyển click sang
    ''' nhãn và theo trạng thái hiện/bật của nhãn.
    ''' </summary>
    Public Shared Function Attach(ByVal source As LabelEx,
                                  ByVal kind As ToolIconButton.IconKind,
                                  Optional ByVal host As System.Windows.Forms.Control = Nothing) _
                            As ToolIconButton
        ' No button is created when the label is missing or has no parent to host it.
        If source Is Nothing OrElse source.Parent Is Nothing Then Return Nothing
        If host Is Nothing Then host = source.Parent

        Dim btn As New ToolIconButton
        btn.Kind = kind
        ' The button sits in front of the host's other controls and gets the fixed 28 x 28 size
        ' from the constructor; it is not positioned here.
        host.Controls.Add(btn)
        btn.BringToFront()

        ' Nhãn không còn hình/chữ, kích thước 0; nút thay nó nhận thao tác.
        source.Image = Nothing
        source.NormalImg = Nothing
        source.SelectedImg = Nothing
        source.Text = String.Empty
        ' The label stays in its parent at zero size and keeps the Visible and Enabled state that
        ' the button mirrors below.
        source.Size = New System.Drawing.Size(0, 0)

        ' Clicks on the button are raised as the label's own Click, so the label's existing
        ' handlers keep working.
        AddHandler btn.Click, Sub() source.RaiseClick()
        ' Only visibility and enabled state follow the label; IsOn is not linked and must be set
        ' on the returned button.
        AddHandler source.VisibleChanged, Sub() btn.Visible = source.Visible
        AddHandler source.EnabledChanged, Sub() btn.Enabled = source.Enabled

        ' The handlers fire only on later changes, so the label's current state is copied once
        ' here.
        btn.Visible = source.Visible
        btn.Enabled = source.Enabled
        Return btn
    End Function

#End Region

    ''' <summary>Redraws in the theme's current colours (they are read while painting).</summary>
    Public Sub ApplyTheme()
        Invalidate()
    End Sub

    Public Sub New()
        Me.Size = New System.Drawing.Size(BUTTON_SIZE, BUTTON_SIZE)
        Me.Cursor = System.Windows.Forms.Cursors.Hand
        Me.TabStop = False
        Me.SetStyle(ControlStyles.UserPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.SupportsTransparentBackColor Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer, True)
        Me.BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)
        Me.Cursor = If(Me.Enabled, System.Windows.Forms.Cursors.Hand, System.Windows.Forms.Cursors.Default)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        _hover = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics

            ' One pixel is taken off so the filled circle stays inside the client area; a size of
            ' 0 or 1 draws nothing.
            Dim cxy = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            If cxy.Width <= 0 OrElse cxy.Height <= 0 Then Exit Sub

            ' IsOn takes precedence over hover for the background, and a disabled button gets no
            ' background at all.
            If Me.Enabled AndAlso (_hover OrElse _isOn) Then
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using br As New SolidBrush(If(_isOn,
                                              CommonCardStyle.CardSelectedBackColor,
                                              CommonCardStyle.RowHoverBackColor))
                    g.FillEllipse(br, cxy)
                End Using
                g.SmoothingMode = SmoothingMode.Default
            End If

            ' Colour precedence is disabled, then on, then hover, then idle.
            Dim clr As Color
            If Not Me.Enabled Then
                clr = CommonCardStyle.RailColor
            ElseIf _isOn Then
                clr = Common.Template.SELECT_BLUE_COLOR
            Else
                clr = If(_hover, Common.Template.FORE_COLOR, CommonCardStyle.CaptionColor)
            End If

            ' Khung glyph căn giữa vùng bấm.
            Dim box As New Rectangle((Me.Width - _glyphSize) \ 2,
                                     (Me.Height - _glyphSize) \ 2,
                                     _glyphSize, _glyphSize)

            g.SmoothingMode = SmoothingMode.AntiAlias
            Using pen As New Pen(clr, DEFAULT_STROKE * _glyphSize / DEFAULT_GLYPH_SIZE)
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                pen.LineJoin = LineJoin.Round

                Select Case _kind
                    Case IconKind.Refresh
                        DrawRefresh(g, pen, box)
                    Case IconKind.Back
                        DrawBack(g, pen, box)
                    Case IconKind.Close
                        DrawClose(g, pen, box)
                    Case IconKind.Files
                        DrawFiles(g, pen, box)
                    Case IconKind.SearchMark
                        DrawSearch(g, pen, box)
                    Case IconKind.AdvancedOpen
                        DrawChevron(g, pen, box, True)
                    Case IconKind.AdvancedClose
                        DrawChevron(g, pen, box, False)
                    Case IconKind.FilterGallery
                        DrawFilter(g, pen, box)
                    Case IconKind.Print
                        DrawPrint(g, pen, box)
                    Case IconKind.Delete
                        DrawDelete(g, pen, box)
                    ' Download is also drawn for any value outside the defined kinds.
                    Case Else
                        DrawDownload(g, pen, box)
                End Select
            End Using
            g.SmoothingMode = SmoothingMode.Default

        Catch ex As Exception
            ' Paint errors are logged instead of being thrown out of OnPaint.
            LogData(ex)
        End Try
    End Sub

    ' Mũi tên tải xuống trên khay. Tọa độ theo lưới 16 x 16 của glyph.
    Private Shared Sub DrawDownload(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        ' Glyph coordinates are in sixteenths of the box; a 15 px glyph gives 0.9375 px per unit.
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y

        ' Thân mũi tên.
        g.DrawLine(pen, x + 8 * u, y + 2 * v, x + 8 * u, y + 10 * v)
        ' Đầu mũi tên chữ V.
        g.DrawLine(pen, x + 5 * u, y + 7.4F * v, x + 8 * u, y + 10.4F * v)
        g.DrawLine(pen, x + 8 * u, y + 10.4F * v, x + 11 * u, y + 7.4F * v)
        ' Khay.
        g.DrawLine(pen, x + 2.6F * u, y + 11.4F * v, x + 2.6F * u, y + 13.4F * v)
        g.DrawLine(pen, x + 2.6F * u, y + 13.4F * v, x + 13.4F * u, y + 13.4F * v)
        g.DrawLine(pen, x + 13.4F * u, y + 13.4F * v, x + 13.4F * u, y + 11.4F * v)
    End Sub

    ' Mũi tên quay lại (back).
    Private Shared Sub DrawBack(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y

        g.DrawLine(pen, x + 13 * u, y + 8 * v, x + 3.4F * u, y + 8 * v)
        g.DrawLine(pen, x + 7.6F * u, y + 3.8F * v, x + 3.4F * u, y + 8 * v)
        g.DrawLine(pen, x + 3.4F * u, y + 8 * v, x + 7.6F * u, y + 12.2F * v)
    End Sub

    ' Dấu X (close).
    Private Shared Sub DrawClose(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y

        g.DrawLine(pen, x + 4.2F * u, y + 4.2F * v, x + 11.8F * u, y + 11.8F * v)
        g.DrawLine(pen, x + 11.8F * u, y + 4.2F * v, x + 4.2F * u, y + 11.8F * v)
    End Sub

    ' Biểu tượng tài liệu: trang gấp góc với hai dòng chữ.
    Private Shared Sub DrawFiles(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y

        g.DrawLine(pen, x + 9.6F * u, y + 2.4F * v, x + 4 * u, y + 2.4F * v)
        g.DrawLine(pen, x + 4 * u, y + 2.4F * v, x + 4 * u, y + 13.6F * v)
        g.DrawLine(pen, x + 4 * u, y + 13.6F * v, x + 12 * u, y + 13.6F * v)
        g.DrawLine(pen, x + 12 * u, y + 13.6F * v, x + 12 * u, y + 4.8F * v)
        g.DrawLine(pen, x + 9.6F * u, y + 2.4F * v, x + 12 * u, y + 4.8F * v)
        g.DrawLine(pen, x + 9.6F * u, y + 2.4F * v, x + 9.6F * u, y + 4.8F * v)
        g.DrawLine(pen, x + 9.6F * u, y + 4.8F * v, x + 12 * u, y + 4.8F * v)
        g.DrawLine(pen, x + 6.2F * u, y + 8.4F * v, x + 9.8F * u, y + 8.4F * v)
        g.DrawLine(pen, x + 6.2F * u, y + 10.8F * v, x + 9.8F * u, y + 10.8F * v)
    End Sub

    ' Vòng tròn hở + đầu mũi tên (= reload).
    Private Shared Sub DrawRefresh(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16

        ' Cung chừa khe ở góc trên-phải.
        Dim arcRc As New RectangleF(box.X + 3 * u, box.Y + 3 * v, 10 * u, 10 * v)
        ' GDI+ angles run clockwise from three o'clock, so the arc starts at -35 degrees and ends
        ' at 265 degrees, leaving a 60 degree gap near the top right.
        g.DrawArc(pen, arcRc, -35, 300)

        ' Đầu mũi tên ở đầu cung.
        Dim x As Single = box.X
        Dim y As Single = box.Y
        ' The two strokes form a corner near the arc's -35 degree end, which is at about (12.1,
        ' 5.1) on the grid.
        g.DrawLine(pen, x + 13.2F * u, y + 2.4F * v, x + 13.2F * u, y + 5.4F * v)
        g.DrawLine(pen, x + 13.2F * u, y + 5.4F * v, x + 10.2F * u, y + 5.4F * v)
    End Sub

    ' Magnifier: a ring with a handle to the bottom right.
    Private Shared Sub DrawSearch(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        g.DrawEllipse(pen, box.X + 2.6F * u, box.Y + 2.6F * v, 8 * u, 8 * v)
        g.DrawLine(pen, box.X + 9.6F * u, box.Y + 9.6F * v, box.X + 13.4F * u, box.Y + 13.4F * v)
    End Sub

    ' Chevron: pointing down opens the advanced options, pointing up closes them.
    Private Shared Sub DrawChevron(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle, ByVal down As Boolean)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim tipY As Single = If(down, 10.6F, 5.4F)
        Dim armY As Single = If(down, 5.4F, 10.6F)
        g.DrawLine(pen, box.X + 3.4F * u, box.Y + armY * v, box.X + 8 * u, box.Y + tipY * v)
        g.DrawLine(pen, box.X + 8 * u, box.Y + tipY * v, box.X + 12.6F * u, box.Y + armY * v)
    End Sub

    ' Funnel.
    Private Shared Sub DrawFilter(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y
        g.DrawPolygon(pen, New PointF() {
            New PointF(x + 2.6F * u, y + 3 * v), New PointF(x + 13.4F * u, y + 3 * v),
            New PointF(x + 9.2F * u, y + 8.4F * v), New PointF(x + 9.2F * u, y + 13.2F * v),
            New PointF(x + 6.8F * u, y + 11.8F * v), New PointF(x + 6.8F * u, y + 8.4F * v)})
    End Sub

    ' Printer: paper tray on top, body, and the printed sheet below.
    Private Shared Sub DrawPrint(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y
        g.DrawRectangle(pen, x + 5 * u, y + 2.4F * v, 6 * u, 3.6F * v)
        g.DrawRectangle(pen, x + 2.4F * u, y + 6 * v, 11.2F * u, 5 * v)
        g.DrawRectangle(pen, x + 5 * u, y + 9.4F * v, 6 * u, 4.2F * v)
    End Sub

    ' Waste bin: lid with handle and a tapered body.
    Private Shared Sub DrawDelete(ByVal g As Graphics, ByVal pen As Pen, ByVal box As Rectangle)
        Dim u As Single = box.Width / 16
        Dim v As Single = box.Height / 16
        Dim x As Single = box.X
        Dim y As Single = box.Y
        g.DrawLine(pen, x + 2.8F * u, y + 4.2F * v, x + 13.2F * u, y + 4.2F * v)
        g.DrawLine(pen, x + 6.4F * u, y + 4.2F * v, x + 6.4F * u, y + 2.6F * v)
        g.DrawLine(pen, x + 6.4F * u, y + 2.6F * v, x + 9.6F * u, y + 2.6F * v)
        g.DrawLine(pen, x + 9.6F * u, y + 2.6F * v, x + 9.6F * u, y + 4.2F * v)
        g.DrawPolygon(pen, New PointF() {
            New PointF(x + 4 * u, y + 4.2F * v), New PointF(x + 12 * u, y + 4.2F * v),
            New PointF(x + 11.2F * u, y + 13.6F * v), New PointF(x + 4.8F * u, y + 13.6F * v)})
    End Sub
End Class
End Namespace
