' Tracks chat rooms whose profile photo is missing locally, asks the server for those photos, and
' installs the photos that come back. ProcessRoomProfile registers a room through AddRoom, grouped
' by remote server ID, and queues RequestDownloadRoomProfile as an interval task. That method
' sends one request per server and records the requested rooms in _processingRooms. When the zip
' arrives, ProcessDownloadProfile extracts it and hands its files to ProcessFiles. ProcessFiles
' stores the photos, updates the database and raises the room-photo event. ClearProcessingRooms
' then drops the requested rooms and any server left with no rooms.
Imports OM.Packet.protocol.client
Imports OM.Packet
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Client
Imports OM.Common
Imports OM.Common.Common
Imports System.IO
Imports OM.Common.RequestTracker
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.DragDrop
Imports OM.User

Friend NotInheritable Class RoomProfileHelper

	''' <summary>
	''' Remote server ID to its pending rooms; ID 0 holds rooms whose message had no usable rsid
	''' attribute.
	''' </summary>
	Private Shared _servers As New SafeDictionary(Of Long, RoomProfileInfo)
	''' <summary>
	''' Room keys from the last download request; ClearProcessingRooms removes only these, so rooms
	''' added after that request stay queued.
	''' </summary>
	Private Shared _processingRooms As String() = {}

	Public Shared Function CheckServerExists(ByVal key As String) As Boolean
		Try
			If _servers Is Nothing OrElse key Is Nothing Then Return False
			Return _servers.ContainsKey(key)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Shared Sub ClearRooms()
		Try
			_servers.Clear()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub ClearProcessingRooms()
		Try
			Dim removeServers As New List(Of Long)
			' Works on a copy of the servers so RemoveServer can change the dictionary during this
			' pass. Example: server 7 has rooms A and B and A was requested, so 7 keeps B; if both
			' were requested, server 7 is removed.
			Dim allServers As RoomProfileInfo() = _servers.Copy()
			For Each info As RoomProfileInfo In allServers
				info.Rooms.RemoveAll(Function(r) _processingRooms.Contains(r))
				If info.Rooms.Count = 0 Then removeServers.Add(info.RemoteServerID)
			Next

			If removeServers.Count > 0 Then
				For Each serverID As Long In removeServers
					RemoveServer(serverID)
				Next
			End If
			removeServers.Clear()
			_processingRooms = New String() {}
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub AddRoom(ByVal remoteServerID As Long, ByVal roomKey As String)
		Try
			' Creates the server entry the first time a room arrives for that ID; a room key
			' already listed is not added again.
			Dim serverInfo As RoomProfileInfo = GetServer(remoteServerID)
			If serverInfo Is Nothing Then
				serverInfo = New RoomProfileInfo With {.RemoteServerID = remoteServerID}
				_servers.Add(remoteServerID, serverInfo)
			End If

			If Not serverInfo.Rooms.Contains(roomKey) Then serverInfo.Rooms.Add(roomKey)

			' The download runs later as an interval task, not inside this call.
			ToDoIntervalTask.Add("DOWNLOADROOMPROFILE", AddressOf RequestDownloadRoomProfile, 5)

		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Function GetServer(ByVal remoteServerID As Long) As RoomProfileInfo
		Dim result As RoomProfileInfo = Nothing
		Try
			' Returns Nothing when the server is not registered or the lookup throws.
			If CheckServerExists(remoteServerID) Then
				result = _servers(remoteServerID)
			End If
		Catch ex As Exception

		End Try

		Return result
	End Function
	Public Shared Function GetServers() As RoomProfileInfo()
		Try
			' Returns a copy, so callers can loop over it while the dictionary changes.
			Return _servers.Copy()
		Catch ex As Exception

		End Try
	End Function
	Public Shared Function GetRooms() As String()
		Try
			Dim allRooms As New List(Of String)
			Dim allServers As RoomProfileInfo() = _servers.Copy()
			For Each info As RoomProfileInfo In allServers
				allRooms.AddRange(info.Rooms)
			Next
			Return allRooms.ToArray()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Shared Sub RemoveServer(ByVal remoteServerID As Long)
		Try
			If _servers Is Nothing Then Return

			_servers.Remove(remoteServerID)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub


	Public Shared Sub SendProfileAsFile(ByVal roomKey As String, ByVal profilePath As String)
		Try
			Dim fileTransfer As New OM.File.FileTransfer
			' Sends the profile file to the room's JID; the other arguments are fixed values for
			' FileTransfer.Init.
			fileTransfer.Init(CreateJID(roomKey), profilePath, "", True, "", False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", True, False, False, False, False, "", "", False, 0L)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub ProcessRoomProfile(ByVal m As Message)
		Try
			' The message sender's bare JID is the room key and its body is the photo key.
			Dim roomKey As String = m.From.Bare
			Dim photoKey As String = m.Body

			' A photo key that is not a plain file name is never combined into a path, and the
			' room is queued for download.
			Dim roomPhotoFile As String = If(IsPlainFileName(photoKey), IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey), Nothing)
			Dim remoteserverID As Long = 0
			If m.HasAttribute("rsid") Then
				' A missing or unparsable rsid leaves the ID at 0.
				Long.TryParse(m.GetAttribute("rsid"), remoteserverID)
			End If

			If roomPhotoFile Is Nothing OrElse Not IO.File.Exists(roomPhotoFile) Then
				AddRoom(remoteserverID, roomKey)
			End If

		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub RequestDownloadRoomProfile()
		Try
			Dim downloadRooms As New List(Of String)
			Dim allServers As RoomProfileInfo() = GetServers()
			For Each sInfo As RoomProfileInfo In allServers
				' One message per server; its body joins that server's room keys, so rooms a and b
				' give "a,b".
				Dim m As Message = New Message
				m.Type = Protocol.client.MessageType.chat
				m.From = ExClient.Client.MyJid
				m.SetAttribute("mt", 5)
				m.SetAttribute("cmd", 115)
				downloadRooms.AddRange(sInfo.Rooms)

				' The rsid attribute is set only for a positive server ID, matching the 0 default
				' in ProcessRoomProfile.
				If sInfo.RemoteServerID > 0 Then
					m.SetAttribute("rsid", sInfo.RemoteServerID)
				End If

				' The list grows on each pass, so after the loop it holds the rooms of all
				' servers.
				_processingRooms = downloadRooms.ToArray()
				m.Body = String.Join(",", sInfo.Rooms)

				ExClient.Client.Send(m)
			Next
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub ProcessDownloadProfile(ByVal downloadFile As String)
		Try
			If Not File.Exists(downloadFile) Then Return

			Dim zipHelper As New FastZip
			' Extracts into a folder next to the zip that is named after it, so x.zip goes to a
			' sibling folder x.
			Dim extractFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(downloadFile), IO.Path.GetFileNameWithoutExtension(downloadFile))

			SetICSharpCodeDefaultCodePage()
			zipHelper.ExtractZip(downloadFile, extractFolder, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

			If Not Directory.Exists(extractFolder) Then
				Return
			End If

			' Only top-level files of the extracted folder are handled.
			Dim allFiles() As IO.FileInfo = GetLogFiles(extractFolder)
			If allFiles IsNot Nothing AndAlso allFiles.Count > 0 Then
				ProcessFiles(allFiles)
			End If

			' Lets queued UI messages run before the zip and the extracted folder are deleted.
			Application.DoEvents()

			OM.Common.Func.DeleteFile(downloadFile)
			Directory.Delete(extractFolder, True)

			' Runs only on success; a missing zip or an exception leaves the requested rooms
			' queued.
			ClearProcessingRooms()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Private Shared Sub ProcessFiles(ByVal allFiles() As IO.FileInfo)
		Try
			Dim rooms As List(Of DTO.ChatRoom) = OMDB.GetChatRooms(GetRooms())
			' Each room is indexed by both its current and its new key, so a file named with
			' either key finds the room.
			Dim allRooms As New Dictionary(Of String, DTO.ChatRoom)
			For Each room As DTO.ChatRoom In rooms
				If Not String.IsNullOrEmpty(room.ChatRoomKey) Then allRooms(room.ChatRoomKey) = room
				If Not String.IsNullOrEmpty(room.NewChatRoomKey) Then allRooms(room.NewChatRoomKey) = room
			Next

			Dim updateRooms As New List(Of DTO.ChatRoom)
			For Each photoFile As IO.FileInfo In allFiles
				Dim d() As String = Split(photoFile.Name, "@D@")
				If d.Length < 2 Then Continue For

				Dim roomKey As String = d(0)
				Dim photoKey As String = d(1)

				If String.IsNullOrEmpty(roomKey) OrElse String.IsNullOrEmpty(photoKey) Then Continue For
				If Not IsPlainFileName(photoKey) Then Continue For

				Dim room As DTO.ChatRoom = Nothing
				allRooms.TryGetValue(roomKey, room)

				' The room's old photo is deleted only when it differs from the incoming one.
				If room IsNot Nothing AndAlso Not photoKey.Equals(room.PhotoKey) Then
					Actions.DeleteRoomPhoto(room.PhotoKey)
				End If

				' Clears any existing copy of the new photo before the files are rewritten.
				Actions.DeleteRoomPhoto(photoKey)

				Dim savePath As String = IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey)
				Dim smallPath As String = IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)
				Dim bigPath As String = IO.Path.Combine(CHATROOM_PHOTO_BIG_PATH, photoKey)
				Try
					' File.Copy does not overwrite, so each target is deleted first; the big copy
					' is the source for the resized profile image.
					OM.Common.Func.DeleteFile(bigPath)
					File.Copy(photoFile.FullName, bigPath)

					OM.Common.Func.DeleteFile(savePath)
					ImageHelper.Resize(bigPath, PROFILE_SIZE, PROFILE_SIZE, savePath, False)
				Catch ex As Exception
					' A failed copy or resize is logged only, and the room is still updated and
					' its event still raised.
					OM.Common.Func.LogData(bigPath, ex)
				End Try

				updateRooms.Add(New DTO.ChatRoom With {.ChatRoomKey = roomKey, .PhotoKey = photoKey})

				' Builds the small image, or falls back to the default, for the event handlers.
				Dim smallImage As Image = SaveRoomSmallPhoto(photoKey)
				EventHandlers.RaiseSetRoomPhoto(roomKey, smallImage, smallPath)
			Next
			' All photo keys go to the database in one batch after the loop.
			If updateRooms.Count > 0 Then OMDB.UpdateChatRoomPhotoKeys(updateRooms)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Rejects empty names, "." and "..", and any name with an invalid file-name character,
	''' including path separators, so Path.Combine keeps the result inside the photo folder.
	''' </summary>
	Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
		If String.IsNullOrEmpty(name) Then Return False
		If name = "." OrElse name = ".." Then Return False
		Return name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0
	End Function

	Private Shared Function GetLogFiles(ByVal logPath As String) As IO.FileInfo()
		Dim allFiles As IO.FileInfo() = _
				(From f In Directory.GetFiles(logPath, "*", SearchOption.TopDirectoryOnly) Select fi = New IO.FileInfo(f) Order By fi.Name Descending).ToArray
		Return allFiles
	End Function

	Public Shared Function SaveRoomSmallPhoto(ByVal photoKey As String) As Image
		Try
			If photoKey Is Nothing Then photoKey = String.Empty
			' Default image, returned when the room photo file does not exist.
			Dim photo As Image = My.Resources.c_hash
			Dim roomPhotoPath As String = IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey)
			Dim smallPath As String = IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)
			If File.Exists(roomPhotoPath) Then
				' The 38x38 small copy is made once and then reused as long as it exists.
				If Not File.Exists(smallPath) Then
					ImageHelper.Resize(roomPhotoPath, 38, 38, smallPath, False)
				End If
				photo = OM.Common.Modcommon.ImageFromFile(smallPath, False, False)
			End If

			Return photo
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Shared Function ProfileExists(ByVal photoKey As String) As Boolean
		Try
			' Only the small copy is checked, so a room with a full photo but no small copy counts
			' as missing.
			If Not String.IsNullOrEmpty(photoKey) AndAlso File.Exists(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)) Then Return True
			Return False
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

End Class
