' Stands in for installing and removing Windows services through the service manager, which
' Mono lacks: "installing" a service starts its program as a process (PID kept in
' <name>.pid beside the calling program), "uninstalling" ends that process; ServiceController
' (ServiceController.vb) reads the status from the same process.
Imports System.IO

Public NotInheritable Class Service

    Private Shared Function PidFile(serviceName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, serviceName & ".pid")
    End Function

    ''' <summary>The running process of the service, or Nothing.</summary>
    Friend Shared Function GetProcess(serviceName As String) As Process
        Try
            If Not File.Exists(PidFile(serviceName)) Then Return Nothing
            Dim p As Process = Process.GetProcessById(CInt(File.ReadAllText(PidFile(serviceName)).Trim()))
            If p.HasExited Then Return Nothing
            Return p
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Starts the service's program (a quoted path allowed); True once it runs.</summary>
    Public Shared Function InstallService(serviceName As String, displayName As String, description As String, servicePath As String) As Boolean
        If GetProcess(serviceName) IsNot Nothing Then Return True
        Dim exe As String = servicePath.Trim(""""c).Replace("\"c, Path.DirectorySeparatorChar)
        Dim psi As New ProcessStartInfo()
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            psi.FileName = "mono"
            psi.Arguments = """" & exe & """"
        Else
            psi.FileName = exe
        End If
        psi.WorkingDirectory = Path.GetDirectoryName(exe)
        psi.UseShellExecute = False
        Dim p As Process = Process.Start(psi)
        If p.WaitForExit(1000) Then
            Throw New InvalidOperationException(String.Format("Unable to start this service: {0} (exit code {1}).", displayName, p.ExitCode))
        End If
        File.WriteAllText(PidFile(serviceName), p.Id.ToString())
        Return True
    End Function

    ''' <summary>Ends the service's process if it runs.</summary>
    Public Shared Sub UninstallService(serviceName As String)
        Dim p As Process = GetProcess(serviceName)
        If p IsNot Nothing Then
            p.Kill()
            p.WaitForExit(5000)
        End If
        If File.Exists(PidFile(serviceName)) Then File.Delete(PidFile(serviceName))
    End Sub

End Class
