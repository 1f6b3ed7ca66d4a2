Namespace File

    ''' <summary>
    ''' The client's shared collections: the language table (English text to translated text), the
    ''' open forms of each kind by key, the file transfers in progress by hash and the files received
    ''' while offline.
    ''' </summary>
    Public Module Util

        Public LanguageText As New Hashtable

        Public AnnouncementForms As New Dictionary(Of String, Plugin.Details)
        Public ChatForms As New Hashtable
        Public ChatBottomForms As New Dictionary(Of String, Object)
        Public GroupChatForms As New Hashtable
        Public FileForms As New Hashtable
        Public FileWorkers As New Hashtable
        Public PollForms As New Hashtable
        Public PropertyForms As New Hashtable
        Public OfflineFileCollections As New Hashtable
        Public MailForms As New Hashtable
        Public MeetingForms As New Hashtable
        Public NotesForms As New Hashtable
        Public ReminderForms As New Hashtable
        Public TaskForms As New Hashtable
        Public DeskForms As New Hashtable
        Public AiChatForms As New Hashtable
        Public OboForm As Form

        Public Function GetAnnouncementForm(key As String) As Plugin.Details
            Dim form As Plugin.Details = Nothing
            If key IsNot Nothing Then AnnouncementForms.TryGetValue(key, form)
            Return form
        End Function

        Public Function GetFirstAnnouncementKey() As String
            Return If(AnnouncementForms.Keys.FirstOrDefault(), String.Empty)
        End Function

        ''' <summary>The open announcements, not counting one still being written (no key from the server yet).</summary>
        Public Function GetAnnouncementCountExceptNew() As Integer
            Return Enumerable.Count(AnnouncementForms.Values, Function(f) f IsNot Nothing AndAlso Not String.IsNullOrEmpty(f.Key))
        End Function

    End Module

End Namespace
