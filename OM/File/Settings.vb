Namespace File

    ''' <summary>
    ''' The user's file settings, set at sign-in (Actions.SetChatLogSaveRelatedSettings): files kept on
    ''' the server, the chat log kept (FileTransfer.SaveLog writes nothing without it), logs and files
    ''' kept on this machine, received files not downloaded by themselves.
    ''' </summary>
    Public Class Settings

        Public Shared Property SaveFileOnServer As Boolean
        Public Shared Property ChatLogSave As Boolean = True
        Public Shared Property EnableLogAndFileStorageInLocal As Boolean = True
        Public Shared Property IsDonotFileAutoDownload As Boolean

        Public Sub New(saveFileOnServer As Boolean, chatLogSave As Boolean, enableLogAndFileStorageInLocal As Boolean, isDonotFileAutoDownload As Boolean)
            Settings.SaveFileOnServer = saveFileOnServer
            Settings.ChatLogSave = chatLogSave
            Settings.EnableLogAndFileStorageInLocal = enableLogAndFileStorageInLocal
            Settings.IsDonotFileAutoDownload = isDonotFileAutoDownload
        End Sub

    End Class

End Namespace
