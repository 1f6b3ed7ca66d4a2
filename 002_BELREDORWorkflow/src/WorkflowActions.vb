Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.Plugin
Imports OM.User
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol

Public Class WorkflowActions

    ''' <summary>
    ''' Starts a sync of changed workflows and then a sync of deleted ones. It returns quietly when
    ''' the host is not authenticated or no local database is open.
    ''' </summary>
    Public Shared Sub SyncWorkflowWithServer()
        Try
            If PLUGIN_HOST.IsAuthenticated() = False OrElse OTDB Is Nothing Then Return

            ' The stored sync date wins. If it is missing or still at the 1900 placeholder, the
            ' newest modification date already in the local store is used, so that data already
            ' held is not fetched again.
            Dim syncDataStr = New OTSettings().GetSettingValue(OTDB, "workflow_sync_date")
            Dim lastSyncdate As Date
            Dim oWorkFlow = New OTWorkflow()
            lastSyncdate = New Date(1900, 1, 1)
            If Not String.IsNullOrEmpty(syncDataStr) Then lastSyncdate = ConvertDateString(syncDataStr)

            If (lastSyncdate.Year <= 1900) Then lastSyncdate = oWorkFlow.GetLastModifiedDate(OTDB)

            Dim syncDate As String = String.Empty
            ' If no usable date is found, sync_date stays empty. ProcessWorkflowResponse checks
            ' the same 1900 condition and treats the reply as a full sync. The date goes out in
            ' UTC through TaskActions.StandardDateFormat.
            If (lastSyncdate.Year > 1900) Then syncDate = TaskActions.StandardDateFormat(CDate(lastSyncdate.ToUniversalTime().ToString()))
            UpdateSyncStatus(ModCommon.ChangeLanguageForText("Sync") & "...")
            'Send Request
            SendMessage("WORKFLOW", JsonConvert.SerializeObject(New SyncWorkflowArg() With {
                            .sync_date = syncDate,
                            .user_id = UserServices.GetCurrentUser().UserId
            }))

            ' Runs right after the change request is sent, without waiting for its reply. The two
            ' replies are handled on their own as they arrive.
            SyncDeleteWorkflowsWithServer()
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    Public Shared Sub SyncDeleteWorkflowsWithServer()
        Try
            ' The delete date is passed through as stored, with no parsing. Only
            ' ParseDeleteWorkflow writes this setting, and only when the server sends back a
            ' sync_date.
            Dim deleteWorkflowSettingValue = New OTSettings().GetSettingValue(OTDB, "workflow_sync_delete_date")
            If (deleteWorkflowSettingValue Is Nothing) Then deleteWorkflowSettingValue = String.Empty
            SendMessage("DELETEDWORKFLOW", JsonConvert.SerializeObject(New SyncWorkflowArg() With {
                            .sync_date = deleteWorkflowSettingValue,
                            .user_id = UserServices.GetCurrentUser().UserId
            }))
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    ''' <summary>
    ''' Used by the cmd 116 path in ProcessMessage. It queues the sync on the thread pool so the
    ''' caller does not block on the database reads and sends. Errors inside the sync are logged
    ''' there, so the catch here only sees queueing failures.
    ''' </summary>
    Public Shared Function ThreadSyncWorkflowWithServer()
        Try
            ThreadPool.QueueUserWorkItem(Sub()
                                             SyncWorkflowWithServer()
                                         End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub AddWorkflow(userID As Long, workflowID As Long, workflowName As String, description As String,
                                     conditionType As String, conditionMessage As String,
                                     whenType As String, actionType As String, startDate As Date,
                                     repeat As String, actionMessage As String)
        Try
            Dim workflow As New PostWorkflowArg

            If (String.IsNullOrEmpty(startDate)) Then startDate = "1900-01-01"

            workflow.user_id = userID
            workflow.workflow_id = workflowID
            workflow.workflow_name = workflowName
            workflow.description = description
            workflow.condition_type = conditionType
            workflow.condition_message = conditionMessage
            workflow.when_type = whenType
            workflow.action_type = actionType
            workflow.action_message = actionMessage
            ' The start date is converted to UTC before formatting, just like the sync date, so
            ' the server always receives UTC times.
            workflow.start_date = TaskActions.StandardDateFormat(startDate.ToUniversalTime())
            workflow.repeat = repeat

            SendMessage("ADDWORKFLOW", JsonConvert.SerializeObject(workflow))
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    Public Shared Sub DeleteWorkflow(userID As Long, workflowID As Long)
        Try
            Dim deleteArg = New WorkflowDeleteArg()
            deleteArg.user_id = userID
            deleteArg.workflow_id = workflowID
            SendMessage("DELETEWORKFLOW", JsonConvert.SerializeObject(deleteArg))
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    ''' <summary>
    ''' apiDetails is already serialized by the caller and is sent as the message body without
    ''' change.
    ''' </summary>
    Public Shared Sub RequestTestApiWorkflow(apiDetails As String)
        Try
            SendMessage("TESTAPIWORKFLOW", apiDetails)
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    Public Shared Sub UpdateWorkflowActive(userID As Long, workflowID As Long, isActive As Boolean)
        Try
            Dim WorkflowActiveArg As New WorkflowActiveArg()
            WorkflowActiveArg.user_id = userID
            WorkflowActiveArg.workflow_id = workflowID
            WorkflowActiveArg.active = isActive
            SendMessage("ACTIVEWORKFLOW", JsonConvert.SerializeObject(WorkflowActiveArg))
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    ''' <summary>
    ''' The filter and paging values go out unchanged. The default of 0 for page index and count is
    ''' interpreted by the server, not here.
    ''' </summary>
    Public Shared Sub RequestAllWorkflows(Optional department As String = "", Optional searchValue As String = "", Optional pageIndex As Short = 0, Optional pageCount As Short = 0)
        Try
            Dim request As New WorkflowDetails()
            request.Department = department
            request.SValue = searchValue
            request.PIndex = pageIndex
            request.PCount = pageCount
            SendMessage("ALLWORKFLOWS", JsonConvert.SerializeObject(request))
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    Public Shared Sub RequestWorkflowDetails(workflowID As Long)
        Try
            ' The body is the workflow id converted to text, not a JSON object.
            SendMessage("WORKFLOWDETAILS", workflowID)
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    ''' <summary>
    ''' Central sender for every request in this class. It sets the fixed message attributes, the
    ''' plugin id and the operation name in "wftype". Replies are expected to carry the same
    ''' "wftype" and plugin id back.
    ''' </summary>
    Private Shared Sub SendMessage(type As String, content As String, Optional messageID As String = "")
        Try
            Dim msg As New Message()
            msg.Type = CType(4, MessageType)
            ' None of the shown callers pass messageID, so each request gets a new id. For
            ' ADDWORKFLOW, ProcessAddTaskResponse uses this id to find the pending request.
            If String.IsNullOrEmpty(messageID) Then messageID = OM.Common.Func.GetUniqueAlphaNumericID()
            msg.Id = messageID
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 148)
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            msg.SetAttribute("wftype", type)
            msg.From = UserServices.GetCurrentUser().JKey
            msg.Body = content

            If (type = "ADDWORKFLOW") Then _
                ToDoTask.Add(msg.Id, msg)

            UserServices.SendMessage(msg)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for incoming plugin messages. A window-open request is checked first and needs
    ''' no "cmd".
    ''' </summary>
    Public Shared Sub ProcessMessage(msg As Message)
        Try
            ' The client's left-rail icon asks for the workflow window.
            If msg.HasAttribute("openseparatewindow") Then
                OpenWorkflowForm()
                Return
            End If
            Dim command As Integer = Convert.ToInt32(msg.GetAttribute("cmd"))

            ' 148 is the value SendMessage puts on requests, so replies carrying it go to
            ' ProcessSyncWorkflow. 116 starts a background sync. Any other command is ignored.
            Select Case command
                Case 116
                    ThreadSyncWorkflowWithServer()

                Case 148
                    ProcessSyncWorkflow(msg)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Opens the workflow window, or brings up the one already open.</summary>
    Public Shared Sub OpenWorkflowForm()
        ' A window that has been closed is disposed, so a new one is built rather than reusing the
        ' old instance.
        Try
            If ModCommon.WORKFLOW_MAIN_FORM Is Nothing OrElse ModCommon.WORKFLOW_MAIN_FORM.IsDisposed Then
                ModCommon.WORKFLOW_MAIN_FORM = New WorkflowMain()
                ModCommon.WORKFLOW_MAIN_FORM.Show()
            Else
                ModCommon.WORKFLOW_MAIN_FORM.SetMeActive()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Messages for other plugins are dropped before their body is read. The "success" attribute is
    ''' converted to Boolean and passed on. The list and details replies ignore it, and the test-API
    ''' handler replaces it with the value from its own body.
    ''' </summary>
    Public Shared Sub ProcessSyncWorkflow(msg As Message)
        Try
            Dim pluginID As String = msg.GetAttribute("pluginid")
            If pluginID <> PLUGIN_ID Then Return

            Dim wfType As String = msg.GetAttribute("wftype")
            Dim isSuccess As Boolean = msg.GetAttribute("success")
            Select Case wfType
                Case "WORKFLOW"
                    ProcessWorkflowResponse(isSuccess, msg)
                    Exit Sub
                Case "DELETEDWORKFLOW"
                    ProcessSyncDeleteWorkflows(isSuccess, msg)
                    Exit Sub
                Case "ADDWORKFLOW"
                    ProcessAddTaskResponse(isSuccess, msg)
                    Exit Sub
                Case "ACTIVEWORKFLOW"
                    ProcessWorkflowActiveResponse(isSuccess, msg)
                    Exit Sub
                Case "DELETEWORKFLOW"
                    ProcessDeleteWorkflowResponse(isSuccess, msg)
                    Exit Sub
                Case "TESTAPIWORKFLOW"
                    ProcessTestApiWorkflowResponse(isSuccess, msg)
                    Exit Sub
                Case "ALLWORKFLOWS"
                    ProcessAllUserWorkflowsResponse(msg)
                    Exit Sub
                Case "WORKFLOWDETAILS"
                    ProcessWorkflowDetailsResponse(msg)
                    Exit Sub
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Failed replies are dropped without change. fullSync is worked out the same way the request
    ''' chose its sync date: stored setting first, then the local last-modified date, and a year of
    ''' 1900 or earlier means full. The status text is cleared once parsing returns.
    ''' </summary>
    Private Shared Sub ProcessWorkflowResponse(isSuccess As Boolean, msg As Message)
        Try
            If isSuccess = False Then Exit Sub
            Dim workflowResponse = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If workflowResponse Is Nothing Then Exit Sub
            Dim syncDataStr = New OTSettings().GetSettingValue(OTDB, "workflow_sync_date")
            Dim oWorkFlow = New OTWorkflow()
            Dim lastSyncdate As Date = New Date(1900, 1, 1)
            Dim fullSync As Boolean
            If (Not String.IsNullOrEmpty(syncDataStr)) Then
                lastSyncdate = ConvertDateString(GetCultureInfo(), syncDataStr)
            Else
                lastSyncdate = oWorkFlow.GetLastModifiedDate(OTDB)
            End If
            If (lastSyncdate.Year <= 1900) Then fullSync = True

            UpdateSyncStatus(ModCommon.ChangeLanguageForText("Workflow Updating") & "...")
            ParseWorkflow(OTDB, workflowResponse, fullSync, lastSyncdate)
            UpdateSyncStatus("")
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    Private Shared Sub ProcessAddTaskResponse(isSuccess As Boolean, msg As Message)
        Try
            ' The reply is matched by message id to the request SendMessage stored. Replies with
            ' no pending request, such as duplicates, are ignored.
            Dim oLastMsg As Message = ToDoTask.GetTask(msg.Id)
            If (oLastMsg Is Nothing) Then Exit Sub

            ToDoTask.Remove(msg.Id)

            Dim detailsInfo As PostWorkflowArg = Nothing
            Dim errorMessage As String = String.Empty
            If isSuccess Then
                ' The returned workflow is rebuilt from the original request body, because the
                ' reply is read only for the workflow id.
                detailsInfo = JsonConvert.DeserializeObject(Of PostWorkflowArg)(oLastMsg.Body)
                If (detailsInfo Is Nothing) Then Exit Sub
                Dim workflowResponse As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
                If (workflowResponse Is Nothing) Then Exit Sub

                ' A workflow_id of 0 in the request marks a new workflow. It gets the current
                ' user's display name because the request did not carry one.
                If (detailsInfo.workflow_id = 0) Then detailsInfo.user_name = UserServices.GetCurrentUserDisplayName()
                Dim workflowId As String = TaskActions.GetVal(workflowResponse, "workflow_id")
                ' If the server returns an id that is not numeric, TryParse sets workflow_id to 0.
                If Not String.IsNullOrEmpty(workflowId) Then Long.TryParse(workflowId, detailsInfo.workflow_id)
            Else
                ' On failure the raw reply body is passed to listeners as the error text, and
                ' detailsInfo stays Nothing.
                errorMessage = msg.Body
            End If

            WorkflowEventHandlers.RaiseAddResponse(isSuccess, detailsInfo, errorMessage)
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    Private Shared Sub ProcessSyncDeleteWorkflows(isSuccess As Boolean, msg As Message)
        Try
            If isSuccess = False Then Exit Sub
            Dim workflowResponse As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If (workflowResponse Is Nothing) Then Exit Sub
            ParseDeleteWorkflow(workflowResponse)
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    Private Shared Sub ProcessDeleteWorkflowResponse(isSuccess As Boolean, msg As Message)
        Try
            Dim workflowResponse As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If (workflowResponse Is Nothing) Then Exit Sub

            ' The reply's own "success" field decides the path, not the message attribute.
            Dim success As String = TaskActions.GetVal(workflowResponse, "success")
            If (success = "False") Then
                Dim message As String = TaskActions.GetVal(workflowResponse, "message")
                ' When the delete fails, the message holds the ids to remove locally as
                ' comma-separated numbers. For example, "12,15" becomes {"ids":[12,15]}. That
                ' object has no message or sync_date, so ParseDeleteWorkflow deletes those rows
                ' and leaves the delete sync date as it is.
                ParseDeleteWorkflow(JsonConvert.DeserializeObject(Of Object)(String.Concat("{""ids"":[", message, "]}")))
            Else
                Dim workflowId As Long = TaskActions.GetVal(workflowResponse, "workflow_id", 0)
                ' A successful delete reports just the single id from the reply. Ids of 0 or below
                ' raise no event.
                If workflowId > 0 Then WorkflowEventHandlers.RaiseDeletedWorkflows(New Long() {workflowId})
            End If

        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the delete sync and the failed-delete path. A non-empty "message" means an error
    ''' reply, so nothing is deleted.
    ''' </summary>
    Public Shared Sub ParseDeleteWorkflow(response As Object)
        Try
            Dim message As String = TaskActions.GetVal(response, "message")
            If Not String.IsNullOrEmpty(message) Then Exit Sub
            Dim syncDate As String = TaskActions.GetVal(response, "sync_date")
            Dim workFlowIDs As List(Of Long) = TaskActions.ObjectToIntegerArray(TaskActions.GetVals(response, "ids"))
            Dim oWorkflow = New OTWorkflow()
            ' An empty or missing id list ends the call before any database work and raises no
            ' event.
            If (workFlowIDs Is Nothing OrElse workFlowIDs.Count = 0) Then Exit Sub
            Dim workflowIDArray As Long() = workFlowIDs.ToArray()
            oWorkflow.GetWorkflows(OTDB, workflowIDArray)
            oWorkflow.DeleteWorkflows(OTDB, workflowIDArray)
            ' The delete sync date only moves forward when the server sends one. The next
            ' SyncDeleteWorkflowsWithServer sends this stored value back.
            If Not String.IsNullOrEmpty(syncDate) Then _
                Call New OTSettings().AddSetting(OTDB, "workflow_sync_delete_date", ConvertFullDate(ConvertDateString(syncDate)))

            WorkflowEventHandlers.RaiseDeletedWorkflows(workflowIDArray)

        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    Private Shared Sub ProcessAllUserWorkflowsResponse(msg As Message)
        Try
            Dim workflowResponse = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If (workflowResponse Is Nothing) Then Exit Sub
            ' The list is handed straight to listeners and is not written to OTDB.
            WorkflowEventHandlers.RaiseLoadAllUserWorkflows(ParseWorkflowToList(TaskActions.GetVals(workflowResponse, "Workflows")))
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    Private Shared Sub ProcessWorkflowDetailsResponse(msg As Message)
        Try
            Dim workflowResponse = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If (workflowResponse Is Nothing) Then Exit Sub
            Dim workdetail = TaskActions.GetVals(workflowResponse, "Workflows")
            ' The whole reply object is parsed as one workflow and goes only to listeners.
            WorkflowEventHandlers.RaiseLoadWorkflowDetails(ParseSingleWorkflow(workflowResponse))
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    Private Shared Sub ProcessWorkflowActiveResponse(isSuccess As Boolean, msg As Message)
        Try

        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the received workflows to OTDB and moves the sync date forward. A reply with a
    ''' "message" or an empty "workflows" array ends the call before anything is written, and no
    ''' reload event is raised.
    ''' </summary>
    Public Shared Sub ParseWorkflow(OTDB As OTDatabase, response As Object, isFullTasks As Boolean, lastModifiedDate As Date)
        Try
            If response Is Nothing Then Exit Sub
            Dim message As String = TaskActions.GetVal(response, "message")
            If Not String.IsNullOrEmpty(message) Then Exit Sub

            Dim workflowsDetail = TaskActions.GetVals(response, "workflows")
            If workflowsDetail.count = 0 Then Exit Sub
            Dim oWorkFlow As New OTWorkflow()
            Dim userList As List(Of UserInfo) = UserServices.GetUserList()
            If userList Is Nothing Then userList = New List(Of UserInfo)()
            Dim workflowList As List(Of OTWorkflowArgs) = ParseWorkflowToList(workflowsDetail)
            ' The current user id is passed along with the batch, so the store can link the rows
            ' to that user.
            oWorkFlow.AddWorkflows(OTDB, workflowList, UserServices.GetCurrentUserID())

            If workflowList IsNot Nothing AndAlso workflowList.Count > 0 Then
                Dim oMinTask = (From t In workflowList Order By t.ModifiedDate Select t.ModifiedDate).FirstOrDefault()

                Dim oOTSettings = New OTSettings()
                ' The newest ModifiedDate becomes the next sync date. For example, batch entries
                ' modified at 10:00 and 12:30 store 12:30. Because ParseSingleWorkflow replaces a
                ' missing modified date with the created date, this value follows the created date
                ' when no update date was sent.
                Dim orderedWorkflows As IOrderedEnumerable(Of OTWorkflowArgs) =
                              From t In workflowList Order By t.ModifiedDate Descending

                Dim oMaxWorkflow = (From t In orderedWorkflows Select t.ModifiedDate).FirstOrDefault()
                'Save last sync date of user's workflows
                oOTSettings.AddSetting(OTDB, "workflow_sync_date", ConvertFullDate(oMaxWorkflow))
            End If

            ' Listeners get the parsed list even when it is empty.
            WorkflowEventHandlers.RaiseReloadWorkflows(workflowList)

        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Sub

    ''' <summary>
    ''' Converts each JSON workflow in the array to OTWorkflowArgs in the same order. Each entry
    ''' goes through ParseSingleWorkflow.
    ''' </summary>
    Public Shared Function ParseWorkflowToList(workflows)
        Try
            Dim workflowList As New List(Of OTWorkflowArgs)
            Dim workflowInfo As OTWorkflowArgs
            For Each wf In workflows
                workflowInfo = ParseSingleWorkflow(wf)
                workflowList.Add(workflowInfo)
            Next

            Return workflowList
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Function

    ''' <summary>
    ''' Maps the server's snake_case JSON fields onto OTWorkflowArgs. Dates go through
    ''' TaskActions.ConvertToDate; the other fields are read as values.
    ''' </summary>
    Public Shared Function ParseSingleWorkflow(wf As Object)
        Try
            Dim workflowInfo As New OTWorkflowArgs()
            workflowInfo.ServerWorkflowID = TaskActions.GetVal(wf, "workflow_id")
            workflowInfo.WorkflowName = TaskActions.GetVal(wf, "workflow_name")
            workflowInfo.UserName = TaskActions.GetVal(wf, "user_name")
            workflowInfo.Description = TaskActions.GetVal(wf, "description")
            workflowInfo.ConditionType = TaskActions.GetVal(wf, "condition_type")
            workflowInfo.ConditionMessage = TaskActions.GetVal(wf, "condition_message")
            workflowInfo.WhenType = TaskActions.GetVal(wf, "when_type")
            workflowInfo.ActionType = TaskActions.GetVal(wf, "action_type")
            workflowInfo.ActionMessage = TaskActions.GetVal(wf, "action_message")
            workflowInfo.StartDate = TaskActions.ConvertToDate(wf, "start_date")
            workflowInfo.Repeat = TaskActions.GetVal(wf, "repeat")
            workflowInfo.IsActive = TaskActions.GetVal(wf, "is_active")

            workflowInfo.CreatedDate = TaskActions.ConvertToDate(wf, "created_date")
            workflowInfo.ModifiedDate = TaskActions.ConvertToDate(wf, "last_updated_date")
            ' A workflow that was never updated has no usable last_updated_date. Its created date
            ' is used instead so that sorting by modification still places it.
            If workflowInfo.ModifiedDate.Year <= 1900 Then workflowInfo.ModifiedDate = workflowInfo.CreatedDate
            ' Val reads the leading number and gives 0 for text that is not numeric. For example,
            ' "42x" becomes 42 and "" becomes 0.
            workflowInfo.ModifiedBy = CLng(Val(TaskActions.GetVal(wf, "last_updated_by")))
            If workflowInfo.ModifiedBy = 0 Then workflowInfo.ModifiedBy = workflowInfo.CreatedBy
            workflowInfo.ErrorMessage = TaskActions.GetVal(wf, "error_message")

            Return workflowInfo
        Catch err As Exception
            DebugLog.Write(err)
        End Try
    End Function

    Public Shared Sub ProcessTestApiWorkflowResponse(isSuccess As Boolean, msg As Message)
        Try
            Dim workflowResponse = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If (workflowResponse Is Nothing) Then Exit Sub
            Dim successMessage As String = TaskActions.GetVal(workflowResponse, "success")
            Dim error_message As String = String.Empty
            ' The result comes from the body's "success" text, which replaces the attribute value.
            ' The error text is read only on failure.
            isSuccess = OM.Common.Func.CStrToBoolean(successMessage)
            If (Not isSuccess) Then error_message = TaskActions.GetVal(workflowResponse, "message")
            WorkflowEventHandlers.RaiseTestApiWorkflowResult(isSuccess, error_message)
        Catch err As Exception
            LogData(err)
        End Try
    End Sub

    ''' <summary>
    ''' Passing an empty string clears the status shown to listeners, as ProcessWorkflowResponse
    ''' does after parsing.
    ''' </summary>
    Public Shared Sub UpdateSyncStatus(status As String)
        WorkflowEventHandlers.RaiseUpdateSyncStatus(status)
    End Sub

    ''' <summary>
    ''' Builds text such as "&lt;date&gt; at &lt;time&gt; repeats weekly". For a repeating workflow
    ''' the date shown is the next occurrence from GetConvertedDates, not the stored start date.
    ''' </summary>
    Public Shared Function ConvertSceduleToDisplayFormat(calSettings As CalendarSettings, startDate As Date, repeat As String, Optional isLightDisplay As Boolean = False)
        Try
            Dim scheduleText As StringBuilder = New StringBuilder()
            If Not String.IsNullOrEmpty(repeat) Then
                ' CShort throws for a repeat string that is not numeric. The outer catch then logs
                ' the error and no text is built.
                startDate = GetConvertedDates(calSettings, CShort(repeat), startDate)
            End If

            scheduleText.Append(OM.Common.Func.ConvertExpandDisplayLeaveDate(startDate.Date, isLightDisplay))
            ' The time is added only when it is not exactly midnight. A start at 00:00 shows the
            ' date alone.
            If (startDate.Hour > 0 OrElse startDate.Minute > 0) Then scheduleText.AppendFormat(" at {0}", TaskActions.DisplayRomeTimeFormat(startDate))

            If Not String.IsNullOrEmpty(repeat) Then
                Dim repeatText As String = " repeats "
                Dim s As Short
                Short.TryParse(repeat, s)
                ' Codes 0 to 3 add a period to " repeats ", and code 4 replaces the whole phrase.
                ' Any other number leaves just " repeats ".
                Select Case s
                    Case 0
                        repeatText &= "daily"
                    Case 1
                        repeatText &= "weekly"
                    Case 2
                        repeatText &= "monthly"
                    Case 3
                        repeatText &= "yearly"
                    Case 4
                        repeatText = " repeating working days"
                End Select
                scheduleText.Append(repeatText)
            End If
            Return scheduleText.ToString()
        Catch err As Exception
            LogData(err)
        End Try
    End Function
    ''' <summary>
    ''' Returns the next time on or after now that matches the start date's time of day and the
    ''' repeat code. Unknown codes, and any exception, return startDate unchanged, because
    ''' dateResult is set before the Try.
    ''' </summary>
    Private Shared Function GetConvertedDates(calSettings As CalendarSettings, repeatOption As Short, startDate As Date) As Date
        Dim dateResult = startDate
        Try
            Dim today = Now
            Dim startDateYear = CType(startDate.Year, Short)
            Dim todayYear = CType(today.Year, Short)
            Dim lastMonthDay = TaskActions.CheckAndConvertToLastMonthDay(startDate, todayYear, today.Month)
            Select Case repeatOption
                Case 0
                    ' Daily: today at the start time, or tomorrow if that time has passed. For
                    ' example, at 15:00 with a 09:30 start, the result is tomorrow at 09:30.
                    dateResult = New DateTime(today.Year, today.Month, today.Day, startDate.Hour, startDate.Minute, 0)
                    If dateResult < today Then
                        dateResult = DateAdd(DateInterval.Day, 1, dateResult)
                    End If
                Case 4
                    dateResult = New DateTime(today.Year, today.Month, today.Day, startDate.Hour, startDate.Minute, 0)
                    If dateResult < today Then
                        dateResult = DateAdd(DateInterval.Day, 1, dateResult)
                    End If
                    If calSettings IsNot Nothing Then
                        ' Working days: the daily result is moved forward by
                        ' LeaveActions.GetNextWorkingDay, and the start time is applied again to
                        ' the date it returns. Without calendar settings this is the same as
                        ' daily.
                        dateResult = LeaveActions.GetNextWorkingDay(calSettings, dateResult)
                        dateResult = New DateTime(dateResult.Year, dateResult.Month, dateResult.Day, startDate.Hour, startDate.Minute, 0)
                    End If
                Case 1
                    Dim dayOfWeekStart = CType(startDate.DayOfWeek, Short)
                    Dim dayOfWeekToday = CType(today.DayOfWeek, Short)
                    ' Weekly: the offset can be negative. With a Monday start (1) on a Wednesday
                    ' (3) it is -2, giving this week's Monday; that date has passed, so 7 days are
                    ' added and next Monday is returned.
                    Dim day = CType(dayOfWeekStart - dayOfWeekToday, Short)
                    If startDate.DayOfWeek = today.DayOfWeek Then
                        dateResult = New DateTime(todayYear, today.Month, today.Day, startDate.Hour, startDate.Minute, 0)
                    Else
                        dateResult = DateAdd(DateInterval.Day, day, today.Date)
                    End If
                    dateResult = New DateTime(dateResult.Year, dateResult.Month, dateResult.Day, startDate.Hour, startDate.Minute, 0)
                    If dateResult < today Then
                        dateResult = DateAdd(DateInterval.Day, 7, dateResult)
                    End If
                Case 2
                    ' Monthly: the current month, on the day given by
                    ' TaskActions.CheckAndConvertToLastMonthDay. If that time has passed, DateAdd
                    ' moves it one month ahead and caps the day at the end of the shorter month.
                    dateResult = New DateTime(todayYear, today.Month, lastMonthDay, startDate.Hour, startDate.Minute, 0)
                    If dateResult < today Then
                        dateResult = DateAdd(DateInterval.Month, 1, dateResult)
                    End If
                Case 3
                    ' Yearly: the start's month and adjusted day in the current year, moved one
                    ' year ahead if that time has already passed.
                    dateResult = New DateTime(todayYear, startDate.Month, TaskActions.CheckAndConvertToLastMonthDay(startDate, todayYear, startDate.Month), startDate.Hour, startDate.Minute, 0)
                    If dateResult < today Then
                        dateResult = DateAdd(DateInterval.Year, 1, dateResult)
                    End If
            End Select
        Catch err As Exception
            LogData(err)
        End Try
        Return dateResult
    End Function
End Class
