Namespace Plugin

    ''' <summary>One workflow as the server sends it and the Workflows table keeps it.</summary>
    Public Class OTWorkflowArgs
        Public Property ServerWorkflowID As Long
        Public Property WorkflowName As String
        Public Property UserName As String
        Public Property Description As String
        Public Property ConditionType As String
        Public Property ConditionMessage As String
        Public Property WhenType As String
        Public Property ActionType As String
        Public Property ActionMessage As String
        Public Property StartDate As Date
        Public Property Repeat As String
        Public Property IsActive As Boolean
        Public Property CreatedDate As Date
        Public Property ModifiedDate As Date
        Public Property CreatedBy As Long
        Public Property ModifiedBy As Long
        Public Property ErrorMessage As String
    End Class

End Namespace
