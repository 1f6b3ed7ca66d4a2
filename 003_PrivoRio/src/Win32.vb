Imports System.Runtime.InteropServices

''' <summary>The window messages the client sends to its own controls.</summary>
Friend NotInheritable Class Win32

    ''' <summary>A text box's client position of a character: x in the low word, y in the high word.</summary>
    Public Const EM_POSFROMCHAR As Integer = &HD6

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As Integer
    End Function

End Class
