' Stands in for the Obo bot server the Obo plug-in's OboClient talks to: a TLS socket
' carrying JSON OboDataDetails objects, each followed by ";EOL;". It signs a client in
' (AUTH with an auth message and a session id), keeps the questions and answers of its
' sessions as its chat log, and answers each request computed from it: streamed answers,
' log matches, agents, samples, model details, suggest/alternate/email replies, stops.
' Start: OboServer.exe [port] (default 14127), listening on 127.0.0.1.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Module Program
    Friend ReadOnly Agents As String() = {"Research", "Drive", "Logs"}
    Friend ReadOnly ChatLog As New List(Of LogEntry)()

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 14127)
        Dim cert = SelfSignedCertificate()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Obo server stand-in on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New OboSession(client, cert)
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ''' <summary>A throw-away certificate for the TLS side, made with openssl (in the PKCS#12 form Mono reads); the client does not pin one.</summary>
    Private Function SelfSignedCertificate() As X509Certificate2
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "oboserver-" & Process.GetCurrentProcess().Id)
        IO.Directory.CreateDirectory(dir)
        Dim pfx = IO.Path.Combine(dir, "cert.pfx")
        RunOpenSsl(dir, "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 365 -subj /CN=localhost")
        RunOpenSsl(dir, "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:obo -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Dim cert = New X509Certificate2(pfx, "obo", X509KeyStorageFlags.Exportable)
        IO.Directory.Delete(dir, True)
        Return cert
    End Function

    Private Sub RunOpenSsl(dir As String, arguments As String)
        Dim psi As New ProcessStartInfo("openssl", arguments) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub
End Module
