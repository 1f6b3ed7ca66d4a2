' Turns rendered chat-bubble HTML into plain text for copying, and builds HTML fragments for file
' descriptions and chat-log date headers. FormatCopyMessage splits one HTML block on separator
' divs, while FormatCopySelectedMessages reads each selected bubble from the chat form's browser
' document by ID. Both pull the message, sender name and time out with the same regexes. Both put
' a "name  time" line above a message when a sender is known, end each entry with CRLF and then
' drop the final CRLF. The date-header methods compare a date with today to pick a Today,
' Yesterday or day-and-month box.
Imports System.Text
Imports OM.Common
Imports System.Text.RegularExpressions
Imports PrivoRio.Controls
Imports System.Web
Imports PrivoRio.Properties

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Trims first, so leading spaces are ignored. The space after "message" is required, so
    ''' "message" alone or "message-data-name" gives False, and so does null or empty input.
    ''' </summary>
    Private Function ClassContains(className As String) As Boolean
        Try
            If String.IsNullOrEmpty(className) Then
                Return False
            End If
            Return className.Trim().StartsWith("message ")
        Catch ex As Exception

        End Try
    End Function

#Region "Get Bubble Html"

    ''' <summary>
    ''' Returns an empty string for a null or empty description or when any helper throws.
    ''' GetFileDescriptionHtmlForBubble finds the opening div by exact text, so changing that markup
    ''' here stops its width from being applied.
    ''' </summary>
    Public Function GetFileDescriptionHtml(description As String) As String Implements IChatView.GetFileDescriptionHtml
        Dim html As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(description) Then
                description = StringHelper.ReplaceMessageForDisplay(description)
                description = StringHelper.ReplaceLTamp(description)
                description = StringHelper.ReplaceGTamp(description)
                description = CStr(StringHelper.RemoveHighlightSpanTag(description))

                html = String.Format("<div class='file-description'><pre>{0}</pre></div>", description)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return html
    End Function

    ''' <summary>
    ''' Widens the description only when the file HTML carries the "small_file big_file" classes and
    ''' a width='N' attribute, using the first match. For example, width='240' turns the opening div
    ''' into one styled width:240px;. In every other case, including an exception, the unmodified
    ''' description HTML is returned.
    ''' </summary>
    Private Function GetFileDescriptionHtmlForBubble(description As String, fileHtml As String) As String
        Dim descHtml As String = GetFileDescriptionHtml(description)

        Try
            If String.IsNullOrEmpty(descHtml) Then Return descHtml
            If String.IsNullOrEmpty(fileHtml) Then Return descHtml

            If Not fileHtml.Contains("small_file big_file") Then Return descHtml

            Dim widthMatch = Regex.Match(fileHtml, "width='(\d+)'")
            If Not widthMatch.Success Then Return descHtml

            Dim width = widthMatch.Groups(1).Value

            descHtml = descHtml.Replace("<div class='file-description'>", "<div class='file-description' style='width:" + width + "px;'>")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return descHtml
    End Function

    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Dim sender As String
        Dim sendDate As String
        Try
            ' The separator is matched literally and case-sensitively, and -1 sets no limit. When
            ' there is no separator the array holds just the whole string.
            Dim arrMessage = Split(htmlMsg, "<DIV class=""sep""></DIV>", -1)

            Dim nameRegex = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            ' Bubble parsing runs when there are two or more pieces or a sender-name span exists
            ' anywhere. Otherwise plain input keeps the txtMsg passed in.
            If arrMessage.Count >= 2 OrElse RegexHelper.RegexMatch(nameRegex, htmlMsg) Then
                Dim strMsg = New StringBuilder

                Dim messageRegex = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
                Dim timeRegex = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"

                For Each bubble In arrMessage
                    Dim message = String.Empty
                    Dim senderName = String.Empty
                    Dim datetime = String.Empty

                    message = StringHelper.GetRegexValue(bubble, messageRegex, "msg")
                    senderName = StringHelper.GetRegexValue(bubble, nameRegex, "name")
                    datetime = StringHelper.ReplaceVBCRLF(StringHelper.GetRegexValue(bubble, timeRegex, "time"))

                    If Not String.IsNullOrEmpty(message) Then
                        message = StringHelper.ReplaceVBCRLF(message)
                        message = StringHelper.ConvertHtmlToText(message)
                    End If

                    ' A piece with a name but no text, such as a header split from its body,
                    ' stores that name and time in sender/sendDate. The next text piece with no
                    ' name of its own then uses them. They are cleared after use, so a name-only
                    ' piece followed by two text pieces yields one header line and then both
                    ' messages, the second without a header.
                    If Not String.IsNullOrEmpty(message) Then
                        If String.IsNullOrEmpty(senderName) Then
                            senderName = sender
                            datetime = sendDate
                        End If

                        If Not String.IsNullOrEmpty(senderName) Then
                            ' Puts a blank line before each new header, but not before the first
                            ' one.
                            If strMsg.Length > 0 Then
                                strMsg.Append(vbCrLf)
                            End If
                            ' Uses two spaces between name and time, matching
                            ' FormatCopySelectedMessages.
                            strMsg.AppendFormat("{0}  {1}", senderName, datetime).Append(vbCrLf)
                        End If
                        strMsg.Append(message).Append(vbCrLf)

                        sender = String.Empty
                        sendDate = String.Empty
                    Else
                        If Not String.IsNullOrEmpty(senderName) Then
                            sender = senderName
                            sendDate = datetime
                        End If
                    End If
                Next
                ' Every entry ends with the vbCrLf from the line above, so the last two characters
                ' are always that pair. If nothing was collected, the passed txtMsg is returned
                ' unchanged.
                If strMsg.Length > 0 Then
                    strMsg.Remove(strMsg.Length - 2, 2)
                    txtMsg = strMsg.ToString
                End If
            Else
                If RegexHelper.CheckForHTMLTag(htmlMsg) Then
                    ' Calls run innermost first: all tags except img are stripped, HTML emoji
                    ' become symbols, the img tags go, emoji codes become Unicode, and the entity
                    ' and br replacements come last.
                    txtMsg = StringHelper.ReplaceBRamp(StringHelper.ReplaceLTamp(StringHelper.ReplaceGTamp(StringHelper.ReplaceEmojiCodeToUniCode(RegexHelper.RemoveImgTag(StringHelper.ReplaceHtmlEmojiToSymbol(RegexHelper.RemoveAllExceptImgTag(htmlMsg)))))))
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' Also runs after a logged exception, and a Nothing value stays Nothing.
        If txtMsg IsNot Nothing Then
            txtMsg = txtMsg.Trim()
        End If
        Return txtMsg
    End Function

    ''' <summary>
    ''' Each ID maps to the element "c_&lt;id&gt;". If an element is missing, reading InnerHtml
    ''' throws, the loop stops, and the function returns Nothing because its result was never
    ''' assigned.
    ''' </summary>
    Public Function FormatCopySelectedMessages(chatForm As ChatMaster, aMessageIDs() As String) As String Implements IChatView.FormatCopySelectedMessages
        Try
            Dim bubbleHtml As String

            Dim strMsg As StringBuilder = New StringBuilder()
            Dim msgRegex = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim nameRegex = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim timeRegex = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"

            Dim innerText As String
            Dim senderName As String
            Dim datetime As String

            For Each msgID In aMessageIDs
                Dim htmlElement = chatForm.webChat.Document.GetElementById(String.Format("c_{0}", msgID))
                bubbleHtml = htmlElement.InnerHtml
                innerText = String.Empty
                senderName = String.Empty
                datetime = String.Empty

                innerText = StringHelper.GetRegexValue(bubbleHtml, msgRegex, "msg")
                senderName = StringHelper.GetRegexValue(bubbleHtml, nameRegex, "name")
                datetime = StringHelper.ReplaceVBCRLF(StringHelper.GetRegexValue(bubbleHtml, timeRegex, "time"))

                ' Text bubbles are converted from their pre content. File bubbles, or bubbles
                ' without pre text, ask the chat form for details and use the file name from
                ' Content plus the description on a second line.
                If Not String.IsNullOrEmpty(innerText) AndAlso Not RegexHelper.IsFileMessage(bubbleHtml) Then
                    innerText = StringHelper.ReplaceVBCRLF(innerText)
                    innerText = StringHelper.ConvertHtmlToText(innerText)
                Else
                    Dim mg As SelectMessageArg = chatForm.GetSelectMessageDetails(htmlElement, False)
                    If mg IsNot Nothing AndAlso mg.IsFile AndAlso Not String.IsNullOrEmpty(mg.Content) Then
                        innerText = System.IO.Path.GetFileName(mg.Content)
                        If Not String.IsNullOrEmpty(mg.FileDescription) Then
                            innerText &= vbCrLf & mg.FileDescription
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(innerText) Then
                    ' Only the first collected entry falls back to the element's "un" and "tm"
                    ' attributes for a header. Later bubbles without a name span are appended
                    ' without one.
                    If String.IsNullOrEmpty(senderName) AndAlso strMsg.Length = 0 AndAlso Not String.IsNullOrEmpty(htmlElement.GetAttribute("un")) Then
                        senderName = htmlElement.GetAttribute("un")
                        datetime = Modcommon.ToFullDateTimeFormat(OM.Common.Modcommon.ToDateTime(htmlElement.GetAttribute("tm")))
                    End If
                    If Not String.IsNullOrEmpty(senderName) Then
                        If strMsg.Length > 0 Then
                            strMsg.Append(vbCrLf)
                        End If
                        strMsg.AppendFormat("{0}  {1}", senderName, datetime).Append(vbCrLf)
                    End If
                    strMsg.Append(innerText).Append(vbCrLf)
                End If
            Next

            ' Trims the trailing vbCrLf that every appended entry ends with.
            If strMsg.Length > 0 Then
                strMsg.Remove(strMsg.Length - 2, 2)
            End If
            FormatCopySelectedMessages = strMsg.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetViewLogDateHeaderBox(ByVal dt As Date) As String Implements IChatView.GetViewLogDateHeaderBox
        ' The count is whole calendar days from dt to today. Today gives 0, yesterday gives 1, and
        ' a future date is negative, so it falls to the day-and-month box. The leading sep div and
        ' the dd/MM/yyyy line come first in all three cases.
        Dim day As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        If day = 0 Then

            GetViewLogDateHeaderBox = "<div class='sep'></div>" + "<div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy") + "</div>" + "<div class=""logdate""><div class=""todaylogdateheader"">" + "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>" + "</div></div>"

        ElseIf day = 1 Then

            GetViewLogDateHeaderBox = "<div class='sep'></div>" + "<div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy") + "</div>" + "<div class=""logdate""><div class=""logdateheader"">" + "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>" + "</div></div>"

        Else

            GetViewLogDateHeaderBox = "<div class='sep'></div>" + "<div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy") + "</div>" + "<div class=""logdate""><div class=""logdateheader"">" + "<div class=""datebox""><span class=""datefont"">" + dt.ToString("dd") + "<br>" + "</span><span class=""monthfont"">" + OM.Common.Modcommon.ToDateHeaderFormat(dt) + "</span></div>" + "</div></div>"

        End If

    End Function

    ''' <summary>
    ''' Chooses boxes the same way as GetViewLogDateHeaderBox but returns only the box, with no
    ''' separator or full-date line. For example, a date three days ago shows its day number over
    ''' ToDateHeaderFormat's text.
    ''' </summary>
    Public Function GetViewLogSearchDateHeaderBox(ByVal dt As Date) As String Implements IChatView.GetViewLogSearchDateHeaderBox
        Dim day As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        If day = 0 Then

            GetViewLogSearchDateHeaderBox = "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"

        ElseIf day = 1 Then

            GetViewLogSearchDateHeaderBox = "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"

        Else

            GetViewLogSearchDateHeaderBox = "<div class=""datebox""><span class=""datefont"">" + dt.ToString("dd") + "<br>" + "</span><span class=""monthfont"">" + OM.Common.Modcommon.ToDateHeaderFormat(dt) + "</span></div>"

        End If

    End Function

#End Region

End Class
