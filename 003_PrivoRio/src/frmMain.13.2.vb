' Adds to the frmMain form, which inherits frmResize, a private enumeration naming the details of
' a success message.
Partial Public Class frmMain
	Inherits frmResize

#Region "Enum"

	''' <summary>
	''' Members take implicit Integer values from 0 in declaration order, so CompanyID is 0 and
	''' UserKey is 2; inserting a member shifts every later value.
	''' </summary>
	Private Enum SuccessMessageDetail
		CompanyID
		UserID
		UserKey
		UserName
		DisplayName
		GroupName
		Gender
		Email
		MobilePhone
		PersonalMessage
		Status
		CompanyName
		Role
		BlockFile
		VoiceServerIP
		IdleMinutes
		ChangePassword
		ChangePhone
		RemoteDesktop
		VoiceChat
		VideoChat
		ConfidenticalMessage
		DisplayMobileStatusOnline
		ChangeProfilePicture
		DisableSignout
		ServerDate
		ServerVersion
		SaveFile
		Buzz
		PreviousGroupChatMessage
		ServerLessCommunication
		SaveLog
		AcknowledgementMessage
		CopyPasteMessage
		CreateChatRoom
		EditDeleteMessage
		IPRange

		''' <summary>
		''' Blank lines do not affect numbering: NetworkID is 37, right after IPRange at 36.
		''' </summary>
		NetworkID
		HideUserProfile
		DisplayAllUsersTab
		ChatWindowBackground

		SSLVoipServer
		AudioRecord
		DisableExit
		IsSSLWebApi
		WebApiPort
		IsManagerForAll
		LogAndFileStorageInLocal
		DeviceID
		AccessKey
		Title
		DonotFileAutoDownload
		EditDeleteMinutes
		DisablePersonalMessage
		CustomDepartments
		CreateGroupChat
		ServerTimeZone
		EnableWorkflow
		''' <summary>
		''' As the last member, AllowAIAssistants is 58, giving 59 members.
		''' </summary>
		AllowAIAssistants
	End Enum

#End Region

End Class
