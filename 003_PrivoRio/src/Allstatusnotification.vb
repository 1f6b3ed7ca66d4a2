''' <summary>
''' Status-notification filter that accepts every user: IsValid returns True for any ID, and Init
''' and Dispose do nothing.
''' </summary>
Public Class AllStatusNotification
	Implements IStatusNotification

	Public Sub Init() Implements IStatusNotification.Init

	End Sub

	Public Function IsValid(ByVal userID As Long) As Boolean Implements IStatusNotification.IsValid
		Return True
	End Function

	Public Sub Dispose() Implements IStatusNotification.Dispose

	End Sub
End Class
