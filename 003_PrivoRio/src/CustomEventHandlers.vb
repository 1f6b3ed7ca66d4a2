' Keeps shared, process-wide lists of user IDs: one list of users on leave today, one for
' tomorrow, and a separate list of vCard users. SetLeaves replaces both leave lists at once and
' raises an event with their combined contents. The Add methods keep each list free of duplicates.
' Removals and ClearAll change the lists without raising anything, except RemoveUserInBothLeave,
' which raises a per-user event afterwards. GetLeavesCSSClassAndTitle reads the same lists to pick
' a display class and title. Every member catches and logs its own exceptions, so a failing call
' returns a default value instead of throwing.
Imports OM.Common

Public Class UserLeavesHelper
    Private Shared _todayLeaves As New List(Of Long)
    Private Shared _tomorrowLeaves As New List(Of Long)

    Public Shared Sub SetLeaves(todayLeaves As List(Of Long), tomorrowLeaves As List(Of Long))
        Try
            ' The caller's list objects are stored as they are, not copied, so later Add and
            ' Remove calls here also change the lists the caller passed in.
            _todayLeaves = todayLeaves
            _tomorrowLeaves = tomorrowLeaves
            'Raise Event when Set New User Leaves
            EventHandlers.RaiseSetUserLeaves(GetLeaves)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Function GetLeaves() As List(Of Long)
        Try
            ' ToList copies, so callers can change the result without touching the stored lists;
            ' today's IDs come first, then tomorrow's, and a user in both appears twice, e.g.
            ' today {5} and tomorrow {5, 7} give {5, 5, 7}.
            Dim totalLeaves As List(Of Long) = _todayLeaves.ToList
            totalLeaves.AddRange(_tomorrowLeaves.ToList)
            Return totalLeaves
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Sub AddTodayLeave(userID As Long)
        Try
            'Check Existing
            If CheckUserInTodayLeave(userID) = False Then
                _todayLeaves.Add(userID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddTomorrowLeave(userID As Long)
        Try
            'Check Existing
            If CheckUserInTomorrowLeave(userID) = False Then
                _tomorrowLeaves.Add(userID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Function CheckUserInTodayLeave(userID As Long) As Boolean
        Try
            ' Any match count above zero means the user is present; if the query throws, the
            ' function falls through and returns False.
            Dim cnt As Integer = (From u As Long In _todayLeaves
                                  Where u = userID
                                  Select u).Count
            Return cnt > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Function CheckUserInTomorrowLeave(userID As Long) As Boolean
        Try
            Dim cnt As Integer = (From u As Long In _tomorrowLeaves
                                  Where u = userID
                                  Select u).Count
            Return cnt > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike SetLeaves, this raises the single-user event with the removed ID, whether or not the
    ''' user was on either list.
    ''' </summary>
    Public Shared Sub RemoveUserInBothLeave(userID As Long)
        Try
            'Remove Today Leave User
            RemoveUserInTodayLeave(userID)
            'Remove Tomorrow Leave User
            RemoveUserInTomorrowLeave(userID)

            'Raise Event when Set New User Leave
            EventHandlers.RaiseSetUserLeave(userID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RemoveUserInTodayLeave(userID As Long)
        Try
            ' List.Remove drops only the first match and does nothing when the ID is absent.
            _todayLeaves.Remove(userID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RemoveUserInTomorrowLeave(userID As Long)
        Try
            _tomorrowLeaves.Remove(userID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub ClearAll()
        Try
            _todayLeaves.Clear()
            _tomorrowLeaves.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' When the user is on neither list, leaveClass and leaveTitle keep whatever the caller passed
    ''' in; a user on both lists gets the today values because that check runs first.
    ''' </summary>
    Public Shared Sub GetLeavesCSSClassAndTitle(userID As Long, ByRef leaveClass As String, ByRef leaveTitle As String)
        Try
            If CheckUserInTodayLeave(userID) Then
                leaveClass = "leave-today"
                leaveTitle = ChangeLanguageForText("Today Leave")
            ElseIf CheckUserInTomorrowLeave(userID) Then
                leaveClass = "leave-tomorrow"
                leaveTitle = ChangeLanguageForText("Tomorrow Leave")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
Public Class VCardUsersHelper
    ''' <summary>
    ''' IDs are kept unique by AddUser, and changes to this list raise no events.
    ''' </summary>
    Private Shared _users As New List(Of Long)
    Public Shared Sub AddUser(uID As Long)
        Try
            'Check Existing
            If CheckUserExists(uID) = False Then
                _users.Add(uID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RemoveUser(uID As Long)
        Try
            _users.Remove(uID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Function CheckUserExists(uID As Long) As Boolean
        Try
            Return _users.Contains(uID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Sub ClearUsers()
        Try
            _users.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
