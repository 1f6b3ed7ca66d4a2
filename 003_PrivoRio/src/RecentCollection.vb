' Keeps recent-conversation entries in one shared SafeDictionary keyed by string, for lookup,
' replacement, re-keying and snapshot reads. Init must run first: Remove, RemoveAll,
' CheckRecentExists, GetRecent() and GetRecentCount use the dictionary directly, while Add and
' GetRecentsForUserPhoto do nothing or return Nothing when it is unset. After Dispose, Init starts
' an empty collection again.
Imports OM.Client
Imports OM.Common

Public NotInheritable Class RecentCollection
    Protected Shared _recents As SafeDictionary(Of String, RecentInfo)

    Public Shared Sub Init()
        If _recents IsNot Nothing Then
            _recents.Clear()
            _recents = Nothing
        End If
        _recents = New SafeDictionary(Of String, RecentInfo)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal recent As RecentInfo)
        If _recents IsNot Nothing Then
            ' A duplicate key replaces the old entry instead of failing.
            If (_recents.ContainsKey(key)) Then
                _recents.Remove(key)
            End If
            _recents.Add(key, recent)
        End If
    End Sub

    Public Shared Sub ChangeKey(ByVal oldKey As String, ByVal newKey As String)
        Try
            Dim recent As RecentInfo = GetRecent(oldKey)
            If recent Is Nothing Then
                Return
            End If
            ' The same object moves to newKey and replaces any entry already there. A missing
            ' oldKey changes nothing.
            Remove(oldKey)
            Add(newKey, recent)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveAll()
        _recents.Clear()
    End Sub


    Public Shared Sub Remove(ByVal key As String)
        _recents.Remove(key)
    End Sub

    Public Shared Function CheckRecentExists(ByVal key As String) As Boolean
        Return _recents.ContainsKey(key)
    End Function

    Public Shared Function GetRecentsForUserPhoto(ByVal key As String, ByVal fromname As String) As RecentInfo()
        If _recents Is Nothing Then Return Nothing
        ' Filters the values from Copy rather than the live dictionary. It keeps the exact key,
        ' plus entries with the same FromName whose key contains "/Announce".
        Return _recents.Copy.Where(Function(u) u.key IsNot Nothing AndAlso (u.key.Equals(key) OrElse (u.FromName = fromname AndAlso u.key.Contains("/Announce")))).ToArray()
    End Function

    Public Shared Function GetRecent(ByVal key As String) As RecentInfo
        Dim recent As RecentInfo = Nothing
        Try
            ' Returns Nothing both when the key is missing and when the lookup throws, since that
            ' exception is discarded without logging.
            If CheckRecentExists(key) Then
                recent = _recents(key)
            End If
        Catch ex As Exception

        End Try
        Return recent
    End Function

    Public Shared Function GetRecent() As RecentInfo()
        Return _recents.Copy
    End Function

    Public Shared Function GetRecentCount() As Integer
        Return _recents.Count
    End Function


    Public Shared Sub Dispose()
        If _recents IsNot Nothing Then
            _recents.Clear()
        End If
        _recents = Nothing
    End Sub

End Class
