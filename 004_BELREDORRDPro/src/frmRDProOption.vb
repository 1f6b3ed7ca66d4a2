' A borderless popup that offers "share my screen" or "view their screen", with an allow-control
' checkbox, and reports the pick through events. The one-to-one constructor enables both options
' from the online flag. The group constructor hides the view option and shrinks the form. On load
' it first asks the system for rounded corners and falls back to a clipping region, then applies
' theme colours. A pick sets _optionChosen before the form hides, so only dismissal (focus loss or
' Escape) raises OnClose.
Imports OM.Common
Imports System.Runtime.InteropServices

Public Class frmRDProOption

    ''' <summary>
    ''' Attribute id and value passed to DwmSetWindowAttribute to request rounded corners.
    ''' CornerRadius is used as each arc's bounding-box size, so the drawn curve radius is half of
    ''' it.
    ''' </summary>
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    Private Const DWMWCP_ROUND As Integer = 2
    Private Const CornerRadius As Integer = 5

    ''' <summary>
    ''' The result is an HRESULT, where zero means success. cbAttribute is the byte size of
    ''' pvAttribute.
    ''' </summary>
    <DllImport("dwmapi.dll")> _
    Private Shared Function DwmSetWindowAttribute(
        ByVal hwnd As IntPtr,
        ByVal attribute As Integer,
        ByRef pvAttribute As Integer,
        ByVal cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' When true, the system rounds the window, so ApplyRoundedRegion does nothing and Paint draws
    ''' a square border.
    ''' </summary>
    Private _dwmRoundedActive As Boolean = False
    ''' <summary>
    ''' Set before Hide in both click handlers so the Deactivate caused by hiding stays silent. It
    ''' is never reset, so after a pick no dismissal raises OnClose.
    ''' </summary>
    Private _optionChosen As Boolean = False

    ''' <summary>
    ''' Set only by the group constructor. ApplyGroupLabels reads _isGroup.
    ''' </summary>
    Private _isGroup As Boolean = False
    Private _groupName As String = String.Empty
    Private _hasJoinableOffer As Boolean = False
    Private _hostName As String = String.Empty

    Public Event OnShareMyScreen(allowControl As Boolean)
    Public Event OnViewTheirScreen(allowControl As Boolean)
    Public Event OnClose()

