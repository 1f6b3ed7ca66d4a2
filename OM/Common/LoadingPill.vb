Imports OM.Common.Func
Imports System.Drawing.Drawing2D

Namespace Common
''' <summary>
''' Pill loading bo tròn hai đầu với vòng quay đều và dòng caption, vẽ toàn
''' bộ bằng code, không ảnh.
''' <para>
''' Thả vào control cha (host); pill tự đặt vị trí theo <see cref="Placement"/>
''' mỗi khi host đổi kích thước hoặc pill hiện lại. Không nhận focus/tab;
''' WM_NCHITTEST trả HTTRANSPARENT để click xuyên qua xuống bên dưới.
''' Theme bằng <see cref="ApplyTheme"/>.
''' </para>
''' </summary>
Public Class LoadingPill
    Inherits System.Windows.Forms.Control

    ''' <summary> Chiều cao pill (px). </summary>
    Public Const PILL_HEIGHT As Integer = 32
    Private Const RING_SIZE As Integer = 14
    Private Const RING_WIDTH As Single = 2F
    Private Const ARC_SWEEP As Single = 90F      ' cung chạy ~1/4 vòng
    Private Const PAD_LEFT As Integer = 12
    Private Const PAD_RIGHT As Integer = 16
    Private Const RING_GAP As Integer = 8
    Private Const BOTTOM_GAP As Integer = 16     ' neo đáy cách mép host
    Private Const FRAME_MS As Integer = 40       ' ~25 fps
    ''' <summary> Độ quay mỗi frame — ~1 vòng trong ~1 giây. </summary>
    Private Const DEGREES_PER_FRAME As Single = 14.4F

    ''' <summary>The report rows' font (Segoe UI 9), in which the caption is measured and drawn.</summary>
    Private Shared ReadOnly ROW_FONT As New Font("Segoe UI", 9.0F)

    Private Const MEASURE_FLAGS As TextFormatFlags =
        TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding

    ''' <summary>Chọn vị trí pill trong host.</summary>
    Public Enum PillPlacement
        ''' <summary>Neo đáy-giữa host (mặc định).</summary>
        BottomCenter
        ''' <summary>Canh giữa host (dọc + ngang).</summary>
        Center
        ''' <summary>Anchored to the host's bottom-right corner, EdgeGap from both edges.</summary>
        BottomRight
    End Enum

    Private WithEvents _timer As Timer
    ''' <summary>
    ''' -90 degrees puts the arc's start at twelve o'clock.
    ''' </summary>
    Private _angle As Single = -90F
    Private _host As Control
    Private _placement As PillPlacement = PillPlacement.BottomCenter

    ''' <summary>
    ''' Vị trí pill trong host. Mặc định <see cref="PillPlacement.BottomCenter"/>.
    ''' </summary>
    Public Property Placement As PillPlacement
        Get
            Return _placement
        End Get
        Set
            If _placement = Value Then Exit Property
            _placement = Value
            PlaceInHost()
        End Set
    End Property

    ''' <summary>Gap in pixels between the pill and the host's bottom (and right) edge.</summary>
    Public Property EdgeGap As Integer = BOTTOM_GAP

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        ' Selectable is turned off so the pill never takes focus.
        SetStyle(ControlStyles.Selectable, False)
        BackColor = Color.Transparent
        TabStop = False

        _timer = New Timer()
        _timer.Interval = FRAME_MS
        ' No parent exists yet, so only the size is set here and PlaceInHost returns early.
        FitToText()
    End Sub

    ''' <summary>Vẽ lại theo màu hiện tại của CommonCardStyle.</summary>
    Public Sub ApplyTheme()
        Invalidate()
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        FitToText()
        Invalidate()
    End Sub

    ''' <summary>Khi scale theo DPI, không co giãn theo factor mà đo lại
    ''' kích thước theo text.</summary>
    Protected Overrides Sub ScaleControl(ByVal factor As SizeF,
                                         ByVal specified As BoundsSpecified)
        ' Base scaling is skipped, so neither size nor location is scaled by the factor; width
        ' follows the measured text and the height stays 32.
        FitToText()
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        ' The previous host is unhooked first so its resizes no longer move this pill.
        If _host IsNot Nothing Then RemoveHandler _host.SizeChanged, AddressOf OnHostSizeChanged
        _host = Parent
        If _host IsNot Nothing Then AddHandler _host.SizeChanged, AddressOf OnHostSizeChanged
        PlaceInHost()
    End Sub

    Private Sub OnHostSizeChanged(sender As Object, e As EventArgs)
        PlaceInHost()
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' The timer is Nothing after Dispose.
        If _timer Is Nothing Then Exit Sub
        If Visible Then
            ' Host có thể đổi khi pill ẩn → đặt lại vị trí lúc xuất hiện.
            PlaceInHost()
            If Not _timer.Enabled Then _timer.Start()
        Else
            _timer.Stop()
        End If
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        ' Mod keeps the angle under 360; starting from -90, the seventh frame gives 10.8.
        _angle = (_angle + DEGREES_PER_FRAME) Mod 360F
        ' Only the ring box, grown by 2 px to cover the 2 px pen and antialiasing, is repainted
        ' each frame.
        Invalidate(Rectangle.Inflate(Rectangle.Round(RingBounds()), 2, 2))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_NCHITTEST trả HTTRANSPARENT để click xuyên qua pill.
        If m.Msg = &H84 Then
            m.Result = New IntPtr(-1)
            Exit Sub
        End If
        ' With HTTRANSPARENT, mouse input goes to the window underneath, so the pill itself never
        ' sees hover or click events.
        MyBase.WndProc(m)
    End Sub

#Region " Layout "

    ''' <summary>Rộng control khớp text caption cùng vòng quay + đệm hai đầu.</summary>
    Private Sub FitToText()
        Try
            ' A 100 px caption gives a width of 12 + 14 + 8 + 100 + 16 = 150 and a height of 32.
            Dim textWidth = TextRenderer.MeasureText(If(Me.Text, String.Empty),
                                                     ROW_FONT,
                                                     Size.Empty,
                                                     MEASURE_FLAGS).Width
            Size = New Size(PAD_LEFT + RING_SIZE + RING_GAP + textWidth + PAD_RIGHT,
                            PILL_HEIGHT)
            ' The width just changed, so the horizontal centring is recomputed.
            PlaceInHost()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Theo <see cref="Placement"/>: BottomCenter neo đáy-giữa,
    ''' Center canh giữa dọc + ngang, trong DisplayRectangle của host.</summary>
    Private Sub PlaceInHost()
        Try
            If _host Is Nothing Then Exit Sub
            Dim area = _host.DisplayRectangle
            Dim y As Integer
            If _placement = PillPlacement.Center Then
                ' A 300 px high area places the top at 134; a host shorter than the pill pins it
                ' to the area top.
                y = area.Top + Math.Max(0, (area.Height - Height) \ 2)
            Else
                ' The bottom edge sits EdgeGap (16 px by default) above the area bottom, but never
                ' above the area top.
                y = Math.Max(area.Top, area.Bottom - Height - EdgeGap)
            End If
            If _placement = PillPlacement.BottomRight Then
                Location = New Point(Math.Max(area.Left, area.Right - Width - EdgeGap), y)
                Exit Sub
            End If
            ' A host narrower than the pill pins it to the area's left edge.
            Location = New Point(area.Left + Math.Max(0, (area.Width - Width) \ 2), y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Hình hộp của vòng quay — khớp OnPaint, dùng chung để giới
    ''' hạn vùng invalidate mỗi frame.</summary>
    Private Function RingBounds() As RectangleF
        Dim r As Single = 1.0F
        ' At height 32 this is (32 - 1 - 14) / 2 = 8.5, giving a ring box of (13, 9.5, 12, 12);
        ' the 1 px inset keeps the 2 px pen inside the 14 px ring square.
        Dim ringTop = CSng(Height - 1 - RING_SIZE) / 2
        Return New RectangleF(PAD_LEFT + r,
                              ringTop + r,
                              RING_SIZE - 2,
                              RING_SIZE - 2)
    End Function

