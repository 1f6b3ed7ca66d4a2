' Suspends and resumes painting of a WinForms control via the Win32 WM_SETREDRAW message,
' repainting the control and its children in one RedrawWindow call on resume.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public NotInheritable Class PaintFreeze

    ''' <summary>
    ''' WM_SETREDRAW takes wParam 1 to resume painting and 0 to suspend it.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11

    ''' <summary>
    ''' RedrawWindow flags, OR-ed together: invalidate, erase, include children, paint immediately,
    ''' redraw the frame.
    ''' </summary>
    Private Const RDW_INVALIDATE As Integer = &H1
    Private Const RDW_ERASE As Integer = &H4
    Private Const RDW_ALLCHILDREN As Integer = &H80
    Private Const RDW_UPDATENOW As Integer = &H100
    Private Const RDW_FRAME As Integer = &H400

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function RedrawWindow(hWnd As IntPtr, updateRect As IntPtr, updateRegion As IntPtr, flags As Integer) As Boolean
    End Function

    Private Sub New()
    End Sub

    '=================================================================================================
    ' Toggles WM_SETREDRAW.  When redraw is re-enabled, a RedrawWindow with ALLCHILDREN repaints the
    ' host and its child controls in one pass — no per-control Refresh, flicker-free.
    '=================================================================================================
    Public Shared Sub SetRedraw(ByVal host As Control, ByVal redraw As Boolean)
        Try
            ' Reading Handle before creation would create the window, so the call is skipped
            ' instead.
            If host Is Nothing OrElse Not host.IsHandleCreated Then Exit Sub

            SendMessage(host.Handle, WM_SETREDRAW, If(redraw, New IntPtr(1), IntPtr.Zero), IntPtr.Zero)
            If redraw Then
                ' Re-enabling redraw does not itself repaint; this forces the whole tree to paint
                ' what changed while frozen.
                RedrawWindow(host.Handle, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN Or RDW_UPDATENOW Or RDW_FRAME)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
End Class
