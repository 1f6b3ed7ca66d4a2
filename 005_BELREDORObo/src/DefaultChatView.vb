Imports System.Text
Imports System.Text.RegularExpressions

Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Plugin
Imports OM.Plugin.PluginCallbackHost
Imports System.IO
Imports System.Net

''' <summary>
''' Chat view that builds the HTML fragments for ordinary messages and match-log messages, picks the
''' bubble side for a sender, and turns copied message HTML back into plain text.
''' </summary>
Public Class DefaultChatView
    Implements IChatView

    ''' <summary>
    ''' The stylesheet comes from DefaultChatViewCSS.GetMainCSS and is returned as a single string.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatView.GetStyles
        Return String.Concat(DefaultChatViewCSS.GetMainCSS())
    End Function

    ''' <summary>
    ''' Splits the copied HTML at separator divs, so each piece holds either a name/time header or a
    ''' message body. A header with no body is held as pending and attached to the next piece that
    ''' has text. Each block is written as "Name  Time", a line break, then the message, with a
    ''' blank line between blocks. For example, pieces for a header "A", "10:00" and a body "hi"
    ''' give "A  10:00" CRLF "hi", if the header piece yields no text of its own. On any exception
    ''' the error is logged and the passed-in txtMsg is returned instead.
    ''' </summary>
    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Try
            Dim msgs = Split(htmlMsg, "<DIV class=""sep""></DIV>")
            ' The msg group is greedy, so it runs to the last closing pre in the piece.
            Dim patternMsg As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*))<\/pre>"
            ' Matches the spans written by GetNameHtml for the current user or another sender; the
            ' class value may appear with or without double quotes.
            Dim patternName As String = "<span\s*class=""?(currentusernickname|nickname)""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim sb As New StringBuilder
            Dim patternTime As String = "<span\s*class=""?msg_time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim tempname As String = String.Empty
            Dim tempTime As String = String.Empty
            For Each msg As String In msgs
                Dim currentMessage As String = String.Empty
                Dim currentName As String = String.Empty
                Dim currentTime As String = String.Empty

                ' Body text comes from the pre element when there is one; otherwise
                ' FormatMessageRow works on the whole piece.
                currentMessage = GetRegexValue(msg, patternMsg, "msg").Trim()
                If String.IsNullOrEmpty(currentMessage) Then
                    currentMessage = FormatMessageRow(msg)
                Else
                    currentMessage = StripHtmlToPlainText(currentMessage).Trim()
                End If

                currentName = GetRegexValue(msg, patternName, "name")
                currentTime = ReplaceVBCRLF(GetRegexValue(msg, patternTime, "time"))

                If Not String.IsNullOrEmpty(currentMessage) Then
                    'message
                    If String.IsNullOrEmpty(currentName) Then
                        currentName = tempname
                        currentTime = tempTime
                    End If
                    ' With no name at all, the message text is written without a header line.
                    If Not String.IsNullOrEmpty(currentName) Then
                        currentName = currentName.Trim().Replace(vbCrLf, "")
                        currentTime = currentTime.Trim().Replace(vbCrLf, "")
                        ' Puts an extra line break before each header after the first, which
                        ' leaves a blank line between blocks.
                        If sb.Length > 0 Then
                            sb.Append(vbCrLf)
                        End If
                        sb.AppendFormat("{0}  {1}", currentName, currentTime).Append(vbCrLf)
                    End If
                    sb.Append(currentMessage).Append(vbCrLf)
                    ' Clears the pending header once a message has used it, so it is not repeated
                    ' on later pieces.
                    tempname = String.Empty
                    tempTime = String.Empty
                Else
                    'not message
                    If Not String.IsNullOrEmpty(currentName) Then
                        tempname = currentName 'keep in temporary 
                        tempTime = currentTime
                    End If
                End If
            Next
            If sb.Length > 0 Then
                ' Each block ends with a CRLF, so dropping the last two characters removes the
                ' trailing line break.
                sb.Remove(sb.Length - 2, 2)
                txtMsg = sb.ToString()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' A Nothing txtMsg stays Nothing; otherwise surrounding whitespace is removed.
        If txtMsg IsNot Nothing Then txtMsg = txtMsg.Trim()
        Return txtMsg
    End Function

    Public Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        Dim chatClass As String
        ' Side is chosen by comparing the display name with the current user's, so another sender
        ' who has the same display name also lands on the my-message side.
        If displayName = User.UserServices.GetCurrentUserDisplayName() Then
            chatClass = "my-message"
        Else
            chatClass = "other-message"
        End If
        Return chatClass
    End Function

    ''' <summary>
    ''' Builds one message as a header, separator, read bullet, body div and closing separator; the
    ''' trailing separator is what FormatCopyMessage splits on. The message is inserted as given, as
    ''' HTML. Temporary messages skip both the bullet and the pre wrapper. On failure the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Public Function GetMessageHTML(chatForm As OboChat, message As String, Optional isMyHTML As Boolean = True, Optional chatName As String = "",
       Optional css As String = "", Optional isTemp As Boolean = False, Optional dataMsg As OboDataMessageMaster = Nothing, Optional messageID As String = "",
       Optional messageDate As Date = #1/1/1900#, Optional isMarkdown As Boolean = False) As Object Implements IChatView.GetMessageHTML
        Try
            Dim result As New StringBuilder
            Dim more As Boolean
            Dim hasError As Boolean
            ' Without dataMsg, both the "show more" flag and the error flag stay False.
            If dataMsg IsNot Nothing Then
                more = CStrToBoolean(dataMsg.m)
                hasError = CStrToBoolean(dataMsg.e)
            End If

            ' Year 1900 matches the optional parameter's default and means no date was passed, so
            ' the current time is shown.
            If messageDate.Year = 1900 Then
                messageDate = Now()
            End If

            With result
                .Append(GetNameHtml(isMyHTML, chatName, messageDate))
                .Append("<div class='sep'></div>")

                If Not isTemp Then
                    .Append(GetBulletMessage(messageID))
                End If

                ' Example: hasError True, css "x", id "7", isMyHTML False and isMarkdown True give
                ' class "msg_body other-message  error x md-formatted" on the div with id c_7.
                .AppendFormat("<div id='c_{2}' class='msg_body {3} {0} {1}{4}'>", If(hasError, " error", ""), css, messageID, If(isMyHTML, "my-message", "other-message"), If(isMarkdown, " md-formatted", ""))

                If Not isTemp Then
                    .Append("<pre>")
                End If
                'html
                .Append(message)

                If Not isTemp Then
                    .Append("</pre>")
                End If

                If more Then
                    'show slider "show more"
                    .Append(chatForm.GetMoreHtml())
                End If

                ' Attachments are skipped on error, and view data in x takes precedence over a
                ' file source in s.
                If dataMsg IsNot Nothing AndAlso Not hasError Then
                    'show data (maybe attachment/view)
                    If dataMsg.x IsNot Nothing Then
                        'View Data
                        .Append(chatForm.GetSourceHtml(dataMsg))
                    ElseIf Not String.IsNullOrEmpty(dataMsg.s) Then
                        'old : file attachment
                        .Append(chatForm.GetOldSourceHtml(dataMsg))
                    End If
                End If

                .Append("</div>")
                .Append("<div class='sep'></div>")
            End With
            Return result.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' For my own messages, the name comes from the user service, not from chatName. Both names are
    ''' HTML-encoded, and the span classes are the ones FormatCopyMessage searches for.
    ''' </summary>
    Private Function GetNameHtml(isMyChat As Boolean, chatName As String, dt As Date) As String
        Dim result As New StringBuilder
        With result
            .Append("<div class='nloading'>")
            If isMyChat Then
                .AppendFormat("<span class='currentusernickname'>{0}</span> ", WebUtility.HtmlEncode(User.UserServices.GetCurrentUserDisplayName()))
            Else
                .AppendFormat("<span class='nickname'>{0}</span>", WebUtility.HtmlEncode(chatName))
            End If
            .AppendFormat("<span class='msg_time'>{0}</span>", ToFullDateTimeFormat(dt))
            .Append("</div>")
        End With
        Return result.ToString
    End Function

    ''' <summary>
    ''' Element ids are prefixed be_ and b_ followed by messageID; the callers here pass only the
    ''' ID, so class and style stay empty.
    ''' </summary>
    Private Function GetBulletMessage(messageID As String, Optional bulletClass As String = "", Optional bulletStyle As String = "") As String
        Dim bulletLink As String = ModCommon.PLUGIN_HOST.GetEmbedImageToSourcePath("bullets12_n3", "bullets134.png")
        Dim bulletImg As String = "read"
        Dim bullet As String = String.Format("<img src=""{0}"" class='{1}' />", bulletLink, bulletImg)

        Return String.Format("<div id='be_{0}' class='bubble-emotion'><span id='b_{0}' class='bullet {2}' style='{3}'>{1}</span></div>", messageID, bullet, bulletClass, bulletStyle)
    End Function

    ''' <summary>
    ''' Builds a match-log message that is always drawn on the other sender's side, with one msg-row
    ''' per entry in matchLogs.r. Each row's m is inserted as HTML. The date and failure handling
    ''' match GetMessageHTML, and with no matchLogs the body div is empty.
    ''' </summary>
    Public Function GetMatchLogHTML(chatForm As OboChat, matchLogs As OboMatchLogDetails, Optional chatName As String = "", Optional css As String = "", Optional messageID As String = "", Optional messageDate As Date = #1/1/1900#) As Object Implements IChatView.GetMatchLogHTML
        Try
            Dim result As New StringBuilder
            Dim more As Boolean
            Dim hasError As Boolean
            If matchLogs IsNot Nothing Then
                more = CStrToBoolean(matchLogs.m)
                hasError = CStrToBoolean(matchLogs.error)
            End If

            If messageDate.Year = 1900 Then
                messageDate = Now()
            End If

            With result
                .Append(GetNameHtml(False, chatName, messageDate))
                .Append("<div class='sep'></div>")

                .Append(GetBulletMessage(messageID))

                .AppendFormat("<div id='c_{2}' class='msg_body match-log {0}{1}'>", IIf(hasError, " error", ""), css, messageID)

                If matchLogs IsNot Nothing Then
                    For Each row As OboMatchLogArgs In matchLogs.r
                        .Append("<div class='msg-row'>")
                        .AppendFormat("<div class='msg_content'>{0}</div>", row.m)
                        .Append(chatForm.GetViewHtml(row.i, row.d))
                        ' The raw row.d string goes to GetViewHtml unchanged, while the displayed
                        ' time is parsed from it and converted to local time.
                        Dim date_local As Date = Plugin.Func.ConvertDateString(row.d).ToLocalTime()
                        .AppendFormat("<span class='msg-time'>{0}</span>", Plugin.Func.ToShortDateTimeFormat(date_local))
                        .Append("</div>")
                    Next
                End If

                If more Then
                    'show slider "show more"
                    .Append(chatForm.GetMoreHtml())
                End If

                .Append("</div>")
                .Append("<div class='sep'></div>")

            End With
            Return result.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
End Class
