' Shows the user's workflows as a paged table inside a WebBrowser: the markup, styles and script
' are built in .NET, and each row is added by calling page script functions through InvokeScript.
' On load the form writes the HTML shell, injects the styles and script, reads the calendar
' settings, fills the first page of local workflows and subscribes to shared theme and workflow
' events. The "My" tab reads pages from the local database. The "All" tab sends a server request
' and receives its rows later through the LoadAllUserWorkflows event. Both tabs share one page
' counter, and ReloadWorkflow resets it. Handlers are detached when the form closes, or when a
' handler finds the form already disposed.
Imports OM.Common
Imports OM.User
Imports System.Text
Imports System.Net
Imports OM.Plugin

Public Class WorkflowList

#Region "Private Variables"
    ''' <summary>
    ''' Set as the browser's ObjectForScripting, so page script reaches it as window.external. It is
    ''' constructed with this form.
    ''' </summary>
    Private _workflowScript As New WorkflowScriptHelper(Me)
    ''' <summary>
    ''' Passed to the schedule formatter for each row's When column. It stays Nothing if the stored
    ''' calendar setting can't be read.
    ''' </summary>
    Private _calSettings As CalendarSettings
    ''' <summary>
    ''' _pageCount is both the page size and the row count at which the "show more" icon appears.
    ''' _pageIndex is the next page to load, shared by both tabs, raised after each page arrives and
    ''' reset to 0 by ReloadWorkflow.
    ''' </summary>
    Private _pageCount As Short = 20, _pageIndex As Short = 0
    ''' <summary>
    ''' Current filters. The department filter is only sent with server requests for the All tab;
    ''' the local load uses the text alone.
    ''' </summary>
    Private _searchVal, _searchDepartment As String
    ''' <summary>
    ''' Chooses where pages come from, whether added or synced rows are shown, and whether the Sync
    ''' menu item appears.
    ''' </summary>
    Public IsAllTabSelected As Boolean
    ''' <summary>
    ''' Kept so RemoveHandlers can detach the mousedown handler from the same DOM object it was
    ''' attached to.
    ''' </summary>
    Private _htmlDocument As mshtml.IHTMLDocument2
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

#Region "Private Methods"

    Private Sub WorkflowList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The order matters: the shell must exist before styles and script are injected, and the
        ' injected script must be present before rows are added through InvokeScript.
        Try
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            LoadLeaveSettings()
            LoadWorkflows()
            AddHandlers()

            ' Runs once the first page is in place, passing the current scrollbar theme name.
            webWorkflow.Document.InvokeScript("setscrolllistener", New String() {Func.GetCustomScrollbarTheme()})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' The page is written only once. Navigating to about:blank yields a Document, whose
            ' content OpenNew and Write then replace with the generated markup. If GetHtml fails
            ' it returns Nothing, and the body is left empty.
            If webWorkflow.Document Is Nothing Then
                Dim sHtml As String = String.Format("<html><body>{0}</body></html>", GetHtml)
                webWorkflow.Navigate("about:blank")
                webWorkflow.Document.OpenNew(True)
                webWorkflow.Document.Write(sHtml)
            End If

            ' From here on, calls to window.external in the page go to the helper.
            If webWorkflow.ObjectForScripting Is Nothing Then
                webWorkflow.ObjectForScripting = _workflowScript
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet()
        Try
            ' Inserted at index 0, so the base list and scrollbar styles come before any sheet
            ' added later, such as the dark theme sheet.
            Dim styleSheet As Object = CType(CType(webWorkflow.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetListStyles() & vbCrLf & Func.GetCustomScrollbarMinCSS()

            Dim head As HtmlElement = webWorkflow.Document.GetElementsByTagName("head")(0)
            ' Setting the script element's text and appending it to head makes the browser run the
            ' list and scrollbar script, defining the functions later called by name.
            Dim script As HtmlElement = webWorkflow.Document.CreateElement("script")
            CType(script.DomElement, mshtml.IHTMLScriptElement).text = HtmlHelper.GetListJS() & vbCrLf & Func.GetCustomScrollbarJS(True)
            head.AppendChild(script)

            AppendStyleSheet(webWorkflow)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            ' Also reached from OnThemeChange, which can fire after the browser is gone or before
            ' it has a document.
            If wBrowser.IsDisposed Then Return
            If wBrowser.Document Is Nothing Then Return

            SetBodyClassName()
            If Template.IS_DARK_THEME Then
                Dim htmlDocument As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
                ' Added at index styleSheets.length, so it is the last sheet and wins over earlier
                ' rules of equal specificity.
                Dim styleSheet As Object = CType(htmlDocument.createStyleSheet("", htmlDocument.styleSheets.length), mshtml.IHTMLStyleSheet2)
                styleSheet.cssText = HtmlHelper.GetListThemeCSS() & vbCrLf & HtmlHelper.GetRomeDarkThemeCss()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetBodyClassName()
        Try
            ' Builds a space-separated class list. Dark theme for a manager gives "dark-theme
            ' manager". Light theme for a non-manager whose host reports IsIE9Above as false gives
            ' " ie9".
            Dim sClass As String = String.Empty

            If Template.IS_DARK_THEME Then
                sClass = "dark-theme"
            End If

            If PLUGIN_HOST.IsAmAdmin OrElse PLUGIN_HOST.IsAmManager Then
                sClass &= " manager"
            End If

            If Not PLUGIN_HOST.IsIE9Above Then
                sClass &= " ie9"
            End If

            webWorkflow.Document.InvokeScript("setbodyclassname", New String() {sClass})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetHtml() As String
        GetHtml = Nothing
        Try
            ' This template-chosen file name is passed to the embed call, and also written as
            ' mouseoutimg, so the hover script can swap the icon back.
            Dim sAdd22GPath = ModCommon.GetTemplateValue("add_22_b.png", "add_22_g.png")
            Dim sAdd22Path As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("add_22", "add_22_g"), sAdd22GPath, True)

            ' Embeds the blue icon under the name add_22_blue.png, the same name the markup gives
            ' as mouseinimg.
            Dim sAdd22BPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_22_b, "add_22_blue.png", True)
            Dim sMore18Path = PLUGIN_HOST.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
            Dim sLoaderIcon = PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")

            ' An XML literal with CDATA sections keeps the HTML as raw text. The embedded
            ' expressions add localized labels, department options and image sources.
            Dim xHtml = <html><![CDATA[
<div class="container-fluid pt-2">
  <div class="row sticky-top">
    <div class="col">
      <h4>]]><%= ChangeLanguageForText("Workflows") %><![CDATA[</h4>
      <ul class="nav nav-tabs nav-sm wf-tabs pt-1">
        <li class="nav-item">
          <a id="lnkmywf" class="nav-link active" href="javascript:changewftab('M');">]]><%= ChangeLanguageForText("My") %><![CDATA[</a>
        </li>
        <li class="nav-item">
          <a id="lnkallwf" class="nav-link" href="javascript:changewftab('A');">]]><%= ChangeLanguageForText("All") %><![CDATA[</a>
        </li>
      </ul>
    </div>
  </div>
  <div class="row pt-2">
    <div class="col form-inline ie-w-80 pt-2">
      <div class="form-group mb-2 ml-0">
        <select class="form-control form-control-sm mr-2" onchange="searchworkflow();" id="cbodepartments">
          ]]><%= GetDepartmentsHtml() %><![CDATA[
        </select>
        <input type="text" class="form-control form-control-sm" onkeyup="javascript: onsearchkeyup(this, event);" id="txtsearch" placeholder="]]><%= ChangeLanguageForText("Workflow Name") %><![CDATA[">
      </div>
      <button type="button" class="btn btn-primary btn-sm mb-2 ml-2" onclick="searchworkflow();">]]><%= ChangeLanguageForText("Search") %><![CDATA[</button>
    </div>
    <div class="col-1 float-right text-right pt-2 add ie-w-10">
      <img onclick='addworkflow(0);' src="]]><%= sAdd22Path %><![CDATA[" mouseinimg="add_22_blue.png" mouseoutimg="]]><%= sAdd22GPath %><![CDATA[" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);"  />
    </div>
  </div>
</div>
<div class="container-fluid wf-list">
  <div class="row ">
    <div class="col">
      <table id="workflow-table" class="table table-hover table-sm">
        <thead class="table-head-sticky">
          <tr>
            <th class='td-user'>]]><%= ChangeLanguageForText("User") %><![CDATA[</th>
            <th>]]><%= ChangeLanguageForText("Name") %><![CDATA[</th>
            <th>]]><%= ChangeLanguageForText("Condition") %><![CDATA[</th>
            <th>]]><%= ChangeLanguageForText("When") %><![CDATA[</th>
            <th>]]><%= ChangeLanguageForText("Action") %><![CDATA[</th>
            <th width="50px" style="text-align:center;">]]><%= ChangeLanguageForText("Active") %><![CDATA[</th>
            <th width="60px"></th>
          </tr>
        </thead>
        <tbody>
        </tbody>
      </table>
      <div id="previous_message" class="previous_message"><img class="load" src="]]><%= sLoaderIcon %><![CDATA[" /><img class="info" onclick="window.external.ShowMoreWorkflow();" title="]]><%= ChangeLanguageForText("Show More Workflow") %><![CDATA[" src="]]><%= sMore18Path %><![CDATA[" /></div>
    </div>
  </div>
</div>
<div class="modal " id="wfmodal" tabindex="-1" style="display:none" onclick="hidemodalpopup();">
  <div class="modal-dialog modal-dialog-centered" >
    <div class="modal-content" onclick="event.stopPropagation();">
      <div class="modal-body mt-3" id="modalmsg">
          A simple danger alert—check it out!
      </div>
      <div class="modal-footer border-top-0">
        <button type="button" class="btn btn-secondary" onclick="hidemodalpopup();">Close</button>
      </div>
    </div>
  </div>
</div>
<div id="wfmodalbackdrop" class="modal-backdrop show" style="display:none;"></div>
<div id="sync-status">Sync...</div>
               ]]></html>

            ' Value joins the text content of the element, so the result is the HTML inside the
            ' html tags without the html wrapper itself.
            Return xHtml.Value
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function GetDepartmentsHtml() As String
        GetDepartmentsHtml = Nothing
        Try
            Dim sb As New StringBuilder
            ' Only admins and managers get options; for anyone else the select is left empty. The
            ' first option has an empty value, meaning all departments. Group names are
            ' HTML-encoded both as value and as label.
            If PLUGIN_HOST.IsAmAdmin OrElse PLUGIN_HOST.IsAmManager Then
                Dim groups As List(Of GroupInfo) = UserServices.GetManagerUserGroupsOnly()
                ' A failed group lookup gives an empty select rather than only the "All
                ' Departments" entry.
                If groups Is Nothing Then Return String.Empty
                With sb
                    .AppendFormat("<option value=''>-- {0} --</option>", ChangeLanguageForText("All Departments"))
                    For Each group As GroupInfo In groups
                        .AppendFormat("<option value='{0}'>{0}</option>", WebUtility.HtmlEncode(group.Groupname))
                    Next
                End With
            End If
            Return sb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Theme, sync status, add and delete replies, synced rows (My tab), the All tab's rows and
    ''' the page's right click.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            ' Each subscription here has a matching removal in RemoveHandlers.
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler WorkflowEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
            AddHandler WorkflowEventHandlers.AddResponse, AddressOf OnAddResponse
            AddHandler WorkflowEventHandlers.DeletedWorkflows, AddressOf OnDeletedWorkflows
            ' Reload notifications go to AddWorkflows, which ignores them while the All tab is
            ' selected.
            AddHandler WorkflowEventHandlers.ReloadWorkflows, AddressOf AddWorkflows
            AddHandler WorkflowEventHandlers.LoadAllUserWorkflows, AddressOf OnLoadAllUserWorkflowsFromServer
            ' The DOM document is cast to its event interface so that right clicks in the page can
            ' be caught in .NET.
            _htmlDocument = CType(webWorkflow.Document.DomDocument, mshtml.IHTMLDocument2)
            AddHandler CType(_htmlDocument, mshtml.HTMLDocumentEvents2_Event).onmousedown, AddressOf WebBrowser_mousedown
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            ' Removing a handler that isn't attached does nothing, so this can run more than once:
            ' on close and from any handler that finds the form disposed.
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler WorkflowEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
            RemoveHandler WorkflowEventHandlers.AddResponse, AddressOf OnAddResponse
            RemoveHandler WorkflowEventHandlers.DeletedWorkflows, AddressOf OnDeletedWorkflows
            RemoveHandler WorkflowEventHandlers.ReloadWorkflows, AddressOf AddWorkflows
            RemoveHandler WorkflowEventHandlers.LoadAllUserWorkflows, AddressOf OnLoadAllUserWorkflowsFromServer
            If _htmlDocument IsNot Nothing Then RemoveHandler CType(_htmlDocument, mshtml.HTMLDocumentEvents2_Event).onmousedown, AddressOf WebBrowser_mousedown
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            ' Theme events can arrive after the form is disposed. In that case the form only
            ' unsubscribes.
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If

            ' Reapplies the body classes and dark sheet, then switches the custom scrollbar to the
            ' new theme.
            AppendStyleSheet(webWorkflow)
            webWorkflow.Document.InvokeScript("changecustomscrollbartheme", New String() {Func.GetCustomScrollbarTheme()})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub OnUpdateSyncStatus(status As String)
        Try
            ' BeginInvoke needs a window handle, so status updates before the form is created are
            ' dropped.
            If Not Me.Created Then Exit Sub
            If Me.IsDisposed Then
                RemoveHandlers()
                Exit Sub
            End If

            ' BeginInvoke runs the script call on the form's UI thread. DoEvents then processes
            ' pending messages so the status text can repaint.
            Me.BeginInvoke(Sub()
                               webWorkflow.Document.InvokeScript("updatesyncstatus", New String() {status})
                               Application.DoEvents()
                           End Sub)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnAddResponse(success As Boolean, pWFArg As PostWorkflowArg, errorMessage As String)
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If

            ' Only a reply for the All tab with a workflow and no error adds a row. On the My tab,
            ' new rows arrive through the reload event instead.
            If IsAllTabSelected = False OrElse pWFArg Is Nothing OrElse Not String.IsNullOrEmpty(errorMessage) Then Return

            Dim wfArg As New OTWorkflowArgs
            wfArg.ServerWorkflowID = pWFArg.workflow_id
            wfArg.WorkflowName = pWFArg.workflow_name
            wfArg.Description = pWFArg.description
            wfArg.ConditionType = pWFArg.condition_type
            wfArg.ConditionMessage = pWFArg.condition_message
            wfArg.WhenType = pWFArg.when_type
            wfArg.ActionType = pWFArg.action_type
            wfArg.ActionMessage = pWFArg.action_message
            ' The start date is parsed as UTC and converted to local time for the When column.
            wfArg.StartDate = TaskActions.UTCFormatDate(pWFArg.start_date).ToLocalTime
            wfArg.Repeat = pWFArg.repeat
            wfArg.UserName = pWFArg.user_name
            ' Replies are always shown as active, whatever state the server holds.
            wfArg.IsActive = True

            ' Inserts the row at the top without changing _pageIndex.
            AddWorkflowsOnly(New List(Of OTWorkflowArgs) From {wfArg})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnDeletedWorkflows(wfIDs() As Long)
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If

            Me.BeginInvoke(Sub()
                               ' The IDs are joined into one argument; for example {12, 40}
                               ' becomes "12,40" for the page's deleteworkflows.
                               webWorkflow.Document.InvokeScript("deleteworkflows", New String() {String.Join(",", wfIDs)})
                           End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub WebBrowser_mousedown(pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' In the MSHTML event object, button 2 is the right button; all other clicks are
            ' ignored.
            If pEvtObj.button <> 2 Then Exit Sub
            ' Syncing applies only to the My tab, so the Sync item is hidden on the All tab. The
            ' menu opens at the click's client coordinates relative to the browser.
            mnuSync.Visible = (Not IsAllTabSelected)
            mnuWorkflow.Show(webWorkflow, New Point(pEvtObj.clientX, pEvtObj.clientY))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadLeaveSettings()
        Try
            ' If the stored value doesn't convert to LeaveSettings, _calSettings keeps its
            ' previous value.
            Dim leaveSetting As LeaveSettings = ToClassObject(Of LeaveSettings)(New OTSettings().GetSettingValue(OTDB, "calendar_settings"))
            If leaveSetting IsNot Nothing Then _calSettings = leaveSetting.Calendar
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadWorkflows()
        Try
            ' Loads one page of local workflows filtered by the search text. With index 0 and
            ' count 20, the first 20 appear and the index becomes 1. If the call throws, the index
            ' is not advanced.
            Dim oWFArgs As List(Of OTWorkflowArgs) = New OTWorkflow().GetWorkflows(OTDB, _searchVal, _pageIndex, _pageCount)
            For Each wfArgs As OTWorkflowArgs In oWFArgs
                AddWorkflowRowHtml(wfArgs)
            Next
            ShowWorkflowLoader(oWFArgs.Count)
            _pageIndex += 1
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub LoadWorkflowsFromServer()
        Try
            ' This only sends the request. The rows and the page advance come later in
            ' OnLoadAllUserWorkflowsFromServer.
            WorkflowActions.RequestAllWorkflows(_searchDepartment, _searchVal, _pageIndex, _pageCount)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowWorkflowLoader(ByVal count As Integer)
        Try
            ' A full page means more rows may exist. For example, 20 rows at page size 20 shows
            ' the "more" icon, while 7 hides it. If exactly 20 exist, the next click returns 0
            ' rows and hides the icon.
            If count >= _pageCount Then
                webWorkflow.Document.InvokeScript("showprevmsgloaderinfo")
            Else
                webWorkflow.Document.InvokeScript("hideprevmsgloader")
            End If

            ' Processes pending messages so the loader change is drawn before the form continues.
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddWorkflows(ByVal oWFArgs As List(Of OTWorkflowArgs))
        Try
            ' Reload notifications concern local workflows, so they are skipped while the All tab
            ' shows server rows.
            If IsAllTabSelected Then Return
            AddWorkflowsOnly(oWFArgs)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddWorkflowsOnly(ByVal oWFArgs As List(Of OTWorkflowArgs))
        Try
            If Me.IsDisposed Then Exit Sub
            ' The rows are added on the UI thread with insertTopPos 1. Unlike paged loads, this
            ' path leaves _pageIndex unchanged.
            Me.BeginInvoke(Sub()
                               For Each wfArgs As OTWorkflowArgs In oWFArgs
                                   AddWorkflowRowHtml(wfArgs, 1)
                               Next
                           End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnLoadAllUserWorkflowsFromServer(oWFArgs As List(Of OTWorkflowArgs))
        Try
            If Me.IsDisposed Then Exit Sub
            ' Server pages arrive through an event. The rows are appended on the UI thread, then
            ' the same loader and page-counter steps as LoadWorkflows follow.
            Me.BeginInvoke(Sub()
                               For Each wfArgs As OTWorkflowArgs In oWFArgs
                                   AddWorkflowRowHtml(wfArgs)
                               Next

                               ShowWorkflowLoader(oWFArgs.Count)
                               _pageIndex += 1
                           End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text of each cell, then passes the id, the cells and insertTopPos to the page's
    ''' addworkflowrow. Paged loads pass 0; added or synced rows pass 1. The return value is always
    ''' Nothing.
    ''' </summary>
    Private Function AddWorkflowRowHtml(ByVal wfArgs As OTWorkflowArgs, Optional ByVal insertTopPos As Short = 0) As String
        AddWorkflowRowHtml = Nothing

        Try
            Dim sAdd22Path As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("edit_16", "edit_16_g"), ModCommon.GetTemplateValue("edit2_16.png", "edit2_16_g.png"), True)
            Dim sAddBath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_16_b, "edit2_16_b.png", True)

            Dim sDelete16Path As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("delete_16", "delete_16_g"), ModCommon.GetTemplateValue("delete_16.png", "delete_16_g.png"), True)
            Dim sDelete16Path1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.delete_16_r, "delete_16_r.png", True)

            Dim sAlertPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.alert_20, "alert_20.png", True)

            ' Names are HTML-encoded for display. Names placed inside script calls in attributes
            ' first have their single quotes escaped, then are HTML-encoded.
            Dim sUser As String = WebUtility.HtmlEncode(wfArgs.UserName)
            Dim sWfname As String = WebUtility.HtmlEncode(wfArgs.WorkflowName)
            Dim sCondition, sWhen, sAction, sActive, sOptions As String
            ' Unknown condition codes display as "None".
            Select Case wfArgs.ConditionType
                Case "API"
                    sCondition = ChangeLanguageForText("Api")
                Case "MSGCONTAINS"
                    sCondition = ChangeLanguageForText("Received Message Contains")
                Case "OFFLINEUSERS"
                    sCondition = ChangeLanguageForText("Offline Users")
                Case "LEAVEREPORT"
                    sCondition = ChangeLanguageForText("Leave Report")
                Case Else
                    sCondition = ChangeLanguageForText("None")
            End Select

            ' Turns the start date and repeat setting into display text, using the calendar
            ' settings loaded at startup.
            sWhen = WorkflowActions.ConvertSceduleToDisplayFormat(_calSettings, wfArgs.StartDate, wfArgs.Repeat, True)
            Select Case wfArgs.ActionType
                Case "MESSAGE"
                    sAction = ChangeLanguageForText("Message")
                Case "TASK"
                    sAction = ChangeLanguageForText("Task")
            End Select

            ' For example, id 42 that is active gives a toggle with the checked attribute whose
            ' change calls activeworkflow(this, 42, "user").
            sActive = String.Format("<div class='ui toggle checkbox'><input name='chkwfactive' type='checkbox' onchange='activeworkflow(this, {0}, ""{2}"")' {1}><label for='chkwfactive'></label></div>",
                                    wfArgs.ServerWorkflowID, IIf(wfArgs.IsActive, "checked", ""), WebUtility.HtmlEncode(Func.EscapeSingleQuotes(wfArgs.UserName)))

            Dim sAlert As String = String.Empty
            ' For id 42 with an error, a hidden span alert42 holds the encoded message, next to an
            ' icon that calls showmodalpopup(42).
            If Not String.IsNullOrEmpty(wfArgs.ErrorMessage) Then
                sAlert = String.Format("<span id='alert{0}' class='d-none'>{2}</span><img class='pr-2' onclick='showmodalpopup({0});' src='{1}'>", wfArgs.ServerWorkflowID, sAlertPath, WebUtility.HtmlEncode(wfArgs.ErrorMessage))
            End If
            ' mouseoutimg is the template file name plus ".png", for example "edit2_16_g.png", so
            ' the hover script can restore the icon.
            sOptions = String.Format("{3}<img onclick='addworkflow({0}, ""{4}"");' mouseinimg='edit2_16_b.png' mouseoutimg='{5}.png' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' src='{1}'><img class='pl-2' onclick='deleteworkflow({0});' mouseinimg='delete_16_r.png' mouseoutimg='{6}.png' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' src='{2}'>", wfArgs.ServerWorkflowID, sAdd22Path, sDelete16Path, sAlert, WebUtility.HtmlEncode(Func.EscapeSingleQuotes(wfArgs.UserName)), GetTemplateValue("edit2_16", "edit2_16_g"), GetTemplateValue("delete_16", "delete_16_g"))

            webWorkflow.Document.InvokeScript("addworkflowrow", New String() {wfArgs.ServerWorkflowID, sUser, sWfname, sCondition, sWhen, sAction, sActive, sOptions, insertTopPos})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub ShowMoreWorkflow()
        Try
            ' The loader image is shown and drawn with DoEvents before the next page loads, since
            ' local loads run synchronously.
            webWorkflow.Document.InvokeScript("showprevmsgloaderimg")
            Application.DoEvents()
            LoadWorkflowsByType()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadWorkflowsByType()
        Try
            If IsAllTabSelected Then
                LoadWorkflowsFromServer()
            Else
                LoadWorkflows()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SearchWorkflow(ByVal sValue As String, department As String)
        Try
            ' The filters are stored first, because the reload reads them when it requests page 0.
            _searchVal = sValue
            _searchDepartment = department
            ReloadWorkflow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ReloadWorkflow()
        Try
            ' Resets paging and clears the table, then loads the first page for whichever tab is
            ' selected.
            _pageIndex = 0
            webWorkflow.Document.InvokeScript("deleteallrows")
            ShowMoreWorkflow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSync_Click(sender As Object, e As EventArgs) Handles mnuSync.Click
        Try
            ' This item is only visible on the My tab, because WebBrowser_mousedown hides it on
            ' the All tab.
            WorkflowActions.SyncWorkflowWithServer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuRefresh_Click(sender As Object, e As EventArgs) Handles mnuRefresh.Click
        Try
            ReloadWorkflow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub WorkflowList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Detaches from the shared events and the page's mousedown so they no longer call into
            ' the closed form.
            RemoveHandlers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PrintHtml()
        Console.WriteLine(webWorkflow.Document.Body.InnerHtml)
    End Sub
#End Region

End Class
