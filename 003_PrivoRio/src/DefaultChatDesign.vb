Imports System.Text
Imports System.Net
Imports OM.File
Imports OM.Common

''' <summary>
''' Implements IChatDesign by building HTML fragments and CSS for the chat view. Most message
''' methods wrap a row in the same id scheme: "b_" plus the message id for the status bullet, and
''' "c_" plus the message id for the body. Script on the page and the host (through window.external)
''' can therefore find a row by its id. GetHistoryChat also reads and updates state on the
''' ChatMaster it is given.
''' </summary>
Public Class DefaultChatDesign
    Implements IChatDesign
    ''' <summary>
    ''' Joins the main sheet and the file sheet with a CRLF between them, so the file rules follow
    ''' the main rules in one block.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatDesign.GetStyles
        Return String.Concat(DefaultChatDesignCSS.GetMainCSS, vbCrLf, DefaultChatDesignCSS.GetFileCSS)
    End Function
    Public Function GetCommonCSS() As String Implements IChatDesign.GetCommonCSS
        ' String.Concat with a single argument returns that string unchanged, so the result is
        ' exactly the common CSS.
        Return String.Concat(DefaultChatDesignCSS.GetCommonCSS)
    End Function

    ''' <summary>
    ''' Builds the HTML for one stored history row and updates the ChatMaster so the next call can
    ''' decide on date headers and nickname colours. PreviousDate is compared against the next row's
    ''' chattime, so rows must be passed in time order. On an exception the error is logged and
    ''' Nothing is returned. An edit with an empty message returns an empty string and changes no
    ''' form state.
    ''' </summary>
    Public Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "") As String Implements IChatDesign.GetHistoryChat
        Dim logstr As String = String.Empty
        Dim message As String
        Dim isEmotionsReplaced As Boolean
        Dim bullet As String = String.Empty
        Dim bulletImg As String = String.Empty
        Dim fromNickStyle As String
        Dim fileIcoCls As String = String.Empty
        Dim top_sep As String = String.Empty
        ' Holds the quoted-reply markup, which is placed before the message text in the final body
        ' div.
        Dim dictReceivedMessagebody As String = String.Empty
        ' Receives the reply markup instead of dictReceivedMessagebody in the one case where it
        ' must follow the message text.
        Dim fileBubble As String = String.Empty
        Try
            ' Reply handling runs first, because it may replace msg with the quoted message's own
            ' text before any formatting is applied.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Dim qMsg As JsonMessage
                dictReceivedMessagebody = HtmlHelper.GetReplyMessage(qMsg, msg, userID, chatForm.Key, replyMessageID, chatForm.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID)
                ' When replyMessageID is exactly "1", the markup from GetReplyMessage is moved
                ' after the message body instead of before it.
                If replyMessageID = "1" Then
                    fileBubble = dictReceivedMessagebody
                    dictReceivedMessagebody = ""
                End If
                ' When qMsg is not Nothing after the call, its Message becomes the text rendered
                ' for this row.
                If qMsg IsNot Nothing Then
                    msg = qMsg.Message
                End If
            End If
            ' The nullable delivery flags are set to a definite False, so the bullet tests below
            ' never branch on Nothing.
            If isDelivered Is Nothing Then
                isDelivered = False
            End If
            If isServerDelivered Is Nothing Then
                isServerDelivered = False
            End If
            ' The default bullet is "read" and only unread rows pick another image. For example,
            ' isUnread True, type "S", isDelivered False and isServerDelivered True give
            ' "server-delivered". An unread row of any other type always gets "unread".
            bulletImg = HtmlHelper.GetBulletImage("", "read")
            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        bulletImg = HtmlHelper.GetBulletImage("", "delivered")
                    ElseIf isServerDelivered Then
                        bulletImg = HtmlHelper.GetBulletImage("", "server-delivered")
                    Else
                        bulletImg = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                Else
                    bulletImg = HtmlHelper.GetBulletImage("", "unread")
                End If
            End If
            ' isEdit and apiColor are normalised here, before the edit branch and the API
            ' notification call read them.
            If isEdit Is Nothing Then
                isEdit = False
            End If
            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If
            ' The edit bullets replace whatever was chosen above. An unread "S" edit has only two
            ' states: delivered, or non-delivered. isServerDelivered is not consulted, so a
            ' server-only delivery shows "edit-non-delivered".
            If isEdit Then
                ' An edit without text renders nothing. Returning here also skips the PreviousName
                ' and PreviousDate updates at the end.
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                Else
                    bulletImg = HtmlHelper.GetBulletImage("", "edit")
                    If isUnread Then
                        If type.Equals("S") Then
                            If isDelivered Then
                                bulletImg = HtmlHelper.GetBulletImage("", "edit-delivered")
                            Else
                                bulletImg = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                            End If
                        Else
                            bulletImg = HtmlHelper.GetBulletImage("", "o_edit")
                        End If
                    End If
                    ' The leading space matters because this value is appended directly after
                    ' "bullet" in the class attribute, giving "bullet edit_bullet".
                    bullet = " edit_bullet"
                End If
            End If
            ' Uses a 12-hour clock with an AM/PM marker, so 14:05 is stored as "02:05 PM".
            chatForm.ChatTime = chattime.ToString("hh:mm tt")
            'set the new color for sender that is not present
            If (chatForm.IsGroupChat OrElse chatForm.IsChatRoom) Then
                ' A colour is assigned only the first time a name is seen, and only when this row
                ' is not a continuation from the same sender.
                If Not sameUser AndAlso (Not chatForm.Gcolor.ContainsKey(fromName)) Then
                    ' Colours cycle through the first five entries of Gcolorarr by the number of
                    ' names already mapped. With 7 names mapped the new one gets index 7 Mod 5 =
                    ' 2. With 3 names mapped it gets index 3. Both branches give the same index
                    ' for counts below 5.
                    If chatForm.Gcolor.Count >= 5 Then
                        chatForm.Gcolor.Add(fromName, chatForm.Gcolorarr(chatForm.Gcolor.Count Mod 5))
                    Else
                        chatForm.Gcolor.Add(fromName, chatForm.Gcolorarr(chatForm.Gcolor.Count))
                    End If
                End If
            End If
            ' A PreviousDate with year 1900 marks "no earlier row". A header is considered when
            ' that holds or when the calendar day differs from the previous row. For example, a
            ' previous row at 23:50 and this row at 00:10 the next day differ by one day, so a
            ' header is emitted.
            If chatForm.PreviousDate.Year = 1900 OrElse DateDiff(DateInterval.Day, chatForm.PreviousDate.Date, chattime.Date) <> 0 Then
                ' When TodayLogClick is True, no header is written and sameUser keeps the caller's
                ' value.
                If chatForm.TodayLogClick = False Then
                    ' Forcing sameUser to False makes the nickname line appear again under a new
                    ' date header, even if the sender did not change.
                    sameUser = False
                    If chattime.Date = Now.Date Then
                        ' For a group chat whose first row is from today, the Today header is
                        ' skipped. sameUser has already been reset, so the nickname still shows.
                        If chatForm.IsGroupChat = True Then
                            If chatForm.PreviousDate.Year = 1900 Then
                                GoTo DateHeaderEnd
                            End If
                        End If
                        ' Today's header uses the todaydateheader and todaydatebox classes. The
                        ' Yesterday and dated headers use dateheader with their own box classes.
                        ' All three end with a sep div.
                        logstr &= "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class=" & Chr(34) & "todaydateheader" & Chr(34) & "><div class=" & Chr(34) & "todaydatebox" & Chr(34) & "> <span class=" & Chr(34) _
                        & "todaydatefont" & Chr(34) & ">Today</span></div></div></div><div class='sep'></div>"
                    ElseIf chattime.Date = Date.Today.AddDays(-1).Date Then
                        logstr &= "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class=" & Chr(34) & "dateheader" & Chr(34) & "><div class=" & Chr(34) & "yesterdaydatebox" & Chr(34) & "> <span class=" & Chr(34) _
                        & "todaydatefont" & Chr(34) & ">Yesterday</span></div></div></div><div class='sep'></div>"
                    Else
                        ' Older days show the two-digit day of month above the abbreviated month
                        ' name, using the current culture's month names.
                        logstr &= "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class='dateheader'><div class=" & Chr(34) & "datebox" & Chr(34) & "><span class=" & Chr(34) & "datefont" & Chr(34) & ">" _
                            & chattime.ToString("dd") & "<br></span><span class=" & Chr(34) & "monthfont" & Chr(34) & ">" & chattime.ToString("MMM") & "</span></div></div></div><div class='sep'></div>"
                    End If
                End If
            End If
DateHeaderEnd:
            ' Only an explicit False runs the text pipeline. A voice call, and an isVoicecall of
            ' Nothing, both keep msg as given, without PRE wrapping, link conversion or emoticon
            ' images.
            If isVoicecall IsNot Nothing AndAlso Not isVoicecall.Value Then
                If String.IsNullOrEmpty(filestr) Then
                    ' ApplyTextStyle receives msgformat and "10" along with isEmotionsReplaced,
                    ' and ReplaceToPRE is given the same flag when wrapping the text.
                    message = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", isEmotionsReplaced), isEmotionsReplaced)
                    ' Ordinary messages get ampersand handling and full link detection. API
                    ' notifications, or a Nothing flag, go through ConvertUrl instead.
                    If isApiNotify IsNot Nothing AndAlso Not isApiNotify.Value Then
                        message = StringHelper.ReplaceAMP(message)
                        message = Pathing.ConvertUrlsToLinks(message)
                    Else
                        message = Pathing.ConvertUrl(message)
                    End If
                    ' Local paths and emoticon symbols are converted last, after URLs have been
                    ' turned into links.
                    message = Pathing.ConvertLocalPath(message)
                    message = Emotions.ReplaceEmotionSymbolToImage(message)
                Else
                    ' File rows take the prepared file markup as their body. The filebullet class
                    ' and the bottom_sep div are added to the bullet and header markup below.
                    message = filestr
                    fileIcoCls = " filebullet"
                    top_sep = "<div class='bottom_sep'></div>"
                End If
            Else
                message = msg
            End If
            ' Rows of type "S" use the currentusernickname style. All other types use nickname.
            fromNickStyle = "nickname"
            If type.Equals("S") Then
                fromNickStyle = "currentusernickname"
            End If
            ' A Boolean? of Nothing tests as False in this If, so only an explicit True renders an
            ' API notification. When apiTitle is empty, the sender's name is used as the title.
            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If
                ' The notification body gets the id "c_" plus msgID, the same body id used by
                ' ordinary messages.
                logstr &= ApiNotification.GetNotificationMessage(apiTitle, chattime, message, apiColor, String.Format("c_{0}", msgID), True, "")
                ' Clearing fromName means the PreviousName stored at the end of this call is empty
                ' after a notification.
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                ' Right-side notifications embed the raw msg, not the formatted message.
                logstr &= "<div class='sep'></div><div class=" & Chr(34) & "msg_leftgc" & Chr(34) & " >" & msg & "</div><div class='sep'></div>"
            ElseIf isGroupChatSubject Then
                ' This branch assigns logstr instead of appending to it, so any date header built
                ' above is not part of a subject row's result.
                logstr = String.Format("<div id='subject'>{0}</div>", message)
                logstr = StringHelper.ReplaceNewlineToBR(logstr)
                logstr = Pathing.ConvertUrl(logstr)
                ' If an image named fileName exists under TEMP_PATH, it becomes the chat form's
                ' photo.
                Dim filePath = System.IO.Path.Combine(TEMP_PATH, fileName)
                If IO.File.Exists(filePath) Then
                    chatForm.lblPhoto.Image = ImageFromFile(filePath)
                    ' In the default view, the tab for this chat also gets the form's title and
                    ' the new image.
                    If DEFAULTVIEW Then
                        frmMain.TabCon.ChangeTabTitleAndImage(chatForm.Key, CType(chatForm, Form).Text, chatForm.lblPhoto.Image)
                    End If
                End If
            ElseIf isVoicecall IsNot Nothing AndAlso isVoicecall.Value Then
                ' Voice call rows share their markup with GetVoiceMessage: a call image, the
                ' status text, and the short time in an element with id "newmsg".
                logstr &= "<div class=" & Chr(34) & "msg_alertstatus_main" & Chr(34) & "><div class='radius_box'>" & HtmlHelper.GetCallImage(message) & "<span class=" & Chr(34) & "msg_alertstatus" & Chr(34) & ">" & message & "</span></div><div id=" & Chr(34) & "newmsg" & Chr(34) & "  class=" & Chr(34) _
                    & "msg_time" & Chr(34) & ">" & chattime.ToShortTimeString & "</div></div>"
            Else
                ' Group chats and chat rooms colour the nickname from Gcolor. One-to-one chats
                ' leave the colour to the stylesheet.
                If chatForm.IsGroupChat = True OrElse chatForm.IsChatRoom = True Then
                    ' IIf evaluates both of its arguments, so the nickname markup is always built.
                    ' sameUser only decides whether it is kept. The bullet span always follows,
                    ' carrying the id "b_" plus msgID and the edit and file classes chosen
                    ' earlier.
                    logstr += IIf(sameUser = False, "<span class=" & Chr(34) & fromNickStyle & Chr(34) & " dt='" & chattime.ToString("hh:mm tt") & "' style='color:" & chatForm.Gcolor.Item(fromName) & "' >" & WebUtility.HtmlEncode(fromName) & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & chattime.ToShortTimeString & "</span><div class='sep'></div>", "") & top_sep & "<span id=" & Chr(34) & "b_" & msgID & Chr(34) & "  class=" & Chr(34) & "bullet" & bullet & fileIcoCls & Chr(34) & ">" & bulletImg & "</span>"
                Else
                    logstr += IIf(sameUser = False, "<span class=" & Chr(34) & fromNickStyle & Chr(34) & " dt='" & chattime.ToString("hh:mm tt") & "' >" & WebUtility.HtmlEncode(fromName) & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & chattime.ToShortTimeString & "</span><div class='sep'></div>", "") & top_sep & "<span id=" & Chr(34) & "b_" & msgID & Chr(34) & "  class=" & Chr(34) & "bullet" & bullet & fileIcoCls & Chr(34) & ">" & bulletImg & "</span>"
                End If
                ' Text rows carry the GetTmArg and GetUnArg attributes and are wrapped with the
                ' reply markup. File rows only get the "c_" id and the msg_body class.
                If String.IsNullOrEmpty(filestr) Then
                    logstr += "<div id='c_" & msgID & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=" & Chr(34) & "msg_body" & Chr(34) & ">" & dictReceivedMessagebody & message & fileBubble & "</div>"
                Else
                    logstr += "<div id='c_" & msgID & "' class=" & Chr(34) & "msg_body" & Chr(34) & ">" & message & "</div>"
                End If
                logstr += "<div class='sep'></div>"
            End If

            ' After a voice call the previous-row state is cleared, so the next row is compared as
            ' if nothing came before it. Every other row records its sender and time for the next
            ' call's header and continuation checks.
            chatForm.LastMessage = message
            If isVoicecall IsNot Nothing AndAlso isVoicecall.Value Then
                chatForm.ClearPrevData()
            Else
                chatForm.PreviousName = fromName
                chatForm.PreviousDate = chattime
            End If

            Return logstr
        Catch ex As Exception

            ' Failures are logged and execution falls through to the final Return Nothing. Callers
            ' therefore see Nothing, which is different from the empty string returned for an
            ' empty edit.
            Func.LogData(ex)
        Finally
            ' The Return value has already been evaluated when Finally runs, so resetting these
            ' locals does not change what the caller receives.
            logstr = String.Empty
            bulletImg = String.Empty

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the markup for a message from the other party, in the same nickname, bullet and body
    ''' layout as GetHistoryChat. This method reads no form state and changes none, so the caller
    ''' decides sameUser.
    ''' </summary>
    Public Function GetIncomingMessage(ByVal messageID As String,
                                       ByVal sameUser As Boolean,
                                       ByVal displayName As String,
                                       ByVal receivedDate As DateTime,
                                       ByVal bulletClass As String,
                                       ByVal bulletStyle As String,
                                       ByVal readImg As String,
                                       ByVal textStyle As String,
                                       ByVal content As String,
                                       Optional ByVal replyMessage As String = "",
                                       Optional ByVal forwardMessage As String = "",
                                       Optional ByVal sealMsg As String = "") As String Implements IChatDesign.GetIncomingMessage
        ' The dt attribute holds the 12-hour time. The visible time span uses the culture's short
        ' time format.
        Dim receivedTmArg As String = " dt='" & receivedDate.ToString("hh:mm tt") & "' "
        Dim receivedTime As String = "<span class=" & Chr(34) & "msg_time" & Chr(34) & " >" & receivedDate.ToShortTimeString & "</span>"
        ' The body contains, in order: the reply quote, the content, then the forward markup.
        ' sealMsg is placed after the closing body div. bulletClass and bulletStyle are written
        ' inside quoted class and style attributes.
        Dim template As String = IIf(sameUser = False, "<span class=" & Chr(34) & "nickname" & Chr(34) & " " & receivedTmArg & ">" & WebUtility.HtmlEncode(displayName) _
                    & " Says: </span>" & receivedTime _
                    & "<div class='sep'></div>", "") _
                    & "<span id=" & Chr(34) & "b_" & messageID & Chr(34) _
                    & " class='" & bulletClass _
                    & "' style='" & bulletStyle & "'>" & readImg & "</span>" _
                    & "<div id=" & Chr(34) & "c_" & messageID & Chr(34) & "class=" & Chr(34) & "msg_body" & Chr(34) _
                    & " " & GetTmArg(receivedDate) & GetUnArg(displayName) _
                    & " style='" & textStyle & "'>" _
                    & replyMessage & content _
                    & forwardMessage _
                    & "</div>" & sealMsg _
                    & "<div class='sep'></div>"
        Return template
    End Function
    ''' <summary>
    ''' Same layout as GetIncomingMessage, but for the current user's own messages, with the
    ''' currentusernickname style. Unlike the incoming version, it has no sealMsg in the output.
    ''' </summary>
    Public Function GetOutgoingMessage(ByVal messageID As String,
                                       ByVal sameUser As Boolean,
                                       ByVal displayName As String,
                                       ByVal sentDate As DateTime,
                                       ByVal bulletClass As String,
                                       ByVal bulletStyle As String,
                                       ByVal readImg As String,
                                       ByVal textStyle As String,
                                       ByVal content As String,
                                       Optional ByVal replyMessage As String = "",
                                       Optional ByVal forwardMessage As String = "",
                                       Optional ByVal sealMsg As String = "") As String Implements IChatDesign.GetOutgoingMessage
        Dim sentTmArg As String = " dt='" & sentDate.ToString("hh:mm tt") & "' "
        ' bulletStyle is written as raw attribute text, not inside style='...' as in
        ' GetIncomingMessage, so it must already be a complete attribute or empty.
        Dim template As String = IIf(sameUser = False, "<span  class=" & Chr(34) & "currentusernickname" & Chr(34) & "  " & sentTmArg & " >" & WebUtility.HtmlEncode(displayName) _
                    & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & sentDate.ToShortTimeString _
                    & "</span><div class='sep'></div>", "") _
                    & "<span id=" & Chr(34) & "b_" & messageID & Chr(34) _
                    & " class='" & bulletClass & "' " & bulletStyle & ">" & readImg & "</span>" _
                    & "<div id=c_" & messageID & GetTmArg(sentDate) & GetUnArg(displayName) & " class=" & Chr(34) _
                    & "msg_body" & Chr(34) & " style='" & textStyle & "'>" _
                    & replyMessage & content _
                    & forwardMessage _
                    & "</div>" _
                    & "<div class='sep'></div>"
        Return template
    End Function
    ''' <summary>
    ''' Group chat variant of an incoming row. The nickname colour is looked up in chatForm.Gcolor
    ''' by displayName, the map GetHistoryChat fills as senders appear. There is no forward or seal
    ''' markup.
    ''' </summary>
    Public Function GetGroupchatIncomingMessage(ByVal chatForm As ChatMaster,
                                                ByVal messageID As String,
                                                ByVal sameUser As Boolean,
                                                ByVal displayName As String,
                                                ByVal receivedDate As DateTime,
                                                ByVal bulletStyle As String,
                                                ByVal readImg As String,
                                                ByVal textStyle As String,
                                                ByVal content As String,
                                                Optional ByVal replyMessage As String = "") As String Implements IChatDesign.GetGroupchatIncomingMessage
        ' The bullet always uses the plain "bullet" class. The body id is quoted and followed by
        ' the time and name attributes.
        Dim template As String = IIf(sameUser = False, "<span class=" & Chr(34) & "nickname" & Chr(34) & " style='color:" & chatForm.Gcolor.Item(displayName) & "' >" & WebUtility.HtmlEncode(displayName) _
                    & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & receivedDate.ToShortTimeString _
                    & "</span><div class='sep'></div>", "") _
                    & "<span id=" & Chr(34) & "b_" & messageID & Chr(34) _
                    & " class=" & Chr(34) & "bullet" & Chr(34) & " style='" & bulletStyle & "'>" & readImg & "</span>" _
                    & "<div id='c_" & messageID & "' " & GetTmArg(receivedDate) & GetUnArg(displayName) & " class=" & Chr(34) _
                    & "msg_body" & Chr(34) & " style='" & textStyle & "'>" _
                    & replyMessage & content _
                    & "</div>" _
                    & "<div class='sep'></div>"
        Return template
    End Function
    ''' <summary>
    ''' Group chat variant of an outgoing row. It combines the currentusernickname style with the
    ''' sender's Gcolor entry, and, as in GetOutgoingMessage, writes bulletStyle as raw attribute
    ''' text.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(ByVal chatForm As ChatMaster,
                                                ByVal messageID As String,
                                                ByVal sameUser As Boolean,
                                                ByVal displayName As String,
                                                ByVal sentDate As DateTime,
                                                ByVal bulletStyle As String,
                                                ByVal readImg As String,
                                                ByVal textStyle As String,
                                                ByVal content As String,
                                                Optional ByVal replyMessage As String = "") As String Implements IChatDesign.GetGroupchatOutgoingMessage
        Dim sentTmArg As String = " dt='" & sentDate.ToString("hh:mm tt") & "' "
        Dim template As String = IIf(sameUser = False, "<span  class=" & Chr(34) & "currentusernickname" & Chr(34) & "  " & sentTmArg & " style='color:" + chatForm.Gcolor.Item(displayName) + "' >" + WebUtility.HtmlEncode(displayName) _
                    + " Says: </span><span class=""msg_time"">" + sentDate.ToShortTimeString _
                    + "</span><div class='sep'></div>", "") _
                    & "<span id=" & Chr(34) & "b_" & messageID & Chr(34) _
                    & " class=" & Chr(34) & "bullet" & Chr(34) & " " & bulletStyle & ">" & readImg & "</span>" _
                    & "<div id=c_" & messageID & GetTmArg(sentDate) & GetUnArg(displayName) & " class=" & Chr(34) _
                    & "msg_body" & Chr(34) & " style='" & textStyle & "'>" _
                    & replyMessage & content _
                    & "</div>" _
                    & "<div class='sep'></div>"
        Return template
    End Function
    ''' <summary>
    ''' Renders an edited message with its header always shown, whatever the previous sender was.
    ''' The bullet is a div with the edit_bullet class, and the row ends with a line break rather
    ''' than a sep div.
    ''' </summary>
    Public Function GetEditMessage(ByVal messageID As String, ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "") As String Implements IChatDesign.GetEditMessage
        Dim sentTmArg As String = " dt='" & sentDate.ToString("hh:mm tt") & "' "
        Dim template As String = "<span class=" & Chr(34) & "nickname" & Chr(34) & " " & sentTmArg & ">" & WebUtility.HtmlEncode(displayName) _
                & " Says: </span><span id=" & Chr(34) & "newmsg" & Chr(34) & " class=" & Chr(34) & "msg_time" & Chr(34) & ">" & sentDate.ToShortTimeString() _
                & "</span><div class='sep'></div>" _
                & "<div id=" & Chr(34) & "b_" & messageID & Chr(34) _
                & " class=" & Chr(34) & "bullet edit_bullet" & Chr(34) & " style='" & bulletStyle & "'>" & readImg & "</div>" _
                & "<div id=" & Chr(34) & "c_" & messageID & Chr(34) & "class=" & Chr(34) & "msg_body" & Chr(34) _
                & " style='" & textStyle & "'>" & replyMessage & content & "</div><br />"
        Return template
    End Function
    ''' <summary>
    ''' Renders a removed message as fixed grey text with the "delete" bullet image, keeping the
    ''' usual "b_" and "c_" ids so it can take the place of the original row.
    ''' </summary>
    Public Function GetDeleteMessage(ByVal messageID As String, ByVal displayName As String, ByVal sentDate As DateTime) As String Implements IChatDesign.GetDeleteMessage
        Dim sentTmArg As String = " dt='" & sentDate.ToString("hh:mm tt") & "' "
        Dim template As String = "<span class=" & Chr(34) & "nickname" & Chr(34) & " " & sentTmArg & ">" & WebUtility.HtmlEncode(displayName) _
                & " Says: </span><span id=" & Chr(34) & "newmsg" & Chr(34) & " class=" & Chr(34) & "msg_time" & Chr(34) & ">" & sentDate.ToShortTimeString() _
                & "</span><div class='sep'></div>" _
                & "<div id=" & Chr(34) & "b_" & messageID & Chr(34) _
                & " class=" & Chr(34) & "bullet edit_bullet" & Chr(34) & " style='height:12pt'>" & HtmlHelper.GetBulletImage("", "delete") & "</div>" _
                & "<div id=" & Chr(34) & "c_" & messageID & Chr(34) & "class=" & Chr(34) & "msg_body" & Chr(34) _
                & " style='margin-top:4px; color: grey;font-size:8pt;'>This message has been removed</div><div class='sep'></div>"
        Return template
    End Function
    ''' <summary>
    ''' Standalone version of the voice call markup used in GetHistoryChat, so live call notices and
    ''' history rows look the same.
    ''' </summary>
    Public Function GetVoiceMessage(ByVal content As String, ByVal receivedDate As DateTime) As String Implements IChatDesign.GetVoiceMessage
        Dim msg As String = "<div class=" & Chr(34) & "msg_alertstatus_main" & Chr(34) & "><div class='radius_box'>" _
                    & HtmlHelper.GetCallImage(content) & "<span class=" & Chr(34) & "msg_alertstatus" & Chr(34) & ">" & content & "</span></div><div id=" & Chr(34) & "newmsg" & Chr(34) & "  class=" & Chr(34) _
                    & "msg_time" & Chr(34) & ">" & receivedDate.ToShortTimeString & "</div></div>"
        Return msg
    End Function
    ''' <summary>
    ''' Builds the file transfer block for one file row. The shape depends on direction (fileType
    ''' "S" or any other value), on the lower-cased fileMode, and on whether the local file exists
    ''' and is an image or audio file. Modes not listed in the Select blocks give an empty string.
    ''' Errors, and a pending transfer with no entry in Util.FileForms, give Nothing.
    ''' </summary>
    Public Function GetFileLogHtml(ByVal chatForm As ChatMaster, ByVal createdTime As DateTime, ByVal fileName As String, ByVal filePath As String, ByVal fileMode As String, ByVal fromName As String, ByVal fileHash As String, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "") As String Implements IChatDesign.GetFileLogHtml
        Dim extensionImgSrc As String
        Dim filePathUrl As String
        Dim isValidImgExt As Boolean
        Dim validAudioExt As Boolean
        Dim fileLabel As String
        Dim filetxt As String
        Dim txtSize As SizeF
        Dim imgSrc As String = String.Empty
        Dim sb As New StringBuilder
        Try
            ' Called for its side effect of placing the openfile image where the page can load it.
            ' The returned path is not used here.
            HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            ' Preview size starts at 200 by 200. For images, GetAvgSize is handed w and h to set
            ' the displayed size.
            Dim w As Integer = 200
            Dim h As Integer = 200
            Dim filePath1 As String = ""
            Dim isValidFilePath As Boolean = True
            If filePath Is Nothing Then
                filePath = String.Empty
            End If
            If fileName Is Nothing Then
                fileName = String.Empty
            End If
            ' filePathUrl stays Nothing when there is no path, so every link built from it below
            ' ends up empty. A relative path makes the Uri constructor throw UriFormatException,
            ' which the outer Catch turns into a Nothing result.
            If Not String.IsNullOrEmpty(filePath) Then
                filePathUrl = New Uri(filePath).AbsoluteUri
                ' Audio is only checked when the extension is not an image, so at most one of the
                ' two preview flags is set from the extension.
                isValidImgExt = ImageHandler.IsValidImageExtension(filePath)
                If isValidImgExt = False Then
                    validAudioExt = ImageHandler.IsAudioFile(filePath)
                End If
            End If
            If filePathUrl IsNot Nothing Then
                ' Apostrophes would end the single-quoted attributes and script strings below. For
                ' example, ".../Bob's.png" becomes ".../Bob%27s.png". Typographic apostrophes, raw
                ' or percent-encoded, become the HTML entity "&#8217;".
                If filePathUrl.Contains("'") OrElse filePathUrl.Contains("%E2%80%99") OrElse filePathUrl.Contains("’") Then
                    filePathUrl = filePathUrl.Replace("'", "%27")
                    filePathUrl = filePathUrl.Replace("’", "&#8217;")
                    filePathUrl = filePathUrl.Replace("%E2%80%99", "&#8217;")
                End If
            End If

            ' fileLabel is only the last path segment of fileName. It is measured for layout
            ' before being HTML-encoded.
            If Not String.IsNullOrEmpty(fileName) Then
                fileLabel = System.IO.Path.GetFileName(fileName)
            End If
            txtSize = GetTextSize(fileLabel)
            If isValidImgExt Then
                ' When the caller gives both dimensions they are used. Otherwise the image file
                ' itself is read to get them.
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHandler.GetAvgSize(CInt(imageWidth), CInt(imageHeight), w, h)
                Else
                    ImageHandler.GetAvgSize(filePath, w, h)
                End If
            End If
            Try
                ' filePath1 turns the escaped apostrophes back into real characters, so
                ' File.Exists checks the name as it is on disk. Either escape also turns off the
                ' image preview, and the file is then shown with its extension icon.
                If filePath.Contains("&#39;") Then
                    filePath1 = filePath.Replace("&#39;", "'")
                    isValidImgExt = False
                Else
                    filePath1 = filePath
                End If
                If filePath1.Contains("&#8217;") Then
                    filePath1 = filePath1.Replace("&#8217;", "’")
                    isValidImgExt = False
                End If
                ' With no path, the label stands in as the path when choosing the extension icon.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = fileLabel
                End If
                extensionImgSrc = ImageHandler.GetExtensionImgString(filePath)
                imgSrc = System.IO.Path.GetFileName(extensionImgSrc)
                ' A missing local file turns off both previews and marks the path invalid. The
                ' sent and received layouts then offer Download instead of Open.
                If Not IO.File.Exists(filePath1) Then
                    isValidImgExt = False
                    isValidFilePath = False
                    validAudioExt = False
                End If
            Catch ex As Exception
                ' Failures in this block are logged and rendering continues with whatever flags
                ' and paths were set before the error.
                Func.LogData(ex)
            End Try
            fileLabel = WebUtility.HtmlEncode(fileLabel)
            ' Modes are compared in lower case, so "File Sent" and "file sent" match the same
            ' Case.
            fileMode = fileMode.ToLower
            ' A pending row with no live transfer in Util.FileForms is shown as failed. This gives
            ' a sent file a Retry link and a received file a Download link instead of a progress
            ' bar.
            If fileMode = "pending" AndAlso Not Util.FileForms.ContainsKey(fileHash) Then
                fileMode = "failed"
            End If
            ' Only "S" selects the sender layouts. Every other value, including an empty one, uses
            ' the receiver layouts.
            If fileType = "S" Then
                Select Case fileMode
                    Case "file sent", "offline"
                        ' The sent container uses the file hash as its id and carries the hover
                        ' handlers along with the name and time attributes.
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        ' Images are shown inline at the computed size, with an onerror fallback
                        ' to the extension icon name. Audio gets the player markup from
                        ' GetAudioHTML. Anything else gets the extension icon, which opens the
                        ' file when clicked.
                        If isValidImgExt Then
                            sb.Append("<div class='small_file' style='display:inline;'><img src='" & filePathUrl & "' onerror=""javascript:errorimage(this, '" & imgSrc & "')"" width='" & w & "' height='" & h & "' onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" />").Append("</div>")
                        ElseIf validAudioExt Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePathUrl))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" /></div>")
                        End If
                        ' For image and audio rows, the hidden file name sits in a block sized to
                        ' the measured label.
                        If isValidImgExt OrElse validAudioExt Then
                            sb.AppendFormat("<div class='s_file_block_size' style='width:{0}px;height:{1}px'>", txtSize.Width, txtSize.Height)
                        End If
                        sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImgExt OrElse validAudioExt, "display:none;", "")).Append(fileLabel).Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                        If isValidImgExt OrElse validAudioExt Then
                            sb.Append("</div>")
                        End If
                        ' When the local copy is gone and files are kept on the server, a Download
                        ' link passes the chat key, a standard date string, the hash, the escaped
                        ' name and sender, and the message and file ids to the host.
                        If Not isValidFilePath AndAlso SAVE_FILE_ON_SERVER Then
                            sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatForm.Key & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) & "','','" + messageID + "','" + fileID + "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If
                        sb.Append("</div>")
                    ' Failure states show the image preview or the icon, a status text, and a
                    ' Retry link that passes the chat key, date, hash and file URL to the host.
                    ' Audio files get no player here.
                    Case "nodevices", "timeout", "failed", "cancelled sent"
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If isValidImgExt Then
                            sb.Append("<div class='small_file' style='display:inline;'><img src='" & filePathUrl & "'  onerror=""javascript:errorimage(this, '" & imgSrc & "')""  width='" & w & "' height='" & h & "' onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" />").Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" /></div>")
                        End If
                        ' "cancelled sent" is the only listed mode that reaches Case Else, so it
                        ' shows "Cancelled". Each text goes through ChangeLanguageForText.
                        Select Case fileMode
                            Case "timeout"
                                filetxt = "Timeout"
                            Case "nodevices"
                                filetxt = "No Devices Found"
                            Case "failed"
                                filetxt = "Failed"
                            Case Else
                                filetxt = "Cancelled"
                        End Select
                        sb.Append("<div class='filename'>").Append(fileLabel)
                        sb.AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(filetxt))
                        sb.Append("</div>")
                        sb.Append("<div class='retryfile' style='display:inline;'>")
                        sb.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" & chatForm.Key & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & filePathUrl & """) '>" & ChangeLanguageForText("Retry") & "</span>")
                        sb.Append("</div>")
                        sb.Append("</div>")
                    Case "pending"
                        ' This is normally true, because a pending hash with no entry was already
                        ' changed to failed above.
                        If Util.FileForms.ContainsKey(fileHash) Then
                            Dim ft As FileTransfer = CType(Util.FileForms(fileHash), FileTransfer)
                            Dim filew As New FileWorker(chatForm, ft, "", True, #1/1/1900#)
                            ' The cancel image is embedded each time a pending row is built. Its
                            ' returned source path is used in the cancel button.
                            Dim cancelImgSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel, "cancel.gif")
                            sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isValidImgExt Then
                                sb.Append("<div class='small_file' style='display:inline;'><img id='s_" & fileHash & "' src='" & filePathUrl & "'  onerror=""javascript:errorimage(this, '" & imgSrc & "')""  width='" & w & "' height='" & h & "' onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" />").Append("</div>")
                            Else
                                sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" /></div>")
                            End If
                            ' w is at least 170: a label 120 pixels wide gives w='170', and one
                            ' 240 pixels wide gives w='240'.
                            Dim extraString As String = String.Empty
                            If isValidImgExt OrElse validAudioExt Then
                                extraString = String.Format(" w='{0}' ", IIf(txtSize.Width > 170, txtSize.Width, 170))
                            End If
                            sb.AppendFormat("<div class='single_inline_block' {0}>", extraString)
                            sb.Append("<div class='filename'>").Append(fileLabel).Append("</div>").Append(vbCrLf)
                            sb.Append("<div class='status'>" & ChangeLanguageForText("Sending...") & "</div><br />").Append(vbCrLf)
                            sb.Append("<div class='sending'>")
                            sb.Append("<div class='meter-container'>").Append(vbCrLf)
                            ' The meter and preview ids are built from fileHash, so each
                            ' transfer's progress elements are unique on the page. The meter
                            ' starts at 0%.
                            sb.Append("<div class='meter-wrap' id='meter-ex_" & fileHash & "' >").Append(vbCrLf)
                            sb.Append("<div class='meter-value'>").Append(vbCrLf)
                            sb.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("<div class='cancel_file' >").Append(vbCrLf)
                            ' The click cancels on both sides: the page script updates the row,
                            ' and the host cancels the transfer through window.external.
                            sb.Append("<img src=""" & cancelImgSrc & """  onclick=""javascript:cancelsendingfile('" & fileHash & "');window.external.CancelSendingFile('" & fileHash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>")
                            sb.Append("</div>")
                            sb.Append("</div>").Append(vbCrLf)
                        Else 'file stuck in insert state
                            ' Jumps past the Return to the final Return Nothing. VB still runs the
                            ' Finally block on the way out.
                            GoTo imgEnd
                        End If
                    ' Same layout as the receiver's "file received" case, so a sent file confirmed
                    ' as received looks the same on both sides.
                    Case "file received"
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If isValidImgExt Then
                            sb.Append("<div class='small_file' style='display:inline;'><img src='" & filePathUrl & "'  onerror=""javascript:errorimage(this, '" & imgSrc & "')""  width='" & w & "' height='" & h & "' onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" />").Append("</div>")
                        ElseIf validAudioExt Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePathUrl))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" /></div>")
                        End If
                        Dim extraString As String = String.Empty
                        If isValidImgExt OrElse validAudioExt Then
                            ' The width is at least 170 pixels. With an image or audio preview,
                            ' the block also gets the r_file_block_size class and the name is
                            ' hidden.
                            extraString = String.Format(" style='width:{0}px;' ", IIf(txtSize.Width > 170, txtSize.Width, 170))
                        End If
                        sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImgExt OrElse validAudioExt, "r_file_block_size", ""), extraString)
                        sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImgExt OrElse validAudioExt, "display:none;", "")).Append(fileLabel).Append("</div><br />")
                        ' When the file exists locally, Open, Open Folder and Move links call the
                        ' host with the file URL. Otherwise a Download link is offered.
                        If isValidFilePath Then
                            sb.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isValidImgExt OrElse validAudioExt, "", "display:block;")).Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open") & "</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open Folder") & "</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Move") & "</span>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                        Else
                            sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatForm.Key & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) & "','','" + messageID + "','" + fileID + "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If
                        sb.Append("</div>")
                        sb.Append("</div>")
                End Select
            Else
                Select Case fileMode
                    ' Receiver failure states show only the extension icon and status. The
                    ' Download link is always offered, whether or not a local copy exists.
                    Case "cancelled received", "timeout", "failed"
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                        sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ /></div>")
                        sb.Append("<div class='filename'>").Append(fileLabel)
                        Select Case fileMode
                            Case "timeout"
                                filetxt = "Timeout"
                            Case "failed"
                                filetxt = "Failed"
                            ' "cancelled received" is the only listed mode that reaches Case Else
                            ' here, so it shows "Cancelled".
                            Case Else
                                filetxt = "Cancelled"
                        End Select
                        sb.AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(filetxt))
                        sb.Append("</div>")
                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatForm.Key & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) & "','','" + messageID + "','" + fileID + "') "">" & ChangeLanguageForText("Download") & "</span>")
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>")
                    Case "pending"
                        ' As on the sender side, a missing transfer entry was already changed to
                        ' failed, so this check normally passes.
                        If Util.FileForms.ContainsKey(fileHash) Then
                            Dim ft As FileTransfer = CType(Util.FileForms(fileHash), FileTransfer)
                            Dim filew As New FileWorker(chatForm, ft, "", True, #1/1/1900#)
                            Dim cancelImgSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel, "cancel.gif")
                            sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick='window.external.OpenReceivedFile(""" & filePathUrl & """)' /></div>")
                            ' The preview image has no src yet. Its id "s_" plus fileHash lets it
                            ' be filled in later.
                            sb.Append("<div class='small_file'><img id='s_" & fileHash & "' onerror=""javascript:errorimage(this, '" & imgSrc & "')"" onclick='window.external.OpenReceivedFile(""" & filePathUrl & """)' />").Append("</div>")
                            sb.AppendFormat("<div class='single_inline_block {0}'>", IIf(isValidImgExt, "r_file_block_size", ""))
                            sb.Append("<div class='filename'>").Append(fileLabel & "</div>").Append(vbCrLf)
                            ' Unlike the other labels, "Receiving..." and "File received." are not
                            ' passed through ChangeLanguageForText.
                            sb.Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)
                            sb.Append("<div class='receiving'>")
                            sb.Append("<div class='meter-container'>").Append(vbCrLf)
                            sb.Append("<div class='meter-wrap' id='meter-ex_" & fileHash & "'>").Append(vbCrLf)
                            sb.Append("<div class='meter-value'>").Append(vbCrLf)
                            sb.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("<div class='cancel_file'>").Append(vbCrLf)
                            sb.Append("<img src=""" & cancelImgSrc & """ onclick=""javascript:cancelreceivingfile('" & fileHash & "');window.external.CancelReceivingFile('" & fileHash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                            sb.Append("</div>")
                            sb.Append("</div>")
                            ' The received, open-links and cancelled blocks are rendered hidden,
                            ' so the finished or cancelled state can be shown without rebuilding
                            ' the row.
                            sb.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                            sb.Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
                            sb.Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open") & "</span>")
                            sb.Append("<span class='fsep'>.</span>")
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open Folder") & "</span>")
                            sb.Append("<span class='fsep'>.</span>")
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Move") & "</span>")
                            sb.Append("</div>")
                            sb.Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                            sb.Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                            sb.Append("</div>")
                            sb.Append("</div>").Append(vbCrLf)
                        Else 'file stuck in insert state
                            ' Same exit as on the sender side: it returns Nothing after Finally
                            ' clears the builder.
                            GoTo imgEnd
                        End If
                    ' Duplicates the sender's "file received" layout, with the same width rule and
                    ' the same Open or Download choice.
                    Case "file received"
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If isValidImgExt Then
                            sb.Append("<div class='small_file' style='display:inline;'><img src='" & filePathUrl & "'  onerror=""javascript:errorimage(this, '" & imgSrc & "')""  width='" & w & "' height='" & h & "' onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" />").Append("</div>")
                        ElseIf validAudioExt Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePathUrl))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & extensionImgSrc & """ onclick=""window.external.OpenReceivedFile('" & filePathUrl & "')"" /></div>")
                        End If
                        Dim extraString As String = String.Empty
                        If isValidImgExt OrElse validAudioExt Then
                            extraString = String.Format(" style='width:{0}px;' ", IIf(txtSize.Width > 170, txtSize.Width, 170))
                        End If
                        sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImgExt OrElse validAudioExt, "r_file_block_size", ""), extraString)
                        sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImgExt OrElse validAudioExt, "display:none;", "")).Append(fileLabel).Append("</div><br />")
                        If isValidFilePath Then
                            sb.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isValidImgExt OrElse validAudioExt, "", "display:block;")).Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open") & "</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" & filePathUrl & """)'>" & ChangeLanguageForText("Open Folder") & "</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" & filePathUrl & """)'>" & ChangeLanguageForText("Move") & "</span>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                        Else
                            sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatForm.Key & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) & "','','" + messageID + "','" + fileID + "') "">" & ChangeLanguageForText("Download") & "</span>")
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If
                        sb.Append("</div>")
                        sb.Append("</div>")
                End Select
            End If
            ' ToString is evaluated before Finally runs sb.Clear, so clearing the builder does not
            ' empty the returned markup.
            Return sb.ToString
        Catch ex As Exception
            ' Errors are logged and execution falls through to imgEnd, so a failure also returns
            ' Nothing.
            Func.LogData(ex)
        Finally
            sb.Clear()
        End Try
