''' <summary>
''' Holds plain data classes and string constants for workflow requests and responses. The argument
''' classes carry a user id and a workflow id. PostWorkflowArg, WorkflowDeleteArg and
''' WorkflowActiveArg inherit both ids from BasicWorkflowArg. The constant classes pair stored codes
''' such as "MSGCONTAINS" with display labels such as "Received Message Contains", and
''' WorkflowResponseAttributes holds response key names. There are no methods, so the only shared
''' state is public fields.
''' </summary>
Public Class SyncWorkflowArg
    Public sync_date As String = String.Empty
    Public user_id As Int64
End Class

Public Class BasicWorkflowArg
    Public user_id As Int64
    Public workflow_id As Int64
End Class

''' <summary>
''' Every workflow setting here is a plain string, start_date and repeat included, so nothing is
''' parsed or checked at this level.
''' </summary>
Public Class PostWorkflowArg
    Inherits BasicWorkflowArg
    Public workflow_name As String
    Public description As String
    Public condition_type As String
    Public condition_message As String
    Public when_type As String
    Public action_type As String
    Public action_message As String
    Public start_date As String
    Public repeat As String
    Public user_name As String
End Class

''' <summary>
''' Adds no fields, so its separate type is all that sets it apart from BasicWorkflowArg.
''' </summary>
Public Class WorkflowDeleteArg
    Inherits BasicWorkflowArg
End Class

Public Class WorkflowActiveArg
    Inherits BasicWorkflowArg
    Public active As Boolean
End Class

''' <summary>
''' workflows ("workflows") and WorkflowList ("Workflows") differ only in letter case, so a
''' case-sensitive lookup treats them as two keys.
''' </summary>
Public Class WorkflowResponseAttributes
    Public Const workflows As String = "workflows"
    Public Const workflow_id As String = "workflow_id"
    Public Const success As String = "success"
    Public Const workflow_name As String = "workflow_name"
    Public Const description As String = "description"
    Public Const condition_type As String = "condition_type"
    Public Const condition_message As String = "condition_message"
    Public Const when_type As String = "when_type"
    Public Const action_type As String = "action_type"
    Public Const action_message As String = "action_message"
    Public Const start_date As String = "start_date"
    Public Const repeat As String = "repeat"
    Public Const message As String = "message"
    Public Const is_active As String = "is_active"
    Public Const created_by As String = "created_by"
    Public Const created_date As String = "created_date"
    Public Const last_updated_by As String = "last_updated_by"
    Public Const last_updated_date As String = "last_updated_date"

    ''' <summary>
    ''' The brackets escape the reserved word Error so it can be used as a member name.
    ''' </summary>
    Public Const [error] As String = "error"
    Public Const error_message As String = "error_message"

    Public Const WorkflowList As String = "Workflows"
    Public Const user_name As String = "user_name"
End Class

Public Class ConditionTypes
    Public Const NONE As String = ""
    Public Const API As String = "API"
    Public Const MSGCONTAINS As String = "MSGCONTAINS"
    Public Const OFFLINEUSERS As String = "OFFLINEUSERS"

    Public Const LEAVEREPORT As String = "LEAVEREPORT"
End Class

''' <summary>
''' Each label matches the ConditionTypes member of the same name, ignoring case.
''' </summary>
Public Class ConditionDisplayTypes
    Public Const None As String = "None"
    Public Const Api As String = "Api"
    Public Const MsgContains As String = "Received Message Contains"
    Public Const OfflineUsers As String = "Offline Users"
    Public Const LeaveReport As String = "Leave Report"
End Class

Public Class ActionTypes
    Public Const MESSAGE As String = "MESSAGE"
    Public Const TASK As String = "TASK"
End Class
Public Class ActionDisplayTypes
    Public Const Message As String = "Message"
    Public Const Task As String = "Task"
End Class

Public Class APIResultTypes
    ''' <summary>
    ''' The brackets let the keyword String serve as a constant name.
    ''' </summary>
    Public Const [STRING] As String = "STRING"
    Public Const JSON As String = "JSON"
End Class

Public Class APIResultDisplayTypes
    Public Const [String] As String = "String"
    Public Const JSON As String = "JSON"
End Class

Public Class ConditionMethods
    Public Const [GET] As String = "GET"
    Public Const POST As String = "POST"
    Public Const HEAD As String = "HEAD"
End Class

Public Class WorkflowWebApi
    Public url As String
    Public args As List(Of WorkflowWebApiDetails)
End Class

Public Class WorkflowWebApiDetails
    Public method As String
    Public key As String
    Public value As String
End Class

''' <summary>
''' Workflows is typed Object, so any value fits. PIndex and PCount are Short, which caps them at
''' 32767.
''' </summary>
Public Class WorkflowDetails
    Public Department As String
    Public SValue As String
    Public PIndex As Short
    Public PCount As Short
    Public Workflows As Object


End Class
