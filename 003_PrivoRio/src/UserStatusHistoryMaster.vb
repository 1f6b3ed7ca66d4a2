''' <summary>
''' Plain data holders: a master pairs a NetworkID with its status entries, and scroll details keep
''' LastFromDate and IsDone.
''' </summary>
Class UserStatusHistoryMaster
    Public NetworkID As Int16
    Public StatusHistoryDetails As New List(Of UserStatusHitoryDetails)
End Class

Class UserStatusHitoryDetails
    Public SDate, STime, Status As String
    Public FullTime As DateTime
End Class

Class UserStatusScrollDetails
    Public NetworkID As Int16
    Public LastFromDate As String
    Public IsDone As Boolean
End Class
