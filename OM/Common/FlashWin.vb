Imports System.Runtime.InteropServices

Namespace Common

    ''' <summary>Flashes a window's task-bar button to draw attention to a new message (Windows; elsewhere it does nothing).</summary>
    Public NotInheritable Class FlashWin

        ''' <summary>How many times a new-message flash blinks.</summary>
        Public Const FLASH_COUNT As UInteger = 5UI

        Private Const FLASHW_STOP As UInteger = 0UI
        Private Const FLASHW_ALL As UInteger = 3UI
        Private Const FLASHW_TIMERNOFG As UInteger = 12UI

        <StructLayout(LayoutKind.Sequential)>
        Private Structure FLASHWINFO
            Public cbSize As UInteger
            Public hwnd As IntPtr
            Public dwFlags As UInteger
            Public uCount As UInteger
            Public dwTimeout As UInteger
        End Structure

        <DllImport("user32.dll", EntryPoint:="FlashWindowEx")>
        Private Shared Function NativeFlashWindowEx(ByRef pwfi As FLASHWINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        Private Shared Sub Send(hwnd As IntPtr, flags As UInteger, count As UInteger)
            Try
                Dim fi As New FLASHWINFO With {.hwnd = hwnd, .dwFlags = flags, .uCount = count}
                fi.cbSize = CUInt(Marshal.SizeOf(fi))
                NativeFlashWindowEx(fi)
            Catch ex As Exception
                ' No task bar to flash (not Windows).
            End Try
        End Sub

        ''' <summary>Flashes count times (until the window comes to the front).</summary>
        Public Shared Sub Flash(hwnd As IntPtr, Optional count As UInteger = FLASH_COUNT)
            Send(hwnd, FLASHW_ALL Or FLASHW_TIMERNOFG, count)
        End Sub

        ''' <summary>Flashes until the window comes to the front.</summary>
        Public Shared Sub FlashWindowEx(hwnd As IntPtr)
            Send(hwnd, FLASHW_ALL Or FLASHW_TIMERNOFG, UInteger.MaxValue)
        End Sub

        Public Shared Sub StopWin(hwnd As IntPtr)
            Send(hwnd, FLASHW_STOP, 0UI)
        End Sub

    End Class

End Namespace
