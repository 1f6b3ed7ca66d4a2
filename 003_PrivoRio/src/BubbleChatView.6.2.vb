' Builds the HTML and plain text that the bubble chat view hands out: file description blocks,
' copied text of chat messages, and date header boxes for the log. Both copy functions pull the
' pre body, the sender name span and the time span out of message HTML with the same regexes. They
' write a "name  time" header line followed by the message line, each ending in vbCrLf, and cut
' the final vbCrLf at the end. Errors are logged through Func.LogData, and the caller gets
' whatever was built before the failure, or Nothing.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports OM.Common
Imports OMServices

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' True only when the trimmed class starts with "message" plus a space, so "message" alone or
    ''' "messages x" gives False. Null or empty gives False.
    ''' </summary>
    Private Function ClassContains(ByVal className As String) As Boolean
        Try
            If String.IsNullOrEmpty(className) Then Return False

            Return className.Trim.StartsWith("message ")
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' An empty or null description gives String.Empty, not an empty div. Otherwise the text passes
    ''' through four StringHelper transforms in this order and is then wrapped in a pre inside the
    ''' file-description div.
    ''' </summary>
    Public Function GetFileDescriptionHtml(description As String) As String Implements IChatView.GetFileDescriptionHtml
        Dim html As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(description) Then
                description = StringHelper.ReplaceMessageForDisplay(description)
                description = StringHelper.ReplaceLTamp(description)
                description = StringHelper.ReplaceGTamp(description)
                description = StringHelper.RemoveHighlightSpanTag(description)
                html = String.Format("<div class='file-description'><pre>{0}</pre></div>", description)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return html
    End Function

    ''' <summary>
    ''' Gives the description the width of the file block it sits under. If fileHtml contains
    ''' "small_file big_file" and width='240', the div gets style='width:240px;'. In every other
    ''' case the unstyled HTML from GetFileDescriptionHtml is returned.
    ''' </summary>
    Private Function GetFileDescriptionHtmlForBubble(description As String, fileHtml As String) As String
        Dim html As String = GetFileDescriptionHtml(description)

        Try
            If String.IsNullOrEmpty(html) Then Return html
            If String.IsNullOrEmpty(fileHtml) Then Return html

            If Not fileHtml.Contains("small_file big_file") Then Return html

            ' Regex.Match takes only the first width attribute in fileHtml.
            Dim mHtmlWidth As Match = Regex.Match(fileHtml, "width='(\d+)'")

            If Not mHtmlWidth.Success Then Return html

            Dim width As String = mHtmlWidth.Groups(1).Value

            html = html.Replace("<div class='file-description'>", "<div class='file-description' style='width:" & width & "px;'>")
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return html
    End Function

    ''' <summary>
    ''' If the HTML cannot be parsed into messages, the txtMsg passed in is returned, trimmed.
    ''' </summary>
    Public Function FormatCopyMessage(ByVal htmlMsg As String, ByVal txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Dim PreviousMessageName, PreviousMessageTime As String

        Try
            ' Strings.Split compares case-sensitively by default, so only this exact uppercase
            ' separator form splits the HTML into message chunks.
            Dim messages() As String = Split(htmlMsg, "<DIV class=""sep""></DIV>")
            Dim regexName As String = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"

            ' A single chunk with no name span is treated as a bare fragment. Text is derived from
            ' it only when it holds HTML tags.
            If messages.Count < 2 AndAlso Not RegexHelper.RegexMatch(regexName, htmlMsg) Then
                If RegexHelper.CheckForHTMLTag(htmlMsg) Then
                    ' Img tags are kept while html emoji become symbols and are only then removed,
                    ' so emoji survive as characters. After that, emoji codes, then GT, LT and BR
                    ' entities are converted.
                    txtMsg = RegexHelper.RemoveImgTag(RegexHelper.RemoveAllExceptImgTag(htmlMsg).
                        ReplaceHtmlEmojiToSymbol()).
                        ReplaceEmojiCodeToUniCode().
                        ReplaceGTamp().
                        ReplaceLTamp().
                        ReplaceBRamp()
                End If
            Else
                Dim SnT As New Text.StringBuilder()
                Dim regexMsg As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
                Dim regexTime As String = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
                Dim msg, name, atime As String

                ' A chunk with a name but no pre body only stores its name and time for the next
                ' chunk. For example, chunk A holds name "X" and time "10:00" but no pre, and
                ' chunk B holds "hi" with no name. The output is then "X  10:00", vbCrLf, "hi".
                For Each source As String In messages
                    msg = String.Empty
                    name = String.Empty
                    atime = String.Empty

                    msg = StringHelper.GetRegexValue(source, regexMsg, "msg")
                    name = StringHelper.GetRegexValue(source, regexName, "name")
                    atime = StringHelper.GetRegexValue(source, regexTime, "time").ReplaceVBCRLF()

                    If Not String.IsNullOrEmpty(msg) Then
                        msg = msg.ReplaceVBCRLF.ConvertHtmlToText

                    End If
                    If Not String.IsNullOrEmpty(msg) Then
                        If String.IsNullOrEmpty(name) Then
                            name = PreviousMessageName
                            atime = PreviousMessageTime
                        End If
                        ' With no name and nothing carried over, the message is appended under the
                        ' previous header without a new header line.
                        If Not String.IsNullOrEmpty(name) Then
                            If SnT.Length > 0 Then SnT.Append(vbCrLf)
                            SnT.AppendFormat("{0}  {1}", name, atime).Append(vbCrLf)
                        End If
                        SnT.Append(msg).Append(vbCrLf)
                        ' Cleared so a carried name heads at most one following message.
                        PreviousMessageName = String.Empty
                        PreviousMessageTime = String.Empty
                    Else
                        If Not String.IsNullOrEmpty(name) Then
                            PreviousMessageName = name
                            PreviousMessageTime = atime
                        End If
                    End If
                Next

                If SnT.Length > 0 Then
                    ' Each message ends with vbCrLf, so the last two characters are always that
                    ' trailing break.
                    SnT.Remove(SnT.Length - 2, 2)
                    txtMsg = SnT.ToString()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        If Not txtMsg Is Nothing Then txtMsg = txtMsg.Trim

        Return txtMsg
    End Function

    ''' <summary>
    ''' Each id is looked up as element "c_" plus the id in the chat browser document. An id with no
    ''' element throws, and the Catch then leaves the function returning Nothing.
    ''' </summary>
    Public Function FormatCopySelectedMessages(chatForm As ChatMaster, aMessageIDs() As String) As String Implements IChatView.FormatCopySelectedMessages
        Try
            Dim SnT As New Text.StringBuilder()
            Dim regexMsg As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim regexName As String = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim regexTime As String = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim msg, name, atime, src As String
            Dim msgObjC As HtmlElement
            Dim selectMessageArg As SelectMessageArg

            For Each messageid As String In aMessageIDs
                msgObjC = chatForm.webChat.Document.GetElementById(String.Format("c_{0}", messageid))
                src = msgObjC.InnerHtml

                msg = String.Empty
                name = String.Empty
                atime = String.Empty

                msg = StringHelper.GetRegexValue(src, regexMsg, "msg")
                name = StringHelper.GetRegexValue(src, regexName, "name")
                atime = StringHelper.GetRegexValue(src, regexTime, "time").ReplaceVBCRLF()

                ' An empty body or a file message takes its text from GetSelectMessageDetails. For
                ' example, Content "C:\docs\a.pdf" becomes "a.pdf", with any file description on
                ' the next line.
                If (Not String.IsNullOrEmpty(msg)) AndAlso (Not RegexHelper.IsFileMessage(src)) Then
                    msg = msg.ReplaceVBCRLF.ConvertHtmlToText
                Else
                    selectMessageArg = chatForm.GetSelectMessageDetails(msgObjC, False)

                    If Not selectMessageArg Is Nothing Then
                        If selectMessageArg.IsFile AndAlso Not String.IsNullOrEmpty(selectMessageArg.Content) Then
                            msg = System.IO.Path.GetFileName(selectMessageArg.Content)

                            If Not String.IsNullOrEmpty(selectMessageArg.FileDescription) Then
                                msg += vbCrLf & selectMessageArg.FileDescription
                            End If
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(msg) Then

                    ' Only the first output message falls back to the element's "un" and "tm"
                    ' attributes. Later messages without a name continue under the earlier header.
                    If String.IsNullOrEmpty(name) AndAlso SnT.Length = 0 Then
                        If Not String.IsNullOrEmpty(msgObjC.GetAttribute("un")) Then
                            name = msgObjC.GetAttribute("un")
                            atime = Modcommon.ToFullDateTimeFormat(OM.Common.Modcommon.ToDateTime(msgObjC.GetAttribute("tm")))
                        End If
                    End If

                    If Not String.IsNullOrEmpty(name) Then
                        If SnT.Length > 0 Then SnT.Append(vbCrLf)
                        SnT.AppendFormat("{0}  {1}", name, atime).Append(vbCrLf)
                    End If

                    SnT.Append(msg).Append(vbCrLf)
                End If
            Next

            If SnT.Length > 0 Then
                ' Drops the final vbCrLf added after the last message.
                SnT.Remove(SnT.Length - 2, 2)
            End If

            Return SnT.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The day difference selects the box: 0 gives Today, 1 gives Yesterday, and any other value,
    ''' including negative ones for future dates, shows the day number and the month header. Each
    ''' variant starts with a sep div and a dd/MM/yyyy line.
    ''' </summary>
    Public Function GetViewLogDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogDateHeaderBox
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") &
                    "</div>" & "<div class=""logdate""><div class=""todaylogdateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div>"
            Case 1
                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") &
                    "</div>" & "<div class=""logdate""><div class=""logdateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div>"
            Case Else
                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") &
                    "</div>" & "<div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") _
                    & "<br></span><span class=""monthfont"">" & OM.Common.Modcommon.ToDateHeaderFormat(dt) & "</span></div></div></div>"
        End Select
    End Function

    ''' <summary>
    ''' Uses the same day-difference choice as GetViewLogDateHeaderBox but returns only the inner
    ''' box, without the separator or the dd/MM/yyyy line.
    ''' </summary>
    Public Function GetViewLogSearchDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogSearchDateHeaderBox
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"
            Case 1
                Return "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"
            Case Else
                Return "<div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") _
                    & "<br></span><span class=""monthfont"">" & OM.Common.Modcommon.ToDateHeaderFormat(dt) & "</span></div>"
        End Select
    End Function
End Class
