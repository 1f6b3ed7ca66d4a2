''' <summary>
''' One remote server's ID and the room keys waiting for profile download from it.
''' </summary>
Friend NotInheritable Class RoomProfileInfo

	Public Property RemoteServerID As Long
	Public Rooms As New List(Of String)

End Class
