Imports System.Runtime.InteropServices

''' <summary>
''' The user32/gdi32/shell32 calls that frmResize uses to draw and size its borderless window.
''' </summary>
Friend NotInheritable Class NativeMethods

    <DllImport("gdi32.dll")>
    Public Shared Function CreateRectRgn(left As Integer, top As Integer, right As Integer, bottom As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function GetRgnBox(hrgn As IntPtr, ByRef lprc As RECT) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetWindowRgn(hWnd As IntPtr, hRgn As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetWindowRgn(hWnd As IntPtr, hRgn As IntPtr, bRedraw As Boolean) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetSystemMetrics(nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Public Shared Function GetWindowLongPtr(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("shell32.dll")>
    Public Shared Function SHAppBarMessage(dwMessage As Integer, ByRef pData As APPBARDATA) As Integer
    End Function

End Class
