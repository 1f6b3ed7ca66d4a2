Partial Public Class ChatMaster

    ''' <summary>
    ''' One RD-Pro step run off the UI thread (RunRDProInBackground): Work runs on the job's thread,
    ''' OnSuccess on the owner's UI thread once Work returned; a failure goes to OnRDProStepFailed.
    ''' </summary>
    Private NotInheritable Class RdProBackgroundJob
        Public Owner As ChatMaster
        Public What As String
        Public Work As Action
        Public OnSuccess As Action
        Public FallbackChatKey As String

        Public Sub Run()
            Try
                If Work IsNot Nothing Then Work()
            Catch ex As Exception
                LogData("RDPro: " & What & " failed", ex)
                Dim message As String = ex.Message
                Owner.RunRDProOnUi(New MethodInvoker(Sub() Owner.OnRDProStepFailed(What, FallbackChatKey, message)))
                Return
            End Try
            If OnSuccess IsNot Nothing Then Owner.RunRDProOnUi(New MethodInvoker(Sub() OnSuccess()))
        End Sub
    End Class

End Class
