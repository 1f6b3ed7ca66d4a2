''' <summary>
''' Plain field holders for status history: a per-network record grouping detail rows of date, time,
''' status text and full timestamp, and a per-network record with a last-from date and done flag.
''' </summary>
Class UserStatusHistoryMaster

    Public NetworkID As Int16
    Public StatusHistoryDetails As List(Of UserStatusHitoryDetails)

    Public Sub New()
        StatusHistoryDetails = New List(Of UserStatusHitoryDetails)()
    End Sub

End Class

Class UserStatusHitoryDetails
    Public SDate As String
    Public STime As String
    Public Status As String
    Public FullTime As Date
End Class

Class UserStatusScrollDetails
    Public NetworkID As Int16
    Public LastFromDate As String
    Public IsDone As Boolean

End Class
