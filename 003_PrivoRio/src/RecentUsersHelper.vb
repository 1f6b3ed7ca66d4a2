''' <summary>
''' Keeps a shared, ordered list of recent user keys, converted through
''' NewRecentUsersHelper.ConvertToRecentKey so they match that helper's keys. InsertRecentUser moves
''' a key to the front by removing it and then inserting it at index 0. AddRecentUser appends only
''' keys that are not already present and skips any key listed by Actions.GetSkipGroupChats, which
''' is compared before conversion. No events are raised and no exceptions are caught here.
''' GetRecentUsers returns the list field itself, so changes made by callers affect the stored list.
''' </summary>
Public Class RecentUsersHelper
    Shared _recentUsers As New List(Of String)

    Public Shared Sub InsertRecentUser(key As String)
        If Not key Is Nothing AndAlso Not String.IsNullOrEmpty(key) Then
            key = NewRecentUsersHelper.ConvertToRecentKey(key)
            RemoveRecentUser(key)
            _recentUsers.Insert(0, key)
        End If
    End Sub

    Public Shared Sub AddRecentUser(key As String)
        If Not key Is Nothing AndAlso Not String.IsNullOrEmpty(key) Then
            Dim skipGroupChates As String() = Actions.GetSkipGroupChats()
            If Not skipGroupChates Is Nothing AndAlso skipGroupChates.Contains(key) Then
                Exit Sub
            End If

            key = NewRecentUsersHelper.ConvertToRecentKey(key)
            If CheckRecentUserExists(key) Then Exit Sub

            _recentUsers.Add(key)
        End If
    End Sub

    Public Shared Sub RemoveRecentUser(key As String)
        If Not key Is Nothing AndAlso Not String.IsNullOrEmpty(key) Then
            key = NewRecentUsersHelper.ConvertToRecentKey(key)
            _recentUsers.Remove(key)
        End If
    End Sub

    Public Shared Sub RemoveAll()
        _recentUsers.Clear()
    End Sub

    Public Shared Function CheckRecentUserExists(key As String) As Boolean
        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        Return _recentUsers.Contains(key)
    End Function

    Public Shared Function GetRecentUsers() As List(Of String)
        Return _recentUsers
    End Function

    Public Shared Function GetRecentUsersCount() As Int16
        Return _recentUsers.Count
    End Function
End Class
