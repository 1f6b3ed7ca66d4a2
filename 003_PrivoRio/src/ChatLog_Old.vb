''' <summary>
''' Field-only classes hold chat log entries, message display data, message-type targets and roster
''' file contents, and have no behavior of their own. ActiveChatHelper is the only class with logic,
''' and its shared methods read and write the shared FCHAT_KEY value. SetActiveKey fills that value
''' only when it is empty and either the main window is inactive or the caller says the chat tab is
''' not active. SetActiveKeyForcely always overwrites it, ClearActiveKey always empties it, and
''' ClearActiveCurrentKey empties it only when the caller's key still matches.
''' </summary>
Public Class SaveLogDetail
    ''' <summary>
    ''' Stays 0 until a caller assigns an order.
    ''' </summary>
    Public OrderId As Integer = 0
    Public CreatedTime As Date
    Public UserID As Long
    Public Type As String 'I/O
    Public ToName As String
    Public FromName As String
    Public MsgFormat As String
    Public messageId As String
    Public Message As String 'text
    Public IsAnnouncement As Boolean
    Public IsFile As Boolean
    Public IsUnread As Boolean
    Public IsApiNotify As Boolean
    ''' <summary>
    ''' These four string fields start as empty strings, not Nothing, so reading them before
    ''' assignment gives "" rather than a null reference.
    ''' </summary>
    Public ApiColor As String = String.Empty
    Public ApiTitle As String = String.Empty
    Public FileName As String = String.Empty
    Public FileMode As String = String.Empty
    Public IsServerDelivered As Boolean
    Public IsClientDelivered As Boolean
    Public IsVoiceCall As Boolean
    Public IsPluginFile As Boolean
    Public ReplyMessageID As String
    Public AttachedFiles As String
    Public IsAcknowledgement As Boolean
    Public IsEdit As Boolean
    Public GroupChatKey As String
    Public IsGroupChat As Boolean
    Public IsChatRoom As Boolean
    Public IsHtml As Boolean
    Public IsGroupChatSubject As Boolean
    Public IsRightSideNotify As Boolean
    Public FileDescription As String
    Public IsPeer As Boolean
    Public RemoteServerID As Long
    Public IsReactMessage As Boolean
    Public TableName As String
    Public IsVoteMessage As Boolean
End Class

Public Class MessageDetails
    Public MessageId As String
    Public MessageTime As String
    Public DisplayName As String
    Public ReadClassName As String
    Public IsDriveFile As Boolean
    Public IsLargerFileSize As Boolean
    Public IsPinMessage As Boolean
    Public IsPollMessage As Boolean
    Public IsWorkflowMessage As Boolean
    Public Message As String
    Public IsFile As Boolean
    Public FileDescription As String
End Class

Public Class MessageTypeDetails
    Public UserId As Long
    Public Key As String
    Public DisplayName As String
    Public IsChatRoom As Boolean
    Public IsGroupChat As Boolean
    Public ExtendsArg As ExtendsChatArgs
End Class

#Region "Leave And Tomorrow"
Class LeaveTodayTomoArgs
    Public D1, D2 As List(Of Long)
End Class
#End Region

#Region "Common Loadig User"

Public Class RosterUsersFileResponse
    Public Users As List(Of RosterUserItem)
    Public UserUpdatedDate As String
    Public GroupUpdatedDate As String
    Public RefreshDate As String
    ''' <summary>
    ''' This is a separate field from Users.Count, and nothing here keeps the two in step.
    ''' </summary>
    Public UsersCount As Integer
End Class

Public Class RosterUserItem
    Public Jid As String
    Public Name As String
    Public Group As String
    Public PhotoKey As String
    Public Hidden As Boolean
    Public Status As String
    Public PersonalMessage As String
    Public NetworkID As Int16
    Public IsTerminalClient As Boolean
    Public IsCurrentUser As Boolean
End Class

#End Region

#Region "ActiveChatHelper"

Public Class ActiveChatHelper

    ''' <summary>
    ''' The key is stored only when FCHAT_KEY is empty at the time of the call. For example, if
    ''' FCHAT_KEY is "A" and the window is inactive, SetActiveKey("B") keeps "A". If the main window
    ''' is active and isActiveChatTab stays True, nothing changes.
    ''' </summary>
    Public Shared Sub SetActiveKey(key As String, Optional isActiveChatTab As Boolean = True)
        If WinMod.IsActiveMainWindow() = False OrElse isActiveChatTab = False Then
            If String.IsNullOrEmpty(FCHAT_KEY) = True Then
                ActiveChatHelper.SetActiveKeyForcely(key)
            Else
                'do not change now
            End If
        Else
            'active chat opened user so there no need to change.
        End If
    End Sub

    ''' <summary>
    ''' Skips every check in SetActiveKey and logs the new key with the current time to the console.
    ''' </summary>
    Public Shared Sub SetActiveKeyForcely(key As String)
        FCHAT_KEY = key
        Console.WriteLine($"*** SetActiveKeyForcely: {key}, {Now}")
    End Sub

    Public Shared Function ClearActiveKey()
        Console.WriteLine($"*** ClearActiveKey: {Now}")
        FCHAT_KEY = String.Empty 'active chat user key
    End Function

    ''' <summary>
    ''' With FCHAT_KEY "A", ClearActiveCurrentKey("B") only logs and keeps "A", so closing one chat
    ''' cannot clear another chat's key.
    ''' </summary>
    Public Shared Function ClearActiveCurrentKey(currentKey As String)
        If FCHAT_KEY = currentKey Then
            Console.WriteLine($"*** ClearActiveCurrentKey: {Now}")
            FCHAT_KEY = String.Empty 'active chat user key
        Else
            Console.WriteLine($"*** ClearActiveCurrentKey-this  {FCHAT_KEY} is not my {currentKey} key - {Now}")
        End If
    End Function

End Class

#End Region
