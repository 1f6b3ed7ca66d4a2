''' <summary>
''' Search result entry that can be a person or a chat room.
''' </summary>
Public Class SearchPerson

	Public Property Name As String
	Public Property Key As String
	Public Property Rank As Long
	Public Property IsChatRoom As Boolean
	Public Property DepartmentName As String

End Class
