Imports System.Runtime.InteropServices

''' <summary>
''' Brings the running copy of the client to the front when a second copy is started. The running
''' copy saves its main window handle under Previous\Previous_PrivoRio (frmMain_Load).
''' </summary>
Friend NotInheritable Class SingleApplication

    Private Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    Public Shared Sub RunPrevApplication()
        Try
            Dim handle As Long
            Long.TryParse(CStr(RegistryHelper.GetValue(RegistrySection.Previous, RegistryKeyword.Previous_PrivoRio, 0)), handle)
            If handle = 0 Then Exit Sub
            ShowWindow(New IntPtr(handle), SW_RESTORE)
            SetForegroundWindow(New IntPtr(handle))
        Catch ex As Exception
            LogData("SingleApplication-RunPrevApplication", ex)
        End Try
    End Sub

End Class
