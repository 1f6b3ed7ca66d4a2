' Turns chat message HTML into plain text for copying, and supplies the inline style and theme CSS
' for the chat view. FormatCopyMessage splits a copied HTML fragment into pieces and uses regexes
' to pull the body, sender name and time out of each piece. FormatCopySelectedMessages reads the
' same data from elements in the chat browser document, looked up by message id. Both write a
' "name  time" header line before the message text, end each message with CRLF, remove the final
' CRLF, and log exceptions instead of rethrowing them. The last two methods return fixed style
' text and CSS built from template colours.
Imports System.Windows.Forms
Imports OM.Common
Imports OM.ChatCommunication
Imports OM.Controls
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Text
Imports PrivoRio.Common
Imports System.Xml.Linq

Partial Public Class DefaultChatView
    Implements IChatView
    ''' <summary>
    ''' If no exception occurs, a plain-text txtMsg with no separators or nickname spans comes back
    ''' only trimmed. After an exception, txtMsg is returned as it stood when the exception was
    ''' logged.
    ''' </summary>
    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Try
            ' The Split function matches the exact separator markup with a case-sensitive
            ' comparison, so separators written differently do not split the text.
            Dim msgs = Split(htmlMsg, "<DIV class=""sep""></DIV>")
            Dim pattern As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim pattern2 As String = "<span\s*class=""?(currentusernickname|nickname)""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim msg As String
            Dim oldUserN As String
            Dim oldTime As String
            ' Fewer than two pieces means no separator was found, and without a nickname span the
            ' fragment is handled as a single message.
            If msgs.Count < 2 AndAlso Not RegexHelper.RegexMatch(pattern2, htmlMsg) Then
                If RegexHelper.CheckForHTMLTag(htmlMsg) Then
                    ' The innermost call runs first. Image tags survive the first strip so that
                    ' HTML emoji can become symbols, then the remaining image tags are removed
                    ' before emoji codes and entities are converted.
                    txtMsg = StringHelper.ReplaceBRamp(StringHelper.ReplaceLTamp(StringHelper.ReplaceGTamp(StringHelper.ReplaceEmojiCodeToUniCode(RegexHelper.RemoveImgTag(StringHelper.ReplaceHtmlEmojiToSymbol(RegexHelper.RemoveAllExceptImgTag(htmlMsg)))))))
                End If
            Else
                Dim fMessage As New System.Text.StringBuilder
                Dim fPattern As String = "<span\s*class=""?msg_time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
                For Each str As String In msgs
                    msg = String.Empty
                    Dim on_Name = String.Empty
                    Dim on_Time = String.Empty
                    msg = StringHelper.GetRegexValue(str, pattern, "msg")
                    on_Name = StringHelper.GetRegexValue(str, pattern2, "name")
                    on_Time = StringHelper.GetRegexValue(str, fPattern, "time")
                    on_Time = StringHelper.ReplaceVBCRLF(on_Time)
                    If Not String.IsNullOrEmpty(msg) Then
                        msg = StringHelper.ConvertHtmlToText(msg)
                    End If
                    If Not String.IsNullOrEmpty(msg) Then
                        ' A piece with a body but no name uses the header stored from an earlier
                        ' piece that had no body. For example, a piece holding only "Ann" and
                        ' "10:00" followed by a piece with body "hi" gives "Ann  10:00" and then
                        ' "hi".
                        If String.IsNullOrEmpty(on_Name) Then
                            on_Name = oldUserN
                            on_Time = oldTime
                        End If
                        ' If no name is available even after the fallback, the body is added
                        ' without a header.
                        If Not String.IsNullOrEmpty(on_Name) Then
                            on_Name = on_Name.Trim().Replace(ControlChars.NewLine, "")
                            on_Time = on_Time.Trim().Replace(ControlChars.NewLine, "")
                            If fMessage.Length > 0 Then
                                fMessage.Append(vbCrLf)
                            End If
                            fMessage.AppendFormat("{0}  {1}", on_Name, on_Time).Append(vbCrLf)
                        End If
                        fMessage.Append(msg).Append(vbCrLf)
                        ' The stored header is cleared after any body is written, so it is used at
                        ' most once.
                        oldUserN = String.Empty
                        oldTime = String.Empty
                    Else
                        ' Of several header-only pieces in a row, only the last one is kept.
                        If Not String.IsNullOrEmpty(on_Name) Then
                            oldUserN = on_Name
                            oldTime = on_Time
                        End If
                    End If
                Next
                If fMessage.Length > 0 Then
                    ' Every written body ends with CRLF, so removing the last two characters drops
                    ' only the final line break.
                    fMessage.Remove(fMessage.Length - 2, 2)
                    txtMsg = fMessage.ToString()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        If txtMsg IsNot Nothing Then
            txtMsg = txtMsg.Trim()
        End If
        Return txtMsg
    End Function

    ''' <summary>
    ''' Each id in aMessageIDs is processed in the given order, and that order sets the order of the
    ''' copied text. An exception in any step ends the loop and is logged, and copiedTxt is then
    ''' returned unassigned.
    ''' </summary>
    Public Function FormatCopySelectedMessages(chatForm As ChatMaster, aMessageIDs() As String) As String Implements IChatView.FormatCopySelectedMessages
        Dim copiedTxt As String
        Try
            Dim fMessage As New System.Text.StringBuilder
            Dim pattern As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim msg As String
            Dim userN As String
            Dim msgTime As String
            Dim oldUserN As String
            Dim oldTime As String
            For Each msgId As String In aMessageIDs
                ' The element id is "c_" followed by the message id, so id 42 looks up "c_42".
                Dim msgEl As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("c_{0}", msgId))
                Dim htmlMsg As String = msgEl.InnerHtml
                msg = String.Empty
                userN = String.Empty
                msgTime = String.Empty
                msg = StringHelper.GetRegexValue(htmlMsg, pattern, "msg")
                userN = msgEl.GetAttribute("un")
                msgTime = ToFullDateTimeFormat(ToDateTime(msgEl.GetAttribute("tm")))
                Dim tOld = userN
                Dim tOld2 = msgTime
                ' tOld and tOld2 keep the unblanked values. When both match the last written
                ' message, the header is dropped, so two messages from "Bob" with the same
                ' formatted time share one header.
                If tOld = oldUserN AndAlso
                    tOld2 = oldTime Then

                    userN = String.Empty
                    msgTime = String.Empty
                End If
                ' When there is no pre body, the message details supply the text: the file name
                ' plus any description for a file, or the content otherwise.
                If String.IsNullOrEmpty(msg) Then
                    Dim details = chatForm.GetSelectMessageDetails(msgEl, False)
                    If details IsNot Nothing Then
                        If details.IsFile Then
                            msg = System.IO.Path.GetFileName(details.Content)
                            If Not String.IsNullOrEmpty(details.FileDescription) Then
                                msg &= vbCrLf & details.FileDescription
                            End If
                        Else
                            msg = details.Content
                        End If
                    End If
                End If

                ' Only messages that produce text are written and update the previous sender and
                ' time, so skipped messages do not affect header grouping.
                If Not String.IsNullOrEmpty(msg) Then
                    msg = StringHelper.ConvertHtmlToText(msg)
                    If Not String.IsNullOrEmpty(userN) Then
                        If fMessage.Length > 0 Then
                            fMessage.Append(vbCrLf)
                        End If
                        fMessage.AppendFormat("{0}  {1}", userN, msgTime).Append(vbCrLf)
                    End If
                    fMessage.Append(msg).Append(vbCrLf)
                    oldUserN = tOld
                    oldTime = tOld2
                End If
            Next
            If fMessage.Length > 0 Then
                fMessage.Remove(fMessage.Length - 2, 2)
            End If
            copiedTxt = fMessage.ToString()

        Catch ex As Exception
            LogData(ex)
        End Try
        Return copiedTxt
    End Function

    Public Function GetDeleteMessageInlineStyle() As String Implements IChatView.GetDeleteMessageInlineStyle
        Return "color: grey;font-size:8pt;font-family: segoe ui;"
    End Function

    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        ' The XElement collects the CSS as text content, and Value returns all of it joined
        ' together.
        Dim cssElement As New XElement("css")
        ' The reply and forward border and background colours come from the template through
        ' FromColor.
        cssElement.Add(vbLf & ".reply {" & vbLf & "border-left:3px solid " & FromColor(Template.REPLY_LEFT_COLOR) & ";" & vbLf & "background-color:" & FromColor(Template.REPLY_BG_COLOR) & ";" & vbLf & "}" & vbLf & ".forward{" & vbLf & "border-left: 3px solid " & FromColor(Template.FORWARD_LEFT_COLOR) & ";" & vbLf & "}")

        ' These dark-theme rules override the outline colour of selected messages with !important.
        cssElement.Add(vbLf & "body.dark-theme .select-message," & vbLf & "body.dark-theme .message-selector," & vbLf & "body.dark-theme[class*=""bcolor""] .my-message.select-message," & vbLf & "body.dark-theme[class*=""bcolor""] .other-message.message-selector {" & vbLf & "box-shadow: 0 0 0 3px #38bdf8 !important;" & vbLf & "}" & vbLf & "body.dark-theme .select-message:after," & vbLf & "body.dark-theme .message-selector:after{" & vbLf & "box-shadow:0 0 0 2px #1a1a1f;" & vbLf & "}" & vbLf & "                        ")
        Return cssElement.Value
    End Function

End Class
