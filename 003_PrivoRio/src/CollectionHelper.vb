' Keeps in-memory registries for the whole process, keyed by chat string: which chats are typing,
' draft text per chat, a snooze counter per chat, and poll forms held in Util.PollForms. Each
' region has Add, Delete, Check and Get members. Add and Delete call the region's Check method
' first, except AddPoll, and Check treats a null or empty key as absent. ChangeSnoozeCount is
' meant to be called repeatedly, advancing every counter and acting on those at the limit. Every
' member catches exceptions and logs them through LogData, so value-returning members fall back to
' their type's default (GetDraftMsg returns String.Empty).
Imports OM.Common.Func

Public Class CollectionHelper
    ''' <summary>
    ''' Shared fields: there is one instance of each collection for the whole process, and each
    ''' keeps its contents until its ClearAll method empties it.
    ''' </summary>
    Private Shared _typingChats As List(Of String) = New List(Of String)
    Private Shared _draftMsgList As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private Shared _snoozeList As Dictionary(Of String, SnoozeOption) = New Dictionary(Of String, SnoozeOption)

#Region "Typing Messages"
    ''' <summary>
    ''' Skipping a key that is already present keeps the list free of duplicates. A null or empty
    ''' key is never reported as present, so it is appended again on every call.
    ''' </summary>
    Public Shared Sub AddTypingMsg(key As String)
        Try
            If CheckTypingMsgExists(key) Then
                Exit Sub
            End If
            _typingChats.Add(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DeleteTypingMsg(key As String)
        Try
            If CheckTypingMsgExists(key) Then
                _typingChats.Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a null or empty key, and also when the lookup throws, because the function
    ''' then ends without a return value.
    ''' </summary>
    Public Shared Function CheckTypingMsgExists(key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return _typingChats.Contains(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a copy of the list, so callers can loop over it while entries are added or removed.
    ''' Returns Nothing if the copy fails.
    ''' </summary>
    Public Shared Function GetTypingMsgKeys() As String()
        Try
            Return _typingChats.ToArray()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetTypingMsgCount() As Integer
        Try
            Return _typingChats.Count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearAllTypingMessages()
        Try
            _typingChats.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Draft Messages"
    ''' <summary>
    ''' An existing draft is never overwritten, so call DeleteDraftMsg first to replace a key's
    ''' text. A null key passes the check and makes Dictionary.Add throw, and that exception is only
    ''' logged.
    ''' </summary>
    Public Shared Sub AddDraftMsg(key As String, draftmsg As String)
        Try
            If CheckDraftMsgExists(key) Then
                Exit Sub
            End If
            _draftMsgList.Add(key, draftmsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DeleteDraftMsg(key As String)
        Try
            If CheckDraftMsgExists(key) Then
                _draftMsgList.Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckDraftMsgExists(key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return _draftMsgList.ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gives String.Empty both when the key is missing and when it is null or empty, so callers
    ''' cannot tell an empty draft from no draft.
    ''' </summary>
    Public Shared Function GetDraftMsg(key As String) As String
        Try
            If CheckDraftMsgExists(key) Then
                Return _draftMsgList(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    Public Shared Sub ClearAllDraftMessages()
        Try
            _draftMsgList.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Snooze"

    ''' <summary>
    ''' A chat that is already snoozed keeps its current count, so adding it again does not reset it
    ''' to zero.
    ''' </summary>
    Public Shared Sub AddSnooze(key As String)
        Try
            If CheckSnoozeExists(key) Then
                Exit Sub
            End If
            Dim snoozeOption = New SnoozeOption() With {
                .SNOOZE_COUNT = 0
            }
            _snoozeList.Add(key, snoozeOption)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DeleteSnooze(key As String)
        Try
            If CheckSnoozeExists(key) Then
                _snoozeList.Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckSnoozeExists(key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return _snoozeList.ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' This runs in two passes because removing from _snoozeList while enumerating its Keys would
    ''' throw, so expired keys are gathered first and handled afterwards. Counts can be raised in
    ''' place during the loop because SnoozeOption is a class and the dictionary itself is not
    ''' modified.
    ''' </summary>
    Public Shared Sub ChangeSnoozeCount()
        Try
            Dim expiredSnoozes = New List(Of String)()
            ' A snooze added at 0 reaches 30 after thirty calls. On the thirty-first call the test
            ' 30 < 30 fails and the key is treated as expired.
            Dim SNOOZE_MAX_COUNT As Int16 = 30
            For Each key As String In _snoozeList.Keys
                Dim snoozeOption = _snoozeList(key)
                If snoozeOption.SNOOZE_COUNT < SNOOZE_MAX_COUNT Then
                    snoozeOption.SNOOZE_COUNT += 1
                Else
                    expiredSnoozes.Add(key)
                End If
            Next

            For Each key In expiredSnoozes
                ' If the chat form is found, its page script togglesnooze is run with the key and
                ' this method leaves the entry in place. Otherwise the entry is removed directly.
                Dim frm = GetChatForm(key)
                If frm IsNot Nothing Then
                    frm.webChat.Document.InvokeScript("togglesnooze", New String() {key})
                Else
                    DeleteSnooze(key)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get snooze count of respective chat
    ''' </summary>
    ''' <param name="key">Pass File hash of convid</param>
    ''' <returns>Count</returns>
    Public Shared Function GetSnoozeCount(key As String) As Integer
        Try
            ' A missing, null or empty key returns 0, the same value as a freshly added snooze.
            If CheckSnoozeExists(key) Then
                Return _snoozeList(key).SNOOZE_COUNT
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only updates an existing entry: an unknown key is ignored, not added.
    ''' </summary>
    Public Shared Function SetSnoozeCount(key As String, snoozecount As Integer)
        Try
            If CheckSnoozeExists(key) Then
                _snoozeList(key).SNOOZE_COUNT = snoozecount
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearAllSnoozes()
        Try
            _snoozeList.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Because this is a reference type, changing SNOOZE_COUNT on a value read from _snoozeList
    ''' updates the stored entry.
    ''' </summary>
    Private Class SnoozeOption
        Public SNOOZE_COUNT As Integer = 0
    End Class
#End Region

#Region "Polls"
    ''' <summary>
    ''' Unlike the other Add methods, this one does no existence check first, so any handling of a
    ''' duplicate key is left to Util.PollForms.Add.
    ''' </summary>
    Public Shared Sub AddPoll(key As String, tDetail As CreateViewPoll)
        Try
            Util.PollForms.Add(key, tDetail)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DeletePoll(key As String)
        Try
            If CheckPollExists(key) Then
                Util.PollForms.Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckPollExists(key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return Util.PollForms.ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetPoll(key As String) As CreateViewPoll
        Try
            If CheckPollExists(key) Then
                Return CType(Util.PollForms.Item(key), CreateViewPoll)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies the keys into a new array sized to the current count, so the result does not change
    ''' when Util.PollForms changes later.
    ''' </summary>
    Public Shared Function GetPollKeys() As ICollection
        Try
            Dim keys(Util.PollForms.Count - 1) As String
            Util.PollForms.Keys.CopyTo(keys, 0)
            Return keys.ToArray()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearAllPolls()
        Try
            Util.PollForms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


End Class
