' Decides whether a user's status change shows a popup and plays a sound. Init picks a filter from
' the selected tab: the all and recent tabs accept everyone, and other tabs accept only
' custom-group users. It loads that filter and hooks itself to frmUsers.TabChanged, so each tab
' switch rebuilds the filter. ShowStatusNotification checks the settings, the filter, the client's
' own status and the login time, then reuses a single popup window until it is closed.
Imports OM
Imports OM.Common
Imports OM.Common.Common
Imports OM.Common.Modcommon
Imports System.IO

Public Class StatusNotificationHelper

	Private Shared _statusNotification As IStatusNotification
	Private Shared _displayStatusNotification As StatusNotification

	Public Shared Sub Init()
		Try
			' When not authenticated, the previous filter stays in place.
			If Not ExClient.Client.Authenticated Then Return

			If _statusNotification IsNot Nothing Then _statusNotification.Dispose()

			If ALL_USERS_TAB_SELECTED OrElse RECENT_TAB_SELECTED Then
				_statusNotification = New AllStatusNotification
			Else
				_statusNotification = New MyStatusNotification
			End If

			Reset()

			ResetTabchangedEvent()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub Reset()
		Try
			If _statusNotification IsNot Nothing Then _statusNotification.Init()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Private Shared Sub ResetTabchangedEvent()
		Try
			' Removing the handler before adding it keeps a single subscription, because Init runs
			' again on each tab change.
			RemoveTabChangedEvent()
			AddHandler My.Forms.frmUsers.TabChanged, AddressOf Init
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Private Shared Sub RemoveTabChangedEvent()
		Try
			RemoveHandler My.Forms.frmUsers.TabChanged, AddressOf Init
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub Dispose()
		Try
			If _statusNotification IsNot Nothing Then _statusNotification.Dispose()
			_statusNotification = Nothing

			RemoveTabChangedEvent()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub ShowStatusNotification(ByVal userID As Long, ByVal message As String)
		Try
			If Not SHOW_POPUP_MESSAGE Then Return
			' Only the users the tab's filter takes (all, or those in custom groups).
			If _statusNotification IsNot Nothing AndAlso Not _statusNotification.IsValid(userID) Then Return
			If ExClient.Client.UserStatus = OM.Packet.protocol.client.ShowType.Offline Then Return

			' No popups in the first 5 minutes after login; a login at 10:00 with a status change
			' at 10:04 gives 4, so the change is skipped.
			If DateDiff(DateInterval.Minute, ExClient.Client.LoggedInTime, Now) < 5 Then Return

			' Only the first message creates the window and is cut to 50 characters; later
			' messages replace the text of the open window.
			If _displayStatusNotification Is Nothing Then
				_displayStatusNotification = New StatusNotification(ThreeDots(message, 50))
				AddHandler _displayStatusNotification.FormClosed, AddressOf OnStatusNotificationFormClosed
				_displayStatusNotification.Notify(False)
			Else

				_displayStatusNotification.ChangeNotificationMessage(message)
			End If

			' Any message containing "Off" plays the logout sound and every other message plays
			' the login sound, each only if it is enabled and the file exists.
			If message.Contains("Off") Then
				If IS_LOGOUT_SOUND AndAlso IO.File.Exists(LOGOUT_SOUND) Then
					IPLAY_SOUND.PlaySound(LOGOUT_SOUND)
				End If

			Else
				If IS_LOGIN_SOUND AndAlso IO.File.Exists(LOGIN_SOUND) Then
					IPLAY_SOUND.PlaySound(LOGIN_SOUND)
				End If
			End If

		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Private Shared Sub OnStatusNotificationFormClosed()
		Try
			If _displayStatusNotification IsNot Nothing Then
				' Clearing the field lets the next notification open a new window.
				RemoveHandler _displayStatusNotification.FormClosed, AddressOf OnStatusNotificationFormClosed
			End If
			_displayStatusNotification = Nothing
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub


End Class
