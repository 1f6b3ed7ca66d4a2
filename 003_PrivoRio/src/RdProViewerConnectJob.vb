Partial Public Class ChatMaster

    ''' <summary>
    ''' Connects the viewer to a one-to-one share offer (Connect on the job's thread), then tells the
    ''' chat how it went (AfterConnect on the UI thread).
    ''' </summary>
    Private NotInheritable Class RdProViewerConnectJob
        Public Owner As ChatMaster
        Public Key As String
        Public Ip As String
        Public Port As Integer
        Public Pin As String
        Public ViewOnly As Boolean
        Public Sender As String
        Public Candidates As String
        Private _failure As String

        Public Sub Connect()
            Try
                BELREDOR.RDPro.RdProSessions.StartViewer(Key, Ip, Port, Pin, ViewOnly, Candidates, windowTitle:=GetRDProViewerTitle(Sender))
            Catch ex As Exception
                LogData("RDPro: viewer.connect to " & Sender & " failed", ex)
                _failure = ex.Message
            End Try
        End Sub

        Public Sub AfterConnect()
            Dim xArg As ExtendsChatArgs = Owner.GetRDProArg(Key)
            If _failure IsNot Nothing Then
                If xArg IsNot Nothing Then Owner.StopRDProSession(xArg, True, "p2p-failed", _failure, BELREDOR.RDPro.RdProRole.Viewer)
                Owner.ShowRDProError(_failure)
                Return
            End If
            Owner.SetRDProDirTag(Key, BELREDOR.RDPro.RdProRole.Viewer, "G")
            Owner.ShowRDProStatus(String.Format("{0} {1}", ChangeLanguageForText("Remote Desktop"), ChangeLanguageForText("is established successfully.")))
        End Sub
    End Class

End Class