imgEnd:
        ' Shared exit for errors and for a pending row with no transfer entry.
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a date separator for dt, counted in whole calendar days back from now. It uses the
    ''' same classes as the headers in GetHistoryChat, without the leading space before the span.
    ''' </summary>
    Public Function GetDateHeaderBox(ByVal dt As Date) As String Implements IChatDesign.GetDateHeaderBox
        Dim dateheader As String
        ' A difference of 0 gives Today and 1 gives Yesterday. Any other value, including a
        ' negative one for a future date, gives the day number and short month. For example, a dt
        ' three days back gives dayDiff 3 and the dated box.
        Dim dayDiff As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Select Case dayDiff
            Case 0
                dateheader = "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class=" & Chr(34) & "todaydateheader" & Chr(34) & "><div class=" & Chr(34) & "todaydatebox" & Chr(34) & "><span class=" & Chr(34) _
                    & "todaydatefont" & Chr(34) & ">Today</span></div></div></div><div class='sep'></div>"
            Case 1
                dateheader = "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class=" & Chr(34) & "dateheader" & Chr(34) & "><div class=" & Chr(34) & "yesterdaydatebox" & Chr(34) & "><span class=" & Chr(34) _
                    & "todaydatefont" & Chr(34) & ">Yesterday</span></div></div></div><div class='sep'></div>"
            Case Else
                dateheader = "<div class=" & Chr(34) & "dashedline" & Chr(34) & "><div class=" & Chr(34) & "dateheader" & Chr(34) & "><div class=" & Chr(34) & "datebox" & Chr(34) & "><span class=" & Chr(34) & "datefont" & Chr(34) & ">" _
                    & dt.ToString("dd") & "<br></span><span class=" & Chr(34) & "monthfont" & Chr(34) & ">" & dt.ToString("MMM") & "</span></div></div></div><div class='sep'></div>"
        End Select
        Return dateheader
    End Function
    ''' <summary>
    ''' Header line for the current user, using the currentusernickname style, the 12-hour dt
    ''' attribute and the short time.
    ''' </summary>
    Public Function GetDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime) As String Implements IChatDesign.GetDisplaynameHTML
        Return "<span  class=" & Chr(34) & "currentusernickname" & Chr(34) & "  dt='" & dt.ToString("hh:mm tt") & "' >" & WebUtility.HtmlEncode(displayName) & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & dt.ToShortTimeString & "</span><div class='sep'></div>"
    End Function
    ''' <summary>
    ''' Same header for the other party, using the nickname style.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime) As String Implements IChatDesign.GetToUserDisplaynameHTML
        Return "<span  class=" & Chr(34) & "nickname" & Chr(34) & "  dt='" & dt.ToString("hh:mm tt") & "' >" & WebUtility.HtmlEncode(displayName) & " Says: </span><span class=" & Chr(34) & "msg_time" & Chr(34) & ">" & dt.ToShortTimeString & "</span><div class='sep'></div>"
    End Function
    ''' <summary>
    ''' Wraps already-built file markup in a row headed with the signed-in user's display name. It
    ''' uses the file hash for the "b_" and "c_" ids, and the filebullet class for the status image.
    ''' </summary>
    Public Function AppendFile(ByVal sentDate As DateTime, ByVal hash As String, ByVal readImg As String, ByVal fileHTML As String) As String Implements IChatDesign.AppendFile
        Dim str As New StringBuilder
        ' The header always shows ExClient.Client.Displayname, so this row is always drawn as the
        ' current user's own file.
        str.Append(GetDisplaynameHTML(ExClient.Client.Displayname, sentDate))
        str.Append("<div class='bottom_8_sep'></div>").Append(vbCrLf)
        str.AppendFormat("<div id='b_{0}' class='bullet filebullet'>{1}</div>", hash, readImg)
        str.Append("<div id='c_" & hash & "' class=" & Chr(34) & "msg_body" & Chr(34) & ">")
        str.Append(fileHTML)
        str.Append("</div>").Append(vbCrLf)
        str.Append("<div class='sep'></div>").Append(vbCrLf)
        Return str.ToString
    End Function
    ''' <summary>
    ''' Returns the same body class for every display name; the argument is not used.
    ''' </summary>
    Public Function GetMessageCSS(ByVal displayName As String) As String Implements IChatDesign.GetMessageCSS
        Return "msg_body"
    End Function
End Class
