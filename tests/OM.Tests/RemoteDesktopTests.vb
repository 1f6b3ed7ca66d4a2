Imports OM.RD
Imports Xunit

''' <summary>The call shell when a peer-to-peer (RD-Pro) voice call drives it.</summary>
Public Class RemoteDesktopTests

    <Fact>
    Public Sub APeerToPeerCallTakesTheShellsMuteEndAndPresenceUntilItIsCleared()
        Dim muted As New List(Of Boolean)
        Dim hungUp As Integer = 0
        Dim peerThere As Boolean = False
        Dim shell As New RemoteDesktop()
        shell.PrepareP2PVoice("Me", "Ann", "1^2^ab", False, Sub() hungUp += 1, Sub(m) muted.Add(m), Function() peerThere)

        Assert.True(shell.IsP2PVoice)
        Assert.False(shell.CheckUsersInChannel())
        peerThere = True
        Assert.True(shell.CheckUsersInChannel())
        shell.MuteMicVoice()
        shell.MuteMicVoice()
        Assert.Equal({True, False}, muted)
        shell.EndVoiceCall()
        Assert.Equal(1, hungUp)

        shell.ClearP2PVoice()
        Assert.False(shell.IsP2PVoice)
        shell.EndVoiceCall()
        Assert.Equal(1, hungUp)
    End Sub

End Class