#End Region

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            Dim g = e.Graphics
            ' Below 3 px there is no room for the outline.
            If Width <= 2 OrElse Height <= 2 Then Exit Sub

            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Hình pill hai đầu tròn, nền + viền mảnh.
            Using path = PillPath(New RectangleF(0.5F, 0.5F,
                                                 Width - 1.5F,
                                                 Height - 1.5F))
                Using br As New SolidBrush(CommonCardStyle.CardBackColor)
                    g.FillPath(br, path)
                End Using
                Using pen As New Pen(CommonCardStyle.CardBorderColor, 1.0F)
                    g.DrawPath(pen, path)
                End Using
            End Using

            ' Nền vòng: ring đầy mờ, cung xanh chạy trên đó.
            Dim ringRect = RingBounds()
            Using trackPen As New Pen(CommonCardStyle.TrackColor, RING_WIDTH)
                g.DrawEllipse(trackPen, ringRect)
            End Using
            Using arcPen As New Pen(Common.Template.SELECT_BLUE_COLOR, RING_WIDTH)
                arcPen.StartCap = LineCap.Round
                arcPen.EndCap = LineCap.Round
                g.DrawArc(arcPen, ringRect, _angle, ARC_SWEEP)
            End Using

            ' Caption trong phần sau vòng quay; EndEllipsis để
            ' tin dài không phá pill.
            g.SmoothingMode = SmoothingMode.Default
            ' The text box is 2 px wider than the measured caption, because Width minus 34 minus
            ' 16 plus 2 equals the measured width plus 2.
            Dim tx As Integer = PAD_LEFT + RING_SIZE + RING_GAP
            TextRenderer.DrawText(g, Me.Text, ROW_FONT,
                                  New Rectangle(tx, 0, Width - tx - PAD_RIGHT + 2, Height - 1),
                                  CommonCardStyle.FigureColor, Color.Transparent,
                                  TextFormatFlags.EndEllipsis Or
                                  TextFormatFlags.NoPrefix Or
                                  TextFormatFlags.SingleLine Or
                                  TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.NoPadding)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function PillPath(ByVal r As RectangleF) As GraphicsPath
        Dim p As New GraphicsPath()
        ' Both ends are half circles with a diameter equal to the height; a proper pill needs
        ' width of at least height, and FitToText always gives 50 or more against 32.
        Dim d = r.Height
        p.AddArc(r.X, r.Y, d, d, 90F, 180F)
        p.AddArc(r.Right - d, r.Y, d, d, 270F, 180F)
        p.CloseFigure()
        Return p
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Unhooking the host stops it from calling into this pill after disposal.
        If disposing Then
            If _timer IsNot Nothing Then
                _timer.Stop()
                _timer.Dispose()
                _timer = Nothing
            End If
            If _host IsNot Nothing Then
                RemoveHandler _host.SizeChanged, AddressOf OnHostSizeChanged
                _host = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