#Region "New"
    Public Sub New(useronline As Boolean)
        InitializeComponent()

        ' Double-buffered user painting with ResizeRedraw repaints the whole form on each resize,
        ' so the border drawn in Paint follows the new size without flicker.
        Me.SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.UserPaint, True)

        Me.UpdateStyles()

        ' Offline disables both options. The click and hover handlers check Enabled and ignore
        ' disabled labels.
        lblShareMyScreen.Enabled = useronline
        lblViewTheirScreen.Enabled = useronline
    End Sub

    ''' <summary>
    ''' Chains to the first constructor, then overrides the share state. It moves the checkbox 10px
    ''' below the share label and ends the client height 14px below the checkbox, closing the gap
    ''' left by the hidden view option.
    ''' </summary>
    Public Sub New(anyoneOnline As Boolean, groupName As String, hasJoinableOffer As Boolean, hostName As String)
        Me.New(anyoneOnline)

        _isGroup = True
        _groupName = If(groupName, String.Empty)
        _hasJoinableOffer = hasJoinableOffer
        _hostName = If(hostName, String.Empty)

        lblShareMyScreen.Enabled = anyoneOnline
        lblViewTheirScreen.Visible = False
        chkAllowControl.Top = lblShareMyScreen.Bottom + 10
        ClientSize = New Size(ClientSize.Width, chkAllowControl.Bottom + 14)
    End Sub

#End Region

#Region "Theme"
    Private Sub ApplyTheme()
        Try
            Me.BackColor = Template.BACKGROUND_COLOR
            lblTitle.ForeColor = Template.FORE_COLOR
            chkAllowControl.ForeColor = Template.FORE_COLOR

            ApplyButtonStyle(lblShareMyScreen, False)
            ApplyButtonStyle(lblViewTheirScreen, False)

            Invalidate()
        Catch ex As Exception
            RdProLog.Write("ApplyTheme", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover uses the row-selection background, and the rest state uses the left-menu colour.
    ''' Border and text colours are the same in both states.
    ''' </summary>
    Private Shared Sub ApplyButtonStyle(btn As RoundedLabel, hover As Boolean)
        If btn Is Nothing Then Exit Sub

        btn.BorderColor = Template.PANEL_SPLIT_COLOR

        If hover Then
            btn.FillColor = Template.ROW_SEL_BG_COLOR
        Else
            btn.FillColor = Template.LEFT_MENU_COLOR
        End If

        btn.ForeColor = Template.FORE_COLOR
        btn.Invalidate()
    End Sub

    Private Function BorderColorForTheme() As Color
        Return Template.PANEL_SPLIT_COLOR
    End Function

#End Region

#Region "Form Events"
    ''' <summary>
    ''' The DWM attempt must run before ApplyRoundedRegion, because that method skips when
    ''' _dwmRoundedActive is set. Load runs after the handle exists, so the IsHandleCreated check
    ''' passes here.
    ''' </summary>
    Private Sub frmRDProOption_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            TryEnableDwmRoundedCorners()
            ApplyRoundedRegion()
            ApplyTheme()
            ApplyGroupLabels()
        Catch ex As Exception
            RdProLog.Write("frmRDProOption_Load", ex)
        End Try
    End Sub

    Private Sub ApplyGroupLabels()
        If Not _isGroup Then Return

        lblShareMyScreen.Text = "Share my screen"
    End Sub

    Private Sub lblShareMyScreen_Click(sender As Object, e As EventArgs) Handles lblShareMyScreen.Click
        Try
            If Not lblShareMyScreen.Enabled Then Exit Sub
            _optionChosen = True
            Dim allowControl As Boolean = chkAllowControl.Checked
            ' Hiding before raising the event means handlers run with the popup already gone. The
            ' resulting Deactivate sees _optionChosen and does not raise OnClose.
            Me.Hide()
            RaiseEvent OnShareMyScreen(allowControl)
        Catch ex As Exception
            RdProLog.Write("lblShareMyScreen_Click", ex)
        End Try
    End Sub

    Private Sub lblViewTheirScreen_Click(sender As Object, e As EventArgs) Handles lblViewTheirScreen.Click
        Try
            If Not lblViewTheirScreen.Enabled Then Exit Sub
            _optionChosen = True
            Dim allowControl As Boolean = chkAllowControl.Checked
            Me.Hide()
            RaiseEvent OnViewTheirScreen(allowControl)
        Catch ex As Exception
            RdProLog.Write("lblViewTheirScreen_Click", ex)
        End Try
    End Sub

    Private Sub lblShareMyScreen_MouseEnter(sender As Object, e As EventArgs) Handles lblShareMyScreen.MouseEnter
        If lblShareMyScreen.Enabled Then
            ApplyButtonStyle(lblShareMyScreen, True)
        End If
    End Sub

    ''' <summary>
    ''' Resets the style even when disabled, which simply restores the rest colours.
    ''' </summary>
    Private Sub lblShareMyScreen_MouseLeave(sender As Object, e As EventArgs) Handles lblShareMyScreen.MouseLeave
        ApplyButtonStyle(lblShareMyScreen, False)
    End Sub

    Private Sub lblViewTheirScreen_MouseEnter(sender As Object, e As EventArgs) Handles lblViewTheirScreen.MouseEnter
        If lblViewTheirScreen.Enabled Then
            ApplyButtonStyle(lblViewTheirScreen, True)
        End If
    End Sub

    Private Sub lblViewTheirScreen_MouseLeave(sender As Object, e As EventArgs) Handles lblViewTheirScreen.MouseLeave
        ApplyButtonStyle(lblViewTheirScreen, False)
    End Sub

    ''' <summary>
    ''' Clicking anywhere outside dismisses the popup. OnClose is raised only when no option was
    ''' picked.
    ''' </summary>
    Private Sub frmRDProOption_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Me.Hide()
        If Not _optionChosen Then
            RaiseEvent OnClose()
        End If
    End Sub

    Private Sub frmRDProOption_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' Hiding the active form raises Deactivate, which already reports the dismissal.
            Dim wasActive As Boolean = Form.ActiveForm Is Me
            Me.Hide()
            ' If the form was not active, no Deactivate will follow the Hide, so OnClose has to be
            ' raised here instead.
            If Not wasActive AndAlso Not _optionChosen Then
                RaiseEvent OnClose()
            End If
        End If
    End Sub

#End Region

#Region "Window Shape / Borders"
    Private Sub TryEnableDwmRoundedCorners()
        Try
            If Not IsHandleCreated Then Exit Sub

            Dim pref = DWMWCP_ROUND
            ' Where the system rejects the attribute, the nonzero result leaves the flag false and
            ' the region fallback applies.
            Dim hr = DwmSetWindowAttribute(Me.Handle, DWMWA_WINDOW_CORNER_PREFERENCE, pref, 4)
            If hr = 0 Then
                _dwmRoundedActive = True

                ' Removes a region set earlier so it does not clip the system-rounded window.
                If Me.Region IsNot Nothing Then
                    Me.Region.Dispose()
                    Me.Region = Nothing
                End If
            End If

        Catch ex As Exception
            RdProLog.Write("TryEnableDwmRoundedCorners", ex)
        End Try
    End Sub

    Private Sub ApplyRoundedRegion()
        If _dwmRoundedActive Then Exit Sub
        ' A zero-size client area, such as a minimized form, has nothing to clip.
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub

        Dim r As New Rectangle(0, 0, ClientSize.Width, ClientSize.Height)

        Using path As New System.Drawing.Drawing2D.GraphicsPath()
            ' Four quarter arcs go clockwise from the top-left at angles 180, 270, 0 and 90.
            ' CloseAllFigures joins them with straight edges. On a 200x100 form, the top-right arc
            ' box starts at x=195, y=0.
            path.AddArc(r.X, r.Y, CornerRadius, CornerRadius, 180, 90)
            path.AddArc(r.Right - CornerRadius, r.Y, CornerRadius, CornerRadius, 270, 90)
            path.AddArc(r.Right - CornerRadius, r.Bottom - CornerRadius, CornerRadius, CornerRadius, 0, 90)
            path.AddArc(r.X, r.Bottom - CornerRadius, CornerRadius, CornerRadius, 90, 90)
            path.CloseAllFigures()

            ' The previous region is disposed before replacement to release its GDI resources.
            If Me.Region IsNot Nothing Then Me.Region.Dispose()
            Me.Region = New Drawing.Region(path)
        End Using

        Me.Invalidate()
    End Sub

    Private Sub frmRDProOption_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ApplyRoundedRegion()
    End Sub

    Private Sub frmRDProOption_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' Subtracting one keeps the right and bottom border lines inside the client area. Inset
        ' pen alignment also keeps the stroke within the rectangle.
        Dim borderRect As New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

        Using pen As New Pen(BorderColorForTheme(), 1)
            pen.Alignment = Drawing2D.PenAlignment.Inset

            ' The system clips the corners here, so a plain rectangle is enough.
            If _dwmRoundedActive Then
                e.Graphics.DrawRectangle(pen, borderRect)

            Else
                ' Uses the same arc layout as ApplyRoundedRegion, one pixel smaller, so the
                ' outline sits just inside the clipped region.
                Using path As New Drawing2D.GraphicsPath()
                    path.AddArc(borderRect.X, borderRect.Y, CornerRadius, CornerRadius, 180, 90)
                    path.AddArc(borderRect.Right - CornerRadius, borderRect.Y, CornerRadius, CornerRadius, 270, 90)
                    path.AddArc(borderRect.Right - CornerRadius, borderRect.Bottom - CornerRadius, CornerRadius, CornerRadius, 0, 90)
                    path.AddArc(borderRect.X, borderRect.Bottom - CornerRadius, CornerRadius, CornerRadius, 90, 90)
                    path.CloseAllFigures()

                    e.Graphics.DrawPath(pen, path)
                End Using

            End If
        End Using
    End Sub

#End Region

End Class
