' Builds the HTML fragments and CSS text that the chat and log browser views insert into their
' documents, and holds a few small DOM and lookup helpers used alongside them. The two CSS
' functions supply the classes that the markup here relies on: the tooltip rules style the
' leave-icon tooltip, and the popover rules style the seen-by card, the file filter menu and the
' emoji reaction chooser. Group chat titles are built in two steps: CreateGroupChatTitleFromDB
' resolves the member list, and CreateTitle turns the names into a short comma-joined label.
' Several functions read shared client state: the signed-in display name, the saved gallery
' filter, the emoji setting and the open chat forms. Most public functions catch any exception,
' pass it to LogData and then return Nothing, so callers must be ready for a Nothing result.
Imports mshtml
Imports OM.Common.Func
Imports OM.OMDB.DTO
Imports OM.Packet
Imports System.Text
Imports OM.Common

Partial Public Class BrowserHelper

    ''' <summary>
    ''' Returns the CSS for the view-log document: the source-tag pill rules and the date separator
    ''' overrides that centre the date pill across the row.
    ''' </summary>
    Public Shared Function GetViewLogCommonCSS() As String
        ' The empty element only acts as a holder, so the multi-line CSS can be written as a CDATA
        ' literal with no XML escaping of quotes, braces or angle brackets.
        Dim el As XElement = <css></css>

        el.Add(
      <![CDATA[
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

/*** Log date separator ***/
/* The date pill used to sit at the right edge of the row, because .logdate was a
   51% wide float pinned right. Centre it across the whole row instead, so the log
   reads the same way the chat window does.
   .logdateorange (the orange dd/MM/yyyy caption) keeps its place on the left, but
   is given no width so it no longer shortens the line box the pill is centred in -
   its text is simply allowed to overflow to the right of the zero-width float.
   white-space:nowrap is required: at width 0 the date would otherwise wrap at
   every slash. */
.logdateorange{
float:left !important;
width:0px !important;
white-space:nowrap;
overflow:visible;
}
.logdate{
display:block !important;
float:none !important;
width:100% !important;
text-align:center !important;
}
/* The pill cloned to the top of the window while scrolling (see the lfixed clone in
   GetViewlogScrollJs) is centred the same way .dateheader.fixed is in chat: stretched
   edge to edge with left+right, and the pill centred inside it. */
.logdateheader.lfixed, .todaylogdateheader.lfixed{
left:0px !important;
right:0px !important;
width:auto !important;
margin-left:0px !important;
margin-right:0px !important;
text-align:center !important;
}
/*** End Log date separator ***/
                        ]]>.Value)

        ' Value gives the concatenated text content only, so the caller receives bare CSS without
        ' the surrounding css tags.
        Return el.Value
    End Function

    ''' <summary>
    ''' Returns the tooltip CSS used by GetLeaveIconHtml, together with the popover card styling
    ''' used by GetSeenUsersHtml, GetFilterTabHtml and GetReactEmojiChooserHtml, including the
    ''' dark-theme and custom-theme overrides.
    ''' </summary>
    Public Shared Function GetTooltipCSS() As String
        Dim el As XElement = <css></css>

        ' The .tooltip rule ends with display:none, which overrides its earlier display:block, so
        ' every tooltip built in this class starts hidden until script shows it.
        el.Add(
      <![CDATA[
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

        ' As in GetViewLogCommonCSS, only the CDATA text is returned.
        Return el.Value
    End Function

#Region "user list'"
    ''' <summary>
    ''' Produces a short title from at most count names. Each name other than the signed-in user's
    ''' is cut to its first 6 characters and followed by a comma, and the user's own name, if
    ''' present, is added last whatever its position. Example: {"Warehouse", "Ops", Me} with Me
    ''' equal to the display name gives count 3 and "Wareho,Ops,Me". Without Me it gives
    ''' "Wareho,Ops," with the trailing comma removed.
    ''' </summary>
    Public Shared Function CreateTitle(gcusers() As String, Optional count As Integer = 4) As String
        Try
            Dim stitle As String = String.Empty
            Dim I As Integer = 0
            Dim isCurrent As Boolean = False

            ' With fewer than 4 names the loop is limited to the array length, so short lists use
            ' every name.
            If gcusers.Count < 4 Then
                count = gcusers.Count
            End If

            ' An empty array skips the loop and marks the user as present, so the title is just
            ' the user's own name, truncated to 6 characters.
            If count > 0 Then
                For I = 0 To count - 1
                    ' Only the list entry is trimmed before the exact, case-sensitive comparison,
                    ' so a display name with surrounding spaces never matches.
                    If Not gcusers(I).ToString.Trim.Equals(ExClient.Client.Displayname) Then
                        stitle &= Microsoft.VisualBasic.Left(gcusers(I).ToString.Trim, 6) & ","
                    Else
                        isCurrent = True
                    End If
                Next
            Else
                isCurrent = True
            End If

            ' When the user was found, the name is appended after the last entry's trailing comma.
            ' Otherwise that final comma is cut off instead.
            If isCurrent Then
                stitle &= Microsoft.VisualBasic.Left(ExClient.Client.Displayname, 6)
            Else
                stitle = Microsoft.VisualBasic.Left(stitle, stitle.Length - 1)
            End If

            Return stitle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the member list passed in, or loads it from the log database by key when none is given.
    ''' A non-empty list becomes a CreateTitle label limited to the first 4 names.
    ''' </summary>
    Public Shared Function CreateGroupChatTitleFromDB(key As String, Optional gChatUsers As List(Of GroupChatUser) = Nothing) As String
        Try
            ' Kept only when no member list could be obtained at all. An empty list still goes to
            ' CreateTitle and yields the user's own name.
            Dim title As String = "GroupChat"
            Dim pusers As List(Of GroupChatUser)

            pusers = gChatUsers

            If pusers Is Nothing Then
                pusers = OMLOGDB.GetGroupChatUsers(key)
            End If

            If pusers IsNot Nothing Then
                title = CreateTitle((From u As GroupChatUser In pusers
                                     Select u.DisplayName).ToArray())
            End If

            Return title
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Wraps system-style content in a msg_leftgc div between two sep divs. Task messages gain the
    ''' task class, a sender name span and a formatted time span. Task assignment and organizer
    ''' messages are handed to ICHAT_DESIGN instead, and other non-task pin messages get the
    ''' pin-notify class. The output order is content, then name, then time.
    ''' </summary>
    Public Shared Function GetRightSideHtml(content As String, Optional isTask As Boolean = False, Optional dt As DateTime = #1/1/1900#, Optional fName As String = "", Optional bgID As String = "") As String
        Try
            Dim sTime As String = String.Empty
            Dim sName As String = String.Empty
            Dim bgclass As String = String.Empty
            Dim messageHtml As String = String.Empty

            If isTask Then
                bgclass = "task"
                ' The default 1/1/1900 marks "no time given". Any year up to 1900 is replaced by
                ' the current time before either the span or the notification path uses dt.
                If dt.Year <= 1900 Then dt = Now
                sTime = String.Format("<span class='message-data-time'>{0}</span>", Modcommon.ToFullDateTimeFormat(dt))

                If Not String.IsNullOrEmpty(fName) Then
                    sName = String.Format("<span class='message-data-name'>{0}</span>", fName)
                End If

                ' Plain substring tests, so any task text containing these words takes the
                ' notification path and returns early, and the task class and spans built above
                ' are discarded.
                If content.Contains("assigned") OrElse content.Contains("organizer") Then
                    Return ICHAT_DESIGN.GetNotificationMessage(bgID, content, dt)
                End If
            ElseIf content.Contains("pinned") Then
                bgclass = "pin-notify"
            End If

            ' An empty bgID leaves placeholder {3} empty, so the div is written with no id
            ' attribute at all.
            If Not String.IsNullOrEmpty(bgID) Then
                bgID = String.Format("id='{0}'", bgID)
            End If
            messageHtml = String.Format("<div class='sep'></div><div {3} class='msg_leftgc {4}'>{0}{1}{2}</div><div class='sep'></div>", content, sName, sTime, bgID, bgclass)

            Return messageHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks the given name against the signed-in client's display name, with type taking
    ''' precedence as in the overload below.
    ''' </summary>
    Public Shared Function IsCurrentUser(displayName As String, type As String)
        Try
            Return IsCurrentUser(ExClient.Client.Displayname, displayName, type)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When type is present it alone decides: only the exact, case-sensitive value "S" counts as
    ''' the current user, and the names are ignored. When type is null or empty, the two names are
    ''' compared. With no As clause the function returns Object, so callers receive a boxed Boolean.
    ''' </summary>
    Public Shared Function IsCurrentUser(myName As String, displayName As String, type As String)
        Try
            Dim result As Boolean = False
            If Not String.IsNullOrEmpty(type) Then
                result = type.Equals("S")
            Else
                result = displayName = myName
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an embedded icon for plugin group chats only, a meeting icon or a task icon
    ''' depending on the key. Any other chat returns an empty string.
    ''' </summary>
    Public Shared Function GetPluginImage(xArg As OM.Packet.ExtendsChatArgs) As String
        Try
            Dim pluginImageHtml As String = String.Empty

            If xArg.IsPluginGroupChat Then
                If PluginServices.IsMeetingGroupChat(xArg.Key) Then
                    ' Each pair of resource names and file names is resolved by Modcommon, which
                    ' picks one member of the pair. The result is emitted as a full img element.
                    pluginImageHtml = HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("meeting_18", "meeting_18_g"),
                                                            Modcommon.GetTemplateValue("meeting_18.png", "meeting_18_g.png"), "", "", "", True)
                Else
                    pluginImageHtml = HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("task_n2", "task_n3"),
                                                            Modcommon.GetTemplateValue("task_n2.png", "task_n3.png"), "", "", "", True)
                End If
            End If

            Return pluginImageHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The div id embeds the chat key, so each chat's notice can be addressed separately. The
    ''' message text is localized.
    ''' </summary>
    Public Shared Function GetAdminOnlyHtml(key As String) As String
        Try
            Dim sb As New StringBuilder

            sb.AppendFormat("<div id='admin_{0}' class='admin-msg-alert'>{1}</div>", key, ChangeLanguageForText("Only admins can send messages"))
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the seen-by markup in the popover element whose id, au_seen-users-list, is targeted by
    ''' the header rules in GetTooltipCSS. Because the id is fixed, one document should contain only
    ''' one such element.
    ''' </summary>
    Public Shared Function GetSeenUsersHtml(Optional adClass As String = "") As String
        Try
            Dim sb As New StringBuilder

            ' adClass is appended to the popover classes after left, which lets callers add extra
            ' classes.
            sb.AppendFormat("<div class='popover left {0}' id='au_seen-users-list'>", adClass)
            sb.Append(GetSeenUsersInnerHtml)
            sb.Append("</div>")

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The "Seen by" caption is written literally and not passed through ChangeLanguageForText,
    ''' unlike the other labels here. The ack-list is emitted with no items.
    ''' </summary>
    Public Shared Function GetSeenUsersInnerHtml() As String
        Try
            Dim ele As XElement = <html>
                                      <![CDATA[ 
  <div class="arrow" style="top: 50%;"></div>
  <span class="popover-header">Seen by</span>
  <div class="popover-content">
    <ul class="ack-list">
    </ul>
  </div>
      ]]>
                                  </html>
            Return ele.Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the Chat and All Files filter tabs for one chat. The All Files caption, its gtype
    ''' attribute and the active submenu item all come from the saved gallery filter, so the tab
    ''' opens showing the last chosen filter. Every id embeds the key, so several chats can share
    ''' one document.
    ''' </summary>
    Public Shared Function GetFilterTabHtml(key As String) As String
        Try
            Dim imgsf As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("arrow1s", "arrow2s"),
                                                                    Modcommon.GetTemplateValue("arrow1s.png", "arrow2s.png"))
            ' The blue arrow is a fixed resource and does not go through the template lookup.
            ' Hovering swaps the arrow to it, and leaving swaps back to imgsf.
            Dim imgsf_blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow2s_blue, "arrow2s_blue.png")
            Dim sb As New StringBuilder
            Dim savedFilter As GalleryType = Actions.GetSavedGalleryFilter()
            ' The enum is converted to its integer value so the script handlers receive a number,
            ' not the enum's name.
            Dim gtype As Integer = savedFilter
            Dim captionText As String = GetGalleryTypeLabel(savedFilter)

            With sb
                .Append("<div class='filter-tab-containter'>")
                .Append("<ul class='filter-tab'>")
                .AppendFormat("<li id='li_f_chat_{0}' class='f_chat active' onclick=""selectchatfiltermenu(this, '{0}');"">{1}", key, ChangeLanguageForText("Chat"))
                .Append("<div class='tab-badge tab-badge-small'><div class='tab-badge-num'></div></div>")
                .Append("</li>")
                ' stopPropagation on this li, and on the arrow image inside it, keeps the click
                ' from reaching enclosing handlers. For the image, that means a click opens the
                ' submenu without also triggering the tab's selectfiltermenu.
                .AppendFormat("<li id='li_f_allfiles_{0}' class='f_allfiles' onclick=""javascript: event.stopPropagation(); selectfiltermenu(this, '{0}', '{1}');"">", key, gtype)
                .AppendFormat("<span id='spnsfcaption_{0}' gtype='{4}'>{3}</span><img src='{1}' onmouseover=""javascript: mouseoveroutimg(this, '{2}');"" onmouseout=""javascript: mouseoveroutimg(this, '{1}');""  onclick=""javascript: event.stopPropagation(); togglecontextmenu('{0}', 'sf_allfiles_{0}', '20');"">", key, imgsf, imgsf_blue, captionText, gtype)
                .Append("<div class='popover-container'>")
                .AppendFormat("<div class='popover au_sf_allfiles' id='au_sf_allfiles_{0}' style='display: none;'>", key)
                .Append("<div class='popover-content popover-expand-content'>")
                .Append("<ul class='ack-list'>")
                ' Each item passes its numeric GalleryType to selectsubfiltermenu. Only the item
                ' equal to the saved filter gets the active class, so at most one item is marked.
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.AllFiles), ChangeLanguageForText("All Files"), If(savedFilter = GalleryType.AllFiles, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.Images), ChangeLanguageForText("Images"), If(savedFilter = GalleryType.Images, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.AudioVideos), ChangeLanguageForText("Audio/Videos"), If(savedFilter = GalleryType.AudioVideos, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.WordEXCELPDF), ChangeLanguageForText("Docs"), If(savedFilter = GalleryType.WordEXCELPDF, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.Others), ChangeLanguageForText("Others"), If(savedFilter = GalleryType.Others, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.Starred), ChangeLanguageForText("Starred"), If(savedFilter = GalleryType.Starred, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.Links), ChangeLanguageForText("Links"), If(savedFilter = GalleryType.Links, "active", ""))
                .AppendFormat("<li class='{3}' onclick=""selectsubfiltermenu(this, event, '{0}', '{1}');"">{2}</li>", key, CInt(GalleryType.Poll), ChangeLanguageForText("Poll"), If(savedFilter = GalleryType.Poll, "active", ""))
                .Append("</ul>") ' End sub tab
                .Append("</div>")
                .Append("</div>") ' End sub tab container
                .Append("</div>") ' End popover-container
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
            End With

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a gallery type to the same localized label its submenu item uses, so the caption
    ''' matches the highlighted item. Images, and any value not listed, fall through to the Images
    ''' label.
    ''' </summary>
    Private Shared Function GetGalleryTypeLabel(gtype As GalleryType) As String
        Select Case gtype
            Case GalleryType.AllFiles
                Return ChangeLanguageForText("All Files")
            Case GalleryType.AudioVideos
                Return ChangeLanguageForText("Audio/Videos")
            Case GalleryType.WordEXCELPDF
                Return ChangeLanguageForText("Docs")
            Case GalleryType.Others
                Return ChangeLanguageForText("Others")
            Case GalleryType.Starred
                Return ChangeLanguageForText("Starred")
            Case GalleryType.Links
                Return ChangeLanguageForText("Links")
            Case GalleryType.Poll
                Return ChangeLanguageForText("Poll")
            Case Else
                Return ChangeLanguageForText("Images")
        End Select
    End Function

    ''' <summary>
    ''' Builds a leave status icon with a hover tooltip. The tooltip holds only a loading image, and
    ''' showtooltip receives the user's key so it can supply the content. The classes come from
    ''' UserLeavesHelper for the user's id.
    ''' </summary>
    Public Shared Function GetLeaveIconHtml(u As LUser) As String
        Try
            Dim leaveIconHtml As StringBuilder = New StringBuilder
            Dim imgsrc = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif")
            Dim labelClass As String = String.Empty
            Dim labelTitle As String = String.Empty
            Call UserLeavesHelper.GetLeavesCSSClassAndTitle(u.UserId, labelClass, labelTitle)

            ' The tooltip and tooltip-arrow classes are styled by GetTooltipCSS, where
            ' .tooltip.bottom is placed 45px below, and the tooltip starts hidden.
            leaveIconHtml.AppendFormat("<div onmouseover=""javascript: showtooltip(this, '{0}')"" onmouseout='hidetooltip(this)'>", u.Key)
            leaveIconHtml.AppendFormat("<span class='leave-icon pull-left {0}'></span>", labelClass, labelTitle)
            leaveIconHtml.Append("<div class='tooltip bottom'>")
            leaveIconHtml.Append("<div class='tooltip-arrow'></div>")
            leaveIconHtml.Append("<div class='tooltip-inner'>")
            leaveIconHtml.AppendFormat("<img class='load' src='{0}' />", imgsrc)
            leaveIconHtml.Append("</div>") ' tooltip-inner
            leaveIconHtml.Append("</div>") ' tooltip
            leaveIconHtml.Append("</div>") ' End

            Return leaveIconHtml.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The span is always emitted. Only terminal clients get an inline display:block, and other
    ''' users get an empty style, so the stylesheet decides whether it is visible.
    ''' </summary>
    Public Shared Function GetTerminalClientIconHtml(u As LUser) As String
        Try
            Return String.Format("<span title='{0}' class='pull-left terminal-client' style='{1}'></span>", ChangeLanguageForText("Remote Desktop Session"), IIf(u.IsTerminalClient, "display:block", ""))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Walks upward from iele, checking the element itself and then at most 10 ancestors, for a
    ''' className that contains the given text. The match is on a substring, so "pin" also matches
    ''' "pin-desc". Returns Nothing when no match is found within that range or when iele is
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetParentElement(iele As mshtml.IHTMLElement, className As String) As IHTMLElement
        Try
            Dim containClass As Boolean = False
            Dim count As Int16 = 0
            While iele IsNot Nothing
                If iele.className IsNot Nothing AndAlso iele.className.IndexOf(className) > -1 Then
                    containClass = True
                    Exit While
                Else
                    iele = iele.parentElement
                    ' The counter rises after each step upward. Once it passes 10, the loop stops
                    ' before examining the 11th ancestor, which caps the walk on deep trees.
                    count += 1
                    If count > 10 Then Exit While
                End If
            End While

            If Not containClass Then iele = Nothing
            Return iele
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each call builds a new array, so changes a caller makes do not affect later calls. The last
    ''' entry is a two-class value separated by a space, not a single class name.
    ''' </summary>
    Public Shared Function GetPinMessageClassNames() As String()
        Try
            Return {"pin-desc", "pin-name", "pin-Date", "pin-message", "pin-message pin-full"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Like GetPinMessageClassNames, this returns a fresh array of class names used by poll markup.
    ''' </summary>
    Public Shared Function GetPollMessageClassNames() As String()
        Try
            Return {"poll-cnt", "poll-progress", "poll-opt-txt", "custom-chkbox", "poll-options", "poll-question", "poll-container", "poll-view-votes"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the form stored under the first key of Util.ChatForms, or Nothing when no chat form
    ''' is registered. Which form counts as first depends on that collection's key order.
    ''' </summary>
    Public Shared Function GetChatForm() As ChatMaster
        Try
            Dim chatForm As ChatMaster = Nothing

            If Util.ChatForms.Count > 0 Then
                chatForm = Util.ChatForms.Item(Util.ChatForms.Keys(0))
            End If

            Return chatForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the hidden reaction chooser popover: one item per configured emoji, each calling
    ''' sendreactmessage, followed by an add-more item that calls openmorereactmessage.
    ''' </summary>
    Public Shared Function GetReactEmojiChooserHtml() As String
        Try
            Dim imgMore As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20, "plus_math_20.png")
            Dim imgMore_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20_b, "plus_math_20_b.png")
            Dim sb As StringBuilder = New StringBuilder
            ' The setting is a comma-separated emoji list. When it is missing or empty, a default
            ' of six emoji is used.
            Dim EmojiList As String = OMDB.GetSettingsValue("EmojiList", "", False)

            If String.IsNullOrEmpty(EmojiList) Then EmojiList = "👍,❤,😂,😳,😢,🙏"
            ' Entries are not trimmed, and consecutive or trailing commas produce empty entries.
            ' Each of these still becomes a list item passed through ReplaceEmojiSymbolToImage.
            Dim EmojiArr() As String = EmojiList.Split(",")

            With sb
                .Append("<div class='popover bottom' id='au_react-emoji' style='display: none;'>")
                ' The arrow is positioned inline at the top left of the card, to suit the popover
                ' bottom class on its container.
                .Append("<div class='arrow unset' style='top:-11px;left:18px;'></div>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='ack-list'>")

                For i As Int16 = 0 To EmojiArr.Count - 1
                    .Append("<li onclick='sendreactmessage(this);'>")
                    .Append(ReplaceEmojiSymbolToImage(EmojiArr(i)))
                    .Append("</li>")
                Next

                .Append("<li class='add-more' onclick='openmorereactmessage(this);'>")
                ' Here {0} is the normal plus icon and {1} the hover variant. Mouseover shows the
                ' variant, and mouseout restores the original.
                .AppendFormat("<img onmouseover=""javascript: mouseoveroutimg(this, '{1}');"" onmouseout=""javascript: mouseoveroutimg(this, '{0}');"" src='{0}' />", imgMore, imgMore_b)
                .Append("</li>")
                .Append("</ul>") 'ack-list
                .Append("</div>")
                .Append("</div>")
            End With

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
