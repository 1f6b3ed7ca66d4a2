Namespace OMDB.DTO

    ''' <summary>A starred message.</summary>
    Public Class StarredMessages
        Public Property MessageID As String
        Public Property UserID As Long
        Public Property GroupchatKey As String
        Public Property Type As String
        Public Property CreatedTime As Date
        Public Property UpdatedTime As Date
        Public Property FromName As String
        Public Property Message As String
        Public Property IsGroupchat As Boolean?
        Public Property IsChatroom As Boolean?
        Public Property IsFile As Boolean?
        Public Property IsOffline As Boolean?
    End Class

End Namespace
