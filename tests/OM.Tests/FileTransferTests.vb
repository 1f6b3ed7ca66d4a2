Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>A file sent in a chat: offered, accepted and carried block by block through the chat server stand-in.</summary>
Public Class FileTransferTests
    Implements IDisposable

    Private ReadOnly _sv As New StandIn()

    <Fact>
    Public Sub AFileSentToAnotherUserArrivesWholeInTheReceivedFilesFolder()
        Dim ann = _sv.SignIn("ann")
        Dim bob = _sv.SignIn("bob")
        Modcommon.FILE_PATH = Path.Combine(_sv.Dir, "bob")
        Dim source = Path.Combine(_sv.Dir, "report.bin")
        Dim bytes(50000) As Byte
        Call New Random(7).NextBytes(bytes)
        IO.File.WriteAllBytes(source, bytes)

        Dim received As FileTransfer = Nothing
        AddHandler bob.OnIq, Sub(s, iq)
                                 If iq.Type = IqType.set AndAlso iq.HasTag(GetType(SI)) Then
                                     received = New FileTransfer()
                                     received.Init(iq)
                                     received.Acceptfile()
                                 End If
                             End Sub

        ExClient.Init(ann)
        Dim sent As New FileTransfer()
        sent.Init(New Jid(bob.MyJid.Bare), source, "", True, "m1", False)
        ExClient.Init(bob)
        sent.ThreadSendSiIq()

        Assert.True(WaitFor(Function() received IsNot Nothing AndAlso received.IsCompleted))
        Assert.True(WaitFor(Function() sent.IsCompleted))
        Dim target = received.GetFullPath(received.CreatedTime)
        Assert.StartsWith(Path.Combine(_sv.Dir, "bob", "Received Files"), target)
        Assert.Equal("report.bin", Path.GetFileName(target))
        Assert.Equal(bytes, IO.File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub AFileWhoseBlocksFallShortOfWhatWasSentFailsAndAForwardKeepsItsFirstID()
        Modcommon.FILE_PATH = Path.Combine(_sv.Dir, "me")
        ExClient.Init(New XMPPClient With {.UserId = 1, .MyJid = New Jid("1@test.local")})
        Dim offer As New IQ(IqType.set, New Jid("2@test.local/pc"), New Jid("1@test.local"))
        offer.AddChild(New SI With {.Id = "s9", .File = New SiFile With {.Name = "a.txt", .Size = 6}})
        offer.SetAttribute("hash", "h2")
        offer.SetAttribute("orghash", "h1")
        Dim ft As New FileTransfer()
        ft.Init(offer)
        ft.Acceptfile()

        Dim block As New IQ(IqType.set, offer.From, offer.To)
        Dim data As New Element("data", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("abc")), "http://jabber.org/protocol/ibb")
        data.SetAttribute("sid", "s9")
        block.AddChild(data)
        ft.OnDataIq(Nothing, block)
        Dim close As New IQ(IqType.set, offer.From, offer.To)
        Dim el As New Element("close", "http://jabber.org/protocol/ibb")
        el.SetAttribute("sid", "s9")
        el.SetAttribute("size", 6)
        close.AddChild(el)
        ft.OnDataIq(Nothing, close)

        Assert.False(ft.IsCompleted)
        Assert.True(ft.Failed)
        Assert.Equal("h1", ft.SaveHash)
        Assert.Equal("h2", ft.Hash)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _sv.Dispose()
    End Sub

End Class
