Namespace OMDB.DTO

    ''' <summary>A chat message row of a monthly log table.</summary>
    Public Class UserLog
        Public Property MessageID As String
        Public Property UserID As Long?
        Public Property Message As String
        Public Property ReplyMessageID As String
        Public Property CreatedTime As String
        Public Property FromName As String
        Public Property ToName As String
        Public Property Type As String
        Public Property MsgFormat As String
        Public Property Subject As String
        Public Property GroupChatKey As String
        Public Property RemoteServerID As Long?
        Public Property IsChatRoom As Boolean?
        Public Property IsGroupChat As Boolean?
        Public Property IsUnread As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsFile As Boolean?
        Public Property IsDelivered As Boolean?
        Public Property IsServerDelivered As Boolean?
        Public Property IsReactMessage As Boolean?
        Public Property IsVoteMessage As Boolean?
        Public Property IsAcknowledged As Boolean?
        Public Property IsAcknowledgement As Boolean?
        Public Property IsPluginFile As Boolean?
        Public Property IsRightsideNotify As Boolean?
        Public Property IsHtml As Boolean?
        Public Property IsGroupchatSubject As Boolean?
        Public Property IsApiNotify As Boolean?
        Public Property IsVoiceCall As Boolean?
        Public Property IsPeer As Boolean?
        Public Property IsAnnouncement As Boolean?
        Public Property IsMail As Boolean?
        Public Property ApiTitle As String
        Public Property ApiColor As String
        Public Property FileName As String
        Public Property FileDescription As String
        Public Property FileMode As String
        Public Property FilePath As String
        Public Property FileSize As Long?
        Public Property Files_Attached_Path As String
        Public Property ImageWidth As Integer?
        Public Property ImageHeight As Integer?
        Public Property AcknowledgedUsers As String
        Public Property VotedUsers As String
        Public Property ReactedUsers As String
        Public Property OrderId As Integer?
        Public Property TableName As String
    End Class

End Namespace
