Partial Public Class ChatMaster

    ''' <summary>The RD-Pro popup takes over a call's popup: it is rebuilt around the call on its owner's thread.</summary>
    Private NotInheritable Class RdProPopupTakeoverJob
        Public Owner As ChatMaster
        Public ChatKey As String

        Public Sub Run()
            Owner.RefreshRDProPopupVoice(ChatKey, String.Empty)
        End Sub
    End Class

End Class
