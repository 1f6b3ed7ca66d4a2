Namespace OMDB.DTO

    ''' <summary>A chat message row as the log viewers show it.</summary>
    Public Class UserViewLog
        Public Property MessageID As String
        Public Property UserID As Long?
        Public Property Message As String
        Public Property ReplyMessageID As String
        Public Property CreatedTime As String
        Public Property CreatedDate As Date
        Public Property CreatedDateOnly As String
        Public Property UpdatedDate As Date?
        Public Property FromName As String
        Public Property ToName As String
        Public Property CCname As String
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
        Public Property IsAcknowledgement As Boolean?
        Public Property IsPluginFile As Boolean?
        Public Property IsRightsideNotify As Boolean?
        Public Property IsHtml As Boolean?
        Public Property IsGroupchatSubject As Boolean?
        Public Property IsApiNotify As Boolean?
        Public Property IsVoiceCall As Boolean?
        Public Property IsAnnouncement As Boolean?
        Public Property IsMail As Boolean?
        Public Property ApiTitle As String
        Public Property ApiColor As String
        Public Property FileName As String
        Public Property FileDescription As String
        Public Property FileMode As String
        Public Property FilePath As String
        Public Property FileSize As Long?
        Public Property FilesAttached As String
        Public Property Files_Attached_Path As String
        Public Property ImageWidth As Integer?
        Public Property ImageHeight As Integer?
        Public Property VotedUsers As String
        Public Property ReactedUsers As String
        Public Property TableName As String

        ''' <summary>The names an older log viewer reads.</summary>
        Public ReadOnly Property LogTime As Date
            Get
                Return CreatedDate
            End Get
        End Property

        Public ReadOnly Property MsgText As String
            Get
                Return Message
            End Get
        End Property

        Public ReadOnly Property MsgType As String
            Get
                Return Type
            End Get
        End Property

        ''' <summary>A stored message as the viewers show it (a copy).</summary>
        Public Shared Widening Operator CType(l As UserLog) As UserViewLog
            If l Is Nothing Then Return Nothing
            Dim v As New UserViewLog
            CopySameNamed(l, v)
            v.FilesAttached = l.Files_Attached_Path
            Dim d As Date
            If Date.TryParse(l.CreatedTime, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                v.CreatedDate = d
                v.CreatedDateOnly = d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            End If
            Return v
        End Operator

        Public Shared Widening Operator CType(v As UserViewLog) As UserLog
            If v Is Nothing Then Return Nothing
            Dim l As New UserLog
            CopySameNamed(v, l)
            If String.IsNullOrEmpty(l.Files_Attached_Path) Then l.Files_Attached_Path = v.FilesAttached
            Return l
        End Operator

        Private Shared Sub CopySameNamed(src As Object, dst As Object)
            For Each p In dst.GetType().GetProperties()
                Dim s = src.GetType().GetProperty(p.Name)
                If s IsNot Nothing AndAlso p.CanWrite AndAlso s.PropertyType Is p.PropertyType Then p.SetValue(dst, s.GetValue(src, Nothing), Nothing)
            Next
        End Sub
    End Class

End Namespace
