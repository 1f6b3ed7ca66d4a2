Imports System.IO
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports Xunit

' Mono crashed (SIGSEGV) now and then when these test classes ran side by side under load
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The client's connection code against the chat server stand-in, on a free port of this machine.</summary>
Public Class XMPPClientTests
    Implements IDisposable

    Private ReadOnly _sv As New StandIn()

    ''' <summary>A client as frmMain drives it: asks for the roster after sign-in and sends its presence when the roster has come.</summary>
    Private Class TestClient
        Public ReadOnly Client As XMPPClient
        Public ReadOnly Roster As New List(Of RosterItem)
        Public ReadOnly Presences As New List(Of Presence)
        Public ReadOnly Messages As New List(Of Message)
        Public AuthError As Element
        Public RosterDone As Boolean
        Public State As ConnectionState

        Public Sub New(c As XMPPClient)
            Client = c
            AddHandler Client.OnLogin, Sub(s) Client.RequestRoster(False)
            AddHandler Client.OnRosterItem, Sub(s, item) SyncAdd(Roster, item)
            AddHandler Client.OnRosterEnd, Sub(s)
                                               RosterDone = True
                                               Client.Send(New Presence(ShowType.NONE, "here"))
                                           End Sub
            AddHandler Client.OnPresence, Sub(s, p) SyncAdd(Presences, p)
            AddHandler Client.OnMessage, Sub(s, m) SyncAdd(Messages, m)
            AddHandler Client.OnAuthError, Sub(s, e) AuthError = e
            AddHandler Client.ServerStatusChange, Sub(s, st, d) State = st
            Client.Connect()
        End Sub

        Private Shared Sub SyncAdd(Of T)(list As List(Of T), item As T)
            SyncLock list
                list.Add(item)
            End SyncLock
        End Sub
    End Class

    <Fact>
    Public Sub TwoUsersSeeEachOtherAndExchangeAMessage()
        Dim ann As New TestClient(_sv.Client("ann"))
        Assert.True(WaitFor(Function() ann.Client.Authenticated AndAlso ann.RosterDone))
        Dim bob As New TestClient(_sv.Client("bob"))
        Assert.True(WaitFor(Function() bob.Client.Authenticated AndAlso bob.RosterDone))
        Assert.Equal("ANN", ann.Client.Displayname)
        ' each roster holds the user himself and the other
        Assert.Equal({"ANN", "BOB"}, ann.Roster.Select(Function(i) i.Name).OrderBy(Function(n) n).ToArray())
        Dim bobItem = ann.Roster.Single(Function(i) i.Name = "BOB")
        Assert.Equal(bob.Client.MyJid.Bare, bobItem.Jid.Bare)
        Assert.Equal("Sales", bob.Roster.Single(Function(i) i.Name = "ANN").GetGroups()(0).Name)

        ' each gets the other's presence: Bob when his roster comes, Ann when Bob sends his
        Assert.True(WaitFor(Function() bob.Presences.Any(Function(p) p.From.Bare = ann.Client.MyJid.Bare AndAlso p.Status = "here")))
        Assert.True(WaitFor(Function() ann.Presences.Any(Function(p) p.From.Bare = bob.Client.MyJid.Bare)))

        Dim msg As New Message(bobItem.Jid, MessageType.chat, "hello <Bob> & all")
        msg.Id = Id.GetNextId()
        msg.SetAttribute("mt", "1")
        ann.Client.Send(msg)
        Assert.True(WaitFor(Function() bob.Messages.Count > 0))
        Dim got = bob.Messages(0)
        Assert.Equal("hello <Bob> & all", got.Body)
        Assert.Equal(MessageType.chat, got.Type)
        Assert.Equal(msg.Id, got.Id)
        Assert.Equal("1", got.GetAttribute("mt"))
        Assert.Equal(ann.Client.MyJid.Bare, got.From.Bare)

        ' signing out tells the other
        bob.Client.Close()
        Assert.True(WaitFor(Function() ann.Presences.Any(Function(p) p.From.Bare = bob.Client.MyJid.Bare AndAlso p.Type = PresenceType.unavailable)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _sv.Dispose()
    End Sub

End Class
