' Holds the custom statuses loaded from the database and a record of when an auto-reply was last
' sent to each user. Auto-replies to one user are held back until more than 15 minutes have
' passed. Init must run first, since only ResetUsers creates AutoRepliedUsers and the lookups use
' it without a check.
Imports OM.Common.Func

Public Class CustomStatusHelper
    Public Shared CustomStatusList As List(Of OM.OMDB.DTO.CustomStatus)
    Public Shared AutoRepliedUsers As List(Of AutoReplyUserDetail)

    Public Shared Sub Init()
        Try
            CustomStatusList = Modcommon.OMDB.GetCustomStatus
            ResetUsers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub ResetUsers()
        AutoRepliedUsers = New List(Of AutoReplyUserDetail)
    End Sub
    ''' <summary>
    ''' Matches the personal message exactly against Status; returns Nothing when statuses are not
    ''' loaded, the list is empty, or nothing matches.
    ''' </summary>
    Public Shared Function GetCustomStatus(personalMessage As String) As OM.OMDB.DTO.CustomStatus
        Dim cs As OM.OMDB.DTO.CustomStatus = Nothing
        Try
            If CustomStatusList IsNot Nothing AndAlso CustomStatusList.Count > 0 Then
                cs = CustomStatusList.Where(Function(s) s.Status = personalMessage).FirstOrDefault()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return cs
    End Function
    ''' <summary>
    ''' Removing before adding keeps at most one entry per user, holding the latest send time.
    ''' </summary>
    Public Shared Sub AddAutoReplyUser(userID As Long)
        Try
            Dim u = GetAutoReplyUser(userID)
            If u IsNot Nothing Then
                AutoRepliedUsers.Remove(u)
            End If
            AutoRepliedUsers.Add(New AutoReplyUserDetail With {.UserID = userID, .SentDate = Now})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Function GetAutoReplyUser(userID As Long) As AutoReplyUserDetail
        Return (From u In AutoRepliedUsers
                Where u.UserID = userID
                Select u
                ).FirstOrDefault()
    End Function
    ''' <summary>
    ''' No declared return type, so the Boolean comes back boxed as Object.
    ''' </summary>
    Public Shared Function CheckAutoReplyUserExists(userID As Long)
        Return (From u In AutoRepliedUsers
                Where u.UserID = userID
                Select u
                ).Count() > 0
    End Function
    Public Shared Function CanAutoReplyUser(userID As Long) As Boolean
        Dim success As Boolean = False
        Try
            Dim u = GetAutoReplyUser(userID)
            If u IsNot Nothing Then
                ' DateDiff counts minute boundaries crossed, so a send at 10:00:50 allows another
                ' reply at 10:16:10 (16), but a send at 10:00:00 blocks one at 10:15:59 (15).
                If DateDiff(DateInterval.Minute, u.SentDate, Now) > 15 Then
                    success = True
                End If
            Else
                success = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return success
    End Function
End Class
Public Class AutoReplyUserDetail
    Public Property UserID As Long
    Public Property SentDate As DateTime
End Class
