Imports System.Runtime.InteropServices

''' <summary>Windows calls the chat window makes on its own window handle.</summary>
Public Module OMDLLIMPORT

    ''' <summary>wParam 0 stops the window's painting, 1 turns it back on.</summary>
    Public Const WM_SETREDRAW As Integer = &HB

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

End Module
