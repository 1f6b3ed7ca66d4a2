' Builds the CSS strings and HTML fragments that the chat window's embedded browser shows: style
' blocks, group chat titles, system notice rows, status icons, the "Seen by" popover, the file
' filter tab and the emoji reaction bars. Most methods assemble markup with StringBuilder or
' String.Format, turn resource images into source paths through HtmlHelper, and pass visible text
' through ChangeLanguageForText. The inline onclick and onmouseover attributes call script
' functions that the hosting page must define, so renaming either side breaks the link. The
' methods share no state, and settings and the saved gallery filter are read again on every call.
' Most methods catch every exception, log it through LogData and then return Nothing, so callers
' can receive Nothing instead of markup.
Imports System.DirectoryServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports OM.BizBase.RequestResponseHandler
Imports OM.Common
Imports OM.ComController
Imports OM.DBCommon
Imports OM.DBCommon.RequestResponseHandler
Imports OM.DBCommon.RequestResponseHandler.Base
Imports OM.DBCommon.RequestResponseHandler.Chat
Imports OM.DBCommon.RequestResponseHandler.Common
Imports OM.DBCommon.RequestResponseHandler.Group
Imports OM.DBCommon.RequestResponseHandler.Template
Imports OM.DBCommon.RequestResponseHandler.User
Imports OM.Models
Imports OM.Models.Message
Imports OM.MovableTab
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.WinAPI


