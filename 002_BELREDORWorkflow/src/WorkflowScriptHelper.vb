' Bridges an HTML workflow interface and the application. Its COM-visible public members take
' string arguments, convert them to ids, dates and flags, and pass them to the workflow list, the
' add/edit form, WorkflowActions, TaskActions or UserServices. Some members call script functions
' back in the form's web document. Each instance wraps either a WorkflowList or an AddWorkflow,
' depending on the constructor used, and the other field stays Nothing. Almost every member
' catches and logs its exceptions, so a failing String function returns Nothing instead of
' throwing.
Imports System.Windows.Forms
Imports OM.Common
Imports OM.Plugin
Imports OM.User

''' <summary>
''' COM visibility lets the public members be reached through COM; the FullTrust demand requires
''' every caller to hold full trust.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, name:="FullTrust")> _
Public Class WorkflowScriptHelper

    ''' <summary>
    ''' Set only by the WorkflowList constructor; the tab, search, show-more and activation members
    ''' depend on it.
    ''' </summary>
    Private _workflowList As WorkflowList
    ''' <summary>
    ''' Set only by the AddWorkflow constructor; the schedule, validation, save, user-HTML and
    ''' follower-search members depend on it.
    ''' </summary>
    Private _addWorkflow As AddWorkflow

    ''' <summary>
    ''' With this constructor _addWorkflow stays Nothing, so the form members raise
    ''' NullReferenceException, which they catch and log.
    ''' </summary>
    Public Sub New(wfList As WorkflowList)
        _workflowList = wfList
    End Sub

    Public Sub New(addWF As AddWorkflow)
        _addWorkflow = addWF
    End Sub

    ''' <summary>
    ''' Returns the translated text from ModCommon.ChangeLanguageForText, or Nothing if translation
    ''' throws.
    ''' </summary>
    Public Function ChangeLanguage(caption As String) As String
        Try
            Return ModCommon.ChangeLanguageForText(caption)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the exact, case-sensitive "A" selects the all tab; "a" or any other value clears the
    ''' flag. A null type throws before the search runs. The search is then rerun under the new
    ''' flag.
    ''' </summary>
    Public Sub ChangeWorkflowTab(type As String, sValue As String, department As String)
        Try
            _workflowList.IsAllTabSelected = type.Equals("A")
            SearchWorkflow(sValue, department)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Long.TryParse leaves WFID at 0 for a non-numeric id. The add is raised as an event, not
    ''' performed here.
    ''' </summary>
    Public Sub AddWorkflow(id As String, userName As String)
        Try
            Dim WFID As Long = 0
            Long.TryParse(id, WFID)
            WorkflowEventHandlers.RaiseAddWorkflow(WFID, userName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMoreWorkflow()
        Try
            _workflowList.ShowMoreWorkflow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ChangeWorkflowTab also calls this after it changes the tab flag.
    ''' </summary>
    Public Sub SearchWorkflow(sValue As String, department As String)
        Try
            _workflowList.SearchWorkflow(sValue, department)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A non-numeric id is passed on as 0, together with the current user's id.
    ''' </summary>
    Public Sub DeleteWorkflow(id As String)
        Try
            Dim WFID As Long = 0
            Long.TryParse(id, WFID)
            WorkflowActions.DeleteWorkflow(UserServices.GetCurrentUserID(), WFID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Takes the id and active flag as strings. It updates the local OT database only in some
    ''' cases, but always sends the server-side update afterwards.
    ''' </summary>
    Public Sub ActiveWorkflow(id As String, active As String, userName As String)
        Try
            Dim WFID As Long = 0
            Long.TryParse(id, WFID)
            Dim isActive = Func.CStrToBoolean(active)

            ' On the non-all tab the local row is always updated; on the all tab, only when
            ' ModCommon.IsMyOwnName accepts userName.
            If (Not _workflowList.IsAllTabSelected) OrElse ModCommon.IsMyOwnName(userName) Then
                Dim otDb = New OTWorkflow()
                otDb.UpdateWorkflowActive(ModCommon.OTDB, WFID, isActive)
            End If
            WorkflowActions.UpdateWorkflowActive(UserServices.GetCurrentUserID(), WFID, isActive)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' "false" in any letter case selects the date-only format. Any other value, including null
    ''' (made empty first so ToLower cannot throw), selects the full date format.
    ''' </summary>
    Public Function GetSystemDateFormat(time As String) As String
        Try
            If time Is Nothing Then
                time = String.Empty
            End If
            If time.ToLower() = "false" Then
                Return TaskActions.SystemDateFormatToRome()
            Else
                Return TaskActions.SystemFullDateFormatToRome()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetSystemTimeFormat() As String
        Try
            Return TaskActions.SystemFullTimeFormatToRome()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Suggests a start time on the next half-hour mark, but only when dt is today or empty; for
    ''' any other day it returns an empty string.
    ''' </summary>
    Public Function GetCurrentStartingTime(dt As String) As String
        Try
            Dim checkDate As Date = Now.Date
            If Not String.IsNullOrEmpty(dt) Then
                checkDate = Common.Modcommon.ConvertDateString(GetCultureInfo(), dt).Date
            End If

            ' DateDiff counts whole days, so both past and future dates give a non-zero result.
            Dim dif As Long = DateDiff(DateInterval.Day, checkDate, Now.Date)

            If dif <> 0 Then Return String.Empty

            ' The result is always strictly later than now. At 10:17 minutesToAdd is 13, giving 10:30:00.
            ' At 10:30 minutesToAdd stays 30, giving 11:00:00. At 10:00 minutesToAdd is 0 and becomes 30, giving
            ' 10:30:00.
            Dim currentMinute As Short = Now.Minute
            Dim pastHalfHour As Short = currentMinute Mod 30
            Dim minutesToAdd As Short = currentMinute
            If pastHalfHour > 0 Then
                minutesToAdd = 30 - pastHalfHour
            End If
            If minutesToAdd <= 0 Then minutesToAdd = 30
            ' Only the time of day is returned. At 23:45 the function adds 15 minutes and returns
            ' 00:00:00, even though that instant falls on the next day.
            Return DateAdd(DateInterval.Minute, minutesToAdd, Now).ToString("HH:mm") & ":00"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Joins the date and time into one string, parses it with the current culture and formats it
    ''' with the form's calendar settings. With no As clause it returns Object, and Nothing on
    ''' failure.
    ''' </summary>
    Public Function ConvertSceduleToDisplayFormat(sDate As String, sTime As String, repeat As String)
        Try
            Dim datestr As Date = Common.Modcommon.ConvertDateString(GetCultureInfo(), sDate)
            Dim scheduledAt As Date = Common.Modcommon.ConvertDateString(GetCultureInfo(), sDate & " " & sTime)
            Return WorkflowActions.ConvertSceduleToDisplayFormat(_addWorkflow.CalSettings, scheduledAt, repeat, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Puts both times on today's date, so only time of day is compared. From 22:00 to 02:00 is
    ''' rejected as ending earlier. An empty string means valid, and an exception also yields an
    ''' empty string.
    ''' </summary>
    Public Function IsValidConditionDate(fromTime As String, toTime As String) As String
        Try
            Dim dtnow As Date = Now
            dtnow = dtnow.Date
            Dim dateStr As String = dtnow.ToString("yyyy/MM/dd")
            ' This ConvertDateString overload is called without the culture argument that the
            ' other parse calls pass.
            Dim fDate As Date = Common.Modcommon.ConvertDateString(String.Format("{0} {1}", dateStr, fromTime))
            Dim tDate As Date = Common.Modcommon.ConvertDateString(String.Format("{0} {1}", dateStr, toTime))

            If fDate > tDate Then
                Return ModCommon.ChangeLanguageForText("The end time cannot be earlier than the start time")
            End If

            If fDate = tDate Then
                Return ModCommon.ChangeLanguageForText("The times should not match. Please choose different times")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only a start later than the end is rejected; equal dates pass. A parse error is logged and
    ''' also returns an empty string.
    ''' </summary>
    Public Function IsValidConditionFullDate(fDate As String, tDate As String) As String
        Try
            Dim sdt As Date = Common.Modcommon.ConvertDateString(GetCultureInfo(), fDate)
            Dim edt As Date = Common.Modcommon.ConvertDateString(GetCultureInfo(), tDate)

            If sdt > edt Then
                Return ModCommon.ChangeLanguageForText("The end date cannot be earlier than the start date")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' The past-date check runs only for a new workflow (ServerWorkflowID 0) with both date and
    ''' time given. Editing an existing workflow skips it, and an exception returns Nothing.
    ''' </summary>
    Public Function CheckWhenDate(sDate As String, sTime As String) As String
        Try
            Dim strResult As String = String.Empty
            If _addWorkflow.ServerWorkflowID = 0 AndAlso Not String.IsNullOrEmpty(sDate) AndAlso Not String.IsNullOrEmpty(sTime) Then
                Dim whenDate As DateTime = Common.Modcommon.ConvertDateString(GetCultureInfo(), String.Format("{0} {1}", sDate, sTime))
                If DateTime.Compare(whenDate, Now) < 0 Then
                    strResult = ModCommon.ChangeLanguageForText("The selected date cannot be in the past. Please choose a future date")
                End If
            End If
            Return strResult

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Normalises the form fields and sends them to WorkflowActions.AddWorkflow for the current
    ''' user and the form's server id. Only the failure response is raised here.
    ''' </summary>
    Public Sub SaveWorkflow(workflowName As String, description As String, conditionType As String, conditionMessage As String, whenType As String,
                            actionType As String, startDate As String, startTime As String, repeat As String, actionMessage As String)
        Try
            ' Processes pending window messages before the form is marked as saving.
            Application.DoEvents()
            _addWorkflow.IsSavePressed = True
            ' A date without a time is parsed alone. A time without a date is dropped, because the
            ' empty date then falls back to the default below.
            If Not String.IsNullOrEmpty(startDate) AndAlso Not String.IsNullOrEmpty(startTime) Then
                startDate = String.Format("{0} {1}", startDate, startTime)
            End If

            If String.IsNullOrEmpty(startDate) Then
                ' With no start date, the value 1900-01-01 00:00:00 is sent as the start.
                startDate = "1900-01-01 00:00:00"
            End If

            Dim sdatTime As Date = Common.Modcommon.ConvertDateString(GetCultureInfo(), startDate)

            If workflowName Is Nothing Then workflowName = String.Empty
            If description Is Nothing Then description = String.Empty
            If actionMessage Is Nothing Then
                actionMessage = String.Empty
            End If

            Dim currentUserID As Long = UserServices.GetCurrentUserID()

            Dim isDescAssigned As Boolean = False
            If String.IsNullOrEmpty(description) Then
                description = workflowName
                isDescAssigned = True
            End If
            workflowName = Left(workflowName, 250)
            ' A copied description is cleared only if the name was not truncated. With an empty
            ' description and a 300-character name, the name is cut to 250 characters and the
            ' description keeps all 300.
            If isDescAssigned AndAlso workflowName = description Then description = String.Empty

            WorkflowActions.AddWorkflow(currentUserID, _addWorkflow.ServerWorkflowID, workflowName, description, conditionType, conditionMessage, whenType, actionType, sdatTime, repeat, actionMessage)
        Catch ex As Exception
            Func.LogData(ex)
            ' The caught exception's message is reported back through RaiseAddResponse with a
            ' False result.
            WorkflowEventHandlers.RaiseAddResponse(False, Nothing, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Places the time on 1900-01-01 so it parses as a full date. It is converted with
    ''' ToUniversalTime and formatted by TaskActions.StandardDateFormat.
    ''' </summary>
    Public Function TimeToUniversalTime(time As String) As String
        Try
            Dim timeFrmt As String = String.Format("1900-01-01 {0}", time)
            Return TaskActions.StandardDateFormat(Common.Modcommon.ConvertDateString(GetCultureInfo(), (timeFrmt)).ToUniversalTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same conversion for a full date string.
    ''' </summary>
    Public Function DateToUniversalDate(dt As String) As String
        Try
            Return TaskActions.StandardDateFormat(Common.Modcommon.ConvertDateString(GetCultureInfo(), dt).ToUniversalTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reverse direction: parses the stored value, converts it with ToLocalTime and returns only
    ''' its time in display format.
    ''' </summary>
    Public Function UniversalTimeToTime(sdt As String) As String
        Try
            Return TaskActions.DisplayRomeTimeFormat(Common.Modcommon.ConvertDateString(GetCultureInfo(), sdt).ToLocalTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same as UniversalTimeToTime, but returns only the date part.
    ''' </summary>
    Public Function UniversalTimeToDate(sdt As String) As String
        Try
            Return TaskActions.DisplayRomeDateOnlyFormat(Common.Modcommon.ConvertDateString(GetCultureInfo(), sdt).ToLocalTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' An empty users string short-circuits to an empty string without touching the form.
    ''' </summary>
    Public Function AddActionUsers(users As String) As String
        Try
            If String.IsNullOrEmpty(users) Then Return String.Empty
            Return _addWorkflow.GetActionUsersHtml(users)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Calls the parameterless GetActionUsersHtml overload and discards its result.
    ''' </summary>
    Public Sub ResetFollowers()
        Try
            _addWorkflow.GetActionUsersHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A non-numeric id becomes user id 0 before the HTML is built.
    ''' </summary>
    Public Function GetAssigneeUserHtml(id As String) As String
        Try
            If String.IsNullOrEmpty(id) Then Return String.Empty
            Dim userId As Long
            Long.TryParse(id, userId)
            Return _addWorkflow.GetUserHtml(userId, "-atask", "", "", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Passes False as the last argument and returns the HTML. AddConditionMsgContainsUsers makes
    ''' the same call with True and ignores the result. The offline and leave pairs below follow the
    ''' same pattern.
    ''' </summary>
    Public Function GetConditionMsgContainsUsersHtml(users As String) As String
        Try
            If String.IsNullOrEmpty(users) Then Return String.Empty
            Return _addWorkflow.GetConditionMsgContiansUsersHtml(users, "-msgcontains", False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub AddConditionMsgContainsUsers(users As String)
        Try
            If String.IsNullOrEmpty(users) Then Return
            _addWorkflow.GetConditionMsgContiansUsersHtml(users, "-msgcontains", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ResetConditionMsgContainsUsersHtml()
        Try
            _addWorkflow.ResetConditionMsgContainsUsersHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Function GetConditionOfflineUsersHtml(users As String) As String
        Try
            If String.IsNullOrEmpty(users) Then Return String.Empty
            Return _addWorkflow.GetConditionOfflineUsersHtml(users, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub AddConditionOfflineUsers(users As String)
        Try
            If String.IsNullOrEmpty(users) Then Return
            _addWorkflow.GetConditionOfflineUsersHtml(users, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ResetConditionOfflineUsersHtml()
        Try
            _addWorkflow.ResetConditionOfflineUsersHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function GetConditionLeaveUsersHtml(users As String) As String
        Try
            If String.IsNullOrEmpty(users) Then Return String.Empty
            Return _addWorkflow.GetConditionLeaveUsersHtml(users, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub AddConditionLeaveUsers(users As String)
        Try
            If String.IsNullOrEmpty(users) Then Return
            _addWorkflow.GetConditionLeaveUsersHtml(users, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ResetConditionLeaveUsersHtml()
        Try
            _addWorkflow.ResetConditionLeaveUsersHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The host's Boolean is passed through Func.CBit and then returned as a string.
    ''' </summary>
    Public Function IsIE9Above() As String
        Try
            Return CStr(Func.CBit(PLUGIN_HOST.IsIE9Above()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub AddNewConditionRow()
        Try
            _addWorkflow.AddEmptyConditionRow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns wh into a list of WorkflowWebApiDetails with ToClassObject before handing it to the
    ''' form.
    ''' </summary>
    Public Sub LoadWebApi(wh As String)
        Try
            Dim apiClass As List(Of WorkflowWebApiDetails) = ToClassObject(Of List(Of WorkflowWebApiDetails))(wh)
            _addWorkflow.LoadWebApi(apiClass)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub CloseWorkFlow()
        Try
            _addWorkflow.CloseMe()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the raw details string unchanged to WorkflowActions.RequestTestApiWorkflow.
    ''' </summary>
    Public Function TestAPIWorkflow(apiDetails As String) As String
        Try
            WorkflowActions.RequestTestApiWorkflow(apiDetails)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' This member has no Try block, so any exception reaches the caller.
    ''' </summary>
    Public Function GetClientTimeZone() As String
        Return Func.GetCurrentOffset
    End Function

    ''' <summary>
    ''' The current user's name is returned after Func.EscapeSingleQuotes.
    ''' </summary>
    Public Function GetCurrentUserName() As String
        Try
            Return Func.EscapeSingleQuotes(UserServices.GetCurrentUser().Name)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills a script-side list with up to ten users, all matching chat rooms and up to ten groups
    ''' whose names start with searchVal (any letter case). Each match is sent to
    ''' addfollowersearchusertolist with name, key, photo, type tag ("" user, "C" chat, "D" group)
    ''' and suffix.
    ''' </summary>
    Public Sub SearchFollowerUser(searchVal As String, excludeUsers As String, suffix As String, filterType As String)
        Try
            ' The list for this suffix is cleared first, so an empty search leaves it empty.
            _addWorkflow.webWorkflow.Document.InvokeScript("clearfolloweruserlist", {suffix})
            If String.IsNullOrEmpty(searchVal) Then Return
            ' Exclusion tokens are comma-separated, and the key is the text before the first "|".
            ' "12||,room7||C,Sales||D" excludes user 12, chat room7 and group Sales. A user token
            ' that does not parse as a number makes CLng throw, which aborts the search. A null
            ' excludeUsers throws here.
            Dim userAll() As String = excludeUsers.Split(","c)
            Dim users() As String = userAll.Select(Function(u) u).ToArray()
            Dim excludeUsersAsLong() As Long = {}
            Dim excludeGroups() As String = {}
            Dim excludeChats() As String = {}
            Dim filterArr() As String = Split(filterType, ",")
            '' get exclude users
            excludeUsersAsLong = users.Where(Function(u) u.EndsWith("||")).Select(Function(u) CLng(u.Split("|"c)(0))).ToArray
            excludeChats = users.Where(Function(u) u.EndsWith("||C")).Select(Function(u) u.Split("|"c)(0)).ToArray
            excludeGroups = users.Where(Function(u) u.EndsWith("||D")).Select(Function(u) u.Split("|"c)(0)).ToArray

            searchVal = searchVal.ToLower()
            ' filterType is a comma list of exact codes: U users, C chats, D groups, MD manager
            ' groups.
            If filterArr.Contains("U") Then
                ' Replacing searchVal also changes what the chat and group filters below search
                ' for.
                If searchVal = "me" Then
                    searchVal = UserServices.GetCurrentUser().Name.ToLower
                End If
                Dim allUsers() As UserInfo = UserServices.GetUserList().Where(Function(u) Not excludeUsersAsLong.Contains(u.UserId) AndAlso u.Name.ToLower.StartsWith(searchVal)).OrderBy(Function(u) u.Name).Select(Function(u) u).Take(10).ToArray
                If Not allUsers Is Nothing AndAlso allUsers.Count > 0 Then
                    For Each u As UserInfo In allUsers
                        _addWorkflow.webWorkflow.Document.InvokeScript("addfollowersearchusertolist", {Func.EscapeSingleQuotes(u.Name), CStr(u.UserId), Func.ToAbsolutePath(UserServices.GetUserPhotoPath(u, "")), "", suffix})
                    Next
                End If
            End If

            If filterArr.Contains("C") Then
                ' Chat rooms are neither sorted nor capped, unlike users and groups.
                Dim allChats() As ChatRoomInfo = UserServices.GetChatRooms().Where(Function(c) Not excludeChats.Contains(c.ChatRoomKey) AndAlso c.ChatRoomName.ToLower.StartsWith(searchVal)).ToArray
                If Not allChats Is Nothing AndAlso allChats.Count > 0 Then
                    For Each c As ChatRoomInfo In allChats
                        _addWorkflow.webWorkflow.Document.InvokeScript("addfollowersearchusertolist", {c.ChatRoomName,
                        c.ChatRoomKey, Func.ToAbsolutePath(c.PhotoPath), "C", suffix})
                    Next
                End If
            End If

            If filterArr.Contains("D") OrElse filterArr.Contains("MD") Then
                Dim allGroups() As GroupInfo = Nothing
                ' When MD and D are both present, only the manager groups are searched.
                If filterArr.Contains("MD") Then
                    allGroups = UserServices.GetManagerUserGroupsOnly().ToArray()
                Else
                    allGroups = UserServices.GetUserGroupsOnly().ToArray()
                End If
                Dim searchgroups() As GroupInfo = allGroups.Where(Function(g) Not excludeGroups.Contains(g.Groupname) AndAlso g.Groupname.ToLower.StartsWith(searchVal)).OrderBy(Function(g) g.Groupname).
                    Select(Function(g) g).Take(10).ToArray
                If Not searchgroups Is Nothing AndAlso searchgroups.Count > 0 Then
                    ' Every group gets the same department image, and the group name serves as
                    ' both label and key.
                    Dim depImg As String = UserServices.GetDepartmentImagePath()
                    For Each g As GroupInfo In searchgroups
                        _addWorkflow.webWorkflow.Document.InvokeScript("addfollowersearchusertolist", {g.Groupname, g.Groupname, depImg, "D", suffix})
                    Next
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PrintHtml()
        Try
            ' Writes the form document's whole body HTML to the console.
            Console.WriteLine(_addWorkflow.webWorkflow.Document.Body.InnerHtml)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the message to the console, prefixed with "***".
    ''' </summary>
    Public Sub DebugPrint(log As String)
        Console.WriteLine("***" + log)
    End Sub
End Class
