' Shows a dialog that explains a duplicate DbProviderFactories entry in the runtime's
' machine.config and offers to run the bundled OM.MachineConfigFix.exe with elevation. Both
' buttons end in CloseApplication, which shuts the form and ExClient.Client and then kills the
' process.
Imports System.IO

Public Class MachingConfigFixMessage

    Private Sub MachingConfigFixMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.HideMinMaxButton()
        ' SystemConfigurationFile gives the machine.config path of the runtime actually running,
        ' so the message names the file that was loaded.
        Dim strConfigPath = System.Runtime.InteropServices.RuntimeEnvironment.SystemConfigurationFile
        lblUpdate.Text = "Error: The 'DbProviderFactories' section can only appear once per config file" & vbCrLf & vbCrLf & "To fix this issue, in your .NET framework machine.config file (" & strConfigPath & "), find & remove this line:" & vbCrLf & vbCrLf & "<DbProviderFactories />" & vbCrLf & vbCrLf & "Click ""Fix it"" to fix by our application (need to Allow Access) or you can click Cancel & do that manually. "
    End Sub

    Private Sub lblYes_Click(sender As Object, e As EventArgs) Handles lblYes.Click
        Try
            Dim strExeFilePath = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "MachineConfigFix\OM.MachineConfigFix.exe")
            ' The "runas" verb only triggers the elevation prompt with UseShellExecute True. If
            ' the user declines or the exe is missing, Start throws and the error is only logged.
            Process.Start(New ProcessStartInfo() With { _
                .UseShellExecute = True, _
                .Verb = "runas", _
                .FileName = strExeFilePath, _
                .WindowStyle = ProcessWindowStyle.Hidden _
            })

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        'Call this method last.
        CloseApplication()
    End Sub

    Private Sub lblNo_Click(sender As Object, e As EventArgs) Handles lblNo.Click
        'Call this method last.
        CloseApplication()
    End Sub

    Private Sub CloseApplication()
        Me.Close()
        ExClient.Client.Close()
        ' Kill ends the process at once, so any code after a CloseApplication call never runs.
        System.Diagnostics.Process.GetCurrentProcess.Kill()
    End Sub

End Class
