''' <summary>
''' Carries the filter choices for an advanced message search: free text, type, display name and day
''' range as strings that default to empty, Boolean flags for message and file categories that
''' default to False, and user and group-chat keys.
''' </summary>
Public Class AdvancedSearchAttributes
    Public Property Message As String = String.Empty
    Public Property Type As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property Days As String = String.Empty
    Public Property IsFile As Boolean
    Public Property IsAnnoucement As Boolean
    Public Property IsGroupChat As Boolean
    Public Property IsStarredMsg As Boolean
    Public Property IsPoll As Boolean
    Public Property IsAllFile As Boolean
    Public Property IsImage As Boolean
    Public Property IsAudioVideo As Boolean
    Public Property IsWordexcelpdf As Boolean
    Public Property IsLink As Boolean
    Public Property IsOthers As Boolean
    Public Property UserKey As String = String.Empty
    Public Property GroupChatKey As String = String.Empty
End Class
