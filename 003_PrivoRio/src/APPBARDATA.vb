Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)>
Friend Structure APPBARDATA
    Public cbSize As Integer
    Public hWnd As IntPtr
    Public uCallbackMessage As Integer
    Public uEdge As Integer
    Public rc As RECT
    Public lParam As IntPtr
End Structure
