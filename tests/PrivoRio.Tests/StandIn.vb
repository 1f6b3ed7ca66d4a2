Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.OMLSDB.DAL

''' <summary>The tests' shared setup (also linked into OM.Tests).</summary>
Public Module TestSetup

    ''' <summary>True once cond holds, False if it still fails after 20 s.</summary>
    Public Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        While Now < until
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    ''' <summary>The chat server stand-in on a free port, in a temp folder, with company Test, group Sales and users ann and bob (password name &amp; "pw").</summary>
    Public Class StandIn
        Implements IDisposable

        Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Repo As LSRepository
        Public ReadOnly Server As ChatServer.ChatServer
        Private ReadOnly _clients As New List(Of XMPPClient)

        Public Sub New()
            Repo = New LSRepository("D", Path.Combine(Dir, "OMLS.db3"))
            Dim companyID = Repo.AddCompany(New OM.OMLSDB.DTO.Company With {.CompanyName = "Test"})
            Dim groupID = Repo.AddGroup(New OM.OMLSDB.DTO.Group With {.CompanyID = companyID, .GroupName = "Sales"})
            For Each name In {"ann", "bob"}
                Repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = companyID, .DisplayName = name.ToUpper(), .LoginName = name, .Password = Repo.SaltMd5AddSecret(name & "pw"),
                                                          .GroupId = groupID, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
            Next
            Server = New ChatServer.ChatServer(Repo, Dir, "test.local")
            Server.Start(0)
        End Sub

        ''' <summary>A client for this server, not yet connected; closed with the server.</summary>
        Public Function Client(name As String, Optional password As String = Nothing) As XMPPClient
            Dim c As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & Server.Port, .ServerPort = Server.Port, .Username = name, .Password = If(password, name & "pw")}
            _clients.Add(c)
            Return c
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _clients.ForEach(Sub(c) c.Close())
            Server.Stop()
            Repo.Close()
            Try
                Directory.Delete(Dir, True)
            Catch
            End Try
        End Sub
    End Class

End Module
