' Records chat messages exchanged between the current user and an AI provider in a log store split
' into tables by time, and holds the shared repositories behind it. Init must run first, because
' every other method goes through the shared OMLOGDB field. The two Save wrappers fix the
' direction and type code and pass on to SaveLogMessage, which forwards each entry to the server
' and can also store it locally.
Imports System.Windows.Forms

Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Common.Func
Imports OM.User.UserServices

Public Class DBHelper

	Public Shared OMDB As OM.OMDB.OMRepository
	Public Shared OMLOGDB As OM.OMDB.OMLogRepository

	''' <summary>
	''' A failure opening either repository is only logged, so a field left as Nothing shows up
	''' later as a logged exception in the callers.
	''' </summary>
	Public Shared Sub Init()
		Try

			OMDB = New OM.OMDB.OMRepository(OM_DB_PATH)
			OMLOGDB = New OM.OMDB.OMLogRepository(OM_LOG_DB_PATH)

		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Outgoing message: the sender is the current user, the recipient is the provider, and the
	''' type code is "S".
	''' </summary>
	Public Shared Function SaveMyMessage(ByVal groupChatKey As String, ByVal providerName As String, ByVal message As String, Optional ByVal messageID As String = "") As Boolean
		Try
			Return SaveLogMessage(groupChatKey, GetCurrentUserDisplayName(), providerName, "S", message, "", messageID)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function

	''' <summary>
	''' Incoming reply: sender and recipient are swapped relative to SaveMyMessage, the type is "R",
	''' and the reply ID links it to the message it answers.
	''' </summary>
	Public Shared Function SaveOboMessage(ByVal groupChatKey As String, ByVal providerName As String, ByVal message As String, Optional ByVal replyMessageID As String = "", Optional ByVal messageID As String = "") As Boolean
		Try

			Return SaveLogMessage(groupChatKey, providerName, GetCurrentUserDisplayName(), "R", message, replyMessageID, messageID)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function

	Public Shared Function SaveLogMessage(ByVal groupChatKey As String, ByVal fromName As String, ByVal toName As String, ByVal type As String, ByVal message As String, Optional ByVal replyMessageID As String = "", Optional ByVal messageID As String = "") As Boolean
		Try
			' A missing ID is generated so each stored entry carries one.
			If String.IsNullOrEmpty(messageID) Then messageID = GetUniqueAlphaNumericID()
			message = message.Trim()

			' The table is chosen from the current time, so an entry lands in the table for the
			' moment it is saved.
			Dim tableName = OMLOGDB.CTableName(Now)

			Dim obj As New UserLog

			obj.CreatedTime = ToStandardDateString(Now)
			obj.UserID = 0
			obj.Type = type
			obj.FromName = fromName
			obj.ToName = toName
			obj.MsgFormat = String.Empty
			obj.MessageID = messageID
			obj.Message = message
			obj.IsUnread = False
			obj.IsEdit = False
			obj.IsAnnouncement = False
			obj.IsFile = False
			obj.IsVoiceCall = False
			obj.IsApiNotify = False
			obj.ApiColor = String.Empty
			obj.ApiTitle = String.Empty
			obj.FileName = String.Empty
			obj.FileMode = String.Empty
			obj.IsServerDelivered = True
			obj.IsPluginFile = False
			obj.ReplyMessageID = replyMessageID
			obj.IsDelivered = True
			obj.Files_Attached_Path = String.Empty
			obj.IsPeer = False
			obj.IsAcknowledgement = False
			obj.GroupChatKey = groupChatKey
			obj.IsGroupChat = True
			obj.IsChatRoom = False
			obj.IsGroupchatSubject = False
			obj.IsRightsideNotify = False
			obj.FileDescription = String.Empty
			obj.IsHtml = False
			obj.RemoteServerID = 0
			obj.IsReactMessage = False
			obj.TableName = tableName
			obj.IsVoteMessage = False

			' The entry is sent to the server before the local-save check, so the server gets it
			' even when local saving is off.
			Actions.SendMessageToServerForSaveLog(obj)

			' Exit Function here returns the Boolean default, False, even though the server send
			' has already happened.
			If CHATLOG_SAVE = False Then Exit Function
			OMLOGDB.InsertUserLogTable(tableName, obj)

		Catch ex As Exception
			LogData(ex)
		End Try

		Return True
	End Function

	Public Shared Sub DeleteOboLogs()
		Try
			' Removes the logs for OBO_KEY, passing the date from GetDevelopmentDate; failures are
			' only logged.
			OMLOGDB.DeleteOboLogs(OBO_KEY, GetDevelopmentDate())
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

End Class
