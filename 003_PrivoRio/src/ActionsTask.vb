' Sends a chatroom-list request packet over the shared client connection, builds the list of AI
' chats with an optional built-in Obo entry, and reads and writes the gallery filter in the local
' settings store. Each of these helpers catches its own exceptions and logs them, so callers never
' see a failure. The rest of the file holds plain data classes for log records, message details
' and roster payloads. ActiveChatHelper keeps the shared FCHAT_KEY value and decides when it may
' be set or cleared.
Partial Friend NotInheritable Class Actions
    Public Shared Sub RequestChatrooms()
        Try
            Dim reqMsg As New OM.Packet.protocol.client.Message
            ' Every request gets a new unique ID and carries the client's own JID and current
            ' session ID.
            reqMsg.Id = OM.Common.Func.GetUniqueAlphaNumericID()
            reqMsg.Type = OM.Packet.protocol.client.MessageType.normal
            reqMsg.From = ExClient.Client().MyJid
            reqMsg.SetAttribute("mt", 5)
            reqMsg.SetAttribute("cmd", 44)
            reqMsg.SetAttribute("sessionid", ExClient.Client().SessionID)
            ' The nofiledownload attribute is sent only when the flag is on. Otherwise it is left
            ' out entirely rather than sent as "0".
            If ExClient.Client().IsDonotFileAutoDownload Then
                reqMsg.SetAttribute("nofiledownload", "1")
            End If

            ExClient.Client().Send(reqMsg)
        Catch ex As Exception
            ' Send failures are logged and swallowed, so the caller gets no sign that the request
            ' was not sent.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Obo is system assistant bot.
    ''' This method fetches all active AI chats plus obo conv
    ''' </summary>
    Public Shared Function GetActiveAIChatsWithObo() As List(Of OM.OMDB.DTO.AIChat)
        ' The result stays Nothing when AI assistants are not allowed and the Obo plugin is off,
        ' so callers must handle a null list.
        Dim lst As List(Of OM.OMDB.DTO.AIChat) = Nothing

        Try
            If ALLOW_AI_ASSISTANTS Then
                lst = OMDB.GetActiveAIChats()
            End If

            If PluginServices.IsOboPluginEnabled() Then
                ' The list is created here when AI chats were skipped or the database returned
                ' Nothing, so the Obo entry can still be added on its own.
                If lst Is Nothing Then lst = New List(Of OM.OMDB.DTO.AIChat)

                ' This synthetic entry uses AIChatID -1 to keep it apart from stored AI chats. Its
                ' ModelName field carries a localized tagline instead of a model name.
                lst.Add(New OM.OMDB.DTO.AIChat With {
                    .AIChatID = -1,
                    .AIChatName = "Obo",
                    .ProviderName = "Obo".ToLower,
                    .ModelName = ChangeLanguageForText("I am PrivoRio bot to serve you")
                })
            End If
        Catch ex As Exception
            ' After an exception the method still returns whatever lst held at that point, which
            ' may be Nothing or a list without Obo.
            OM.Common.Func.LogData("GetActiveAIChatsWithObo", ex)
        End Try

        Return lst
    End Function

    ''' <summary>
    ''' Read saved gallery filter from local DB
    ''' </summary>
    ''' <returns>Returns GalleryType</returns>
    Public Shared Function GetSavedGalleryFilter() As GalleryType
        Try
            Dim value As String = OMDB.GetSettingsValue("GalleryFilter", "", False)
            Dim gtype As Integer

            ' Both empty and non-numeric values fail TryParse. A number that is not a defined
            ' GalleryType, such as "999", fails IsDefined. Either way the method falls through to
            ' Images.
            If Integer.TryParse(value, gtype) AndAlso [Enum].IsDefined(GetType(GalleryType), gtype) Then
                ' None is never returned. A stored None is shown as Images, which matches
                ' SaveGalleryFilter refusing to store None.
                If gtype = GalleryType.None Then Return GalleryType.Images
                Return CType(gtype, GalleryType)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return GalleryType.Images
    End Function

    ''' <summary>
    ''' when user changes gallery type in UI it is saved in local DB
    ''' </summary>
    Public Shared Sub SaveGalleryFilter(gtype As GalleryType)
        Try
            ' Passing None leaves the previously saved filter unchanged instead of overwriting it.
            If gtype = GalleryType.None Then Return

            ' The enum is stored as its integer text, for example "2", which is the form
            ' GetSavedGalleryFilter parses back.
            Dim value As String = CInt(gtype).ToString()

            OMDB.SaveSettingstoDB("GalleryFilter", value)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class

Public Class SaveLogDetail
    Public OrderId As Integer = 0
    Public CreatedTime As DateTime
    Public UserID As Long
    Public Type As String
    Public ToName As String
    Public FromName As String
    Public MsgFormat As String
    Public messageId As String
    Public Message As String
    Public IsAnnouncement As Boolean
    Public IsFile As Boolean
    Public IsUnread As Boolean
    Public IsApiNotify As Boolean
    ''' <summary>
    ''' These four strings start as empty, while the other string fields start as Nothing.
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

Friend Class LeaveTodayTomoArgs
    Public D1 As List(Of Long)
    Public D2 As List(Of Long)
End Class

''' <summary>
''' All update, refresh and server dates are kept as raw strings and are not parsed here.
''' </summary>
Public Class RosterUsersFileResponse
    Public Users As List(Of RosterUserItem)
    Public UserUpdatedDate As String
    Public GroupUpdatedDate As String
    Public RefreshDate As String
    Public UsersCount As Integer
    ''' <summary>When the server took the list (passed on to XMPPClient.sendRoster).</summary>
    Public OnServerAt As String
End Class

Public Class RosterUserItem
    Public Jid As String
    Public Name As String
    Public [Group] As String

    Public PhotoKey As String
    Public Hidden As Boolean
    Public Status As String
    Public PersonalMessage As String
    Public NetworkID As Short
    Public IsTerminalClient As Boolean
    Public IsCurrentUser As Boolean
End Class

Public Class ActiveChatHelper
    ''' <summary>
    ''' indicates which screen is clicked by end-user
    ''' it may be chatscreen or idle screen
    ''' </summary>
    Public Shared Sub SetActiveKey(key As String, Optional isActiveChatTab As Boolean = True)
        ' The key is set only when the main window is not active or the caller is not the active
        ' chat tab, and only if no key is already held. For example, with FCHAT_KEY already "A",
        ' calling SetActiveKey("B") changes nothing.
        If Not WinMod.IsActiveMainWindow() OrElse Not isActiveChatTab Then
            If String.IsNullOrEmpty(FCHAT_KEY) Then
                SetActiveKeyForcely(key)
            End If
        End If
    End Sub

    ''' <summary>
    ''' indicates which screen is clicked by end-user
    ''' it may be chatscreen or idle screen
    ''' </summary>
    Public Shared Sub SetActiveKeyForcely(key As String)
        ' FCHAT_KEY is shared state, so this overwrites any key already set by another screen.
        FCHAT_KEY = key

        Console.WriteLine($"*** SetActiveKeyForcely: {key}, {Now}")
    End Sub

    Public Shared Function ClearActiveKey()
        Console.WriteLine($"*** ClearActiveKey: {Now}")
        ' Clears the key no matter which screen set it.
        FCHAT_KEY = String.Empty
    End Function

    Public Shared Function ClearActiveCurrentKey(currentKey As String)
        ' The key is cleared only when it still belongs to the caller, so closing one screen does
        ' not wipe a key that another screen has set since.
        If FCHAT_KEY = currentKey Then
            Console.WriteLine($"*** ClearActiveCurrentKey: {Now}")
            FCHAT_KEY = String.Empty
        Else
            Console.WriteLine($"*** ClearActiveCurrentKey-this  {FCHAT_KEY} is not my {currentKey} key - {Now}")
        End If
    End Function
End Class
