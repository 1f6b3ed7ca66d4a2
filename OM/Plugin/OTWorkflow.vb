Namespace Plugin

    ''' <summary>The current user's workflows in the Task plug-in's database, keyed by the server's id.</summary>
    Public Class OTWorkflow

        ''' <summary>The newest ModifiedDate stored, or 1 Jan 1900 when there is none.</summary>
        Public Function GetLastModifiedDate(ByVal db As OTDatabase) As Date
            Dim last = db.Db.Query(Of OTWorkflowArgs)("SELECT * FROM Workflows ORDER BY ModifiedDate DESC LIMIT 1").FirstOrDefault()
            If last Is Nothing Then Return New Date(1900, 1, 1)
            Return last.ModifiedDate
        End Function

        Public Function GetWorkflows(ByVal db As OTDatabase, ByVal ids() As Long) As List(Of OTWorkflowArgs)
            If ids Is Nothing OrElse ids.Length = 0 Then Return New List(Of OTWorkflowArgs)
            Return db.Db.Query(Of OTWorkflowArgs)(String.Format("SELECT * FROM Workflows WHERE ServerWorkflowID IN ({0})", InList(ids.Length)), ids.Cast(Of Object).ToArray())
        End Function

        ''' <summary>One page of workflows whose name contains searchValue, newest first.</summary>
        Public Function GetWorkflows(ByVal db As OTDatabase, ByVal searchValue As String, ByVal pageIndex As Integer, ByVal pageCount As Integer) As List(Of OTWorkflowArgs)
            Return db.Db.Query(Of OTWorkflowArgs)("SELECT * FROM Workflows WHERE WorkflowName LIKE @p0 ORDER BY ModifiedDate DESC LIMIT @p1 OFFSET @p2",
                                                  "%" & searchValue & "%", pageCount, pageIndex * pageCount)
        End Function

        Public Function GetWorkflow(ByVal db As OTDatabase, ByVal id As Long) As OTWorkflowArgs
            Return db.Db.QueryFirst(Of OTWorkflowArgs)("SELECT * FROM Workflows WHERE ServerWorkflowID=@p0", id)
        End Function

        Public Sub DeleteWorkflows(ByVal db As OTDatabase, ByVal ids() As Long)
            If ids Is Nothing OrElse ids.Length = 0 Then Return
            db.Db.Execute(String.Format("DELETE FROM Workflows WHERE ServerWorkflowID IN ({0})", InList(ids.Length)), ids.Cast(Of Object).ToArray())
        End Sub

        ''' <summary>Adds new workflows and overwrites known ones; they are stored as created by userID.</summary>
        Public Sub AddWorkflows(ByVal db As OTDatabase, ByVal workflows As List(Of OTWorkflowArgs), ByVal userID As Long)
            If workflows Is Nothing Then Return
            For Each wf As OTWorkflowArgs In workflows
                wf.CreatedBy = userID
                If db.Db.Update("Workflows", wf, "ServerWorkflowID") = 0 Then db.Db.Insert("Workflows", wf)
            Next
        End Sub

        Public Sub UpdateWorkflowActive(ByVal db As OTDatabase, ByVal id As Long, ByVal isActive As Boolean)
            db.Db.Execute("UPDATE Workflows SET IsActive=@p0 WHERE ServerWorkflowID=@p1", isActive, id)
        End Sub

        Private Shared Function InList(ByVal count As Integer) As String
            Return String.Join(",", Enumerable.Range(0, count).Select(Function(i) "@p" & i))
        End Function

    End Class

End Namespace
