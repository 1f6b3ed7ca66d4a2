Imports System.Text
Imports OM.Common.Modcommon
Imports OM.OMDB
Imports OM.Plugin

Public Class BubbleChatView
    Implements IChatView

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the CSS from BubbleChatViewCSS.GetMainCSS; Concat with a single argument just
    ''' returns that string.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatView.GetStyles
        Return String.Concat(BubbleChatViewCSS.GetMainCSS())
    End Function

    ''' <summary>
    ''' Rebuilds plain text from rendered chat HTML by splitting it into rows at the separator div.
    ''' Each row adds its sender name and time as a header line, followed by its message text. If
    ''' nothing is extracted, or an error is logged, the passed txtMsg is returned trimmed, and a
    ''' Nothing txtMsg stays Nothing.
    ''' </summary>
    Public Function FormatCopyMessage(ByVal htmlMsg As String, ByVal txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Try
            Dim htmlRows() As String = Split(htmlMsg, "<DIV class=""sep""></DIV>")
            Dim namePattern As String = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim copyText As New System.Text.StringBuilder
            Dim msgPattern As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*))<\/pre>"
            Dim timePattern As String = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim prevName, prevTime, html, msg, sname, stime As String
            prevName = String.Empty : prevTime = String.Empty
            For Each html In htmlRows
                msg = String.Empty
                sname = String.Empty
                stime = String.Empty
                ' Text inside a pre element is stripped of markup; rows without one fall back to
                ' FormatMessageRow.
                msg = GetRegexValue(html, msgPattern, "msg").Trim
                If Not String.IsNullOrEmpty(msg) Then
                    msg = StripHtmlToPlainText(msg).Trim
                Else
                    msg = FormatMessageRow(html)
                End If
                sname = System.Net.WebUtility.HtmlDecode(GetRegexValue(html, namePattern, "name"))
                stime = ReplaceVBCRLF(GetRegexValue(html, timePattern, "time"))
                ' A row with a name but no message only stores its name and time, and the next row
                ' that has a message but no name takes them as its header. For example, a header
                ' row "Obo" at 10:00 followed by a row holding only "hi" yields "Obo  10:00" and
                ' then "hi".
                If Not String.IsNullOrEmpty(msg) Then
                    If String.IsNullOrEmpty(sname) Then
                        sname = prevName : stime = prevTime
                    End If
                    If Not String.IsNullOrEmpty(sname) Then
                        ' Each entry after the first is preceded by a blank line.
                        If copyText.Length > 0 Then copyText.Append(vbCrLf)
                        copyText.AppendFormat("{0}  {1}", sname, stime).Append(vbCrLf)
                    End If
                    copyText.Append(msg).Append(vbCrLf)
                    prevName = String.Empty : prevTime = String.Empty
                ElseIf Not String.IsNullOrEmpty(sname) Then
                    prevName = sname : prevTime = stime
                End If
            Next
            ' Drops the last two characters, which are the vbCrLf appended after the final
            ' message.
            If copyText.Length > 0 Then copyText.Remove(copyText.Length - 2, 2) : txtMsg = copyText.ToString()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        If Not txtMsg Is Nothing Then txtMsg = txtMsg.Trim
        Return txtMsg
    End Function

    Public Function GetMessageCSS(ByVal displayName As String) As String Implements IChatView.GetMessageCSS
        ' A display name equal to the current user's gets the my-message class; every other name,
        ' including an empty one, gets other-message.
        If displayName = OM.User.UserServices.GetCurrentUserDisplayName Then
            GetMessageCSS = "message my-message"
        Else
            GetMessageCSS = "message other-message"
        End If
    End Function

    ''' <summary>
    ''' Returns the HTML for one chat bubble followed by a separator div, or Nothing if building it
    ''' throws, because the error is only logged.
    ''' </summary>
    Public Function GetMessageHTML(chatForm As OboChat, ByVal message As String, Optional ByVal isMyHtml As Boolean = True,
                                Optional ByVal chatName As String = "", Optional ByVal css As String = "",
                                Optional ByVal isTemp As Boolean = False, Optional ByVal dataMsg As OboDataMessageMaster = Nothing,
                                Optional ByVal messageID As String = "", Optional ByVal messageDate As Date = #1/1/1900#, Optional ByVal isMarkdown As Boolean = False) As Object Implements IChatView.GetMessageHTML
        Try
            Dim itmStr As New StringBuilder
            Dim isMore, isError As Boolean
            If Not dataMsg Is Nothing Then
                isMore = OM.Common.Func.CStrToBoolean(dataMsg.m)
                isError = OM.Common.Func.CStrToBoolean(dataMsg.e)
            End If
            ' 1/1/1900 is the default for an omitted date, so any date in year 1900 is replaced
            ' with the current time.
            If messageDate.Year = 1900 Then messageDate = Now()
            With itmStr
                ' The css argument is inserted with no separator after the error class, so it
                ' needs its own leading space. For example, my-message with no error, css " wide",
                ' id 42 and markdown give id c_42 and class "message my-message wide md-formatted
                ' edge-free".
                .AppendFormat("<div id='c_{3}' class='message {0}{1}{2}{4} edge-free'>", IIf(isMyHtml = True, "my-message", "other-message"),
                    IIf(isError = True, " error", ""), css, messageID, IIf(isMarkdown = True, " md-formatted", ""))
                ' Temporary messages skip the name header and the pre wrapper, so the message
                ' markup is written bare.
                If isTemp = False Then
                    .Append(GetNameHtml(isMyHtml, chatName, messageDate))
                    .Append("<pre>")
                End If
                .Append(message)
                If isTemp = False Then .Append("</pre>")
                If isMore Then .Append(chatForm.GetMoreHtml())
                ' Sources appear only on messages that are not errors, and the x field takes
                ' precedence over the s field.
                If Not dataMsg Is Nothing AndAlso isError = False Then
                    If Not dataMsg.x Is Nothing Then
                        .Append(chatForm.GetSourceHtml(dataMsg))
                    ElseIf Not String.IsNullOrEmpty(dataMsg.s) Then
                        .Append(chatForm.GetOldSourceHtml(dataMsg))
                    End If
                End If
                .Append("</div>")
                .Append("<div class='sep'></div>")
            End With
            GetMessageHTML = itmStr.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetNameHtml(ByVal isMyChat As Boolean, ByVal chatName As String, ByVal dt As Date) As String
        ' The current user's header is right-aligned with the time before the name. Other senders
        ' show the name first and default to "Obo" when chatName is empty. Names are HTML-encoded;
        ' times are not.
        If isMyChat Then
            GetNameHtml = "<div class='message-data align-right'> &nbsp; <span class='message-data-time'>" & ToFullDateTimeFormat(dt) & "</span> &nbsp; <span class='message-data-name'>" & System.Net.WebUtility.HtmlEncode(OM.User.UserServices.GetCurrentUserDisplayName()) & "</span> </div>"
        Else
            If String.IsNullOrEmpty(chatName) Then chatName = "Obo"
            GetNameHtml = "<div class='message-data'><span class='message-data-name'>" & System.Net.WebUtility.HtmlEncode(chatName) & "</span> &nbsp; <span class='message-data-time'>" & ToFullDateTimeFormat(dt) & "</span></div>"
        End If
    End Function

    ''' <summary>
    ''' Renders a match-log bubble, always as another sender's message, with one row per entry in
    ''' matchLogs.r; returns Nothing if building it throws.
    ''' </summary>
    Public Function GetMatchLogHTML(chatForm As OboChat, matchLogs As OboMatchLogDetails, Optional ByVal chatName As String = "",
                             Optional ByVal css As String = "", Optional ByVal messageID As String = "",
                             Optional ByVal messageDate As Date = #1/1/1900#) As Object Implements IChatView.GetMatchLogHTML
        Try
            Dim itmStr As New StringBuilder
            Dim isMore, isError As Boolean
            If Not matchLogs Is Nothing Then
                isMore = OM.Common.Func.CStrToBoolean(matchLogs.m)
                isError = OM.Common.Func.CStrToBoolean(matchLogs.error)
            End If
            If messageDate.Year = 1900 Then messageDate = Now()
            With itmStr
                .AppendFormat("<div id='c_{2}' class='message other-message edge-free match-log {0}{1}'>", IIf(isError = True, " error", ""), css, messageID)
                .Append(GetNameHtml(False, chatName, messageDate))
                If Not matchLogs Is Nothing Then
                    If Not matchLogs.r Is Nothing Then
                        Dim dt As Date
                        ' Each row shows the entry's m content and the view markup built from i
                        ' and d, then shows d parsed as a date in local time.
                        For Each it In matchLogs.r
                            .Append("<div class='msg-row'>")
                            .AppendFormat("<div class='msg_content'>{0}</div>", it.m)
                            .Append(chatForm.GetViewHtml(it.i, it.d))
                            dt = Plugin.Func.ConvertDateString(it.d).ToLocalTime
                            .AppendFormat("<span class='msg-time'>{0}</span>", Plugin.Func.ToShortDateTimeFormat(dt))
                            .Append("</div>")
                        Next
                    End If
                End If
                ' The more link is appended after all rows, inside the bubble.
                If isMore Then .Append(chatForm.GetMoreHtml())
                .Append("</div>")
                .Append("<div class='sep'></div>")
            End With
            GetMatchLogHTML = itmStr.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
End Class
