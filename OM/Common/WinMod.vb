Namespace Common

    ''' <summary>
    ''' Window state helpers the client calls with window handles: is a window active, bring it up, show it
    ''' minimised or normal without taking focus. They act on the program's own forms (found by handle).
    ''' </summary>
    Public Module WinMod

        Private Function FormOf(hwnd As IntPtr) As Form
            Dim c As Control = Control.FromHandle(hwnd)
            Return If(c Is Nothing, Nothing, c.FindForm())
        End Function

        ''' <summary>The active form; without a window manager (X) no form is named active, and the one holding the keyboard focus is.</summary>
        Private Function ActiveForm() As Form
            Return If(Form.ActiveForm, Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.TopLevel AndAlso f.ContainsFocus))
        End Function

        Public Function IsActiveWindow(hwnd As IntPtr) As Boolean
            Dim active As Form = ActiveForm()
            If active Is Nothing OrElse active.WindowState = FormWindowState.Minimized Then Return False
            ' A form hosted inside another (a chat tab in the main window) is active with its window.
            Dim c As Control = Control.FromHandle(hwnd)
            Return active.Handle = hwnd OrElse (c IsNot Nothing AndAlso c.TopLevelControl Is active)
        End Function

        Public Function IsActiveWindow(hwnd As Long) As Boolean
            Return IsActiveWindow(New IntPtr(hwnd))
        End Function

        ''' <summary>Active, and the user is at the machine (not idle).</summary>
        Public Function IsActiveWindowWithoutIdle(hwnd As IntPtr) As Boolean
            Return IsActiveWindow(hwnd) AndAlso Not Modcommon.IsUserIdle()
        End Function

        ''' <summary>True when the program's main (first) window is the active one.</summary>
        Public Function IsActiveMainWindow() As Boolean
            If Application.OpenForms.Count = 0 Then Return False
            Return IsActiveWindow(Application.OpenForms(0).Handle)
        End Function

        Public Function GetActiveWindowHandle() As IntPtr
            Dim active As Form = ActiveForm()
            Return If(active Is Nothing, IntPtr.Zero, active.Handle)
        End Function

        Public Function GetForegroundwindowHandle() As IntPtr
            Return GetActiveWindowHandle()
        End Function

        Public Function IsWindowMinimized(state As FormWindowState) As Boolean
            Return state = FormWindowState.Minimized
        End Function

        ''' <summary>Brings the window to the top of the others (restored if minimised).</summary>
        Public Sub MakeWindowTop(hwnd As Long)
            Try
                Dim frm As Form = FormOf(New IntPtr(hwnd))
                If frm Is Nothing Then Exit Sub
                If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                If Not frm.Visible Then frm.Show()
                frm.BringToFront()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Sub ForceWindowToForeground(hwnd As IntPtr)
            Try
                MakeWindowTop(hwnd.ToInt64())
                Dim frm As Form = FormOf(hwnd)
                If frm IsNot Nothing Then frm.Activate()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Sub SetMinimizedNoFocusWindow(hwnd As Long)
            ExShowWindow(hwnd, AppWinStyle.MinimizedNoFocus)
        End Sub

        Public Sub SetNormalNoFocusWindow(hwnd As IntPtr)
            ExShowWindow(hwnd.ToInt64(), AppWinStyle.NormalNoFocus)
        End Sub

        ''' <summary>Shows the window in the given style (as Shell does for programs).</summary>
        Public Sub ExShowWindow(hwnd As Long, style As AppWinStyle)
            Try
                Dim frm As Form = FormOf(New IntPtr(hwnd))
                If frm Is Nothing Then Exit Sub
                Select Case style
                    Case AppWinStyle.Hide
                        frm.Hide()
                    Case AppWinStyle.MinimizedFocus, AppWinStyle.MinimizedNoFocus
                        If Not frm.Visible Then frm.Show()
                        frm.WindowState = FormWindowState.Minimized
                    Case AppWinStyle.MaximizedFocus
                        If Not frm.Visible Then frm.Show()
                        frm.WindowState = FormWindowState.Maximized
                        frm.Activate()
                    Case AppWinStyle.NormalFocus
                        If Not frm.Visible Then frm.Show()
                        frm.WindowState = FormWindowState.Normal
                        frm.Activate()
                    Case Else
                        If Not frm.Visible Then frm.Show()
                        frm.WindowState = FormWindowState.Normal
                End Select
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

    End Module

End Namespace