Partial Public Class BrowserHelper

    ''' <summary>
    ''' Returns the styles for the "source" badge in the view log: a small rounded label whose icon
    ''' is placed absolutely inside the 27px left padding.
    ''' </summary>
    Public Shared Function GetViewLogCommonCSS() As String
        ' The XElement only holds the multi-line CDATA text, so the CSS can be written without
        ' escaping and read back unchanged as a plain string through Value.
        Dim doc As New XElement("css")

        ' The VB CDATA literal's Value is the raw text between the markers, and it is added to the
        ' element as a text node.
        doc.Add(<![CDATA[
/*** Obo ***/
.source{
margin:10px 0px 0px 5px;
display:inline-block;
border-radius: 5px;
padding: 2px 5px;
font-size: 11px;
background-color: rgba(51, 51, 51, 0.2);
position:relative;
padding-left:27px;
word-break: break-all;
}
.source img{
position:absolute;
top:3px;
left:8px;
}
.source img.note{
top:5px;
}
.margin-left-0{
margin-left:0px;
}
/*** End Obo ***/
                        ]]>.Value)

        ' The element's Value is the concatenated text content, which here is exactly the CSS
        ' block.
        Return doc.Value
    End Function

    ''' <summary>
    ''' Returns tooltip and popover styles, built the same way as GetViewLogCommonCSS, for documents
    ''' that load this block.
    ''' </summary>
    Public Shared Function GetTooltipCSS() As String
        Dim doc As New XElement("css")

        ' In .tooltip the later display:none overrides the earlier display:block, so tooltips stay
        ' hidden until script shows them.
        doc.Add(<![CDATA[
/** Tooltip **/
.tooltip {
position: absolute;
z-index: 1070;
display: block;
font-family: "Helvetica Neue", Helvetica, Arial, sans-serif;
font-size: 12px;
font-style: normal;
font-weight: normal;
line-height: 1.42857143;
text-align: left;
text-align: start;
text-decoration: none;
text-shadow: none;
text-transform: none;
letter-spacing: normal;
word-break: normal;
word-spacing: normal;
word-wrap: normal;
white-space: normal;
line-break: auto;
display:none;
border-radius:8px;
}
.tooltip.top {
padding: 5px 0;
margin-top: -3px;
}
.tooltip.bottom {
padding: 5px 0px;
top:45px;
}
.tooltip-inner {
/*max-width: 200px;*/
padding: 3px 8px;
color: #fff;
text-align: center;
background-color: #000;
border-radius: 4px;
}
.tooltip-arrow {
position: absolute;
width: 0;
height: 0;
border-color: transparent;
border-style: solid;
}
.tooltip.top .tooltip-arrow {
bottom: 0;
left: 50%;
margin-left: -5px;
border-width: 5px 5px 0;
border-top-color: #000;
}
.tooltip.bottom .tooltip-arrow {
border-width: 0px 5px 5px 5px;
left: 10px;
top: 0px;
margin-left: -5px;
border-bottom-color: rgb(0, 0, 0);
}
.tooltip .date{
font-size:9px;
padding-left:15px;
text-align:right;
}
.tooltip-list {
list-style-type: none !important;
margin: 0px !important;
padding: 0px !important;
}
.tooltip-list li{
white-space:nowrap;
text-align:left;
}
.tooltip-list li .name, .tooltip-list li .date{
color:#ffffff;
}
/** End Tooltip  **/

/* Acknowledgement / "Seen by" popover card — matched to the reactions tooltip.
   Duplicated here (canonical copy is in GetNewBubbleHeaderCSS) because the seen-by
   popover (#au_seen-users-list) lives in the chat-tabs shell + viewlog documents,
   which load GetTooltipCSS but NOT GetNewBubbleHeaderCSS. Keep both copies in sync. */
.popover{
  border-radius:10px !important;
  border:1px solid rgba(0,0,0,.08) !important;
  -webkit-box-shadow:0 8px 24px rgba(0,0,0,.20) !important;
  box-shadow:0 8px 24px rgba(0,0,0,.20) !important;
  padding:4px !important;
  background-color:#ffffff !important;
}
/* Arrow matched to .tooltip.right .tooltip-arrow: clean 5px asymmetric triangle. */
.popover > .arrow::after{
  display:none !important;
}
.popover.left > .arrow{
  border-width:5px 0 5px 5px !important;
  right:-5px !important;
  top:50% !important;
  margin-top:-5px !important;
  border-left-color:#ffffff !important;
}
.popover.right > .arrow{
  border-width:5px 5px 5px 0 !important;
  left:-5px !important;
  top:50% !important;
  margin-top:-5px !important;
  border-right-color:#ffffff !important;
}
.group-pane #au_seen-users-list .popover-header{
  background:transparent !important;
  color:#5b6170 !important;
  font-weight:600 !important;
  font-size:12px !important;
  padding:4px 10px 6px !important;
  margin-bottom:4px !important;
  border-bottom:1px solid rgba(0,0,0,.08) !important;
}
.popover .popover-content{
  padding:0 !important;
}
.popover .ack-list li,
.popover .ack-item{
  padding:7px 14px !important;
  margin:1px 0 !important;
  border-radius:6px !important;
  color:#2a2d36 !important;
  font-size:13px !important;
  -webkit-transition:background-color 0.12s ease;
  transition:background-color 0.12s ease;
}
.popover .ack-list li:hover,
.popover .ack-item:hover{
  background:rgba(0,0,0,.05) !important;
}
.popover .ack-user{
  color:#2a2d36 !important;
  font-size:13px !important;
}
.popover .ack-date{
  color:#8b909c !important;
}
/* Dark + custom themes (custom-theme covers dark custom wallpapers — see
   ChatMaster.SetBodyClassName). Keep in sync with GetNewBubbleHeaderCSS copy. */
.dark-theme .popover,
.custom-theme .popover{
  background-color:#2c2f3a !important;
  border:1px solid rgba(255,255,255,.10) !important;
  -webkit-box-shadow:0 8px 24px rgba(0,0,0,.50) !important;
  box-shadow:0 8px 24px rgba(0,0,0,.50) !important;
}
.dark-theme .popover.left > .arrow,
.custom-theme .popover.left > .arrow{
  border-left-color:#2c2f3a !important;
}
.dark-theme .popover.right > .arrow,
.custom-theme .popover.right > .arrow{
  border-right-color:#2c2f3a !important;
}
.dark-theme .group-pane #au_seen-users-list .popover-header,
.custom-theme .group-pane #au_seen-users-list .popover-header{
  color:#c0c2c8 !important;
  border-bottom-color:rgba(255,255,255,.08) !important;
}
.dark-theme .popover .ack-list li:hover,
.dark-theme .popover .ack-item:hover,
.custom-theme .popover .ack-list li:hover,
.custom-theme .popover .ack-item:hover{
  background:rgba(255,255,255,.06) !important;
}
.dark-theme .popover .ack-list li,
.dark-theme .popover .ack-item,
.dark-theme .popover .ack-user,
.custom-theme .popover .ack-list li,
.custom-theme .popover .ack-item,
.custom-theme .popover .ack-user{
  color:#d8dae0 !important;
}
.dark-theme .popover .ack-date,
.custom-theme .popover .ack-date{
  color:#9aa0ac !important;
}
]]>.Value)

        ' Returns the CSS text held in the element, without any XML markup.
        Return doc.Value
    End Function

    ''' <summary>
    ''' Builds a short comma-separated title from up to count names, cutting each name to 6
    ''' characters and putting the current user's name last, whatever its position in the array.
    ''' </summary>
    Public Shared Function CreateTitle(ByVal gcusers As String(), Optional ByVal count As Integer = 4) As String
        Try
            Dim ti As String = String.Empty
            Dim IsAuthCUser As Boolean = False
            Dim i As Integer = 0
            ' With fewer than 4 names, count is lowered to the array length so the loop cannot
            ' index past the end. With 4 or more, the count argument is used as passed.
            If gcusers.Count < 4 Then
                count = gcusers.Count
            End If
            ' An empty array skips the loop and marks the current user as present, so the title is
            ' only that user's name cut to 6 characters.
            If count > 0 Then
                For i = 0 To count - 1
                    ' A name equal to the client's display name, after trimming, is left out of
                    ' the loop and added once at the end.
                    If Not gcusers(i).ToString().Trim().Equals(ExClient.Client().Displayname) Then
                        ' Example: {"Administrator", "Support"} with neither being the current
                        ' user gives "Admini,Suppor," here.
                        ti += Left(gcusers(i).ToString().Trim(), 6) & ","
                    Else
                        IsAuthCUser = True
                    End If
                Next
            Else
                IsAuthCUser = True
            End If
            ' When the current user was found, the trailing comma already in ti separates the
            ' names before it from that user's name. Example: {"Support", <own name>} gives
            ' "Suppor," plus the first 6 characters of the own name.
            If IsAuthCUser Then
                ti = ti & Left(ExClient.Client().Displayname, 6)
            Else
                ' Otherwise the last trailing comma is removed, so "Admini,Suppor," becomes
                ' "Admini,Suppor".
                ti = Left(ti, ti.Length - 1)
            End If
            Return ti
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces a group chat title from member display names, using the list passed in or, when
    ''' none is given, the members read by key from the local log database.
    ''' </summary>
    Public Shared Function CreateGroupChatTitleFromDB(ByVal key As String, Optional gChatUsers As List(Of GroupChatUser) = Nothing) As String
        Try
            ' The literal "GroupChat" is the result when no member list is available.
            Dim output As String = "GroupChat"
            Dim dbGCusers As List(Of GroupChatUser) = If(gChatUsers, OMLOGDB.GetGroupChatUsers(key))
            If dbGCusers IsNot Nothing Then
                ' Only the first 4 member names are considered; see CreateTitle for how they are
                ' cut and ordered.
                output = CreateTitle(dbGCusers.Select(Function(u) u.DisplayName).ToArray(), 4)
            End If
            Return output
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps a system message in a centered row between two separator divs. The row is typed as
    ''' "task", "pin-notify" or left untyped.
    ''' </summary>
    Public Shared Function GetRightSideHtml(ByVal content As String, Optional ByVal isTask As Boolean = False,
                                            Optional ByVal dt As Date = #1/1/1900#, Optional fName As String = "",
                                            Optional bgID As String = "") As String
        Try
            Dim dtspan As String = String.Empty
            Dim fnamespan As String = String.Empty
            Dim [ctype] As String = String.Empty
            If isTask Then
                [ctype] = "task"
                ' A year of 1900 or earlier is the default parameter value, so a task without a
                ' real date is stamped with the current time.
                If dt.Year <= 1900 Then
                    dt = Now
                End If
                dtspan = String.Format("<span class='message-data-time'>{0}</span>", ToFullDateTimeFormat(dt))
                ' The sender name span is only built for tasks; for other messages fName is
                ' ignored.
                If Not String.IsNullOrEmpty(fName) Then
                    fnamespan = String.Format("<span class='message-data-name'>{0}</span>", fName)
                End If
                ' Task content containing "assigned" or "organizer" is handed to ICHAT_DESIGN's
                ' notification layout and returns early, without the separator row.
                If content.Contains("assigned") OrElse content.Contains("organizer") Then
                    Return ICHAT_DESIGN.GetNotificationMessage(bgID, content, dt)
                End If
            Else
                ' Pin detection only applies to messages that are not tasks, and it is a plain
                ' substring test on the content.
                If content.Contains("pinned") Then
                    [ctype] = "pin-notify"
                End If
            End If
            ' bgID becomes a full id attribute only when given, so an empty value leaves
            ' placeholder {3} blank instead of writing id=''.
            If Not String.IsNullOrEmpty(bgID) Then
                bgID = String.Format("id='{0}'", bgID)
            End If
            ' Placeholders: {0} the content as given, {1} the name span, {2} the date span, {3}
            ' the id attribute and {4} the type class.
            Return String.Format("<div class='sep'></div><div {3} class='msg_leftgc {4}'>{0}{1}{2}</div><div class='sep'></div>", content, fnamespan, dtspan, bgID, [ctype])
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks a message against the signed-in client's display name by calling the three-argument
    ''' overload.
    ''' </summary>
    Public Shared Function IsCurrentUser(ByVal displayName As String, ByVal type As String)
        Try
            Return IsCurrentUser(ExClient.Client().Displayname, displayName, type)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A non-empty type decides on its own and the names are ignored: only "S" counts as the
    ''' current user. With no type, the two names are compared directly.
    ''' </summary>
    Public Shared Function IsCurrentUser(ByVal myName As String, ByVal displayName As String, ByVal type As String)
        Try
            Dim istrue As Boolean = False
            If Not String.IsNullOrEmpty(type) Then
                istrue = type.Equals("S")
            Else
                istrue = displayName = myName
            End If
            Return istrue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an embedded icon for plugin group chats: a meeting icon when PluginServices reports
    ''' a meeting chat, a task icon otherwise. For any other chat it returns an empty string.
    ''' </summary>
    Public Shared Function GetPluginImage(xArg As ExtendsChatArgs) As String
        Try
            Dim strHtml As String = String.Empty

            If xArg.IsPluginGroupChat Then
                If PluginServices.IsMeetingGroupChat(xArg.Key) Then
                    ' GetResourceImage and GetTemplateValue each receive a pair of alternatives,
                    ' and the choice between the two is made inside those helpers.
                    strHtml = HtmlHelper.EmbedImageToHtmlImage(GetResourceImage("meeting_18", "meeting_18_g"),
                                                                    GetTemplateValue("meeting_18.png", "meeting_18_g.png"), , , , True)
                Else
                    strHtml = HtmlHelper.EmbedImageToHtmlImage(GetResourceImage("task_n2", "task_n3"),
                                                                    GetTemplateValue("task_n2.png", "task_n3.png"), , , , True)

                End If
            End If

            Return strHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the localized "Only admins can send messages" banner. Its id contains the chat key,
    ''' so script can find the banner for that chat.
    ''' </summary>
    Public Shared Function GetAdminOnlyHtml(key As String) As String
        Try
            Dim sb As New StringBuilder
            sb.AppendFormat("<div id='admin_{0}' class='admin-msg-alert'>{1}</div>", key, ChangeLanguageForText("Only admins can send messages"))
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the Seen-by body in a left popover whose fixed id au_seen-users-list matches the
    ''' selectors in GetTooltipCSS. adClass adds extra classes.
    ''' </summary>
    Public Shared Function GetSeenUsersHtml(Optional adClass As String = "") As String
        Try
            Dim sb As New StringBuilder
            sb.AppendFormat("<div class='popover left {0}' id='au_seen-users-list'>", adClass)
            sb.Append(GetSeenUsersInnerHtml())
            sb.Append("</div>")

            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the popover's arrow, a "Seen by" header and an empty ack-list; the list items are
    ''' not added here.
    ''' </summary>
    Public Shared Function GetSeenUsersInnerHtml() As String
        Try
            Dim content As New XElement("html")
            ' XCData keeps the double-quoted attributes as literal text, and content.Value returns
            ' them without XML escaping.
            content.Add(New XCData(" 
  <div class=""arrow"" style=""top: 50%;""></div>
  <span class=""popover-header"">Seen by</span>
  <div class=""popover-content"">
    <ul class=""ack-list"">
    </ul>
  </div>
      "))

            Return content.Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the two-tab filter bar for a chat: a Chat tab and a files tab with a drop-down of
    ''' gallery types. Element ids carry the key so several chats can coexist in one document.
    ''' </summary>
    Public Shared Function GetFilterTabHtml(key As String) As String
        Try
            Dim strarrow As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("arrow1s", "arrow2s"),
                                                                                GetTemplateValue("arrow1s.png", "arrow2s.png"))
            Dim strarrowblue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow2s_blue, "arrow2s_blue.png")

            Dim sb As New StringBuilder
            ' The last saved gallery filter sets the files tab's caption, its gtype attribute and
            ' the item marked active, so the bar reopens as it was left.
            Dim lastGtype As GalleryType = Actions.GetSavedGalleryFilter()
            ' Converting the enum to an Integer gives the numeric value written into the gtype
            ' attribute and the selectfiltermenu call.
            Dim lastGtypeInt As Integer = lastGtype
            Dim lastGtypeMsg As String = GetGalleryTypeLabel(lastGtype)
            With sb
                .Append("<div class='filter-tab-containter'>")
                .Append("<ul class='filter-tab'>")
                'chat
                .AppendFormat("<li id='li_f_chat_{0}' class='f_chat active' onclick=""selectchatfiltermenu(this, '{0}');"">{1}", key, ChangeLanguageForText("Chat"))
                .Append("<div class='tab-badge tab-badge-small'><div class='tab-badge-num'></div></div>")
                .Append("</li>")
                ' stopPropagation keeps the files tab's click from bubbling up to the elements
                ' around it.
                .AppendFormat("<li id='li_f_allfiles_{0}' class='f_allfiles' onclick=""javascript: event.stopPropagation(); selectfiltermenu(this, '{0}', '{1}');"">", key, lastGtypeInt)
                ' The arrow image swaps between the normal and blue versions on hover. Its click,
                ' with propagation stopped, opens the drop-down instead of selecting the tab.
                .AppendFormat("<span id='spnsfcaption_{0}' gtype='{4}'>{3}</span><img src='{1}' onmouseover=""javascript: mouseoveroutimg(this, '{2}');"" onmouseout=""javascript: mouseoveroutimg(this, '{1}');""  onclick=""javascript: event.stopPropagation(); togglecontextmenu('{0}', 'sf_allfiles_{0}', '20');"">", key, strarrow, strarrowblue, lastGtypeMsg, lastGtypeInt)
                .Append("<div class='popover-container'>")
                .AppendFormat("<div class='popover au_sf_allfiles' id='au_sf_allfiles_{0}' style='display: none;'>", key)
                .Append("<div class='popover-content popover-expand-content'>")
                .Append("<ul class='ack-list'>")
                ' Each item passes a literal numeric code to selectsubfiltermenu while the active
                ' check compares enum members. The two are written separately, so they have to be
                ' kept matching by hand.
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 1, Modcommon.ChangeLanguageForText("All Files"), If(lastGtype = GalleryType.AllFiles, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 2, ChangeLanguageForText("Images"), If(lastGtype = GalleryType.Images, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 5, ChangeLanguageForText("Audio/Videos"), If(lastGtype = GalleryType.AudioVideos, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 3, ChangeLanguageForText("Docs"), If(lastGtype = GalleryType.WordEXCELPDF, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 8, Modcommon.ChangeLanguageForText("Others"), If(lastGtype = GalleryType.Others, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 6, ChangeLanguageForText("Starred"), If(lastGtype = GalleryType.Starred, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 4, ChangeLanguageForText("Links"), If(lastGtype = GalleryType.Links, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, 7, ChangeLanguageForText("Poll"), If(lastGtype = GalleryType.Poll, "active", ""))
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a gallery type to its localized caption. Images is the fall-through, so any value not
    ''' listed, including Images itself, gets the "Images" label.
    ''' </summary>
    Private Shared Function GetGalleryTypeLabel(gtype As Modcommon.GalleryType) As String
        Select Case gtype
            Case Modcommon.GalleryType.AllFiles
                Return Modcommon.ChangeLanguageForText("All Files")
            Case Modcommon.GalleryType.AudioVideos
                Return Modcommon.ChangeLanguageForText("Audio/Videos")
            Case Modcommon.GalleryType.WordEXCELPDF
                Return Modcommon.ChangeLanguageForText("Docs")
            Case Modcommon.GalleryType.Others
                Return Modcommon.ChangeLanguageForText("Others")
            Case Modcommon.GalleryType.Starred
                Return Modcommon.ChangeLanguageForText("Starred")
            Case Modcommon.GalleryType.Links
                Return Modcommon.ChangeLanguageForText("Links")
            Case Modcommon.GalleryType.Poll
                Return Modcommon.ChangeLanguageForText("Poll")
        End Select
        Return Modcommon.ChangeLanguageForText("Images")
    End Function

    ''' <summary>
    ''' Builds a user's leave-status icon with a hover tooltip. The tooltip holds only a loading
    ''' image, and on hover showtooltip receives the user's key.
    ''' </summary>
    Public Shared Function GetLeaveIconHtml(u As LUser) As String
        Try
            Dim sb As New StringBuilder
            Dim strload As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif")
            Dim leavecss As String
            Dim leavetext As String
            ' The user id and the two local variables for the CSS class and title are passed to
            ' UserLeavesHelper, and the class is then written into the icon span.
            UserLeavesHelper.GetLeavesCSSClassAndTitle(u.UserId, leavecss, leavetext)
            sb.AppendFormat("<div onmouseover=""javascript: showtooltip(this, '{0}')"" onmouseout='hidetooltip(this)'>", u.Key)
            sb.AppendFormat("<span class='leave-icon pull-left {0}'></span>", leavecss, leavetext)
            'LEAVE
            sb.Append("<div class='tooltip bottom'>")
            sb.Append("<div class='tooltip-arrow'></div>")
            sb.Append("<div class='tooltip-inner'>")
            sb.AppendFormat("<img class='load' src='{0}' />", strload)
            sb.Append("</div>")
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Always writes the remote-desktop span. Its inline style is display:block only for terminal
    ''' clients; otherwise the style is empty and the stylesheet decides.
    ''' </summary>
    Public Shared Function GetTerminalClientIconHtml(u As LUser) As String
        Try
            Return String.Format("<span title='{0}' class='pull-left terminal-client' style='{1}'></span>", ChangeLanguageForText("Remote Desktop Session"), IIf(u.IsTerminalClient, "display:block", ""))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Walks up from an element to the nearest one whose className contains the given text, and
    ''' returns Nothing if none is found.
    ''' </summary>
    Public Shared Function GetParentElement(ByVal iele As mshtml.IHTMLElement, ByVal className As String) As mshtml.IHTMLElement
        Try
            Dim result As Boolean
            Dim num As Short = 0
            While iele IsNot Nothing
                ' The test is a substring match, so "pin-name" also matches a class such as
                ' "pin-name-extra". Elements with no className are skipped.
                If iele.className IsNot Nothing AndAlso iele.className.IndexOf(className) > -1 Then
                    result = True
                    Exit While
                End If
                iele = iele.parentElement
                num = num + 1S
                ' The start element and at most 10 ancestors are checked: the exit happens after
                ' the eleventh move upward, before that element is tested.
                If num > 10 Then
                    Exit While
                End If
            End While
            ' Reaching the top of the tree or the step limit without a match returns Nothing
            ' rather than the last element visited.
            If Not result Then
                iele = Nothing
            End If
            Return iele
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fixed list of pin message class names. The last entry holds two names separated by a space,
    ''' so as a substring of className it matches only where both appear in that order.
    ''' </summary>
    Public Shared Function GetPinMessageClassNames() As String()
        Try
            Return New String() {"pin-desc", "pin-name", "pin-Date", "pin-message", "pin-message pin-full"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fixed list of class names used in poll markup.
    ''' </summary>
    Public Shared Function GetPollMessageClassNames() As String()
        Try
            Return New String() {"poll-cnt", "poll-progress", "poll-opt-txt", "custom-chkbox", "poll-options", "poll-question", "poll-container", "poll-view-votes"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the form stored under the first key of Util.ChatForms, cast to ChatMaster, or
    ''' Nothing when no chat form exists.
    ''' </summary>
    Public Shared Function GetChatForm() As ChatMaster
        Try
            If Util.ChatForms.Count > 0 Then
                Return CType(Util.ChatForms(Util.ChatForms.Keys(0)), ChatMaster)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the hidden drop-down chooser of quick reactions: one item per configured emoji, then
    ''' a "+" item that opens the full picker.
    ''' </summary>
    Public Shared Function GetReactEmojiChooserHtml() As String
        Try
            Dim plushimg = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20, "plus_math_20.png")
            Dim plushimgX = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20_b, "plus_math_20_b.png")
            Dim sb As New StringBuilder()
            ' EmojiList is a comma-separated setting. When it is empty, a built-in list of six
            ' symbols is used instead.
            Dim emosetting = OMDB.GetSettingsValue("EmojiList", , False)
            If String.IsNullOrEmpty(emosetting) Then
                emosetting = "👍,❤,😂,😳,😢,🙏"
            End If
            ' Split keeps empty pieces, so a doubled or trailing comma produces an extra list item
            ' with empty content.
            Dim mems = emosetting.Split(","c)
            With sb
                .Append("<div class='popover bottom' id='au_react-emoji' style='display: none;'>")
                .Append("<div class='arrow unset' style='top:-11px;left:18px;'></div>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='ack-list'>")
                ' The loop bound is the last index. A one-entry list gives 0 and a single item.
                Dim kcnt As Short = CShort(mems.Count - 1)
                For i As Short = 0 To kcnt
                    .Append("<li onclick='sendreactmessage(this);'>")
                    ' ReplaceEmojiSymbolToImage converts each symbol before it is written into the
                    ' item that sendreactmessage reads on click.
                    .Append(ReplaceEmojiSymbolToImage(mems(i)))
                    .Append("</li>")
                Next
                'PLUSH
                .Append("<li class='add-more' onclick='openmorereactmessage(this);'>")
                ' Placeholder {0} is the normal plus image and {1} the hover image; onmouseover
                ' shows {1} and onmouseout restores {0}.
                .AppendFormat("<img onmouseover=""javascript: mouseoveroutimg(this, '{1}');"" onmouseout=""javascript: mouseoveroutimg(this, '{0}');"" src='{0}' />", plushimg, plushimgX)
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the reaction bar attached to a message: a smiley trigger that toggles the hidden bar,
    ''' the configured quick emoji, a "+" item, a separator and a quick-forward button.
    ''' </summary>
    Public Shared Function GetReactEmojiHtml(chatKey As String) As String
        Try
            Dim sb As New StringBuilder()
            Dim emojiImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.emoji, "emoji.png")
            Dim plushimg = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20, "plus_math_20.png")
            Dim fwdimg = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_arrow_light_20, "forward_arrow_light_20.png")
            Dim fwdimgX = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_arrow_dark_20, "forward_arrow_dark_20.png")
            ' The same EmojiList setting and six-symbol default as the chooser, so the bar and the
            ' drop-down always list the same emoji.
            Dim emosetting = OMDB.GetSettingsValue("EmojiList", , False)
            If String.IsNullOrEmpty(emosetting) Then
                emosetting = "👍,❤,😂,😳,😢,🙏"
            End If
            Dim mems = emosetting.Split(","c)
            With sb
                .Append("<div class='react-message'>")
                .Append("<span class='smile-trigger'>")
                .AppendFormat("<img class='react-img' onclick=""togglereactbar(this);"" src='{0}' />", emojiImg)
                .Append("</span>")
                .Append("<div class='react-bar-wrap' style='display:none;'>")
                .Append("<ul class='react-bar-list'>")
                Dim kcnt As Short = CShort(mems.Count - 1)
                For i As Short = 0 To kcnt
                    .Append("<li class='qem' onclick='sendreactmessage(this);'>")
                    .Append(ReplaceEmojiSymbolToImage(mems(i)))
                    .Append("</li>")
                Next
                'PLUSH
                .Append("<li class='qem add-more' onclick='openmorereactmessage(this);'>")
                .AppendFormat("<img src='{0}' />", plushimg)
                .Append("</li>")
                'Separator
                .Append("<li class='qfwd-sep'></li>")
                'Quick FWD
                .AppendFormat("<li class='qfwd' onclick='qfwdclick(this);' title='Forward'><img class='qfwd-light' src='{0}' /><img class='qfwd-dark' src='{1}' /></li>", fwdimg, fwdimgX)
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
