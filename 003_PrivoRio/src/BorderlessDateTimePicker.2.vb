' A DateTimePicker that hides its native border and paints its own flat drop-down arrow. When the
' handle is created, it removes the themed look and the sunken client edge. A clip region that
' trims two pixels from each side is rebuilt on creation and on every resize. After each native
' paint, the arrow is drawn again on top of the control's own drawing.
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Class BorderlessDateTimePicker
    Inherits DateTimePicker

    Private Const WM_PAINT As Integer = &HF
    Private Const WM_NCPAINT As Integer = &H85
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_CLIENTEDGE As Integer = &H200
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOZORDER As UInteger = &H4
    Private Const SWP_FRAMECHANGED As UInteger = &H20

    Public Sub New()
        MyBase.New()
    End Sub

    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", CharSet:=CharSet.Unicode)>
    Private Shared Function SetWindowTheme(hwnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
                                         x As Integer, y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        Try
            ' A single space is passed as both theme names so that no visual-style class matches,
            ' and the control falls back to unthemed drawing.
            SetWindowTheme(Handle, " ", " ")

            Dim exStyle = GetWindowLong(Handle, GWL_EXSTYLE)
            ' Clearing WS_EX_CLIENTEDGE removes the sunken 3D edge. The other extended-style bits
            ' are read first and written back unchanged.
            SetWindowLong(Handle, GWL_EXSTYLE, exStyle And Not WS_EX_CLIENTEDGE)

            ' SWP_FRAMECHANGED makes Windows recompute the non-client frame now, so the style
            ' change shows without a move or resize. The other flags keep position, size and
            ' z-order as they are.
            SetWindowPos(Handle, IntPtr.Zero, 0, 0, 0, 0,
                         SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOZORDER Or SWP_FRAMECHANGED)
        Catch
        End Try

        ' This runs outside the Try, so the inset region is applied even if the styling calls
        ' fail.
        UpdateInsetRegion()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        UpdateInsetRegion()
    End Sub

    Private Sub UpdateInsetRegion()
        Try
            ' At 4 pixels or less, the inset rectangle would have no width or height, so the
            ' current region is kept.
            If Width <= 4 OrElse Height <= 4 Then Return
            Using gp As New GraphicsPath()
                ' For a 120×24 control, the visible area is the rectangle (2, 2, 116, 20), which
                ' hides any border pixels around the outside.
                gp.AddRectangle(New Rectangle(2, 2, Width - 4, Height - 4))
                ' The old Region is disposed before a new one is assigned, because each resize
                ' creates a new region.
                If Region IsNot Nothing Then Region.Dispose()
                Region = New Region(gp)
            End Using
        Catch
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The native paint runs first, so the arrow drawn afterwards sits on top of the system's
        ' drop-down button.
        MyBase.WndProc(m)

        If m.Msg = WM_PAINT OrElse m.Msg = WM_NCPAINT Then
            DrawFlatArrow()
        End If
    End Sub

    Private Sub DrawFlatArrow()
        Try
            If Width <= 0 OrElse Height <= 0 Then Return

            Using g As Graphics = Graphics.FromHwnd(Handle)
                g.SmoothingMode = SmoothingMode.AntiAlias

                ' If the scroll bar is 17 pixels wide, 17 + 2 = 19, which is raised to the
                ' 20-pixel minimum. The button strip then covers the rightmost 20 pixels at full
                ' height.
                Dim buttonWidth As Integer = Math.Max(20, SystemInformation.VerticalScrollBarWidth + 2)
                Dim buttonRect As New Rectangle(Width - buttonWidth, 0, buttonWidth, Height)

                ' A white fill covers the native button before the chevron is drawn.
                Using bgBrush As New SolidBrush(Color.White)
                    g.FillRectangle(bgBrush, buttonRect)
                End Using

                Dim centerX As Integer = buttonRect.Left + (buttonRect.Width \ 2)
                Dim centerY As Integer = buttonRect.Top + (buttonRect.Height \ 2)

                ' The three points make a downward chevron 6 pixels wide and 4 pixels tall,
                ' centred in the button strip.
                Dim arrowPoints As PointF() = {
                    New PointF(centerX - 3, centerY - 2),
                    New PointF(centerX, centerY + 2),
                    New PointF(centerX + 3, centerY - 2)
                }

                Using arrowPen As New Pen(Color.FromArgb(100, 100, 110), 1.2F)
                    arrowPen.LineJoin = LineJoin.Round
                    arrowPen.StartCap = LineCap.Round
                    arrowPen.EndCap = LineCap.Round
                    g.DrawLines(arrowPen, arrowPoints)
                End Using
            End Using
        Catch
        End Try
    End Sub

End Class
