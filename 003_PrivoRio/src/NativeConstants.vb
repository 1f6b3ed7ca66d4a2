''' <summary>
''' Win32 values used by frmResize.
''' </summary>
Friend NotInheritable Class NativeConstants
    Public Const GWL_STYLE As Integer = -16
    Public Const WS_MAXIMIZE As Integer = &H1000000
    Public Const WS_MINIMIZE As Integer = &H20000000
    Public Const WM_SYSCOMMAND As Integer = &H112
    Public Shared ReadOnly TRUE1 As New IntPtr(1)
End Class
