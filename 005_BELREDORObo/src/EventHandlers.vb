' Provides app-wide shared events that let forms announce a drive file load request for a key and
' a saved AI chat configuration. Events are raised only through the Raise methods, which log any
' exception a handler throws instead of passing it on.
Imports OM.Common.Func

Public Class EventHandlers
	Public Shared Event LoadDriveFiles(ByVal key As String)
	Public Shared Event SettingsSaved As EventHandler(Of SettingsSavedEventArgs)
    Public Shared Sub RaiseLoadDriveFiles(ByVal key As String)
		Try
			RaiseEvent LoadDriveFiles(key)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Public Shared Sub RaiseSettingsSaved(ByVal frm As AIChatSettings)
		Try
			' The sender is Nothing, so handlers read the settings from the args.
			RaiseEvent SettingsSaved(Nothing, New SettingsSavedEventArgs(frm))
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

End Class

Public Class SettingsSavedEventArgs
    Inherits EventArgs

    Public Property AIChatID As Long
    Public Property AIChatName As String
    Public Property ServerUrl As String
    Public Property ApiKey As String
    Public Property ModelName As String
    Public Property SystemPrompt As String
    Public Property MaxHistory As Integer
	Public Property ProviderName As String

	''' <summary>
	''' Copies the form's values once, so handlers see the settings as they were when the event was
	''' raised.
	''' </summary>
	Public Sub New(ByVal frm As AIChatSettings)

        AIChatID = frm.AIChatID
        AIChatName = frm.AIChatName
        ServerUrl = frm.ServerUrl
        ApiKey = frm.ApiKey
        ModelName = frm.ModelName
        SystemPrompt = frm.SystemPrompt
        MaxHistory = frm.MaxHistory
		ProviderName = frm.ProviderName


	End Sub

End Class
