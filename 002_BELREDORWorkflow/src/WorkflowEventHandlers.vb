''' <summary>
''' Acts as a process-wide hub of shared events, each with a matching Raise method, so code that
''' produces workflow notifications and code that reacts to them need no reference to each other.
''' Every Raise method calls RaiseEvent inside a Try, logs any exception through
''' Common.Func.LogData, and does not rethrow it. Handlers run synchronously on the caller's thread,
''' so one handler that throws stops the handlers after it for that raise. Because the events are
''' Shared, a subscription lasts until it is removed, not for the lifetime of any instance.
''' </summary>
Public Class WorkflowEventHandlers
    Public Shared Event AddWorkflow(id As Long, userName As String)
    Public Shared Event CloseWorkflow()
    Public Shared Event ReloadWorkflows(oWFArgs As List(Of OTWorkflowArgs))
    Public Shared Event LoadAllUserWorkflows(oWFArgs As List(Of OTWorkflowArgs))
    Public Shared Event LoadWorkflowDetails(oWFArg As OTWorkflowArgs)
    Public Shared Event UpdateSyncStatus(ByVal status As String)
    Public Shared Event AddResponse(ByVal success As Boolean, ByVal pWFArg As PostWorkflowArg, ByVal errorMessage As String)
    Public Shared Event DeletedWorkflows(wfIDs() As Long)
    Public Shared Event TestApiWorkflowResult(ByVal isSuccess As Boolean, ByVal errorMessage As String)

    Public Shared Sub RaiseAddWorkflow(ByVal id As Long, ByVal userName As String)
        Try
            ' RaiseEvent does nothing when no handler is attached, so a notification raised before
            ' any subscriber registers is dropped.
            RaiseEvent AddWorkflow(id, userName)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseCloseWorkflow()
        Try
            RaiseEvent CloseWorkflow()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseReloadWorkflows(ByVal oWFArgs As List(Of OTWorkflowArgs))
        Try
            ' Every handler gets the same list reference, so changes one handler makes to the list
            ' are visible to the handlers after it.
            RaiseEvent ReloadWorkflows(oWFArgs)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseLoadAllUserWorkflows(ByVal oWFArgs As List(Of OTWorkflowArgs))
        Try
            RaiseEvent LoadAllUserWorkflows(oWFArgs)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseLoadWorkflowDetails(ByVal oWFArg As OTWorkflowArgs)
        Try
            RaiseEvent LoadWorkflowDetails(oWFArg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateSyncStatus(ByVal status As String)
        Try
            RaiseEvent UpdateSyncStatus(status)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseAddResponse(ByVal success As Boolean, ByVal pWFArg As PostWorkflowArg, ByVal errorMessage As String)
        Try
            ' The success flag and the error message travel together, so handlers must check the
            ' flag and not rely on whether the message is empty.
            RaiseEvent AddResponse(success, pWFArg, errorMessage)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseDeletedWorkflows(wfIDs() As Long)
        Try
            ' The array is passed by reference as well, so every handler sees the same array of
            ' IDs.
            RaiseEvent DeletedWorkflows(wfIDs)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseTestApiWorkflowResult(ByVal isSuccess As Boolean, ByVal errorMessage As String)
        Try
            RaiseEvent TestApiWorkflowResult(isSuccess, errorMessage)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
