Imports System.Net
Imports System.Net.Sockets

''' <summary>Starts a stand-in program from the test folder on a free port; it prints a line once it listens.</summary>
Public MustInherit Class StandInFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly _process As Process

    Protected Sub New(exeName As String)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exeName)
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim psi As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, """" & exe & """ ", "") & Port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
        _process = Process.Start(psi)
        _process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _process.Kill()
        Catch
        End Try
    End Sub
End Class

Public Class AIServiceFixture
    Inherits StandInFixture
    Public ReadOnly Url As String
    Public Sub New()
        MyBase.New("AIService.exe")
        Url = "http://127.0.0.1:" & Port
    End Sub
End Class

Public Class OboServerFixture
    Inherits StandInFixture
    Public Sub New()
        MyBase.New("OboServer.exe")
    End Sub
End Class
