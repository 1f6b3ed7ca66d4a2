' Routes requests from other plugins and from the chat window to the shared Obo client, and sends
' the server's replies back through the plugin host. Outgoing requests go through
' ConnectAndSendMessage: with no authenticated client, the request is parked under the
' "PRE_REQUEST" queue task and a connection is started, and otherwise it is sent at once. Reply
' handlers parse the payload and answer either the host's own chat or, when a plugin id is
' present, the "OutputDesk" plugin. After a reply finishes, the connection is dropped if no Obo
' chat form is open. NotifyOboConnectionFailed answers every parked request with an error.
' ProcessMessage dispatches inbound host messages by their attributes.
Imports Newtonsoft.Json
Imports OM.Common.Commands
Imports OM.Common.Func
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.User
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OM.Common

''' <summary>
''' Holds only shared members, so all state lives in globals such as OBO_CLIENT, PLUGIN_HOST,
''' ICHAT_DESIGN and OBO_KEY. Most members catch and log their own exceptions, so a failing function
''' returns the default of its type (Nothing or False) instead of throwing.
''' </summary>
Public Class Actions

#Region " -- Server Connection -- "
    ''' <summary>
    ''' With needOboFormExists True (the default), a missing Obo chat form means no connection is
    ''' wanted, so any open one is closed. A client that is already Connected or Authenticated is
    ''' left untouched, so repeated calls do not drop a live session. ConnectAndSendMessage passes
    ''' False because a desk-plugin request needs the server even when no chat form is open.
    ''' </summary>
    Public Shared Sub ConnectToOboServer(Optional needOboFormExists As Boolean = True)
        Try
            If needOboFormExists AndAlso CheckOboExists() = False Then
                CloseOboServer()
                Return
            End If
            If OBO_CLIENT IsNot Nothing Then
                Select Case OBO_CLIENT.ConnectionStatus
                    Case OM.Client.ConnectionState.Connected, OM.Client.ConnectionState.Authenticated
                        Return
                End Select
            End If
            ' Closing before reconnecting also reports a disconnected status to the host. On a
            ' first start OBO_CLIENT is Nothing, so this close does nothing.
            CloseOboServer()
            ' The client object is reused across reconnects. RestSuccessIpIndex is called on the
            ' existing object before Connect, while a new object goes straight to Connect.
            If OBO_CLIENT Is Nothing Then
                OBO_CLIENT = New OboClient()
            Else
                OBO_CLIENT.RestSuccessIpIndex()
            End If
            OBO_CLIENT.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The reply handlers call this once a reply is finished, so the server connection stays open
    ''' only while the Obo chat form exists.
    ''' </summary>
    Public Shared Sub CloseOboServerIfNoForm()
        Try
            If CheckOboExists() = False Then
                CloseOboServer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the connection is closed. OBO_CLIENT itself is kept, so ConnectToOboServer can reuse
    ''' it. With no client object, no status is sent to the host.
    ''' </summary>
    Public Shared Sub CloseOboServer()
        Try
            If OBO_CLIENT IsNot Nothing Then
                OBO_CLIENT.CloseConnection()
                SendOboStatusToOUM(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " -- OUM Communication -- "
    ''' <summary>
    ''' A host failure here is only logged, so it cannot break the connect or close paths that call
    ''' this.
    ''' </summary>
    Public Shared Sub SendOboStatusToOUM(isConnected As Boolean)
        Try
            PLUGIN_HOST.SetOboStatus(isConnected)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Drains the requests that ConnectAndSendMessage parked under PRE_REQUEST. Each one gets a
    ''' localized "Unable to connect to &lt;assistant&gt;" error. Entries without a plugin_id are
    ''' answered through the host's own chat. The others go to the desk plugin under the attribute
    ''' matching their request type.
    ''' </summary>
    Public Shared Sub NotifyOboConnectionFailed()
        Try
            If ToDoQueueTask.CheckTaskExists("PRE_REQUEST") = False Then Return
            Dim taskDetails As TaskQueueInfo = ToDoQueueTask.GetTask("PRE_REQUEST")
            If taskDetails Is Nothing Then Return
            Dim message As String = String.Format(ChangeLanguageForText("Unable to connect to {0}"), GetCurrentAssistantName())
            ' ToArray iterates a snapshot of the queue. Entries that are not OboDataDetails, or
            ' that have no key, get no reply, but they are still discarded by the Remove below.
            For Each task As Object In taskDetails.ElementQueue.ToArray()
                Dim data As OboDataDetails = TryCast(task, OboDataDetails)
                If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(data.key) Then
                    If String.IsNullOrEmpty(data.plugin_id) Then
                        PLUGIN_HOST.ResponseOBOChatError(data.key, message)
                    Else
                        SendOboErrorToDeskPlugin(data.key, data.plugin_id, message, GetDeskReplyAttr(data.type))
                    End If
                End If
            Next
            ' Removing the task means the failed requests are not sent after a later successful
            ' connect.
            ToDoQueueTask.Remove("PRE_REQUEST")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The type holds an OboCAD value written as a number string, as passed through
    ''' FormOboDataDetails. Only EMAILIMPROVE maps to "emailimprove"; every other type, suggest and
    ''' alternate reply included, gets "improvereply".
    ''' </summary>
    Private Shared Function GetDeskReplyAttr(typeValue As String) As String
        If typeValue = CInt(OboCAD.EMAILIMPROVE).ToString() Then
            Return "emailimprove"
        End If
        Return "improvereply"
    End Function
    ''' <summary>
    ''' The chat key travels in Id so the desk plugin can match the error to its request. Setting
    ''' both error and done tells it the stream is over. Omitting attrName gives "improvereply", and
    ''' that default is what both the suggest and the alternate reply handlers use for their errors.
    ''' </summary>
    Public Shared Sub SendOboErrorToDeskPlugin(chatKey As String, pluginId As String, errMsg As String, Optional attrName As String = "improvereply")
        Try
            Dim msg As New OM.Packet.protocol.client.Message() With {
                .Id = chatKey,
                .Body = errMsg
            }
            msg.SetAttribute(attrName, 1)
            msg.SetAttribute("plugin_id", pluginId)
            msg.SetAttribute("error", 1)
            msg.SetAttribute("done", CBit(True))
            PLUGIN_HOST.SendMessageToMyPlugin("OutputDesk", CType(msg, Packet.protocol.client.Message))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The provider name is looked up from API_SERVER_URL only when CHAT_TYPE is "api" (in any
    ''' letter case). Any other mode, an empty name, "default", "local" or an exception all fall
    ''' back to "Obo".
    ''' </summary>
    Public Shared Function GetCurrentAssistantName() As String
        Try
            If String.Equals(CHAT_TYPE, "api", StringComparison.OrdinalIgnoreCase) Then
                Dim providerName As String = OM.Common.ProviderImageHelper.GetProviderName(API_SERVER_URL)
                If Not String.IsNullOrEmpty(providerName) AndAlso providerName <> "default" AndAlso providerName <> "local" Then
                    Return GetFriendlyProviderName(providerName)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return "Obo"
    End Function
    ''' <summary>
    ''' Known keys get fixed spellings, matched case-insensitively. For any other name only the
    ''' first letter is raised, so "mylocal" becomes "Mylocal" and the rest keeps its case. An empty
    ''' name comes back empty.
    ''' </summary>
    Private Shared Function GetFriendlyProviderName(name As String) As String
        Select Case name.ToLower()
            Case "openclaw" : Return "OpenClaw"
            Case "openai" : Return "OpenAI"
            Case "anthropic" : Return "Anthropic"
            Case "gemini" : Return "Gemini"
            Case "ollama" : Return "Ollama"
            Case "groq" : Return "Groq"
            Case "azure" : Return "Azure"
            Case Else
                ' For local/other providers, use the config name with first letter capitalized
                If name.Length > 0 Then Return Char.ToUpper(name(0)) + name.Substring(1)
                Return name
        End Select
    End Function
    ''' <summary>
    ''' The request object is built before the connection check, so the very same object is either
    ''' sent or queued. The numeric OboCAD values that callers pass arrive here as their decimal
    ''' strings.
    ''' </summary>
    Public Shared Sub ConnectAndSendMessage(type As String, Optional message As String = "", Optional chatKey As String = "", Optional pluginid As String = "")
        Try
            Dim data As OboDataDetails = FormOboDataDetails(type, message, chatKey, pluginid)
            If OBO_CLIENT Is Nothing OrElse OBO_CLIENT.Authenticated = False Then
                ' Nothing here retries the send. The request waits under PRE_REQUEST, the same key
                ' that NotifyOboConnectionFailed drains when the connect fails.
                ToDoQueueTask.Add("PRE_REQUEST", data)
                ConnectToOboServer(False)
            Else
                OBO_CLIENT.Send(Of OboDataDetails)(data)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " -- Chat Form -- "
    ''' <summary>
    ''' Existing chats are reactivated differently by view. In the non-default view the form
    ''' activates itself; in the default view the host activates the detail window. Only when no
    ''' chat with this key exists is a new OboChat created and shown as a detail form.
    ''' </summary>
    Public Shared Sub OpenOboChat(chatKey As String, Optional msg As OM.Packet.protocol.client.Message = Nothing)
        Try
            Dim aiChat As OboChat
            If PLUGIN_HOST.GetDefaultView() = False AndAlso CollectionHelper.CheckAiChatExists(chatKey) Then
                aiChat = CollectionHelper.GetAiChat(chatKey)
                aiChat.SetMeActive()
            ElseIf CollectionHelper.CheckAiChatExists(chatKey) Then
                aiChat = CollectionHelper.GetAiChat(chatKey)
                PLUGIN_HOST.SetDetailActiveWindow(chatKey)
            Else
                aiChat = New OboChat(chatKey)
                PLUGIN_HOST.ShowDetailForm(CType(aiChat, OM.Plugin.Details), False, False)
            End If
            ' The "fileqa" attachment runs after whichever branch above was taken, so a file can
            ' be added to a new chat or to one already open.
            If msg IsNot Nothing AndAlso msg.HasAttribute("fileqa") Then
                aiChat.AddFile(msg.Id, msg.Body, msg.GetAttribute("fpath"))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The default view holds the chat in a host tab, so the tab is closed; otherwise the form is
    ''' closed directly. The collection entry is deleted in both cases, so CheckOboExists then
    ''' returns False and the next CloseOboServerIfNoForm drops the connection.
    ''' </summary>
    Public Shared Sub CloseOboChat()
        Try
            If CheckOboExists() = False Then Return
            If PLUGIN_HOST.GetDefaultView() Then
                PLUGIN_HOST.CloseTab(OBO_KEY, True)
            Else
                GetObo().Close()
            End If
            CollectionHelper.DeleteAiChat(OBO_KEY)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' If the lookup throws, the function falls through and returns False, the Boolean default,
    ''' which callers treat as "no form".
    ''' </summary>
    Public Shared Function CheckOboExists() As Boolean
        Try
            Return CollectionHelper.CheckAiChatExists(OBO_KEY)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing if the lookup throws. Callers in this class check CheckOboExists before
    ''' calling it.
    ''' </summary>
    Public Shared Function GetObo() As OboChat
        Try
            Return CollectionHelper.GetAiChat(OBO_KEY)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    Public Shared Sub RequestSuggestReply(chatKey As String, message As String, pluginid As String)
        Try
            ' As with alternate replies, a request made before sign-in waits under PRE_REQUEST.
            ConnectAndSendMessage(CInt(OboCAD.SUGGESTREPLY), message, chatKey, pluginid)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The reply counts as an error only when it is finished (isDone) and its e field converts to
    ''' True; the r text is then sent as the error message. An empty p routes the reply to the
    ''' host's own chat. Otherwise a desk message is built with k as Id and r as Body. Unlike the
    ''' alternate reply and email handlers, this one never closes the connection afterwards.
    ''' </summary>
    Public Shared Sub ResponseSuggestReply(message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Try
            Dim msgDetails As OboDataMessageDetails = ToClassObject(Of OboDataMessageDetails)(message)
            If isDone AndAlso CStrToBoolean(msgDetails.e) Then
                If String.IsNullOrEmpty(msgDetails.p) Then
                    PLUGIN_HOST.ResponseOBOChatError(msgDetails.k, msgDetails.r)
                Else
                    SendOboErrorToDeskPlugin(msgDetails.k, msgDetails.p, msgDetails.r)
                End If
            Else
                If String.IsNullOrEmpty(msgDetails.p) Then
                    PLUGIN_HOST.ResponseOBOChatReply(msgDetails.k, msgDetails.r, isStream, isDone)
                Else
                    Dim msg As New OM.Packet.protocol.client.Message() With {
                        .Id = msgDetails.k,
                        .Body = msgDetails.r
                    }
                    msg.SetAttribute("suggestreply", 1)
                    msg.SetAttribute("plugin_id", msgDetails.p)
                    ' Stream and done travel as bits, so the receiver can tell a partial chunk
                    ' from the final one and keep appending until done.
                    msg.SetAttribute("stream", CBit(isStream))
                    msg.SetAttribute("done", CBit(isDone))
                    PLUGIN_HOST.SendMessageToMyPlugin("OutputDesk", CType(msg, Packet.protocol.client.Message))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub RequestAlternateReply(chatKey As String, message As String, pluginid As String)
        Try
            ConnectAndSendMessage(CInt(OboCAD.ALTERNATEREPLY), message, chatKey, pluginid)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same routing as ResponseSuggestReply, except that the desk attribute is "improvereply". The
    ''' connection is also released through CloseOboServerIfNoForm once the reply fails or finishes.
    ''' Partial chunks with isDone False keep it open.
    ''' </summary>
    Public Shared Sub ResponseAlternateReply(message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Try
            Dim msgDetails As OboDataMessageDetails = ToClassObject(Of OboDataMessageDetails)(message)
            If isDone AndAlso CStrToBoolean(msgDetails.e) Then
                If String.IsNullOrEmpty(msgDetails.p) Then
                    PLUGIN_HOST.ResponseOBOChatError(msgDetails.k, msgDetails.r)
                Else
                    SendOboErrorToDeskPlugin(msgDetails.k, msgDetails.p, msgDetails.r)
                End If
                CloseOboServerIfNoForm()
            Else
                If String.IsNullOrEmpty(msgDetails.p) Then
                    PLUGIN_HOST.ResponseOBOChatReply(msgDetails.k, msgDetails.r, isStream, isDone)
                Else
                    Dim msg As New OM.Packet.protocol.client.Message() With {
                        .Id = msgDetails.k,
                        .Body = msgDetails.r
                    }
                    msg.SetAttribute("improvereply", 1)
                    msg.SetAttribute("plugin_id", msgDetails.p)
                    msg.SetAttribute("stream", CBit(isStream))
                    msg.SetAttribute("done", CBit(isDone))
                    PLUGIN_HOST.SendMessageToMyPlugin("OutputDesk", CType(msg, Packet.protocol.client.Message))
                End If
                If isDone Then CloseOboServerIfNoForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestEmailImprove(chatKey As String, message As String, pluginid As String)
        Try
            ConnectAndSendMessage(CInt(OboCAD.EMAILIMPROVE), message, chatKey, pluginid)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub RequestStopOboStream(chatKey As String, pluginid As String)
        Try
            ' A stop is dropped when the client is not authenticated; it never queues or connects.
            ' Both emailimprovestop and oboreplystop arrive here and go out as STOP_SEARCH.
            If OBO_CLIENT Is Nothing OrElse OBO_CLIENT.Authenticated = False Then Return
            ' Only the STOP_SEARCH type, chat key and plugin id are filled; every other argument
            ' is empty, so the stop is identified purely by chat key and plugin id.
            OBO_CLIENT.SendMessage(CInt(OboCAD.STOP_SEARCH), "", chatKey, pluginid, "", "", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other reply handlers, this one always sends to "OutputDesk", even when p is
    ''' empty. A finished error is flagged with error=1 on the same message, so the r text still
    ''' goes out as the body.
    ''' </summary>
    Public Shared Sub ResponseEmailImprove(message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True, Optional fallbackKey As String = "")
        Try
            Dim msgDetails As OboDataMessageDetails = ToClassObject(Of OboDataMessageDetails)(message)
            ' A payload that does not parse, or has no k, cannot be matched to a request. When the
            ' caller supplies fallbackKey, that key gets a generic localized error with an empty
            ' plugin id instead.
            If msgDetails Is Nothing OrElse String.IsNullOrEmpty(msgDetails.k) Then
                LogData("ResponseEmailImprove: invalid (non-JSON) message: " & message)
                If Not String.IsNullOrEmpty(fallbackKey) Then
                    SendOboErrorToDeskPlugin(fallbackKey, String.Empty, ChangeLanguageForText("Could not get improved reply"), "emailimprove")
                End If
                Return
            End If
            Dim msg As New OM.Packet.protocol.client.Message() With {
                .Id = msgDetails.k,
                .Body = msgDetails.r
            }
            msg.SetAttribute("emailimprove", 1)
            msg.SetAttribute("plugin_id", msgDetails.p)
            msg.SetAttribute("stream", CBit(isStream))
            msg.SetAttribute("done", CBit(isDone))
            If isDone AndAlso CStrToBoolean(msgDetails.e) Then
                msg.SetAttribute("error", 1)
            End If
            PLUGIN_HOST.SendMessageToMyPlugin("OutputDesk", CType(msg, Packet.protocol.client.Message))
            If isDone Then CloseOboServerIfNoForm()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the pattern first, the reverse of Regex.Match. Matching ignores case. There is no Try
    ''' block, so a null input or an invalid pattern throws to the caller.
    ''' </summary>
    Public Shared Function RegexMatch(pattern As String, input As String) As Boolean
        Return Regex.Match(input, pattern, RegexOptions.IgnoreCase).Success
    End Function
    ''' <summary>
    ''' Returns the named group from the first match only. A group that did not take part, or does
    ''' not exist in the pattern, yields an empty string, the same result as no match.
    ''' </summary>
    Public Shared Function GetRegexValue(content As String, pattern As String, groupname As String) As String
        Dim objRegex As New Regex(pattern, RegexOptions.IgnoreCase)
        Dim objmatch As Match = objRegex.Match(content)
        If objmatch.Success Then
            Return objmatch.Groups(groupname).Value
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes only CR LF pairs; a lone CR or a lone LF is left in place.
    ''' </summary>
    Public Shared Function ReplaceVBCRLF(content As String) As String
        Return content.Replace(ControlChars.CrLf, "")
    End Function
    ''' <summary>
    ''' Raw line breaks are removed first, so only &lt;br&gt; tags produce breaks in the output. For
    ''' example, "a" CRLF "&lt;b&gt;b&lt;/b&gt;&lt;br/&gt;c" loses the CRLF, turns the br into CRLF
    ''' and drops the b tags, giving "ab" CRLF "c". On any exception the original html is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function StripHtmlToPlainText(html As String) As String
        Try
            If String.IsNullOrEmpty(html) Then Return String.Empty
            Dim text As String = html.Replace(vbCr, "").Replace(vbLf, "")
            text = Regex.Replace(text, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]+>", String.Empty)
            ' &amp; is decoded last so an escaped entity loses only one level: "&amp;lt;" becomes
            ' "&lt;", not "<". Other entities, numeric ones included, are left as they are.
            text = text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", Chr(34)).Replace("&nbsp;", " ").Replace("&amp;", "&")
            Return text
        Catch ex As Exception
            LogData(ex)
            Return html
        End Try
    End Function
    ''' <summary>
    ''' The invariant culture keeps the slashes literal; under some current cultures "/" would be
    ''' replaced by that culture's date separator. The output is a four-digit year, two-digit month
    ''' and two-digit day.
    ''' </summary>
    Public Shared Function FormatDate(dt As Date) As String
        Return dt.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Every optional field defaults to an empty string, so no property of the request object is
    ''' left Nothing. Returns Nothing only if construction throws.
    ''' </summary>
    Public Shared Function FormOboDataDetails(type As String, Optional message As String = "", Optional chatKey As String = "", Optional pluginid As String = "", Optional search As String = "", Optional id As String = "", Optional agent As String = "") As OboDataDetails
        Try
            Return New OboDataDetails() With {
                    .type = type,
                    .id = id,
                    .message = message,
                    .key = chatKey,
                    .plugin_id = pluginid,
                    .agent = agent,
                    .search = search
            }
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' A compact host setting selects the list view (DefaultChatView); otherwise the bubble view is
    ''' used. If the current design is already that type, the method returns early and the chat is
    ''' not reopened. After a swap, an open Obo chat is closed and reopened. Because CloseOboChat
    ''' deletes its entry, OpenOboChat then builds a new OboChat that picks up the new design.
    ''' </summary>
    Public Shared Sub SetChatView()
        Try
            If PLUGIN_HOST.GetCompactChatView() Then '' List View
                If ICHAT_DESIGN IsNot Nothing AndAlso ICHAT_DESIGN.GetType().Equals(GetType(DefaultChatView)) Then Return
                ICHAT_DESIGN = New BELREDOR.Obo.DefaultChatView()
            Else  '''' Bubble Chat
                If ICHAT_DESIGN IsNot Nothing AndAlso ICHAT_DESIGN.GetType().Equals(GetType(BubbleChatView)) Then Return
                ICHAT_DESIGN = New BELREDOR.Obo.BubbleChatView()
            End If
            If CheckOboExists() Then
                CloseOboChat()
                OpenOboChat(OBO_KEY)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Splits the chat HTML at each msg-row div and pulls the message text and time out of each
    ''' piece. Each kept message becomes a "message time" line, so a row holding "Hi" and "10:05"
    ''' gives "Hi 10:05" and a newline. Pieces without message content, such as any text before the
    ''' first row, are skipped.
    ''' </summary>
    Public Shared Function FormatMessageRow(htmlMsg As String) As String
        Try
            Dim msgArray As String() = Regex.Split(htmlMsg, "<div class=" & Chr(34) & "msg-row" & Chr(34) & ">", RegexOptions.IgnoreCase)
            If msgArray.Count = 0 Then Return String.Empty
            ' The lazy match ends at the first closing div, so a message that contains its own div
            ' is cut short there. Inner markup is kept in the output, not stripped.
            Dim pattern_msg As String = "<DIV\s*class=""?msg_content""?.*?([\S\s]*?)>(?<msg>([\S\s]*?))<\/DIV>"
            Dim pattern_time As String = "<span\s*class=""?msg-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim strHtml As New Text.StringBuilder
            Dim msg As String = String.Empty
            Dim time As String = String.Empty
            For Each item In msgArray
                msg = String.Empty
                time = String.Empty
                msg = GetRegexValue(item, pattern_msg, "msg")
                time = ReplaceVBCRLF(GetRegexValue(item, pattern_time, "time"))
                If Not String.IsNullOrEmpty(msg) Then
                    msg = ReplaceVBCRLF(msg).Trim()
                    strHtml.AppendFormat("{0} {1}", msg, time).Append(vbNewLine)
                End If
            Next
            Return strHtml.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds an Admin request for a page of drive files and sends it. The request is addressed to
    ''' userKey if given, else roomKey, else left without a recipient. The sent message is returned
    ''' so its generated Id is available to the caller. ProcessMessage routes messages whose cmd is
    ''' GetDriveFiles to ProcessSharedFiles. Returns Nothing if building or sending throws.
    ''' </summary>
    Public Shared Function SendDriveFileRequest(Optional ByVal lastMessageID As String = "", Optional ByVal lastMessageDate As Date = #1/1/1900#, Optional ByVal noOfMessages As Int16 = 20, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal searchValue As String = "", Optional ByVal searchType As String = "", Optional ByVal subFolder As String = "", Optional ByVal orderBy As String = "", Optional ByVal orderType As String = "", Optional ByVal remoteServerID As Long = 0) As OM.Packet.protocol.client.Message
        Try
            Dim message As OM.Packet.protocol.client.Message = New OM.Packet.protocol.client.Message
            message.Type = OM.Packet.protocol.client.MessageType.Admin
            message.Id = OM.Common.Func.GetUniqueAlphaNumericID
            message.From = OM.User.UserServices.GetCurrentUser.JKey
            If Not String.IsNullOrEmpty(userKey) Then
                message.To = New Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                message.To = New Jid(roomKey)
            End If
            message.SetAttribute("mt", OM.Packet.protocol.client.MessageType.JSON)
            message.SetAttribute("cmd", OM.Common.Commands.CAD.GetDriveFiles)
            message.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            message.SetAttribute("mid", lastMessageID)
            ' The default #1/1/1900# stands for "no date", so dt is sent only for later years. The
            ' page size tmsg defaults to 20.
            If lastMessageDate.Year > 1900 Then
                message.SetAttribute("dt", OM.Plugin.TaskActions.UTCFormatDate(lastMessageDate))
            End If
            message.SetAttribute("tmsg", noOfMessages)
            message.SetAttribute("sval", searchValue)
            message.SetAttribute("stype", searchType)
            message.SetAttribute("keyname", 1)
            ' A folder is sent only when there is no search value, so a search is never restricted
            ' to a subfolder.
            If Not String.IsNullOrEmpty(subFolder) AndAlso String.IsNullOrEmpty(searchValue) Then
                message.SetAttribute("folder", subFolder)
            End If
            If Not String.IsNullOrEmpty(orderBy) Then
                message.SetAttribute("orderby", orderBy)
            End If
            If Not String.IsNullOrEmpty(orderType) Then
                message.SetAttribute("ordertype", orderType)
            End If
            ' For a Long, Nothing equals 0, so together with the second test rsid is sent only for
            ' positive ids.
            If Not remoteServerID = Nothing AndAlso remoteServerID > 0 Then
                message.SetAttribute("rsid", remoteServerID)
            End If
            OM.User.UserServices.SendMessage(message)
            Return message
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Passes the reply body unchanged to the handlers of the load-drive-files event.
    ''' </summary>
    Public Shared Sub ProcessSharedFiles(msg As OM.Packet.protocol.client.Message)
        Try
            EventHandlers.RaiseLoadDriveFiles(msg.Body)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The dialog is modal and centered on owner when one is given, otherwise on the screen.
    ''' SettingsSaved is raised only on OK, and before Using disposes the form, so handlers must
    ''' read the form's values during the event.
    ''' </summary>
    Public Shared Sub ShowSettings(Optional owner As System.Windows.Forms.IWin32Window = Nothing, Optional aiID As Long = 0)
        Try
            Using form As AIChatSettings = New AIChatSettings(aiID)
                form.StartPosition = If(owner IsNot Nothing, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
                If form.ShowDialog(owner) = Windows.Forms.DialogResult.OK Then
                    EventHandlers.RaiseSettingsSaved(form)
                End If
            End Using

        Catch ex As Exception
            LogData("Actions.ShowSettings", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The chat key is built the same way as in ProcessMessage's "openchat" case, so a delete for
    ''' an id closes the window that was opened for that id. Nothing happens if no chat with that
    ''' key exists.
    ''' </summary>
    Public Shared Sub CloseAIChat(aiChatID As Long)
        Try
            Dim chatKey As String = OM.Plugin.Func.GetPluginGroupChatKey("Obo", aiChatID)
            If CollectionHelper.CheckAiChatExists(chatKey) Then
                CollectionHelper.GetAiChat(chatKey).Close()
            End If
        Catch ex As Exception
            LogData("Actions.CloseAIChat", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters here. Group-chat messages go to the Obo form, and are dropped if it is not
    ''' open, before any attribute is checked. Next comes the drive-file cmd. A non-numeric cmd
    ''' makes CInt throw, and the message is then only logged.
    ''' </summary>
    Public Shared Sub ProcessMessage(msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Type = Packet.protocol.client.MessageType.GroupChat Then
                If CheckOboExists() Then
                    GetObo().AppendMessageHtml(msg)
                End If
                Return
            End If
            If msg.HasAttribute("cmd") Then
                Dim cmd As CAD = CInt(msg.GetAttribute("cmd"))
                If cmd = CAD.GetDriveFiles Then
                    ProcessSharedFiles(msg)
                    Return
                End If
            End If
            ' Select Case True runs only the first attribute that matches, so a message carrying
            ' several of them triggers just the earliest case in this list.
            Select Case True
                Case msg.HasAttribute("suggestreply")
                    RequestSuggestReply(msg.GetAttribute("chatkey"), msg.GetAttribute("suggestreply"), msg.GetAttribute("plugin_id"))
                Case msg.HasAttribute("alternatereply")
                    RequestAlternateReply(msg.GetAttribute("chatkey"), msg.GetAttribute("alternatereply"), msg.GetAttribute("plugin_id"))
                Case msg.HasAttribute("emailimprove")
                    RequestEmailImprove(msg.GetAttribute("chatkey"), msg.GetAttribute("emailimprove"), msg.GetAttribute("plugin_id"))
                Case msg.HasAttribute("emailimprovestop")
                    RequestStopOboStream(msg.GetAttribute("chatkey"), msg.GetAttribute("plugin_id"))
                Case msg.HasAttribute("oboreplystop")
                    RequestStopOboStream(msg.GetAttribute("chatkey"), msg.GetAttribute("plugin_id"))
                Case msg.HasAttribute("openseparatewindow")
                    OpenOboChat(OBO_KEY, msg)
                Case msg.HasAttribute("openchat")
                    ' TryParse leaves the id at 0 when Id is not numeric, so "openchat",
                    ' "opensetting" and "deletechat" then act on id 0.
                    Dim groupchatid As Long
                    Long.TryParse(msg.Id, groupchatid)
                    OpenOboChat(OM.Plugin.Func.GetPluginGroupChatKey("Obo", groupchatid), msg)
                Case msg.HasAttribute("opensetting")
                    Dim oboID As Long
                    Long.TryParse(msg.Id, oboID)
                    ShowSettings(Nothing, oboID)
                Case msg.HasAttribute("deletechat")
                    Dim oboID As Long
                    Long.TryParse(msg.Id, oboID)
                    CloseAIChat(oboID)
                Case msg.HasAttribute("chatview")
                    SetChatView()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Log entries for Obo chats are not forwarded. Every other entry goes out as a group-chat
    ''' message flagged "logmessage", addressed using the group chat key and sender name. Entries of
    ''' type "R" also carry Obo=1, and rid is added only when the entry names a reply message.
    ''' </summary>
    Public Shared Sub SendMessageToServerForSaveLog(ByVal uLog As OM.OMDB.DTO.UserLog)
        Try
            If OM.Plugin.Func.IsOboChat(uLog.GroupChatKey) Then
                Return
            End If
            Dim msg = New OM.Packet.protocol.client.Message
            msg.Id = uLog.MessageID
            msg.Type = Packet.protocol.client.MessageType.GroupChat
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            msg.SetAttribute("logmessage", "1")
            msg.From = OM.User.UserServices.GetCurrentUser.JKey
            msg.To = OM.Plugin.Func.CreateJID(uLog.GroupChatKey, uLog.FromName)
            If uLog.Type = "R" Then
                msg.SetAttribute("Obo", "1")
            End If
            msg.Body = uLog.Message
            If Not String.IsNullOrEmpty(uLog.ReplyMessageID) Then
                msg.SetAttribute("rid", uLog.ReplyMessageID)
            End If
            OM.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
