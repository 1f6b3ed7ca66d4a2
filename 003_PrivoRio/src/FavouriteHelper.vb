' Keeps three process-wide, in-memory lists of favourite users, groups and chat rooms as strings,
' shared by all callers through Shared members. Each list can be bulk-loaded from a
' semicolon-separated string, edited one item at a time, and written back out as a joined string.
' The single-item check, add and remove methods log exceptions instead of throwing. ClearAll and
' ClearMyFavourites empty the lists between uses.
Imports OM.Common

Public Class FavouriteHelper

    ''' <summary>
    ''' The lists start empty. The Set methods replace a list wholesale rather than merging into it.
    ''' </summary>
    Private Shared _favouriteUsers As New List(Of String), _favouriteGroups As New List(Of String), _favouriteChatRooms As New List(Of String)

    ''' <summary>
    ''' Matching uses default string equality, so it is exact and case-sensitive. If an exception is
    ''' logged, the function returns False, the Boolean default.
    ''' </summary>
    Public Shared Function CheckFavouriteUsersExists(user As String) As Boolean
        Try
            Return _favouriteUsers.Contains(user)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the first matching entry is removed, and an absent name is ignored. A duplicate loaded
    ''' in bulk can therefore survive one call.
    ''' </summary>
    Public Shared Sub RemoveFavouriteUsers(user As String)
        Try
            _favouriteUsers.Remove(user)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checking first keeps repeated adds from creating duplicates, so adding "bob" twice leaves
    ''' one entry.
    ''' </summary>
    Public Shared Sub AddFavouriteUsers(user As String)
        Try
            If Not CheckFavouriteUsersExists(user) Then _favouriteUsers.Add(user)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty string leaves the current list untouched. Otherwise "a;b;;c" becomes four
    ''' entries, one of them empty, and duplicates are kept.
    ''' </summary>
    Public Shared Sub SetFavouriteUsers(users As String)
        If Not String.IsNullOrEmpty(users) Then _favouriteUsers = users.Split(";").ToList()
    End Sub

    ''' <summary>
    ''' The caller's list object itself becomes the store, so later edits on either side are shared.
    ''' </summary>
    Public Shared Sub SetFavouriteUsers(users As List(Of String))
        _favouriteUsers = users
    End Sub

    ''' <summary>
    ''' Round-trips through SetFavouriteUsers(String), so "a;b" in gives "a;b" out. An empty list
    ''' yields an empty string.
    ''' </summary>
    Public Shared Function GetFavouriteUsers() As String
        Return String.Join(";", _favouriteUsers.ToArray())
    End Function

    Public Shared Function GetFavouriteUsersByCommaSep() As String
        Return String.Join(",", _favouriteUsers.ToArray())
    End Function

    Public Shared Function GetFavouriteUsersCount() As Short
        Return _favouriteUsers.Count
    End Function

    Public Shared Function CheckFavouriteGroupsExists(group As String) As Boolean
        Try
            Return _favouriteGroups.Contains(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveFavouriteGroups(group As String)
        Try
            _favouriteGroups.Remove(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddFavouriteGroups(group As String)
        Try
            If Not CheckFavouriteGroupsExists(group) Then _favouriteGroups.Add(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Groups can only be bulk-loaded from a string, with the same empty-input and empty-entry
    ''' rules as users.
    ''' </summary>
    Public Shared Sub SetFavouriteGroups(groups As String)
        If Not String.IsNullOrEmpty(groups) Then _favouriteGroups = groups.Split(";").ToList()
    End Sub

    Public Shared Function GetFavouriteGroups() As String
        Return String.Join(";", _favouriteGroups.ToArray())
    End Function

    Public Shared Function GetFavouriteGroupsCount() As Short
        Return _favouriteGroups.Count
    End Function

    Public Shared Function CheckFavouriteChatRoomsExists(room As String) As Boolean
        Try
            Return _favouriteChatRooms.Contains(room)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveFavouriteChatRooms(room As String)
        Try
            _favouriteChatRooms.Remove(room)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddFavouriteChatRooms(room As String)
        Try
            If Not CheckFavouriteChatRoomsExists(room) Then _favouriteChatRooms.Add(room)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetFavouriteChatRooms(rooms As String)
        If Not String.IsNullOrEmpty(rooms) Then _favouriteChatRooms = rooms.Split(";").ToList()
    End Sub

    ''' <summary>
    ''' Like the user overload, this adopts the caller's list instead of copying it.
    ''' </summary>
    Public Shared Sub SetFavouriteChatRooms(rooms As List(Of String))
        _favouriteChatRooms = rooms
    End Sub

    Public Shared Function GetFavouriteChatRooms() As String
        Return String.Join(";", _favouriteChatRooms.ToArray())
    End Function

    Public Shared Function GetFavouriteChatRoomsByCommaSep() As String
        Return String.Join(",", _favouriteChatRooms.ToArray())
    End Function

    Public Shared Function GetFavouriteChatRoomsCount() As Short
        Return _favouriteChatRooms.Count
    End Function


    ''' <summary>
    ''' Clears users and chat rooms first, then groups, all in one Try. An exception in the first
    ''' step skips the group clear.
    ''' </summary>
    Public Shared Sub ClearAll()
        Try
            ClearMyFavourites()
            _favouriteGroups.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Groups are left intact here, so a full reset needs ClearAll.
    ''' </summary>
    Public Shared Sub ClearMyFavourites()
        Try
            _favouriteUsers.Clear()
            _favouriteChatRooms.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
