' Keeps two process-wide, in-memory lists of recent conversation keys. NewRecentUsersHelper stores
' NewRecentUserDetail records with OTR and group-chat flags, and notifies plugins through
' PluginEventHandlers when a single key is added or removed. RecentUsersHelper keeps an ordered
' list of plain keys: InsertRecentUser moves a key to the front, and AddRecentUser appends it.
' Both pass keys through ConvertToRecentKey, so lookups and removals compare against the same form
' that was stored. Every NewRecentUsersHelper member has an empty Catch, so a failure is silent
' and a function falls through to its default value.
Imports OM.Plugin

Public Class NewRecentUsersHelper
    ''' <summary>
    ''' Holds at most one entry per normalised key, because AddRecentUser checks for existence
    ''' before adding.
    ''' </summary>
    Private Shared _recentUsers As New List(Of NewRecentUserDetail)

    Public Shared Sub AddRecentUser (key As String, Optional isOTR As Boolean = False, Optional isGroupchat As Boolean = False)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then
                Exit Sub
            End If
            
            ' Normalise before any lookup so the key matches stored entries.
            key = ConvertToRecentKey(key)
            
            If CheckRecentUserExists(key) Then
                Dim user As NewRecentUserDetail = GetRecentUser(key)
                ' For an existing entry, the OTR flag can only be cleared. An OTR entry re-added
                ' with isOTR False becomes non-OTR, a non-OTR entry never becomes OTR, IsGroupchat
                ' never changes, and no plugin event is raised.
                If user IsNot Nothing AndAlso user.IsOTR Then
                    user.IsOTR = isOTR
                End If
            Else
                _recentUsers.Add(New NewRecentUserDetail With {.Key = key, .IsOTR = isOTR, .IsGroupchat = isGroupchat})
                ' Plugins are notified only when a key is new.
                PluginEventHandlers.RaiseAddRecentUser(key, isGroupchat)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveRecentUser (key As String)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then
                Exit Sub
            End If
            
            key = ConvertToRecentKey(key)
            
            Dim user As NewRecentUserDetail = GetRecentUser(key)
            If user IsNot Nothing Then
                _recentUsers.Remove(user)
                ' The event carries the group-chat flag of the stored entry, not a caller-supplied
                ' one.
                PluginEventHandlers.RaiseRemoveRecentUser(key, user.IsGroupchat)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveAll ()
        Try
            ' Clears without raising any plugin remove events.
            _recentUsers.Clear()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveRecentUsersExcept(keepKeys As IEnumerable(Of String))
        Try
            ' Keep-keys are normalised so they compare equal to the stored keys.
            Dim keepSet = New HashSet(Of String)(keepKeys.[Select](Function(k) ConvertToRecentKey(k)))
            ' ToList takes a snapshot, because RemoveRecentUser changes _recentUsers during the
            ' loop. Enumerating the live query instead would throw InvalidOperationException. Each
            ' removal raises its own plugin event.
            For Each user In _recentUsers.Where(Function(u) Not keepSet.Contains(u.Key)).ToList()
                RemoveRecentUser(user.Key)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveOTRUsers ()
        Try
            ' Bulk removal, which raises no RaiseRemoveRecentUser events.
            _recentUsers.RemoveAll(Function(u) u.IsOTR)
        Catch ex As Exception
            
        End Try
    End Sub

    Public Shared Function GetRecentUsersByOTR () As List(Of NewRecentUserDetail)
        Dim recentUsers As List(Of NewRecentUserDetail)
        Try
            recentUsers = _recentUsers.Where(Function(u) u.IsOTR).ToList()
        Catch ex As Exception
        End Try
        Return recentUsers
    End Function

    ''' <summary>
    ''' Returns the first match or Nothing; it does not normalise, so callers pass an already
    ''' converted key.
    ''' </summary>
    Private Shared Function GetRecentUser (key As String) As NewRecentUserDetail
        Dim recentUser As NewRecentUserDetail
        Try
            recentUser = _recentUsers.Where(Function(u) u.Key = key).FirstOrDefault()
        Catch ex As Exception
        End Try
        Return recentUser
    End Function

    Public Shared Function CheckRecentUserExists (key As String) As Boolean
        Try
            ' Normalises itself, so callers may pass a raw key.
            key = ConvertToRecentKey(key)
            Dim count As Integer = _recentUsers.Where(Function(u) u.Key = key).Count()
            Return count > 0
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function CheckRecentUserExistsByOTR () As Boolean
        Try
            Dim count As Integer = _recentUsers.Where(Function(u) u.IsOTR).Count()
            Return count > 0
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetRecentUsersCount () As Short
        Try
            Return _recentUsers.Count
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetRecentUserKeys () As String()
        Try
            Return _recentUsers.Select(Function(u) u.Key).ToArray()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Keys containing "conference" or "/Announce" are kept verbatim, and all others go through
    ''' UserID. If anything throws, the input comes back unchanged, so a Nothing key returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function ConvertToRecentKey (key As String) As String
        Try
            If Not key.Contains("conference") AndAlso Not key.Contains("/Announce") Then
                key = UserID(key)
            End If
        Catch ex As Exception
        End Try
        Return key
    End Function
End Class

''' <summary>
''' Ordered list of keys with no flags, no plugin events and no exception handling.
''' </summary>
Public Class RecentUsersHelper
    Private Shared _recentUsers As New List(Of String)

    Public Shared Sub InsertRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then
            Exit Sub
        End If
        
        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        ' Removing first keeps a single copy: [a, b, c] followed by InsertRecentUser(c) gives [c,
        ' a, b].
        RemoveRecentUser (key)
        _recentUsers.Insert(0, key)
    End Sub

    Public Shared Sub AddRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then
            Exit Sub
        End If
        
        ' The skip list is matched against the key as passed, before normalisation.
        Dim hideGroupChats As String() = Actions.GetSkipGroupChats()
        If hideGroupChats IsNot Nothing AndAlso hideGroupChats.Contains(key) Then
            Exit Sub
        End If
        
        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        ' Appends only when absent, so an existing key keeps its position.
        If Not CheckRecentUserExists(key) Then
            _recentUsers.Add(key)
        End If
    End Sub

    Public Shared Sub RemoveRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then
            Exit Sub
        End If

        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        ' Removes the first match; an absent key leaves the list unchanged.
        _recentUsers.Remove(key)
    End Sub

    Public Shared Sub RemoveAll()
        _recentUsers.Clear()
    End Sub

    Public Shared Function CheckRecentUserExists(key As String) As Boolean
        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        Return _recentUsers.Contains(key)
    End Function

    Public Shared Function GetRecentUsers() As List(Of String)
        ' Returns the shared list itself rather than a copy, so a caller's changes alter this
        ' helper's state.
        Return _recentUsers
    End Function

    Public Shared Function GetRecentUsersCount () As Short
        Return _recentUsers.Count
    End Function

End Class

''' <summary>
''' Plain record; Key holds the key after ConvertToRecentKey.
''' </summary>
Public Class NewRecentUserDetail
    Public Key As String
    Public IsOTR As Boolean
    Public IsGroupchat As Boolean
End Class
