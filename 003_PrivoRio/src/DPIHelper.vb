''' <summary>
''' Scales a 96-DPI height to screen DPI; for example, 20 at 144 DPI gives 30.
''' </summary>
Public Class DPIHelper
    Public Shared Function GetDPIHeight(ByVal orgHeight As Integer) As Integer
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            Return orgHeight * g.DpiY / 96
        End Using
    End Function
End Class
