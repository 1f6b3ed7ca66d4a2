' Builds the HTML that a browser-hosted chat tab UI displays, and switches the drag-and-drop state
' of chat forms. The markup includes a chat's top toolbar with its pop-over menu, list items for
' group members with status icons, the shell page for the tab strip, and a call notification
' block. Each piece is assembled with StringBuilder or with XElement and CDATA text. The generated
' markup calls page script functions and window.external host methods by name and passes the chat
' key, so those names and argument orders must stay in step with the script and host. Each method
' catches every exception and logs it with Func.LogData, so a failing builder returns Nothing
' instead of throwing.
Imports OM.Common
Imports OM.User
Imports System.Xml.Linq
Imports System.Text
Imports System.Net

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>
    ''' Returns the toolbar markup: an outer list with an optional add-user item, an optional
    ''' edit-plugin item, a "more" item that holds a hidden pop-over (id au_topicons_{key}) of
    ''' actions, and an optional close item, followed by a notify-label div. Which items appear
    ''' depends on IsGroupChat, IsChatRoom, IsPluginGroupChat, IsRSSingleChat and isValidate. For
    ''' example, a one-to-one chat with the task plugin enabled gets Task (type "U"), acknowledge
    ''' and snooze in the pop-over, and no add-user, notification or exit items.
    ''' </summary>
    Private Function GetChatTopInnerHTML(ByVal xArg As ExtendsChatArgs) As String
        Try
            Dim strBuffer As New StringBuilder

            ' These localized labels are later passed to togglenotification, which gets both the
            ' "on" and "off" text, and "Notification On" also seeds the notify-label div.
            Dim ntfyon As String = Modcommon.ChangeLanguageForText("Notification On")
            Dim ntfyof As String = Modcommon.ChangeLanguageForText("Notification Off")
            Dim snzon As String = Modcommon.ChangeLanguageForText("Snooze On")
            Dim snzoff As String = Modcommon.ChangeLanguageForText("Snooze Off")

            HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("history_14_3", "history_14_4"), Modcommon.GetTemplateValue("history_14_3.png", "history_14_4.png"))
            HtmlHelper.EmbedImageToSourcePath(My.Resources.history_14_3_b, "history_14_3_b.png")
            ' Most icons come in pairs: a base image, themed through
            ' GetResourceImage/GetTemplateValue or taken straight from a resource, and a fixed
            ' "_b" variant. The _b path goes into onmouseover and the base path into onmouseout,
            ' so the pairs must not be swapped.
            Dim svImg As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("task_n2", "task_n3"), Modcommon.GetTemplateValue("task_n2.png", "task_n3.png"))
            Dim svImg13_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.task_n2_b, "task_n2_b.png")
            Dim dotv As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("dot_v", "dot_v2"), Modcommon.GetTemplateValue("dot_v.png", "dot_v2.png"))
            Dim dotv_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dot_v_b, "dot_v_b.png")
            HtmlHelper.EmbedImageToSourcePath(My.Resources.gallery3, "gallery3.png")
            HtmlHelper.EmbedImageToSourcePath(My.Resources.gallery3_b, "gallery3_b.png")
            Dim ntfyontab2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyon2, "Notifyon2.png")
            Dim ntfyonb As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyon2_b, "Notifyon2_b.png")
            Dim ntfyofftab As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyoff2, "Notifyoff2.png")
            Dim ntfyoffbtab As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyoff2_b, "Notifyoff2_b.png")
            Dim aduser_v As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("add_user1", "add_user2"), Modcommon.GetTemplateValue("add_user1.png", "add_user2.png"))
            Dim aduser_bv As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_user1_b, "add_user13_b.png")
            Dim edit16 As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("edit_16", "edit2_16"), Modcommon.GetTemplateValue("edit_16.png", "edit2_16.png"))
            Dim edit16_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_16_b, "edit_16_b.png")
            Dim acknowledge16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ack_icon_orange, "ack_icon16.png")
            Dim acknowledge16_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ack_icon_b, "ack_icon_16_b.png")
            Dim [exit] As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exit3, "exit3.png")
            Dim exit_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exit3_b, "exit3_b.png")
            Dim drive_v As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("drive_g", "drive_g2"), Modcommon.GetTemplateValue("drive_g.png", "drive_g3.png"))
            Dim drive_v_bl As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.drive_blue, "drive_blue.png")
            Dim snooze_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.snooze_16, "snooze_16_11.png")
            Dim sndozeb As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.snooze_16_b, "snooze_16_b_11.png")
            Dim snoozec As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.snooze_16_c, "snooze_16_c_11.png")
            Dim snooze_selc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.snooze_16_c_sel, "snooze_16_c_sel_11.png")
            Dim meeting_grey_dark As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.calendar_unsel_dark, "calendar_unsel_dark.png")
            Dim meeting_blue_dark As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.calendar_sel, "calendar_sel.png")
            Dim clo18light As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("close_18_light", "close_18_dark"), Modcommon.GetTemplateValue("close_18_light.png", "close_18_dark.png"))
            Dim clo18red As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_18_red, "close_18_red.png")
            ' isValidate is computed only for chat rooms and stays False for every other chat.
            ' When it is True for a room, the Task, Drive and Meeting items are left out and the
            ' acknowledge item is shown in their place.
            Dim isValidate As Boolean
            If xArg.IsChatRoom Then
                isValidate = ChatRoom.ValidateAdminOnlyChat(xArg)
            End If

            With strBuffer
                .Append("<ul>")

                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ' Add-user is offered for group chats and chat rooms, but not for plugin group
                    ' chats or RS single chats. In the format string, {2} and {3} are the hover
                    ' and normal images and {1} is the key passed to ShowAddUserMenu.
                    If xArg.IsPluginGroupChat = False AndAlso xArg.IsRSSingleChat = False Then
                        .AppendFormat("<li class='chat-add-user'  onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript:window.external.ShowAddUserMenu(""{1}"")'>{0}</li>",
                                    HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("add_user1", "add_user2"), Modcommon.GetTemplateValue("add_user1.png", "add_user2.png"), Modcommon.ChangeLanguageForText("Add User") + " Ctrl+Shift+A"),
                                      xArg.Key, aduser_bv, aduser_v)
                    End If

                End If

                If xArg.IsPluginGroupChat Then
                    ' EditPlugin receives the plugin name, then the key twice, because
                    ' placeholders {2} and {5} are both filled from xArg.Key.
                    .AppendFormat("<li class='edit-plugin' onmouseover='javascript:mouseoveroutimage(this,""{3}"");' onmouseout ='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.EditPlugin(""{1}"", ""{2}"", ""{5}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("edit_16", "edit2_16"), Modcommon.GetTemplateValue("edit_16.png", "edit2_16.png")), xArg.PluginName, xArg.Key, edit16_b, edit16, xArg.Key)
                End If

                ' This list item stays open: the pop-over divs appended next go inside it, and the
                ' item is closed only after the pop-over is finished. Clicking the dots calls
                ' togglecontextmenu with the key, "topicons_" plus the key, and "18".
                .AppendFormat("<li class='topmoreicons'>{0}", HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("dot_v", "dot_v2"), Modcommon.GetTemplateValue("dot_v.png", "dot_v2.png"), , "topicons", "onclick='javascript:togglecontextmenu(""" & xArg.Key & """, ""topicons_" & xArg.Key & """, ""18"");' onmouseover='javascript:mouseoveroutdotimage(this,""" + dotv_b + """);' onmouseout ='javascript:mouseoveroutdotimage(this,""" + dotv + """);'"))

                .AppendFormat("<div class='popover au_topicons' id='au_topicons_{0}' style='display: none;'>", xArg.Key)
                .Append("<div class='popover-content'>")
                .Append("<ul class='ack-list'>")
                ' Task appears for one-to-one chats (neither group nor room) and for rooms whose
                ' isValidate is False. A plain group chat fails both clauses and never gets Task,
                ' and every case also needs the task plugin to be enabled.
                If (xArg.IsGroupChat = False AndAlso xArg.IsChatRoom = False) OrElse (xArg.IsChatRoom AndAlso isValidate = False) Then

                    If PluginServices.IsTaskPluginEnabled = True Then

                        ' The chat-type argument is "C" for rooms and "U" otherwise. The action
                        ' name "Task" comes first in the AddTask call, ahead of the key and the
                        ' type.
                        .AppendFormat("<li class='add-task' onmouseover='javascript:mouseoveroutimage(this,""{3}"");' onmouseout ='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.AddTask(""{5}"", ""{1}"", ""{2}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("task_n2", "task_n3"), Modcommon.GetTemplateValue("task_n2.png", "task_n3.png"), Modcommon.ChangeLanguageForText("Task")), xArg.Key, IIf(xArg.IsChatRoom, "C", "U"), svImg13_b, svImg, "Task")

                    End If

                End If

                If xArg.IsChatRoom AndAlso isValidate = False Then
                    ' Drive uses the same window.external.AddTask entry point with "Drive" as its
                    ' first argument. The IIf here always gives "C", because this branch is
                    ' reached only for chat rooms.
                    .AppendFormat("<li class='add-drive' onmouseover='javascript:mouseoveroutimage(this,""{3}"");' onmouseout ='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.AddTask(""{5}"", ""{1}"", ""{2}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("drive_g", "drive_g2"), Modcommon.GetTemplateValue("drive_g.png", "drive_g3.png"), Modcommon.ChangeLanguageForText("Drive")), xArg.Key, IIf(xArg.IsChatRoom, "C", "U"), drive_v_bl, drive_v, "Drive")
                End If

                If xArg.IsChatRoom AndAlso isValidate = False Then
                    ' Meeting also goes through AddTask, with "Meeting" and a fixed "C". The Else
                    ' branch means every chat that is not a room with isValidate False gets the
                    ' acknowledge item, including one-to-one chats, group chats and rooms whose
                    ' isValidate is True.
                    .AppendFormat("<li class='open-meeting' onmouseover='javascript:mouseoveroutimage(this,""{3}"");' onmouseout='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.AddTask(""{5}"", ""{1}"", ""{2}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.calendar_unsel_dark, "calendar_unsel_dark.png", Modcommon.ChangeLanguageForText("Meeting")), xArg.Key, "C", meeting_blue_dark, meeting_grey_dark, "Meeting")
                Else
                    .AppendFormat("<li class='chat-ack' onmouseover='javascript:mouseoveroutimage(this,""{2}"");' onmouseout='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript:window.external.FocusAckMessage(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.ack_icon_orange, "ack_icon_orange.png", "", , , True), xArg.Key, acknowledge16_b, acknowledge16)
                End If

                ' Snooze is present for every chat. mouseoversnoozeimage receives two images on
                ' hover ({2},{3}) and two others on mouse-out ({4},{5}), and togglesnooze receives
                ' only the key.
                .AppendFormat("<li class='chat-snooze'  onmouseover='javascript:mouseoversnoozeimage(this,""{2}"",""{3}"");'  onmouseout ='javascript:mouseoversnoozeimage(this,""{4}"",""{5}"");'  onclick='javascript: togglesnooze(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.snooze_16_c, "snooze_16_c_11.png", Modcommon.ChangeLanguageForText("Snooze for 30 mins"), , , False), xArg.Key, sndozeb, snooze_selc, snooze_16, snoozec)

                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ' The notification toggle appears only for group chats and rooms. The script
                    ' receives the key plus both localized labels, and the mouse events get the
                    ' "_b" pair on hover and the plain pair on mouse-out.
                    .AppendFormat("<li class='chat-notification'  onmouseover='javascript:mouseovernotificationimage(this,""{4}"",""{5}"");'  onmouseout ='javascript:mouseovernotificationimage(this,""{6}"",""{7}"");'  onclick='javascript: togglenotification(""{1}"", ""{2}"",""{3}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.Notifyon2, "Notifyon2.png", Modcommon.ChangeLanguageForText("Notification"), , , False), xArg.Key, ntfyon, ntfyof, ntfyonb, ntfyoffbtab, ntfyontab2, ntfyofftab)
                    ' Exit is limited to real group chats: chat rooms, plugin group chats and RS
                    ' single chats never show it.
                    If xArg.IsGroupChat AndAlso xArg.IsPluginGroupChat = False AndAlso xArg.IsRSSingleChat = False Then
                        .AppendFormat("<li class='chat-exit' onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript: exitgroupchat(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.exit3, "exit3.png", Modcommon.ChangeLanguageForText("Exit")), xArg.Key, exit_b, [exit])
                    End If
                End If

                ' These four closing tags must mirror the openings in reverse order: the ack-list,
                ' the pop-over content, the pop-over, and then the "more" list item.
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</li>")

                ' The close button appears only in the default view, and it calls closechattab
                ' with the key and 1.
                If Modcommon.DEFAULTVIEW Then
                    .AppendFormat("<li class='chat-close' onmouseover='javascript:mouseoveroutimage(this,""{2}"");' onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='closechattab(""{1}"", 1);'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(Modcommon.GetResourceImage("close_18_light", "close_18_dark"), Modcommon.GetTemplateValue("close_18_light.png", "close_18_dark.png"), Modcommon.ChangeLanguageForText("Close")), xArg.Key, clo18red, clo18light)
                End If

                .Append("</ul>")
                ' The label sits after the outer list has closed, so it is a sibling of the
                ' toolbar and not one of its items.
                .Append("<div class='notify-label'>" & ntfyon & "</div>")
            End With
            Return strBuffer.ToString
        Catch ex As Exception
            ' After logging, the function ends without a Return, so callers receive Nothing.
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces two versions of one member entry through ByRef outputs: vHtml uses the "v" status
    ''' image and an li with class 'list', and hHtml uses the "h" image and a plain li. When
    ''' isNeedLI is False the fragments come without li wrappers. When wantVUsers is False, vHtml is
    ''' never assigned and keeps the caller's value. isOwner adds owner='1' to both spans.
    ''' </summary>
    Private Sub GetGroupUserLi(ByVal ckey As String, ByVal U As LUser, ByVal name As String, ByRef vHtml As String, ByRef hHtml As String, Optional ByVal isNeedLI As Boolean = True, Optional ByVal wantVUsers As Boolean = True, Optional ByVal isOwner As Boolean = False)
        Try
            Dim sbuf As New StringBuilder
            Dim vImg As String, hImg As String
            Dim ext As String = String.Empty
            Dim nameHtml As String = WebUtility.HtmlEncode(name)
            ' The display name is encoded in two ways. The visible text is only HTML-encoded. The
            ' dn attribute value has its single quotes escaped first and is then HTML-encoded, so
            ' the escape characters are encoded as well.
            Dim nameAttr As String = WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(name))

            ' A Nothing user still gets the online images, because the helper handles that case
            ' first.
            GetGroupUserStatusImageHtml(U, vImg, hImg)
            If isOwner Then
                ext = " owner='1'"
            End If

            With sbuf
                If wantVUsers Then
                    If isNeedLI Then
                        .Append("<li class='list'>")
                    End If
                    .Append(vImg)
                    .AppendFormat("<span class='dname' {1} dn=""{2}"">{0}</span>", nameHtml, ext, nameAttr)
                    If isNeedLI Then
                        .Append("</li>")
                    End If
                    ' The builder is cleared after vHtml is taken, so hHtml contains only the
                    ' second fragment and not both.
                    vHtml = sbuf.ToString()
                    sbuf.Clear()
                End If

                If isNeedLI Then
                    .Append("<li>")
                End If
                .Append(hImg)
                .AppendFormat("<span class='dname' {1} dn=""{2}"">{0}</span>", nameHtml, ext, nameAttr)

                If isNeedLI Then
                    .Append("</li>")
                End If
                hHtml = sbuf.ToString()
                sbuf.Clear()
            End With

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a user's status to a pair of ready-made img tags. A Nothing user and Online both give
    ''' the online icons. Mobile shows the online or offline mobile icons depending on
    ''' DISPLAY_MOBILE_STATUS_ONLINE, and every other status falls through to the idle icons. The
    ''' function is declared without a return type, so it returns Object and only ever returns
    ''' Nothing, and results reach the caller only through vImg and hImg.
    ''' </summary>
    Private Function GetGroupUserStatusImageHtml(ByVal U As LUser, ByRef vImg As String, ByRef hImg As String)
        Try
            If U Is Nothing Then
                vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.online, "s_online.png")
                hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.user_online_new, "user_online_new.png")
                Return Nothing
            End If
            Select Case U.UserStatus
                Case OM.User.UserStatus.Online
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.online, "s_online.png")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.user_online_new, "user_online_new.png")
                Case OM.User.UserStatus.Offline
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.offline, "s_offline.png")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.useroffline1, "useroffline1.png")
                Case OM.User.UserStatus.Mobile
                    If DISPLAY_MOBILE_STATUS_ONLINE Then
                        ' Only the "v" mobile image gets "mobile" as the fourth argument to
                        ' EmbedImageToHtmlImage. The "h" images and the other statuses leave that
                        ' argument out.
                        vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_7, "mobile_online_7.png", , "mobile")
                        hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_5, "mobile_online_5.png")
                    Else
                        vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_7, "mobile_offline_10.png", , "mobile")
                        hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_5, "mobile_offline_5.png")
                    End If
                Case Else
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.idlechat, "s_idle.png")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.useridle4, "useridle4.png")
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Applies the same status-to-image mapping as GetGroupUserStatusImageHtml, but returns source
    ''' paths from EmbedImageToSourcePath instead of img tags, and it has no "mobile" argument. Any
    ''' change to the mapping should be made in both methods so that they keep showing the same
    ''' icons.
    ''' </summary>
    Private Function GetGroupUserStatusImagePath(ByVal U As LUser, ByRef vImg As String, ByRef hImg As String)
        Try
            If U Is Nothing Then
                vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.online, "s_online.png")
                hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "user_online_new.png")
                Return Nothing
            End If
            Select Case U.UserStatus
                Case OM.User.UserStatus.Online
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.online, "s_online.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "user_online_new.png")
                Case OM.User.UserStatus.Offline
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.offline, "s_offline.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useroffline1, "useroffline1.png")
                Case OM.User.UserStatus.Mobile
                    If DISPLAY_MOBILE_STATUS_ONLINE Then
                        vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_7, "mobile_online_7.png")
                        hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_5, "mobile_online_5.png")
                    Else
                        vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_7, "mobile_offline_10.png")
                        hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_5, "mobile_offline_5.png")
                    End If

                Case Else
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.idlechat, "s_idle.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useridle4, "useridle4.png")

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs while something is being dragged over a chat. Nothing happens in the popup window view,
    ''' or when the receive panel is already enabled. Otherwise, if file names are being dragged,
    ''' the previous list is cleared and the new list is stored on the form. The panel is enabled
    ''' again only when the cursor lies strictly between 5 and 53 pixels down in the panel's own
    ''' coordinates: a Y of 30 enables it, while a Y of 60 or 3 leaves it disabled.
    ''' </summary>
    Public Sub EnableDragOver(ByVal chatkey As String, ByVal e As System.Windows.Forms.DragEventArgs) Implements IChatTabs.EnableDragOver
        Try
            If WINDOW_VIEW = WindowViewType.Popup Then Exit Sub
            Dim cMaster As ChatMaster = GetActiveChatWindow(chatkey)
            If cMaster IsNot Nothing Then
                ' The cursor position is in screen coordinates, so PointToClient converts it to
                ' the panel's own coordinates before the Y check.
                Dim crPoint As Point = cMaster.pnlReceive.PointToClient(System.Windows.Forms.Cursor.Position)
                If cMaster.pnlReceive.Enabled = False Then
                    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                        cMaster.ClearDroppingFiles()
                        cMaster.dropFiles = e.Data.GetData(DataFormats.FileDrop)
                    End If
                    If crPoint.Y > 5 AndAlso crPoint.Y < 53 Then
                        If Not FILECHAT_KEY.Equals("") AndAlso FILEDRAG_PATH.Equals("") Then
                            ' When FILECHAT_KEY is set and FILEDRAG_PATH is empty, the calling
                            ' thread is blocked for 100 ms before the panel is enabled.
                            System.Threading.Thread.Sleep(100)
                        End If
                        cMaster.pnlReceive.Enabled = True
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only in the default view, and only when a tab exists. It looks up the active chat key
    ''' and its arguments, skips plugin tabs, and picks the group form when the key contains
    ''' "conference." and the one-to-one form otherwise. If no matching form exists, cMaster stays
    ''' Nothing and nothing changes.
    ''' </summary>
    Public Sub DisableActiveTabBrowserControls(ByVal isEnable As Boolean) Implements IChatTabs.DisableActiveTabBrowserControls
        Try
            Dim cMaster As ChatMaster

            If Modcommon.DEFAULTVIEW Then
                If Modcommon.ICHAT_TABS.IsTabExists = False Then Exit Sub
                Dim ckey As String = Modcommon.ICHAT_TABS.GetActiveChatKey()
                Dim chatArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(ckey)

                If chatArg IsNot Nothing Then
                    If chatArg.IsPlugin Then
                    Else
                        If (ckey.Contains("conference.")) Then
                            If (Modcommon.ICHAT_TABS.IsGroupChatFormExsits(ckey)) Then
                                cMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(ckey)
                            End If
                        Else
                            If (Modcommon.ICHAT_TABS.IsChatFormExsits(ckey)) Then
                                cMaster = Modcommon.ICHAT_TABS.GetChatForm(ckey)
                            End If
                        End If
                        If cMaster IsNot Nothing Then
                            cMaster.DisableDragControls(chatArg, isEnable)
                            ' When disabling, the receive panel is also disabled directly after
                            ' the form's own DisableDragControls call. When enabling, the panel is
                            ' left to that call.
                            If isEnable = False Then cMaster.pnlReceive.Enabled = isEnable
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the receive panel and resets FILEDRAG_PATH, but only when the panel is currently
    ''' disabled. If the panel is already enabled, FILEDRAG_PATH keeps its value.
    ''' </summary>
    Public Sub EnableDragDrop(ByVal chatkey As String) Implements IChatTabs.EnableDragDrop
        Try
            Dim cMaster As ChatMaster = GetActiveChatWindow(chatkey)
            If cMaster IsNot Nothing AndAlso cMaster.pnlReceive.Enabled = False Then
                cMaster.pnlReceive.Enabled = True
                FILEDRAG_PATH = String.Empty
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless the chat arguments and their RDV object are both present. In that case
    ''' it calls detachwindow on RDV.dlgv.
    ''' </summary>
    Public Sub VideodlgShow(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.VideodlgShow
        Try
            If xArg IsNot Nothing Then
                If xArg.RDV IsNot Nothing Then
                    xArg.RDV.dlgv.detachwindow()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets Enabled on the receive panel, the splitter and the send container to isEnable. In the
    ''' non-default view with CLOSE_INACTIVE_CHAT set, it also starts the form's auto-close timer on
    ''' every call, whether enabling or disabling.
    ''' </summary>
    Public Sub DisableDragControls(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean) Implements IChatTabs.DisableDragControls
        Try
            chatForm.pnlReceive.Enabled = isEnable
            chatForm.SplitterEX1.Enabled = isEnable
            chatForm.pnlSendContainer.Enabled = isEnable

            If Modcommon.DEFAULTVIEW = False AndAlso CLOSE_INACTIVE_CHAT Then
                chatForm.StartAutoCloseTimer(xArg)
            End If
        Catch ex As Exception
            Func.LogData("DisableDragControls", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the shell page: the chattabs list with drag enter and leave handlers, a background
    ''' div, the chat-panels div with the move-tab button inside it, then the user-notify and
    ''' just-notify divs. The seen-users and emoji-chooser markup is appended after these. XElement
    ''' Value joins the CDATA text and the added string in order and drops the html wrapper element,
    ''' so the result is raw markup. The chat-panels div opened in the first CDATA block is closed
    ''' by the second.
    ''' </summary>
    Public Function GetBrowserDocumentText() As String Implements IChatTabs.GetBrowserDocumentText
        Dim moveButtonHtml As String = Func.GetMoveTabHtml(HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("double_arrow_18b", "double_arrow_18w"), Modcommon.GetTemplateValue("double_arrow_18b.png", "double_arrow_18w.png")), Modcommon.ChangeLanguageForText("Switch Tab"))
        Dim elem As XElement
        elem = <html></html>
        elem.Add(<![CDATA[
<ul id='chattabs' class='nav nav-tabs' ondragenter='javascript:dragenternavtab(event)'  ondragleave='javascript:dragleavenavtab(event)'>
</ul> 
<div class='nav-tabs-bg'></div>
<div id='chat-panels'>
]]>)

        elem.Add(moveButtonHtml)
        elem.Add(<![CDATA[
</div>
<div id='user-notify' class='user-notify'></div><div id='just-notify' class='just-notify'></div>
]]>)
        Dim documentContent As String

        documentContent = elem.Value() + BrowserHelper.GetSeenUsersHtml("") + BrowserHelper.GetReactEmojiChooserHtml()

        'Microsoft bug fix
        'http://support.microsoft.com/kb/2053242
        Dim htmlText As String
        ' For IE version 10 or higher, for example 11, the head gets the X-UA-Compatible edge meta
        ' tag. Version 9 gets a body-only page.
        If Modcommon.IE_VERSION >= 10 Then
            htmlText = String.Format("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body>{0}</body></html>", documentContent)
        Else
            htmlText = String.Format("<html><body>{0}</body></html>", documentContent)
        End If
        Return htmlText
    End Function

    ''' <summary>
    ''' Returns the markup for the call notification: an empty photo, name and status fields, and
    ''' five buttons whose src paths and localized titles are inserted between CDATA pieces, all
    ''' joined through Value. The voice accept button calls voicevideoaccept('voice'). The video and
    ''' remote-desktop accept buttons both call voicevideoaccept('video'), and both decline buttons
    ''' call voicevideodecline(). On an exception the function logs it and returns Nothing.
    ''' </summary>
    Private Function GetVoipNotificationHtml() As String
        Try
            Dim voice As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_accept_green_25, "voice_call_accept_green_25.png")
            Dim video As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_call_accept_25_green, "video_call_accept_25_green.png")
            Dim vclose As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_close_25, "voice_call_close_25.png")
            Dim remoteaccept As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.remote_desktop_accept_32_green, "remote_call_accept_32_green.png")
            Dim remoteclose As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.remote_desktop_accept_32_red, "remote_call_close_32.png")
            Dim accept As String = Modcommon.ChangeLanguageForText("Accept")
            Dim decline As String = Modcommon.ChangeLanguageForText("Decline")

            Dim elem As XElement

            elem = <html></html>
            elem.Add(<![CDATA[
<div id="voip-notification">
	<div class="uphoto pull-left"><img class="photo middle" src=""></div>
	<div class="uname pull-left"><span class="name pull-left"></span><br/>
		<span class="call-status pull-left"></span></div>
	<div class="call-buttons pull-right">
		<img id='voice-accept' src="]]>)
            elem.Add(voice)
            elem.Add(<![CDATA[" onclick="voicevideoaccept('voice');" title="]]>)
            elem.Add(accept)
            elem.Add(<![CDATA[" />
		<img id='video-accept' src="]]>)
            elem.Add(video)
            elem.Add(<![CDATA[" onclick="voicevideoaccept('video');" title="]]>)
            elem.Add(accept)
            elem.Add(<![CDATA[" />
  <img id='remotedesktop-accept' src="]]>)
            elem.Add(remoteaccept)
            elem.Add(<![CDATA[" onclick="voicevideoaccept('video');" title="]]>)
            elem.Add(accept)
            elem.Add(<![CDATA[" />
		<img id='voice-decline' src="]]>)
            elem.Add(vclose)
            elem.Add(<![CDATA[" onclick='voicevideodecline();' title="]]>)
            elem.Add(decline)
            elem.Add(<![CDATA[" />
  <img id='remotedesktop-decline' src="]]>)
            elem.Add(remoteclose)
            elem.Add(<![CDATA[" onclick='voicevideodecline();' title="]]>)
            elem.Add(decline)
            elem.Add(<![CDATA[" />
	</div>
</div>
]]>)

            Return elem.Value()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub AddChatTabButton(ByVal cMaster As ChatMaster, ByVal toU As LUser, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) Implements IChatTabs.AddChatTabButton

    End Sub

End Class
