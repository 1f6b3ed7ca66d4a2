' Hosts a WebBrowser inside a plugin tab that shows one of two pages, chosen by IsViewVotes: a
' form for composing a poll, or the vote results of an existing poll message. On Initiate the form
' registers itself with CollectionHelper under its Key and writes the page once, then injects the
' CSS and script for that mode. On Load it fills the project header, subscribes to theme and
' client message events, and in view mode renders the results. Results are read from the message
' log, parsed from delimited vote strings, and written as HTML that replaces the page body. A
' voted Event for the same message ID re-renders them on the UI thread, and closing removes the
' registry entry and the handlers.
Imports System.Text
Imports System.Xml.Linq
Imports mshtml
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.x

Public Class CreateViewPoll
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Set as the browser's ObjectForScripting, so page script calls through window.external, such
    ''' as the Cancel button's ClosePoll, reach this helper.
    ''' </summary>
    Private _pollScript As New ChatScriptHelper(Me)
    ''' <summary>
    ''' Identifies the poll message: it is the key for the log lookup, and incoming voted events are
    ''' matched against it.
    ''' </summary>
    Private _messageID As String
    ''' <summary>
    ''' Defaults to 1/1/1900 when no date is given; SetViewVotesHtml treats year 1900 as "unknown"
    ''' and substitutes the current time before choosing the log table.
    ''' </summary>
    Private _messageDate As DateTime
    Public ProjectKey As String
    Public IsChatRoom As Boolean
    Public IsViewVotes As Boolean
    ''' <summary>
    ''' Filled only from the chat room name when the logged message belongs to a room, and later
    ''' passed to GetGroupTitle.
    ''' </summary>
    Private _projectName As String

    Private _htmlDocument As IHTMLDocument2

    Public Sub New(ByVal pollKey As String, ByVal pKey As String, Optional ByVal isRoom As Boolean = False, Optional ByVal isView As Boolean = False, Optional ByVal messageID As String = "", Optional ByVal messageDate As DateTime = #1/1/1900#, Optional ByVal isPopView As Boolean = False)
        ' All fields are assigned before SetTabImage because the window title it builds depends on
        ' IsViewVotes.
        Me.InitializeComponent()
        Me.Key = pollKey
        Me.ProjectKey = pKey
        Me.IsChatRoom = isRoom
        Me.IsViewVotes = isView
        Me.IsPopupView = isPopView
        Me._messageID = messageID
        Me._messageDate = messageDate
        Me.SetTabImage()
        Me.SetBGColor()
    End Sub

    Public Sub EditValues(ByVal pollKey As String, ByVal pKey As String, Optional ByVal isRoom As Boolean = False, Optional ByVal isView As Boolean = False, Optional ByVal messageID As String = "", Optional ByVal messageDate As DateTime = #1/1/1900#)
        Try
            ' The registry entry is deleted under the old Key before Key changes, then re-added
            ' under the new one, so no stale entry stays under the previous key.
            CollectionHelper.DeletePoll(Me.Key)
            Me.Key = pollKey
            Me.ProjectKey = pKey
            Me.IsChatRoom = isRoom
            Me.IsViewVotes = isView
            Me._messageID = messageID
            Me._messageDate = messageDate
            CollectionHelper.AddPoll(Me.Key, Me)
            ' Re-renders the results for the new message straight away, since Load will not run
            ' again for a form that is already shown.
            Me.SetViewVotesHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTabImage()
        Me.TabImage = My.Resources.tab_poll
        Me.TabImageName = "tab_poll.png"
        Me.PluginName = "Poll"
        ' In view mode the title becomes the translated "View Votes" text, otherwise "Create
        ' Poll", followed by the product name.
        Me.Text = String.Format("{0} - {1}", IIf(Me.IsViewVotes, ChangeLanguageForText("View Votes"), ChangeLanguageForText("Create Poll")), PRODUCT_NAME)
    End Sub

#Region "Events"

    Private Sub CreatePoll_Initiate() Handles Me.Initiate
        Try
            ' Registration is skipped when EditValues or an earlier Initiate already added this
            ' Key.
            If Not CollectionHelper.CheckPollExists(Me.Key) Then CollectionHelper.AddPoll(Me.Key, Me)
            ' Stylesheets and scripts are injected only when this call wrote the page, so an
            ' existing document is not given a second copy of them.
            If Me.BrowserControlDocumentWrite Then Me.AssignStyleSheet()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CreatePoll_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.SetProjectHeader()
            Me.AddHandlers()
            If Me.IsViewVotes Then Me.SetViewVotesHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Methods"

    Private Function BrowserControlDocumentWrite() As Boolean
        Try
            ' Writes the page only when the browser has no document yet; it returns False in that
            ' case, and also when an exception is logged, since the default Boolean is False.
            If Me.webPoll.Document IsNot Nothing Then Return False
            Dim html = String.Format("<html><body>{0}</body></html>", Me.GetCreatePollHtml)
            ' Navigating to about:blank gives the control a document, which OpenNew then clears so
            ' the generated HTML can be written into it.
            Me.webPoll.Navigate("about:blank")
            Me.webPoll.Document.OpenNew(True)
            Me.webPoll.Document.Write(html)
            Me.webPoll.ObjectForScripting = _pollScript
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub AssignStyleSheet()
        Try
            ' Inserting at index 0 puts the reset, button and mode-specific rules first, so any
            ' later stylesheet can override them.
            Dim cssElement As IHTMLStyleSheet = CType(Me.webPoll.Document.DomDocument, IHTMLDocument).createStyleSheet("", 0)
            cssElement.cssText = BubbleChatViewCSS.GetResetCSS & HtmlHelper.GetButtonCSS() & IIf(Me.IsViewVotes, BrowserHelper.GetViewVotesCSS(), BrowserHelper.GetCreatePollCSS())

            Dim head As HtmlElement = Me.webPoll.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = Me.webPoll.Document.CreateElement("script")
            ' Common script plus the view or create script for the current mode; the element is
            ' added to head before AppendStyleSheet, which calls setbodyclassname through
            ' InvokeScript.
            CType(s.DomElement, IHTMLScriptElement).text = HtmlHelper.GetCommonJs() & vbCrLf & IIf(Me.IsViewVotes, BrowserHelper.GetViewPollJS, BrowserHelper.GetCreatePollJS())
            head.AppendChild(s)
            Me.AppendStyleSheet(Me.webPoll)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim bodyClassName As String = String.Empty
            ' The body class is "dark-theme" in dark mode and an empty string otherwise, so
            ' switching back to light clears the class.
            If IS_DARK_THEME Then bodyClassName = "dark-theme"
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {bodyClassName})

            Dim _htmlDocument As IHTMLDocument = DirectCast(wBrowser.Document.DomDocument, IHTMLDocument)
            ' The new sheet goes at index styleSheets.length, the end of the list, so its rules
            ' take precedence; outside dark theme the added sheet stays empty.
            Dim newStyleSheet As IHTMLStyleSheet = _htmlDocument.createStyleSheet("", _htmlDocument.styleSheets.length)
            If IS_DARK_THEME Then newStyleSheet.cssText = BrowserHelper.GetPollThemeCss()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            ' Only Escape has an effect (it closes the form); every other key returns True.
            Select Case pEvtObj.keyCode
                Case Keys.Escape
                    Me.CloseForm()
            End Select
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub OnThemeChange()
        Try
            'Append the styles
            Me.AppendStyleSheet(Me.webPoll)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddHandlers()
        Try
            ' Both events come from objects outside this form, and their handlers keep the form
            ' referenced until RemoveHandlers runs on FormClosed.
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler ExClient.Client.OnMessage, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler ExClient.Client.OnMessage, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadMessageReceived(sender As Object, ByVal msg As Message)
        Try
            ' BeginInvoke needs a window handle, so messages arriving before the form is created,
            ' or after it is gone, are dropped.
            If Not Me.Created Then Exit Sub
            ' The client raises OnMessage off the UI thread; the work is queued to the form's
            ' thread because it touches the WebBrowser.
            Me.BeginInvoke(
                New MethodInvoker(
                    Sub()
                        Me.OnMessageReceived(msg)
                    End Sub
                    )
                )
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnMessageReceived(ByVal msg As Message)
        Try
            If msg.SelectSingleElement(GetType([Event])) IsNot Nothing Then
                Dim xEvent As [Event] = msg.SelectSingleElement(GetType([Event]))
                ' Only an Event marked Voted whose Id equals this poll's message ID triggers a
                ' re-render; all other messages are ignored.
                If xEvent.Voted AndAlso xEvent.Id = Me._messageID Then Me.SetViewVotesHtml()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function HasContent() As Boolean
        Try
            Return Me.webPoll.Document.Body.InnerHtml
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function GetCreatePollHtml()
        Try
            ' View mode starts with an empty body, which SetViewVotesHtml fills later.
            If Me.IsViewVotes Then Return String.Empty

            Dim tran As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            Dim trash As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")

            ' Fixed markup goes in as CDATA nodes and translated text as plain text nodes;
            ' sb.Value joins the text of all of them in order into one HTML string.
            Dim sb As New XElement(XName.Get("html", ""))
            sb.Add(New XCData(vbLf & "<div class=""poll-container"">" & vbLf &
                              "  <div class=""project-header"" id=""project-header"" style=""display: none;"">" & vbLf &
                              "    <img class=""project-img"">" & vbLf &
                              "    <span class=""project-name""></span>" & vbLf &
                              "  </div>" & vbLf &
                              "  <div class=""poll-box poll-question"" onclick=""focustocontrol('txtquestion')"">" & vbLf &
                              "    <label class=""poll-header"">"))
            sb.Add(ChangeLanguageForText("Question"))
            sb.Add(New XCData("</label>" & vbLf &
                              "    <div tabindex=""2"" class=""form-control text-input text-area text-area-name"" id=""txtquestion"" contenteditable=""true"" onkeydown=""oncotenteditabledivkeydown(this, event)"" ondblclick=""javascript: dblclickfocus(this);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);""><pre></pre></div>" & vbLf &
                              "  </div>" & vbLf &
                              "  <div class=""poll-box padding-top-30 noborder"">" & vbLf &
                              "    <label class=""poll-header"">"))
            sb.Add(ChangeLanguageForText("Options"))
            sb.Add(New XCData("</label>" & vbLf &
                              "    <table id=""options-table"" cellspacing=""0"" cellpadding=""0"">" & vbLf &
                              "      <tbody>" & vbLf &
                              "        <tr>" & vbLf &
                              "          <td class=""opt-cell""><span class=""opt-dot""></span><input class=""txt-option"" onkeyup=""onoptionkeyupevent(this);"" type=""text"" placeholder="""))
            ' The form starts with two option rows; only the second gets a trash icon, so the
            ' first row has no remove control.
            sb.Add(ChangeLanguageForText("Enter Option"))
            sb.Add(New XCData("..."" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this); isvalidtxtoption(this);""></td>" & vbLf &
                              "          <td class=""opt-del"" width=""30""></td>" & vbLf &
                              "        </tr>" & vbLf &
                              "        <tr>" & vbLf &
                              "          <td class=""opt-cell""><span class=""opt-dot""></span><input class=""txt-option"" onkeyup=""onoptionkeyupevent(this);"" type=""text"" placeholder="""))
            sb.Add(ChangeLanguageForText("Enter Option"))
            sb.Add(New XCData("..."" onfocus=""javascript: onfocusctrl(this);"" onblur=""  javascript: onblurctrl(this);isvalidtxtoption(this);""></td>" & vbLf &
                              "          <td class=""opt-del"" width=""30""><img class=""cursor-p"" onmouseover=""changetrashicon(this)"" onmouseout=""changetrashicon(this)"" onclick=""removeoptionrow(this);"" src="""))
            sb.Add(trash)
            sb.Add(New XCData("""></td>" & vbLf &
                              "        </tr>" & vbLf &
                              "      </tbody>" & vbLf &
                              "    </table>" & vbLf &
                              "  </div>" & vbLf &
                              "  <div class=""poll-row"">" & vbLf &
                              "    "))
            sb.Add(ChangeLanguageForText("Allow multiple answers"))
            sb.Add(New XCData(vbLf &
                              "    <div class=""custom-chkbox"">" & vbLf &
                              "      <label class=""chkbox-container"" >" & vbLf &
                              "        <input id=""chkmultianswer"" type=""checkbox"" checked=""checked"">" & vbLf &
                              "        <span class=""checkmark""></span>" & vbLf &
                              "      </label>" & vbLf &
                              "    </div>" & vbLf &
                              "  </div>" & vbLf &
                              "  <div class=""buttons-box padding-top"">" & vbLf &
                              "    <span id='status'></span>" & vbLf &
                              "    <img class=""add-load"" src="""))
            sb.Add(tran)
            sb.Add(New XCData(""">" & vbLf &
                              "    <input class=""btn btn-xs btn-success"" id=""createpoll"" style=""display: inline;"" onclick=""javascript: createpoll(this);"" type=""button"" value="""))
            sb.Add(ChangeLanguageForText("Create"))
            sb.Add(New XCData(""">" & vbLf &
                              "    <input class=""btn btn-xs btn-secondary margin-left-5"" id=""cancelpoll"" onclick=""javascript: window.external.ClosePoll();"" type=""button"" value="""))
            sb.Add(ChangeLanguageForText("Cancel"))
            sb.Add(New XCData(""">" & vbLf &
                              "  </div>" & vbLf &
                              "</div>" & vbLf &
                              "           "))
            ' Any exception is logged and the function then returns Nothing, which leaves the page
            ' body empty.
            Return sb.Value

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function SetViewVotesHtml() As String
        Try
            'Set message date if not available
            If Me._messageDate.Year = 1900 Then Me._messageDate = Now

            Dim sb As New StringBuilder

            'Get user log for the message
            Dim messageLog As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(Me._messageDate), 0, Me._messageID)
            If messageLog.IsChatRoom Then
                Dim room As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(Me.ProjectKey)
                If room IsNot Nothing Then Me._projectName = room.GetRoomName
            End If
            'Get project header display and photo
            Dim pName As String = String.Empty, pImg As String = String.Empty
            Me.GetProjectHeader(pName, pImg)

            'Get poll details and votes
            Dim details As PollDetails = JsonToObject(Of PollDetails)(messageLog.Message)
            Dim voteDetails As String = Nothing
            ' The vote string has the form "index||count;index||count", one entry per voted
            ' option, and voteDetails receives extra output that is unused here.
            Dim pollVotes As String = BrowserHelper.GetVotedPollCount(messageLog.VotedUsers, voteDetails)
            Dim votes() As String = {}
            Dim votedUsers() As String
            If Not String.IsNullOrEmpty(pollVotes) Then
                votes = Split(pollVotes, ";")
                ' Each voted-user entry is "name||indexes||time", where indexes is a
                ' comma-separated list of option positions; it is split only when some count
                ' exists, which is the only case that reads it.
                votedUsers = Split(messageLog.VotedUsers, ";")
            End If

            With sb
                .Append("<div class='content-container' id='viewvote' >")
                .Append("<div class='project-header' id='project-header' style='display: block;'>")
                .AppendFormat("<img class='project-img' src='{0}'>", System.Net.WebUtility.HtmlEncode(pImg))
                .AppendFormat("<span class='project-name'>{0}</span>", System.Net.WebUtility.HtmlEncode(pName))
                .Append("</div>")
                .Append("<div class='content-header' id='viewvotecontent'>")
                .AppendFormat("{0}", ChangeLanguageForText("Poll Details"))
                .Append("</div>")
                .Append("<div class='poll-ques-details'>")
                .Append("<div class='poll-question'>")
                .Append(System.Net.WebUtility.HtmlEncode(details.Question))
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='poll-ans-details'>")
                For i As Int16 = 0 To details.Options.Count - 1
                    ' The "||" suffix keeps indexes apart: for option 1, "1||" does not match
                    ' "10||3". With votes "0||2;2||1", option 0 gets 2, option 2 gets 1, and
                    ' option 1 finds nothing.
                    Dim vote As String = votes.Where(Function(opt) opt.StartsWith(i & "||")).Select(Function(opt) opt).FirstOrDefault()
                    ' With no entry found, the pair defaults to {index, 0}, so the option shows 0
                    ' votes and gets no has-votes class.
                    Dim currentVal() As String = New String() {i, 0}
                    If Not String.IsNullOrEmpty(vote) Then currentVal = Split(vote, "||")
                    .AppendFormat("<div class='poll-ans{0}'>", IIf(CDbl(currentVal(1)) > 0, " has-votes", ""))
                    .AppendFormat("<div class='poll-ans-txt'>{0}</div>", System.Net.WebUtility.HtmlEncode(details.Options.Item(i)))
                    .AppendFormat("<div class='poll-vcnt'>{0} vote</div>", currentVal(1))
                    If CDbl(currentVal(1)) > 0 Then
                        .Append("<ul>")
                        For Each userDetail In votedUsers
                            Dim currentUser() As String = Split(userDetail, "||")
                            ' The index is compared as text against each user's list, so a user
                            ' with "0,2" is listed under options 0 and 2.
                            If Split(currentUser(1), ",").Contains(i) Then
                                Dim u As LUser = UserCollection.GetUserByName(currentUser(0))
                                .Append("<li>")
                                ' The user's photo path is built from the user found by name
                                ' together with the index list.
                                .AppendFormat("<div class='uphoto'><img class='middle' src='{0}'></div>", System.Net.WebUtility.HtmlEncode(HtmlHelper.GetUserImagePathOnly(u, currentUser(1))))
                                .Append(System.Net.WebUtility.HtmlEncode(currentUser(0)))
                                .Append("<div class='poll-time'>")
                                .Append(ToFullDateTimeFormat2(OM.Common.Modcommon.ToDateTime(currentUser(2))))
                                .Append("</div>")
                                .Append("</li>")
                            End If
                        Next
                        .Append("</ul>")
                    End If
                    .Append("</div>")
                Next
                .Append("</div>")
                .Append("</div>")
            End With

            ' Replaces the whole body, so each refresh rebuilds the header, question and every
            ' option from scratch.
            Me.webPoll.Document.Body.InnerHtml = sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub SetBGColor()
        ' Sets the shared IS_CUSTOM_PADDING flag before the base class applies the theme colours.
        IS_CUSTOM_PADDING = True
        MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR2, POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    Private Sub SetProjectHeader()
        Try
            Dim pName As String, pImg As String
            Me.GetProjectHeader(pName, pImg)
            ' Passes the name and image path to page script, which fills the hidden header written
            ' by GetCreatePollHtml.
            Me.webPoll.Document.InvokeScript("setprojectheader", New String() {pName, pImg})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub GetProjectHeader(ByRef pName As String, ByRef pImg As String)
        Try
            ' Both outputs are reset first, so callers get empty strings when there is no
            ' ProjectKey, no user is found, or an exception is logged.
            pName = String.Empty
            pImg = String.Empty
            If Not String.IsNullOrEmpty(Me.ProjectKey) Then
                Dim exArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me.ProjectKey)
                ' A key containing "conference." is treated as a group chat; any other key is
                ' treated as a single user.
                If Me.ProjectKey.Contains("conference.") Then
                    'Get for group chat
                    pName = GetGroupTitle(exArgs, Me.IsChatRoom, Me._projectName)
                    pImg = GetGroupPhotoPath(exArgs, False, Me.IsChatRoom, Me.ProjectKey)
                Else
                    'Get for user
                    Dim user As LUser = If(exArgs Is Nothing, UserCollection.GetUser(UserID(Me.ProjectKey)), exArgs.ToUser)
                    If user IsNot Nothing Then
                        pName = user.Name
                        pImg = HtmlHelper.GetUserImagePathOnly(user)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub QuestionFocus()
        Try
            ' Skipped in view mode because the question field exists only on the create page.
            If Me.IsViewVotes Then Exit Sub
            Me.webPoll.Document.InvokeScript("questionfocus")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseForm(Optional isDirectCloseTab As Boolean = False)
        Try
            Me.Close()
            Me.Dispose(True)
            ' The tab is closed only when the form is the default view or embedded rather than
            ' top-level; a top-level popup just closes.
            If Me._defaultView OrElse Not Me.TopLevel Then
                If isDirectCloseTab Then
                    ' With isDirectCloseTab, the tab manager closes the tab directly by Key
                    ' instead of going through this plugin's CloseTab.
                    ICHAT_TABS.CloseTab(Me.Key, True)
                Else
                    Me.CloseTab()
                End If
            End If
        Catch ex As Exception
            Func.LogData("closeNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispose other resources that aren't required
    ''' </summary>
    Private Sub CreatePoll_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Removing the registry entry and the event handlers here releases the references that
            ' would otherwise keep this form reachable.
            CollectionHelper.DeletePoll(Me.Key)
            Me.RemoveHandlers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CreateViewPoll_CloseTabValidator(ByVal args As OM.Plugin.ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            ' Only the create page can block closing, and only while the page script reports
            ' unsent content.
            If Not IsViewVotes AndAlso Me.ContainsContent() Then
                If args.ShowAlert Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        args.IsValid = False
                    End If
                Else
                    ' When no alert may be shown, closing is refused outright rather than silently
                    ' discarding the content.
                    args.IsValid = False
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function ContainsContent() As Boolean
        Try
            ' The script must return the string "1" for content to count; any exception is logged
            ' and False, the default Boolean, is returned.
            Return CStr(Me.webPoll.Document.InvokeScript("containscontent")).Equals("1")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

End Class
