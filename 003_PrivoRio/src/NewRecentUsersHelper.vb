' Keeps a shared in-memory list of recent chat entries, each with a normalised key and OTR and
' group chat flags, and raises plugin events when single entries are added or removed. Add, remove
' and existence checks pass their key through ConvertToRecentKey, so lookups match the stored
' keys. Adding a key that is already present creates nothing new and at most clears its OTR flag.
' RemoveAll and RemoveOTRUsers drop entries without raising remove events. Members catch and
' discard exceptions, so a failing function returns its type's default, such as Nothing, False or
' zero.
Imports OM.Plugin

Public Class NewRecentUsersHelper
    ''' <summary>
    ''' Shared by all callers, and keys are stored in their converted form.
    ''' </summary>
    Shared _recentUsers As New List(Of NewRecentUserDetail)

    Public Shared Sub AddRecentUser(key As String, Optional isOTR As Boolean = False, Optional isGroupchat As Boolean = False)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

            key = ConvertToRecentKey(key)

            If CheckRecentUserExists(key) Then
                Dim recent = GetRecentUser(key)
                If Not recent Is Nothing Then
                    ' The flag can only change from True: an existing OTR entry takes the new
                    ' isOTR value, a non-OTR entry stays non-OTR, and IsGroupchat is never
                    ' updated.
                    If recent.IsOTR Then
                        recent.IsOTR = isOTR
                    End If
                End If
                Exit Sub
            End If

            _recentUsers.Add(New NewRecentUserDetail With {.Key = key, .IsOTR = isOTR, .IsGroupchat = isGroupchat})
            ' The event is raised only for new entries, after the list has been updated.
            PluginEventHandlers.RaiseAddRecentUser(key, isGroupchat)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveRecentUser(key As String)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub
            key = ConvertToRecentKey(key)

            Dim recent = GetRecentUser(key)
            If Not recent Is Nothing Then
                _recentUsers.Remove(recent)
                ' The event carries the stored IsGroupchat flag rather than any value from the
                ' caller.
                PluginEventHandlers.RaiseRemoveRecentUser(key, recent.IsGroupchat)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveAll()
        Try
            _recentUsers.Clear()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveOTRUsers()
        Try
            ' No remove events are raised for the entries dropped here.
            _recentUsers.RemoveAll(Function(u) u.IsOTR)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetRecentUsersByOTR() As List(Of NewRecentUserDetail)
        Try
            Return _recentUsers.Where(Function(u) u.IsOTR).ToList
        Catch ex As Exception
        End Try
    End Function

    Private Shared Function GetRecentUser(key As String) As NewRecentUserDetail
        Try
            Return _recentUsers.Where(Function(u) u.Key = key).FirstOrDefault
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function CheckRecentUserExists(key As String) As Boolean
        Try
            key = ConvertToRecentKey(key)
            Return _recentUsers.Where(Function(u) u.Key = key).Count > 0
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function CheckRecentUserExistsByOTR() As Boolean
        Try
            Return _recentUsers.Where(Function(u) u.IsOTR).Count > 0
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetRecentUsersCount() As Int16
        Try
            Return _recentUsers.Count
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetRecentUserKeys() As String()
        Try
            Return _recentUsers.Select(Function(u) u.Key).ToArray
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function ConvertToRecentKey(key As String) As String
        Try
            ' Keys containing "conference" or "/Announce" are kept as given, and all others go
            ' through UserID. A Nothing key throws inside the Try and comes back as Nothing.
            If key.Contains("conference") OrElse key.Contains("/Announce") Then
            Else
                key = UserID(key)
            End If

        Catch ex As Exception
        End Try

        Return key
    End Function
End Class
