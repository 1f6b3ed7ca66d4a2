' Turns a standard date picker into a flat control. When the handle is created, Win32 calls remove
' visual-style theming and the sunken client-edge border. The control is then clipped to a region
' inset 2 pixels on every side, and that region is rebuilt on each size change. After the base
' window procedure handles each paint or non-client paint message, a white block with a small
' chevron is drawn over the drop-down button, so the custom arrow lands on top of what the native
' control just painted. Native calls and drawing sit in empty Try blocks, so a failure leaves the
' default look instead of throwing.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Friend Class BorderlessDateTimePicker
    Inherits DateTimePicker

    ''' <summary>
    ''' WndProc checks for these two message IDs before drawing the arrow overlay.
    ''' </summary>
    Private Const WM_PAINT As Integer = &HF
    Private Const WM_NCPAINT As Integer = &H85
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_CLIENTEDGE As Integer = &H200
    ''' <summary>
    ''' These flags make SetWindowPos keep the position, size and z-order and only recalculate the
    ''' frame.
    ''' </summary>
    Private Const SWP_NOMOVE As UInteger = 2
    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOZORDER As UInteger = 4
    Private Const SWP_FRAMECHANGED As UInteger = &H20

    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SetWindowTheme(hwnd As System.IntPtr, pszSubAppName As String,
                                           pszSubIdList As String) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowLong(hWnd As System.IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowLong(hWnd As System.IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As System.IntPtr, hWndInsertAfter As System.IntPtr, x As Integer,
                                         y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        Try
            '~~> Remove theming which enables visual styles
            SetWindowTheme(Handle, " ", " ")

            '~~> Remove inset 3D border
            Dim exStyle As Integer = GetWindowLong(Handle, GWL_EXSTYLE)
            ' Masking with And Not clears only the client-edge bit and keeps every other extended
            ' style as it was.
            SetWindowLong(Handle, GWL_EXSTYLE, exStyle And Not WS_EX_CLIENTEDGE)

            '~~> Force window redraw with new style
            SetWindowPos(Handle, IntPtr.Zero, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOZORDER Or SWP_FRAMECHANGED)
        Catch
        End Try

        ' This call sits outside the Try, so the inset region is applied even when the native
        ' calls above fail.
        UpdateInsetRegion()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        UpdateInsetRegion()
    End Sub

    ''' <summary>
    ''' Clips 2 pixels from each edge, e.g. 120x24 gives the rectangle (2,2,116,20); sizes of 4 or
    ''' less are skipped because the rectangle would be empty or negative.
    ''' </summary>
    Private Sub UpdateInsetRegion()
        Try
            If Width > 4 AndAlso Height > 4 Then
                Using insetPath As GraphicsPath = New GraphicsPath()
                    insetPath.AddRectangle(New Rectangle(2, 2, Width - 4, Height - 4))

                    ' The previous region is released before a new one replaces it, since this
                    ' runs on every resize.
                    If Region IsNot Nothing Then
                        Region.Dispose()
                    End If

                    Region = New Region(insetPath)
                End Using
            End If
        Catch
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base procedure runs first so the native painting is finished before the arrow is
        ' drawn over it.
        MyBase.WndProc(m)

        If m.Msg = WM_PAINT OrElse m.Msg = WM_NCPAINT Then
            DrawFlatArrow()
        End If
    End Sub

    Private Sub DrawFlatArrow()
        Try
            If Width > 0 AndAlso Height > 0 Then
                ' Draws straight onto the window handle outside OnPaint, so the overlay has to be
                ' repeated after every paint message.
                Using g = Graphics.FromHwnd(Me.Handle)
                    g.SmoothingMode = SmoothingMode.AntiAlias

                    ' The button area is at least 20 pixels, or the scroll bar width plus 2 when
                    ' that is wider.
                    Dim buttonWidth As Integer = Math.Max(20, SystemInformation.VerticalScrollBarWidth + 2)
                    Dim buttonRect As Rectangle = New Rectangle(Width - buttonWidth, 0, buttonWidth, Height)

                    Using bgBrush = New SolidBrush(Color.White)
                        g.FillRectangle(bgBrush, buttonRect)
                    End Using

                    Dim centerX As Integer = buttonRect.Left + buttonRect.Width \ 2
                    Dim centerY As Integer = buttonRect.Top + buttonRect.Height \ 2
                    Const arrowSize As Integer = 3

                    ' For width 120 and height 24, the centre is (110,12), which gives a V through
                    ' (107,10), (110,14) and (113,10).
                    Dim arrowPoints As PointF() = New PointF() {
                        New PointF(centerX - arrowSize, centerY - 2), New PointF(centerX, centerY + 2),
                        New PointF(centerX + arrowSize, centerY - 2)
                    }

                    Using arrowPen = New Pen(Color.FromArgb(100, 100, 110), 1.2F)
                        ' Rounded joins and caps soften the thin anti-aliased stroke at the
                        ' chevron's tip and ends.
                        arrowPen.LineJoin = LineJoin.Round
                        arrowPen.StartCap = LineCap.Round
                        arrowPen.EndCap = LineCap.Round
                        g.DrawLines(arrowPen, arrowPoints)
                    End Using
                End Using
            End If
        Catch
        End Try
    End Sub
End Class
