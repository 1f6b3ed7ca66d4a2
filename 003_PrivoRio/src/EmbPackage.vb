''' <summary>Closes the popup shell of a P2P video call (on the chat form's thread).</summary>
Public Module EmbPackage

    Public Sub CloseVideoShell(shell As OM.RD.RemoteDesktop)
        Try
            If shell Is Nothing Then Exit Sub
            shell.ClearP2PVideo()
            shell.CloseNow()
        Catch ex As Exception
            LogData("CloseVideoShell", ex)
        End Try
    End Sub

End Module
