' Implements a borderless form that supplies its own resize and move behaviour in place of the
' standard window frame. Mouse handlers map the pointer onto a four-pixel band along each edge and
' pick a matching cursor. On a left press they pass a hit-test code to the default window
' procedure inside a simulated non-client button press, so Windows runs its own sizing or dragging
' loop. WndProc sends several non-client messages to private handlers that keep the client area
' equal to the whole window, skip frame painting and clip the window region to the current size.
' System menu commands come back through SendNCWinMessage into that same WndProc.
Imports System.Runtime.InteropServices
Imports OM.Common
Imports OM.Plugin

Public Class frmResize

    ''' <summary>
    ''' Created in the constructor with this form as owner; its SystemEvent handler is removed again
    ''' in FormClosed.
    ''' </summary>
    Private SystemMenu As WindowMenu

    ''' <summary>
    ''' Win32 message, hit-test, style and activation values; the hit-test codes go in the wParam of
    ''' the simulated WM_NCLBUTTONDOWN to select the edge or corner being dragged.
    ''' </summary>
    Private Const WM_GETMINMAXINFO As Integer = &H24
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTBORDER As Integer = 18
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const HTCAPTION As Integer = 2
    Private Const HTCLOSE As Integer = 20
    Private Const HTGROWBOX As Integer = 4
    Private Const HTLEFT As Integer = 10
    Private Const HTMAXBUTTON As Integer = 9
    Private Const HTMINBUTTON As Integer = 8
    Private Const HTRIGHT As Integer = 11
    Private Const HTSYSMENU As Integer = 3
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const CS_DBLCLKS As Integer = &H8
    Private Const WM_SIZE As Integer = &H5
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const WA_ACTIVE As Integer = 1
    Private Const WA_CLICKACTIVE As Integer = 2
    Private Const WA_INACTIVE As Integer = 0

    ''' <summary>
    ''' Raised from ResizeEnd only when the form ends a move or resize in the maximized state.
    ''' </summary>
    Public Event ChangeRestoreImage()

    ''' <summary>
    ''' Carries the wParam of each message that SendNCWinMessage has just run through WndProc, which
    ''' for system menu commands is the command code.
    ''' </summary>
    Public Event FormResize(wParam As IntPtr)

    'Windows specific structures

    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    Private Structure MINMAXINFO
        Dim ptReserved As POINTAPI
        Dim ptMaxSize As POINTAPI
        Dim ptMaxPosition As POINTAPI
        Dim ptMinTrackSize As POINTAPI
        Dim ptMaxTrackSize As POINTAPI
    End Structure

    ''' <summary>
    ''' Raised from WndProc after WM_ACTIVATE has had its base processing, according to the
    ''' activation state in its wParam.
    ''' </summary>
    Public Event OnActivated()
    Public Event OnDeactivated()
    Public Sub New()
        InitializeComponent()
        DoubleBuffered = True
        ' Turns on double buffering for child controls as well as the form, to reduce flicker
        ' while the window is resized.
        DoubleBufferedToAllControls(Me)
        SystemMenu = New WindowMenu(Me)
        ' Every system menu command is forwarded to SystemMenu_SystemEvent, which replays it as
        ' WM_SYSCOMMAND.
        AddHandler SystemMenu.SystemEvent, AddressOf SystemMenu_SystemEvent
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds child clipping and the minimize-box style on top of the base window style; the
            ' base style is kept rather than replaced.
            cp.Style = cp.Style Or WS_CLIPCHILDREN Or WS_MINIMIZEBOX
            ' With CS_DBLCLKS the window class receives double-click messages as well as single
            ' clicks.
            cp.ClassStyle = cp.ClassStyle Or CS_DBLCLKS
            Return cp
        End Get
    End Property
    Private Sub frmResize_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        FlushMemory()
    End Sub
    Private Sub frmResize_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler SystemMenu.SystemEvent, AddressOf SystemMenu_SystemEvent
    End Sub
    Private Sub frmResize_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' While frmMain.lblMax.Tag is "Max", a press starts neither resizing nor dragging.
        If frmMain.lblMax.Tag = "Max" Then Return
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Releasing the mouse capture lets the default window procedure take over the mouse
            ' for its own modal sizing or move loop.
            Capture = False
            Dim newCursor As Cursor = Cursors.Arrow
            Dim wParam As New IntPtr(Bottom)
            ' True when the press falls within four pixels of any edge, for example X in 0..3 or
            ' in Width-4..Width-1.
            If e.X = 0 OrElse e.X = 1 OrElse e.X = 2 OrElse e.X = 3 OrElse e.X = Width - 1 OrElse e.X = Width - 2 OrElse e.X = Width - 3 OrElse e.X = Width - 4 OrElse e.Y = 0 OrElse e.Y = 1 OrElse e.Y = 2 OrElse e.Y = 3 OrElse e.Y = Height - 1 OrElse e.Y = Height - 2 OrElse e.Y = Height - 3 OrElse e.Y = Height - 4 Then
                ' Each column is tested against the top band first, so on a very short form the
                ' top cases win over the bottom ones. Example: Width 800, Height 600, press at
                ' (798, 300) gives the right column with no top or bottom band, so HTRIGHT and a
                ' SizeWE cursor.
                Select Case e.X
                    Case 0 To 3
                        Select Case e.Y
                            Case 0 To 3
                                wParam = CType(HTTOPLEFT, IntPtr)
                                newCursor = Cursors.SizeNWSE
                            Case Height - 4 To Height - 1
                                wParam = CType(HTBOTTOMLEFT, IntPtr)
                                newCursor = Cursors.SizeNESW
                            Case Else
                                wParam = CType(HTLEFT, IntPtr)
                                newCursor = Cursors.SizeWE
                        End Select
                    Case Width - 4 To Width - 1
                        Select Case e.Y
                            Case 0 To 3
                                wParam = CType(HTTOPRIGHT, IntPtr)
                                newCursor = Cursors.SizeNESW
                            Case Height - 4 To Height - 1
                                wParam = CType(HTBOTTOMRIGHT, IntPtr)
                                newCursor = Cursors.SizeNWSE
                            Case Else
                                wParam = CType(HTRIGHT, IntPtr)
                                newCursor = Cursors.SizeWE
                        End Select
                    Case Else
                        Select Case e.Y
                            Case 0 To 3
                                wParam = CType(HTTOP, IntPtr)
                                newCursor = Cursors.SizeNS
                            Case Height - 4 To Height - 1
                                wParam = CType(HTBOTTOM, IntPtr)
                                newCursor = Cursors.SizeNS
                        End Select
                End Select
                Cursor = newCursor
                Dim m As Message = Message.Create(Handle, WM_NCLBUTTONDOWN, wParam, IntPtr.Zero)
                ' DefWndProc handles the fake non-client press as though the frame had been
                ' clicked at that hit-test position, and starts the native resize.
                Me.DefWndProc(m)
            Else
                ' A press anywhere away from the edge bands moves the whole window; the SizeAll
                ' cursor is kept while dragging.
                Cursor = Cursors.SizeAll
                Application.DoEvents()
                ' HTCAPTION makes the default procedure treat the client area as a title bar, so
                ' it drags the window.
                Dim m2 As Message = Message.Create(Handle, WM_NCLBUTTONDOWN, CType(HTCAPTION, IntPtr), IntPtr.Zero)
                Me.DefWndProc(m2)
            End If
        End If
    End Sub
    Private Sub frmResize_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Repeats the edge-to-cursor mapping of frmResize_MouseDown without sending any message, so
    ''' the two Select blocks must change together.
    ''' </summary>
    Private Sub frmResize_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        If frmMain.lblMax.Tag = "Max" Then Return
        If e.X = 0 OrElse e.X = 1 OrElse e.X = 2 OrElse e.X = 3 OrElse e.X = Width - 1 OrElse e.X = Width - 2 OrElse e.X = Width - 3 OrElse e.X = Width - 4 OrElse e.Y = 0 OrElse e.Y = 1 OrElse e.Y = 2 OrElse e.Y = 3 OrElse e.Y = Height - 1 OrElse e.Y = Height - 2 OrElse e.Y = Height - 3 OrElse e.Y = Height - 4 Then
            Dim newCursor As Cursor = Cursors.Arrow
            Select Case e.X
                Case 0 To 3
                    Select Case e.Y
                        Case 0 To 3
                            newCursor = Cursors.SizeNWSE
                        Case Height - 4 To Height - 1
                            newCursor = Cursors.SizeNESW
                        Case Else
                            newCursor = Cursors.SizeWE
                    End Select
                Case Width - 4 To Width - 1
                    Select Case e.Y
                        Case 0 To 3
                            newCursor = Cursors.SizeNESW
                        Case Height - 4 To Height - 1
                            newCursor = Cursors.SizeNWSE
                        Case Else
                            newCursor = Cursors.SizeWE
                    End Select
                Case Else
                    Select Case e.Y
                        Case 0 To 3
                            newCursor = Cursors.SizeNS
                        Case Height - 4 To Height - 1
                            newCursor = Cursors.SizeNS
                    End Select
            End Select
            Cursor = newCursor
        Else
            ' Leaves the SizeAll cursor set by a caption drag in place; otherwise the arrow is
            ' restored once the pointer leaves the edge bands.
            If Cursor IsNot Cursors.SizeAll Then
                Cursor = Cursors.Arrow
            End If
        End If
    End Sub

    Private Sub frmResize_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        Cursor = Cursors.Arrow
    End Sub

    Private Sub frmResize_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ResizeEnd
        Cursor = Cursors.Arrow
        If WindowState = FormWindowState.Maximized Then
            RaiseEvent ChangeRestoreImage()
        End If
    End Sub

    ''' <summary>
    ''' Public entry to the protected DefWndProc, so that other code can run a message through
    ''' default processing without passing through this WndProc.
    ''' </summary>
    Public Sub OnDefWndProc(msg As Message)
        DefWndProc(msg)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            ' Message handlers
            If DesignMode Then
                MyBase.WndProc(m)
                Return
            End If


            Select Case m.Msg

                Case &H83
                    WmNCCalcSize(m)

                Case &H85
                    WmNCPaint(m)

                Case &H86
                    WmNCActivate(m)

                Case &HC
                    WmSetText(m)

                Case &H47
                    WmWindowPosChanged(m)

                ' This message is swallowed: neither the base WndProc nor DefWndProc sees it.
                Case &HAE

                Case Else
                    MyBase.WndProc(m)
            End Select
            ' One-shot hiding of frmMain. It runs only when the form is minimized,
            ' HIDE_WHENMINIMIZED is set and CLICKMIN was raised, and it clears CLICKMIN so later
            ' messages do not hide it again.
            If WindowState = FormWindowState.Minimized Then
                If HIDE_WHENMINIMIZED Then
                    If CLICKMIN Then
                        CLICKMIN = False
                        frmMain.Hide()
                    End If
                End If
            End If
            If m.Msg = WM_ACTIVATE Then
                ' Compares the whole WParam value, so any value other than the three listed raises
                ' neither event.
                Select Case m.WParam.ToInt32()
                    Case WA_CLICKACTIVE, WA_ACTIVE
                        RaiseEvent OnActivated()
                    Case WA_INACTIVE
                        RaiseEvent OnDeactivated()
                End Select
            End If
        Catch ex As Exception
            ' Every failure in message handling is logged and swallowed, so WndProc never throws
            ' back into the message loop.
            LogData(ex)
        End Try
    End Sub
    Private Sub SetWindowRegion(hwnd As IntPtr, left As Integer, top As Integer, right As Integer, bottom As Integer)
        Try
            ' Starts with an empty region that GetWindowRgn fills with the window's current
            ' region, so that its bounding box can be compared with the requested rectangle.
            Dim hRgn As IntPtr = NativeMethods.CreateRectRgn(0, 0, 0, 0)
            Dim origRegion As New HandleRef(Me, hRgn)
            NativeMethods.GetWindowRgn(hwnd, origRegion.Handle)

            Dim origBounds As New RECT
            NativeMethods.GetRgnBox(origRegion.Handle, origBounds)

            ' A new region is applied only when the bounds differ, which avoids setting the region
            ' and redrawing on every position change of the same size.
            If origBounds.left <> left OrElse origBounds.top <> top OrElse origBounds.right <> right OrElse origBounds.bottom <> bottom Then
                Dim newRegion As New HandleRef(Me, NativeMethods.CreateRectRgn(left, top, right, bottom))
                ' The system takes ownership of a region passed to SetWindowRgn, so newRegion is
                ' not deleted here. The window is redrawn only if it is visible.
                NativeMethods.SetWindowRgn(hwnd, newRegion.Handle, NativeMethods.IsWindowVisible(hwnd))
            End If

            ' Only the temporary region used for the comparison is freed.
            NativeMethods.DeleteObject(hRgn)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the maximize and minimize bits of the live window style instead of the WindowState
    ''' property. Maximized is tested first, and any failure reports Normal.
    ''' </summary>
    Public ReadOnly Property MinMaxState() As FormWindowState
        Get
            Try
                Dim WindowCaptionPtr As New HandleRef(Me, Handle)
                Dim style As Integer = NativeMethods.GetWindowLongPtr(CType(WindowCaptionPtr, IntPtr), CInt(NativeConstants.GWL_STYLE))

                If (style And NativeConstants.WS_MAXIMIZE) > 0 Then
                    Return FormWindowState.Maximized
                ElseIf (style And NativeConstants.WS_MINIMIZE) > 0 Then
                    Return FormWindowState.Minimized
                Else
                    Return FormWindowState.Normal
                End If
            Catch ex As Exception
                Return FormWindowState.Normal
            End Try
        End Get
    End Property
    Private Sub WmWindowPosChanged(ByRef m As Message)
        Try
            ' Default processing runs first, and UpdateBounds then brings the form's Bounds in
            ' line with the native window before the region is recalculated.
            DefWndProc(m)

            UpdateBounds()

            Dim pos As WINDOWPOS = CType(Marshal.PtrToStructure(m.LParam, GetType(WINDOWPOS)), WINDOWPOS)

            ' Clips the window to its new size. Example: after a resize to 1024 by 768 the region
            ' becomes 0,0,1024,768.
            SetWindowRegion(m.HWnd, 0, 0, pos.cx, pos.cy)

            m.Result = NativeConstants.TRUE1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub WmNCCalcSize(ByRef m As Message)
        Try
            ' Only the first rectangle in lParam is read and changed.
            Dim clnt As RECT = CType(Marshal.PtrToStructure(m.LParam, GetType(RECT)), RECT)

            ' Outside the maximized multi-screen case the rectangle is left as it is, so the
            ' client area covers the whole window and no frame is reserved.
            If MinMaxState = FormWindowState.Maximized AndAlso HaveMultiScreen() Then
                Dim cx As Integer = NativeMethods.GetSystemMetrics(32)
                Dim cy As Integer = NativeMethods.GetSystemMetrics(33)
                Dim edge As Integer = NativeMethods.GetSystemMetrics(92)

                ' Each side is inset by a system metric plus an edge metric. Example: metrics of 8
                ' and 4 give ncx 12, so left grows by 12 and right shrinks by 12.
                Dim ncx As Integer = cx + edge
                Dim ncy As Integer = cy + edge

                clnt.left += ncx
                clnt.top += ncy
                clnt.right -= ncx
                clnt.bottom -= ncy

                Dim abd As New APPBARDATA()
                abd.cbSize = Marshal.SizeOf(GetType(APPBARDATA))
                ' When the low bit of the shell's answer is set, one pixel is taken off the bottom
                ' of the client area.
                If (NativeMethods.SHAppBarMessage(4, abd) And 1) <> 0 Then
                    clnt.bottom -= 1
                End If

                ' Writes the adjusted rectangle back into lParam so the system uses it as the new
                ' client area.
                Marshal.StructureToPtr(clnt, m.LParam, True)
            End If

            m.Result = IntPtr.Zero
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WmNCPaint(ByRef msg As Message)
        Try
            ' Reports the message handled without default processing, so the system paints no
            ' window frame.
            msg.Result = NativeConstants.TRUE1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WmSetText(ByRef msg As Message)
        Try
            ' Skips the base WndProc and lets the default procedure store the text.
            DefWndProc(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WmNCActivate(ByRef msg As Message)
        Try
            Dim active As Boolean = msg.WParam = NativeConstants.TRUE1
            ' Default activation processing runs only while minimized. In any other state the
            ' message is reported as handled and no frame is redrawn for the activation change.
            If MinMaxState = FormWindowState.Minimized Then
                DefWndProc(msg)
            Else
                msg.Result = NativeConstants.TRUE1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SendNCWinMessage(msg As Integer, wParam As IntPtr, lParam As IntPtr)
        Try
            Dim _m As Message = Message.Create(Handle, msg, wParam, lParam)
            ' Runs the message through this form's own WndProc rather than posting it, so it goes
            ' through the same dispatch as real messages before FormResize is raised.
            WndProc(_m)
            RaiseEvent FormResize(wParam)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Sub SystemMenu_SystemEvent(sender As Object, ev As WindowMenuEventArgs)
        Try
            ' Turns the menu's command code into a WM_SYSCOMMAND wParam with an empty lParam.
            SendNCWinMessage(NativeConstants.WM_SYSCOMMAND, New IntPtr(ev.SystemCommand), IntPtr.Zero)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
