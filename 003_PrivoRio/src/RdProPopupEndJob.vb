Partial Public Class ChatMaster

    ''' <summary>End on the RD-Pro popup: this side stops sharing (the peer is told) on the owner's thread.</summary>
    Private NotInheritable Class RdProPopupEndJob
        Public Owner As ChatMaster
        Public ChatKey As String

        Public Sub Run()
            Try
                Dim xArg As ExtendsChatArgs = Owner.GetRDProArg(ChatKey)
                If xArg Is Nothing Then
                    Owner.HideRDProHostPopup(ChatKey)
                    Return
                End If
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Owner.StopRDProGroup(xArg, True)
                Else
                    Owner.StopRDProSession(xArg, True, String.Empty, String.Empty, BELREDOR.RDPro.RdProRole.Host)
                End If
            Catch ex As Exception
                LogData("RdProPopupEndJob", ex)
            End Try
        End Sub
    End Class

End Class
