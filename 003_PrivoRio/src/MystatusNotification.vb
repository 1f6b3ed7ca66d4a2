' Status-notification filter that loads the distinct user IDs of custom groups on Init and then
' accepts only those IDs until Dispose drops the list.
Imports OM.OMDB
Imports OM.Common
Imports OM.Common.Common

Public Class MyStatusNotification
	Implements IStatusNotification

	Private _myUsers As List(Of Long)

	Public Sub Init() Implements IStatusNotification.Init
		Try
			_myUsers = OMDB.GetDistinctCustomGroupUserIDs()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Function IsValid(ByVal userID As Long) As Boolean Implements IStatusNotification.IsValid
		Try
			' Before Init, after Dispose or after a failed load the list is Nothing, so every user
			' is rejected.
			If _myUsers IsNot Nothing AndAlso _myUsers.Contains(userID) Then Return True
			Return False
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Sub Dispose() Implements IStatusNotification.Dispose
		_myUsers = Nothing
	End Sub
End Class
