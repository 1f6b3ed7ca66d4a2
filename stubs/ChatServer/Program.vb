' Stands in for the chat server (the "PrivoRio Server" service) that the client and ServerManager talk to.
Imports System.IO
Imports System.Xml

''' <summary>
''' Start: ChatServer.exe [--dir folder] [--port n] [--apiport n] [--csport n] [--udpport n] [--domain name] [--oboport n].
''' The folder is ServerManager's (its ConfigOpt.xml and OMLS.db3); ports default to ConfigOpt's ApplicationPort (14121),
''' WebAPIPort (14125) and ContactServer's port (host:port, 14127) for ServerManager's admin channel, and 14129 (UDP) for the clients' discovery;
''' --oboport names the Obo bot server's port, which the server plug-in list then gives the clients.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim port As Integer = -1, apiPort As Integer = -1, csPort As Integer = -1, udpPort As Integer = 14129
        Dim domain As String = ""
        Dim oboPort As Integer = 0
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--dir" : dir = args(i + 1)
                Case "--port" : port = CInt(args(i + 1))
                Case "--apiport" : apiPort = CInt(args(i + 1))
                Case "--csport" : csPort = CInt(args(i + 1))
                Case "--udpport" : udpPort = CInt(args(i + 1))
                Case "--domain" : domain = args(i + 1)
                Case "--oboport" : oboPort = CInt(args(i + 1))
            End Select
        Next
        Dim opt = ReadConfigOpt(Path.Combine(dir, "ConfigOpt.xml"))
        If port < 0 Then port = CInt(GetOpt(opt, "ApplicationPort", "14121"))
        If apiPort < 0 Then apiPort = CInt(GetOpt(opt, "WebAPIPort", "14125"))
        If csPort < 0 Then csPort = CInt(If(GetOpt(opt, "ContactServer", "").Split(":"c).ElementAtOrDefault(1), "14127"))
        If GetOpt(opt, "DatabaseType", "D") <> "D" Then
            Console.Error.WriteLine("Only the built-in database (DatabaseType D, OMLS.db3) is served by this stand-in.")
            Return 2
        End If
        Dim repo As New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
        Dim server As New ChatServer(repo, dir, domain) With {.OboPort = oboPort}
        server.Start(port)
        Dim admin As New AdminChannel(server)
        admin.Start(csPort)
        Dim api As New WebApi(server)
        api.Start(apiPort)
        Dim discovery As New Discovery(server)
        discovery.Start(udpPort)
        Console.WriteLine("Chat server on port {0}, web API on {1}, admin channel on {2}, data in {3}", server.Port, apiPort, admin.Port, dir)
        ' Runs until stdin closes or "quit" is typed.
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            ElseIf line.Trim().ToLowerInvariant() = "quit" Then
                Exit Do
            End If
        Loop
        discovery.Stop()
        api.Stop()
        admin.Stop()
        server.Stop()
        Return 0
    End Function

    Private Function ReadConfigOpt(file As String) As XmlDocument
        Dim doc As New XmlDocument()
        If IO.File.Exists(file) Then doc.Load(file) Else doc.AppendChild(doc.CreateElement("ConfigOpt"))
        Return doc
    End Function

    Private Function GetOpt(doc As XmlDocument, name As String, defaultValue As String) As String
        Dim n = doc.DocumentElement.SelectSingleNode(name)
        If n Is Nothing OrElse n.InnerText.Trim() = "" Then Return defaultValue
        Return n.InnerText.Trim()
    End Function

End Module
