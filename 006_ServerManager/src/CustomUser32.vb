Imports System.Runtime.InteropServices

''' <summary>The user32 call that frees an icon handle (Windows only).</summary>
Public NotInheritable Class CustomUser32

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

End Class
