Imports System.Text
Imports ServerManager
Imports Xunit

''' <summary>The admin channel's handshake: the contact server's first reply accepts (character 31) or refuses the manager.</summary>
Public Class AdminChannelTests

    <Fact>
    Public Sub ReplyStartingWith31_AcceptsTheManager()
        Dim client As New CSClient()
        Dim seen As New List(Of OM.OMLS.ConnectionStatus)
        AddHandler client.ContactServer_StatusChange, Sub(s, d) seen.Add(s)
        client.ProcessAnonymousData(Encoding.UTF8.GetBytes(ChrW(31) & "#ACCEPTED;app;guid;1;sync;^key^"))
        Assert.True(OM.OMLS.ModConnection.CSCONNECTED)
        Assert.True(client.Authenticated)
        Assert.Equal({OM.OMLS.ConnectionStatus.SUCCESS}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub AnyOtherReply_RefusesAndCloses()
        Dim client As New CSClient()
        Dim seen As New List(Of OM.OMLS.ConnectionStatus)
        AddHandler client.ContactServer_StatusChange, Sub(s, d) seen.Add(s)
        client.ProcessAnonymousData(Encoding.UTF8.GetBytes(ChrW(30) & "#REFUSED"))
        Assert.False(OM.OMLS.ModConnection.CSCONNECTED)
        Assert.Empty(seen)
    End Sub

End Class
