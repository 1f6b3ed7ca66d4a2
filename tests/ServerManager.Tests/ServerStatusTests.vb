Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports ServerManager
Imports Xunit

''' <summary>The server status the manager asks the chat server's web API for (sign-in, then the request with its token).</summary>
Public Class ServerStatusTests

    Friend Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>Answers one request per entry of replies: (status code, body); records each request's path and token.</summary>
    Private Shared Function Serve(port As Integer, replies As (Integer, String)(), seen As List(Of String)) As Thread
        Dim listener As New HttpListener()
        listener.Prefixes.Add(String.Format("http://localhost:{0}/", port))
        listener.Start()
        Dim t As New Thread(Sub()
                                For Each reply In replies
                                    Dim ctx = listener.GetContext()
                                    seen.Add(ctx.Request.Url.PathAndQuery & " " & ctx.Request.Headers("X-Token"))
                                    ctx.Response.StatusCode = reply.Item1
                                    Dim b = Text.Encoding.UTF8.GetBytes(reply.Item2)
                                    ctx.Response.OutputStream.Write(b, 0, b.Length)
                                    ctx.Response.Close()
                                Next
                                listener.Stop()
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub GetServerStatus_SignsInThenAsksWithTheToken_AndSignsInAgainAfter401()
        Dim port As Integer = FreePort()
        ConfigOpt.SetOption("WebAPIPort", port.ToString())
        Dim seen As New List(Of String)
        Dim t = Serve(port, {(200, "{""Successeded"":true,""Token"":""t1""}"),
                             (200, """Running<D><D>"""),
                             (401, ""),
                             (200, "{""Successeded"":true,""Token"":""t2""}"),
                             (200, """Stopped<D><D>""")}, seen)

        Assert.Equal("""Running<D><D>""", WebAPIClient.GetServerStatus())
        Assert.Equal("", WebAPIClient.GetServerStatus())
        Assert.Equal("""Stopped<D><D>""", WebAPIClient.GetServerStatus())
        t.Join(5000)

        Assert.StartsWith("/ntapi/auth/signin", seen(0))
        Assert.Equal("/mtapi/admin/getmanagerrequesttype?type=serverstatus&arg1=" & COMPANY_ID & "&arg2=&arg3= t1", seen(1))
        Assert.EndsWith(" t1", seen(2))
        Assert.StartsWith("/ntapi/auth/signin", seen(3))
        Assert.EndsWith(" t2", seen(4))
    End Sub

End Class
