' Builds the HTML fragments a chat view needs to show messages: the checkbox and click overlay for
' each message in multi-selection mode, a toolbar with forward, copy and close buttons, the
' workflow and API-sent badges, and date separators that group messages under relative labels.
' Each builder assembles markup with a StringBuilder or string concatenation. Its onclick handlers
' call page script functions, passing the chat key and message ID so the script can identify the
' target. When a builder fails it logs the exception through LogData and returns Nothing instead
' of throwing.
Imports System.Text
Imports OM
Imports OM.Common
Imports OM.app
Imports OM.OMDB.DTO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class BrowserHelper
    ''' <summary>
    ''' Both the id and the name of the checkbox are mschk_ followed by messageID, so two messages
    ''' with the same ID would produce duplicate element ids. Clicking the checkmark span, not the
    ''' input, calls togglemscbox with the chat key, the message ID and the event.
    ''' </summary>
    Public Shared Function GetMultiSelectionMessageHtml(xArg As ExtendsChatArgs, messageID As String) As String
        Try
            'multi selection message container start
            Dim msbody As New StringBuilder
            msbody.Append("<div class='msc-container'>")
            msbody.Append("<div class='custom-chkbox'>")
            msbody.Append("<div class='chkbox-container'>")
            msbody.AppendFormat("<input class='msc-box' name='mschk_{0}' id='mschk_{0}' type='checkbox'>", messageID)
            msbody.AppendFormat("<span class='checkmark' onclick=""togglemscbox('{0}', '{1}', event);""></span>", xArg.Key, messageID)
            msbody.Append("</div>")
            msbody.Append("</div>")
            msbody.Append("</div>")
            'multi selection message container end
            Return msbody.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each button pairs a normal image, chosen from two resource names by GetResourceImage and
    ''' GetTemplateValue, with a fixed hover image. Mouseover swaps in the hover image ({1}) and
    ''' mouseout restores the normal one ({0}).
    ''' </summary>
    Public Shared Function GetMultiSelectionMessageHeaderHtml(xArg As ExtendsChatArgs) As String
        Try
            'copy selected messages button
            Dim copyImage As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("copy_18", "copy2_18"), GetTemplateValue("copy_18.png", "copy2_18.png"))
            Dim copyImageAlt As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.copy_18_b, "copy_18_b.png")
            'forward selected messages button
            Dim forImage As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("forward_18", "forward2_18"), GetTemplateValue("forward_18.png", "forward2_18.png"))
            Dim forImageAlt As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_18_b, "forward_18_b.png")
            'close mutli selection message button
            Dim closeImage As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("close_18_light", "close_18_dark"), GetTemplateValue("close_18_light.png", "close_18_dark.png"))
            Dim closeImageAlt As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_18_red, "close_18_red.png")

            'message header start
            Dim msgHeader As New StringBuilder
            With msgHeader
                .Append("<div class='name-panel ms-msg-panel'>")
                .Append("<div class='name'></div>")
                .Append("<div class='chat-top-icons'>")

                ' The list order sets the button order: forward, copy, close. The Ctrl+F and
                ' Ctrl+C hints appear only in the image titles, next to labels localized by
                ' ChangeLanguageForText.
                .Append("<ul>")
                'forward selected message button
                .AppendFormat("<li class=""forward_messages"" onmouseover=""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""javascript: forwardselectedmessages('{2}');""><img title='{3} Ctrl+F' src='{0}' ></li>", forImage, forImageAlt, xArg.Key, ChangeLanguageForText("Forward Messages"))
                'copy selected message button
                .AppendFormat("<li class=""copy_messages"" onmouseover =""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""javascript: copyselectedmessages('{2}');""><img title='{3} Ctrl+C' src='{0}'></li>", copyImage, copyImageAlt, xArg.Key, ChangeLanguageForText("Copy Messages"))
                'close mutli selection message button
                .AppendFormat("<li onmouseover =""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""closemultiselectmessages('{2}');""><img title='{3}' src='{0}'></li>", closeImage, closeImageAlt, xArg.Key, ChangeLanguageForText("Close"))
                .Append("</ul>")

                .Append("</div>")
                .Append("</div>")
            End With
            'message header end

            Return msgHeader.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing xArg returns an empty string here. In the other builders, a Nothing xArg throws on
    ''' xArg.Key, is caught and logged, and the builder returns Nothing.
    ''' </summary>
    Public Shared Function GetExtraMessageHtml(xArg As ExtendsChatArgs, messageID As String) As String
        Try
            If xArg Is Nothing Then Return String.Empty
            Dim msgItem As New StringBuilder
            'overlap script start
            msgItem.AppendFormat("<div class='ms-overlap' onclick=""togglemscbox('{0}', '{1}', event);""></div>", xArg.Key, messageID)
            'overlap script end
            Return msgItem.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function GetWorkflowHtml() As String
        Try
            Dim workflowIcon As Image = My.Resources.workflow_coll

            ' Assigning to the function name sets the return value. If an exception is raised
            ' before this assignment finishes, the function returns Nothing.
            GetWorkflowHtml = "<div class='workflow'>" +
                              "<img src='" & HtmlHelper.EmbedImageToSourcePath(workflowIcon, "workflow_coll_v3.png") & "' title='" & ChangeLanguageForText("Workflow") & "' />" +
                              "</div>"

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetApiMessageHtml() As String
        Try
            ' The localized phrase becomes the text passed to the shared API icon builder.
            Dim ipCtx As String = ChangeLanguageForText("Sent via API")
            Return OM.Common.HtmlHelper.GetApiMessageIconHtml(ipCtx)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Maps a date to a group label by testing in order: Today, Yesterday, This Week, Last Week,
    ''' This Month, and otherwise month and year. The first match wins, so a date last week that is
    ''' also in this month is labeled Last Week. A future date fails every check, because each range
    ''' ends at today, and falls through to the month-and-year format.
    ''' </summary>
    Public Shared Function GetClassifyHeaderName(givenDate As DateTime) As String
        Try

            Dim today As DateTime = DateTime.Today
            Dim yesterday As DateTime = today.AddDays(-1)

            ' Counts days back to Monday, since DayOfWeek numbers Sunday as 0. Sunday gives
            ' (0-1+7) Mod 7 = 6, so the week starts six days earlier. Wednesday gives (3-1+7) Mod
            ' 7 = 2.
            Dim daysToSubtract As Integer = (CInt(today.DayOfWeek) - 1 + 7) Mod 7
            Dim thisWeekStart As DateTime = today.AddDays(-daysToSubtract)
            Dim lastWeekStart As DateTime = thisWeekStart.AddDays(-7)
            Dim lastWeekEnd As DateTime = thisWeekStart.AddDays(-1)

            Dim thisMonthStart As DateTime = New DateTime(today.Year, today.Month, 1)
            Dim lastMonthStart As DateTime = thisMonthStart.AddMonths(-1)

            Dim thisYearStart As DateTime = New DateTime(today.Year, 1, 1)
            Dim lastYearStart As DateTime = New DateTime(today.Year - 1, 1, 1)
            Dim lastYearEnd As DateTime = thisYearStart.AddDays(-1)



            If givenDate.Date = today Then
                Return ChangeLanguageForText("Today")
            End If

            ' Yesterday is tested before the week ranges, so on a Monday the previous Sunday is
            ' labeled Yesterday rather than Last Week.
            If givenDate.Date = yesterday Then
                Return ChangeLanguageForText("Yesterday")
            End If

            If givenDate.Date >= thisWeekStart AndAlso givenDate.Date <= today Then
                Return ChangeLanguageForText("This Week")
            End If

            ' Last week runs from the Monday seven days before thisWeekStart through the Sunday
            ' just before thisWeekStart.
            If givenDate.Date >= lastWeekStart AndAlso givenDate.Date <= lastWeekEnd Then
                Return ChangeLanguageForText("Last Week")
            End If

            If givenDate.Date >= thisMonthStart AndAlso givenDate.Date <= today Then
                Return ChangeLanguageForText("This Month")
            End If
            ' MMMM yyyy uses the current culture, so under English a date in an earlier month
            ' gives the full month name and four-digit year.
            Return givenDate.ToString("MMMM yyyy")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The dt attribute carries the FormatDate string, while the visible text is the group label.
    ''' String.Format renders a Nothing label as an empty span. This method has no Try block, so an
    ''' exception from FormatDate reaches the caller.
    ''' </summary>
    Public Shared Function GetClassifyDateHeaderBox(dt As Date) As String
        Dim tdt As String = StringHelper.FormatDate(dt)
        Return String.Format("<div class=""dashedline"" dt='{1}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">{0}</span></div></div></div><div class='sep'></div>",
                         GetClassifyHeaderName(dt), tdt)
    End Function
End Class
