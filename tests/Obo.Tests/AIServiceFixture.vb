Imports System.Net
Imports System.Net.Sockets

''' <summary>Starts the AI service stand-in on a free port for the tests of a class.</summary>
Public Class AIServiceFixture
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly _process As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AIService.exe")
        Dim psi As New ProcessStartInfo(If(Type.GetType("Mono.Runtime") IsNot Nothing, "mono", exe), If(Type.GetType("Mono.Runtime") IsNot Nothing, """" & exe & """ " & port, CStr(port))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
        _process = Process.Start(psi)
        ' The stand-in prints one line once it listens.
        _process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _process.Kill()
        Catch
        End Try
    End Sub
End Class
