Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.OMLSDB.DAL
Imports OM.Packet.protocol
Imports Xunit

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

    ''' <summary>True once cond holds, the window messages run meanwhile (False after 20 s).</summary>
    Public Function PumpUntil(cond As Func(Of Boolean)) As Boolean
        Return WaitFor(Function()
                           Windows.Forms.Application.DoEvents()
                           Return cond()
                       End Function)
    End Function

    ''' <summary>A mouse click on a control, as the user makes it.</summary>
    Public Sub Click(c As Windows.Forms.Control)
        GetType(Windows.Forms.Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>The first T in list that meets cond, waited for (Nothing after 20 s); pump runs before each look.</summary>
    Public Function FirstReceived(Of T As Element)(list As List(Of Element), cond As Func(Of T, Boolean), Optional pump As Action = Nothing) As T
        Dim found As T = Nothing
        WaitFor(Function()
                    pump?.Invoke()
                    SyncLock list
                        found = list.OfType(Of T)().FirstOrDefault(cond)
                    End SyncLock
                    Return found IsNot Nothing
                End Function)
        Return found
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

        ''' <summary>A client for this server, signed in.</summary>
        Public Function SignIn(name As String, Optional password As String = Nothing) As XMPPClient
            Dim c = Client(name, password)
            c.Connect()
            Assert.True(WaitFor(Function() c.Authenticated), name & " signs in")
            Return c
        End Function

        ''' <summary>c is the program's signed-in user, with its local databases in this folder and no chats of an earlier one open.</summary>
        Public Sub UseAsProgramUser(c As XMPPClient)
            Modcommon.ICHAT_TABS?.ClearWebChat()
            ExClient.Init(c)
            Modcommon.OMDB = New OMRepository(Path.Combine(Dir, c.Username & ".db3"))
            Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(Dir, c.Username & "Log.db3"))
        End Sub

        ''' <summary>What c receives from now on: messages, presences and IQs.</summary>
        Public Function Received(c As XMPPClient) As List(Of Element)
            Dim list As New List(Of Element)
            Dim add = Sub(el As Element)
                          SyncLock list
                              list.Add(el)
                          End SyncLock
                      End Sub
            AddHandler c.OnMessage, Sub(s, m) add(m)
            AddHandler c.OnPresence, Sub(s, p) add(p)
            AddHandler c.OnIq, Sub(s, iq) add(iq)
            Return list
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

    ''' <summary>ann, the program's user, and bob, signed in on a stand-in of their own; what bob receives is gathered.</summary>
    Public MustInherit Class AnnAndBob
        Implements IDisposable

        Protected ReadOnly _sv As New StandIn()
        Protected ReadOnly _ann As XMPPClient = _sv.SignIn("ann")
        Protected ReadOnly _bob As XMPPClient = _sv.SignIn("bob")
        Protected ReadOnly _atBob As List(Of Element) = _sv.Received(_bob)

        Protected Sub New()
            _sv.UseAsProgramUser(_ann)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            _sv.Dispose()
        End Sub
    End Class

End Module
