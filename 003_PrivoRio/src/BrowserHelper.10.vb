' Builds HTML fragments for a chat view: a checkbox for each message in multi-select mode, a
' toolbar header with forward, copy and close actions, a clickable overlay, a workflow icon and
' date-group headers. Each builder appends markup to a StringBuilder, embeds images as source
' paths, and wires click handlers to script functions using xArg.Key and the message id. Any
' exception is logged and Nothing is returned in place of markup. The date header takes its label
' from GetClassifyHeaderName, which sorts a date into a relative bucket or a month-and-year name.
Imports System.Text
Imports Newtonsoft.Json
Imports OM.ChatCommands
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DAO

Partial Public Class BrowserHelper

    ' Given the multi-select message 
    Public Shared Function GetMultiSelectionMessageHtml(xArg As ExtendsChatArgs, messageID As String) As String
        ' Builds a checkbox with a clickable checkmark for one message; a failure is logged and
        ' gives Nothing.
        Try

            Dim html As New StringBuilder

            html.Append("<div class='msc-container'>")
            html.Append("<div class='custom-chkbox'>")
            html.Append("<div class='chkbox-container'>")

            ' The name and id are both "mschk_" plus messageID, so each message id must be unique
            ' within the page.
            html.AppendFormat("<input class='msc-box' name='mschk_{0}' id='mschk_{0}' type='checkbox'>", messageID)
            ' The checkmark passes the same key and message id to togglemscbox as the overlay from
            ' GetExtraMessageHtml, so clicks on either one reach the same toggle.
            html.AppendFormat("<span class='checkmark' onclick=""togglemscbox('{0}', '{1}', event);""></span>", xArg.Key, messageID)

            html.Append("</div>")
            html.Append("</div>")
            html.Append("</div>")

            Return html.ToString()
        Catch ex As Exception
            Func.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetMultiSelectionMessageHeaderHtml(xArg As ExtendsChatArgs) As String

        Try

            ' Each action has a normal image and a hover image. The variant pairs given to
            ' GetResourceImage and GetTemplateValue are in the same order, so the chosen image and
            ' its file name stay matched.
            Dim copyImage As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("copy_18", "copy2_18"), Modcommon.GetTemplateValue("copy_18.png", "copy2_18.png"))
            Dim copyOverImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.copy_18_b, "copy_18_b.png")

            Dim forwardImage As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("forward_18", "forward2_18"), Modcommon.GetTemplateValue("forward_18.png", "forward2_18.png"))
            Dim forwardOverImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_18_b, "forward_18_b.png")

            Dim closeImage = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("close_18_light", "close_18_dark"), Modcommon.GetTemplateValue("close_18_light.png", "close_18_dark.png"))
            Dim closeOverImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_18_red, "close_18_red.png")


            Dim html As New StringBuilder

            With html

                .Append("<div class='name-panel ms-msg-panel'>")
                .Append("<div class='name'></div>")
                .Append("<div class='chat-top-icons'>")
                .Append("<ul>")


                ' Placeholders: {0} is the normal image, used for src and for restoring on
                ' mouseout; {1} is the hover image; {2} is the chat key passed to the action; {3}
                ' is the translated tooltip. The shortcut appears only in the title text.
                .AppendFormat("<li class=""forward_messages"" onmouseover=""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""javascript: forwardselectedmessages('{2}');""><img title='{3} Ctrl+F' src='{0}' ></li>", forwardImage, forwardOverImage, xArg.Key, ChangeLanguageForText("Forward Messages"))
                .AppendFormat("<li class=""copy_messages"" onmouseover =""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""javascript: copyselectedmessages('{2}');""><img title='{3} Ctrl+C' src='{0}'></li>", copyImage, copyOverImage, xArg.Key, ChangeLanguageForText("Copy Messages"))
                .AppendFormat("<li onmouseover =""javascript: mouseoveroutimage(this, '{1}');"" onmouseout=""javascript: mouseoveroutimage(this, '{0}');"" onclick=""closemultiselectmessages('{2}');""><img title='{3}' src='{0}'></li>", closeImage, closeOverImage, xArg.Key, ChangeLanguageForText("Close"))
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")

            End With

            Return html.ToString

        Catch ex As Exception
            Func.LogData(ex)
            Return Nothing
        End Try
    End Function
    Public Shared Function GetExtraMessageHtml(xArg As ExtendsChatArgs, messageID As String) As String
        Try

            ' A missing xArg gives an empty string here, while the other builders would hit the
            ' catch block and return Nothing.
            If xArg Is Nothing Then Return String.Empty

            Dim html As New StringBuilder
            html.AppendFormat("<div class='ms-overlap' onclick=""togglemscbox('{0}', '{1}', event);""></div>", xArg.Key, messageID)
            Return html.ToString()
        Catch ex As Exception
            Func.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetWorkflowHtml() As String
        Try
            Dim workflowImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.workflow_coll, "workflow_coll.png")
            Return String.Format("<div class='workflow'><img src='{0}' title='{1}' /></div>", workflowImage, ChangeLanguageForText("Workflow"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' This line is reached only after an exception is caught, because the Try block returns.
        Return Nothing
    End Function

    Public Shared Function GetClassifyHeaderName(ByVal givenDate As Date) As String

        Try

            Dim today = Date.Today
            Dim yesterday = today.AddDays(-1)
            ' Counts the days since Monday: DayOfWeek runs from Sunday=0 to Saturday=6. For
            ' example, Wednesday (3) gives 2, and Sunday (0) gives 6, so Sunday belongs to the
            ' week that began six days earlier.
            Dim days = (CInt(today.DayOfWeek) - 1 + 7) Mod 7
            Dim thisWeekStartDate = today.AddDays(-days)
            Dim lastWeekStartDate = thisWeekStartDate.AddDays(-7)
            Dim lastWeekEndDate = thisWeekStartDate.AddDays(-1)
            Dim thisMonthStartDate = New Date(today.Year, today.Month, 1)
            Dim lastMonthStartDate = thisMonthStartDate.AddMonths(-1)
            Dim thisYearStartDate = New Date(today.Year, 1, 1)
            Dim lastYearStartDate = New Date(today.Year - 1, 1, 1)
            Dim lastyearEndDate = thisYearStartDate.AddDays(-1)

            ' Order matters. Yesterday is checked before the week ranges, so on a Monday the
            ' previous Sunday reads "Yesterday" rather than "Last Week".
            If givenDate.Date = today Then
                Return ChangeLanguageForText("Today")
            ElseIf givenDate.Date = yesterday Then
                Return ChangeLanguageForText("Yesterday")
            ElseIf (givenDate.Date >= thisWeekStartDate AndAlso givenDate.Date <= today) Then
                Return ChangeLanguageForText("This Week")
            ElseIf (givenDate.Date >= lastWeekStartDate AndAlso givenDate.Date <= lastWeekEndDate) Then
                Return ChangeLanguageForText("Last Week")
            ElseIf (givenDate.Date >= thisMonthStartDate AndAlso givenDate.Date <= today) Then
                Return ChangeLanguageForText("This Month")
            End If

            ' Older dates, and future dates, which match no range, fall through to the month name
            ' and year in the current culture.
            Return givenDate.ToString("MMMM yyyy")

        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Nothing

    End Function


    Public Shared Function GetClassifyDateHeaderBox(dt As Date) As String
        ' The dt attribute holds the formatted date as a key. If GetClassifyHeaderName returns
        ' Nothing, String.Format renders an empty label.
        Dim key As String = StringHelper.FormatDate(dt)
        Return String.Format("<div class=""dashedline"" dt='{1}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">{0}</span></div></div></div><div class='sep'></div>",
                             GetClassifyHeaderName(dt), key)
    End Function


End Class
