Namespace OMDB.DTO

    ''' <summary>A message kept to be sent when the server is reachable.</summary>
    Public Class OfflineMessage
        Public Property MessageID As String
        Public Property SID As String
        Public Property CreatedTime As Date
        Public Property UserID As Long
        Public Property FromID As Long
        Public Property PluginID As String
        Public Property FromName As String
        Public Property ToName As String
        Public Property CCusers As String
        Public Property Message As String
        Public Property Subject As String
        Public Property Format As String
        Public Property ReplyMessageID As String
        Public Property ActionType As String
        Public Property MType As String
        Public Property Plugin As String
        Public Property Priority As String
        Public Property Serverkey As String
        Public Property IsChatRoom As Boolean?
        Public Property IsFile As Boolean?
        Public Property IsAcknowledgement As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsAnnouncement As Boolean?
        Public Property IsUnread As Boolean?
        Public Property IsRetryFile As Boolean?
        Public Property IsMail As Boolean?
        Public Property IsReactMessage As Boolean?
        Public Property AutoClose As Boolean?
        Public Property FilePath As String
        Public Property FileMode As String
        Public Property FileName As String
        Public Property FileDescription As String
        Public Property FilesAttached As String
        Public Property ReadUsers As String
        Public Property IsHtml As Boolean?
        Public Property FileSize As Long?
    End Class

End Namespace
