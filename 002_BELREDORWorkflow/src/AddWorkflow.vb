' A Windows form that hosts a WebBrowser control and builds a workflow editor inside it. The
' editor has four sections (name and description, condition, schedule, action), and its markup,
' CSS and script are all generated in code. Init writes the page, injects the styles and the
' GetAddJS script, and sets a helper as ObjectForScripting; InvokeScript calls can only reach
' functions that exist in that page. On Load the form subscribes to shared workflow events and
' fills the editor, either from the local database or from a server reply that arrives later
' through an event. Events raised off the UI thread are marshalled with BeginInvoke. Cached
' comma-separated recipient strings let the page re-render its user, room and department chips on
' demand.
Imports OM.Plugin.TaskActions
Imports mshtml
Imports System.Text
Imports OM.Plugin
Imports OM.OMDB
Imports OM.User.UserServices
Imports OM.Common
Imports OM.Common.Func

Public Class AddWorkflow
  ''' <summary>
  ''' Helper built with a reference to this form. BrowserControlDocumentWrite assigns it as
  ''' ObjectForScripting, so page script calls into it rather than into the form directly.
  ''' </summary>
  Dim _workflowScript As WorkflowScriptHelper = New WorkflowScriptHelper(Me)
  ''' <summary>
  ''' Set outside this class when a save starts. OnAddResponse ignores every save response while it
  ''' is False, and resets it to False when a save fails, so later responses are ignored until the
  ''' next save.
  ''' </summary>
  Public IsSavePressed As Boolean
  ''' <summary>
  ''' Zero means a new workflow: LoadWorkflow shows an empty form and skips the database. A non-zero
  ''' value filters save responses in OnAddResponse and deletion notices in OnDeletedWorkflows.
  ''' </summary>
  Public Property ServerWorkflowID As Long
  ''' <summary>
  ''' Copied from the loaded workflow in LoadWorkflow(OTWorkflowArgs). GetActionSuffix reads it to
  ''' pick which recipient picker the action chips go into.
  ''' </summary>
  Private _actionType As String
  ''' <summary>
  ''' Decides the loading route on Load: True reads the workflow from the local database, False asks
  ''' the server and waits for LoadWorkflowDetails.
  ''' </summary>
  Private _isMyName As Boolean
  ''' <summary>
  ''' Last recipient string given to GetActionUsersHtml(users). The parameterless overload
  ''' re-renders from it.
  ''' </summary>
  Private _actionUsers As String
  ''' <summary>
  ''' Cached by GetConditionMsgContiansUsersHtml and replayed by ResetConditionMsgContainsUsersHtml.
  ''' </summary>
  Private _conditionMsgContainsUsers As String
  ''' <summary>
  ''' Cached by GetConditionOfflineUsersHtml and replayed by ResetConditionOfflineUsersHtml.
  ''' </summary>
  Private _conditionOfflineUsers As String
  ''' <summary>
  ''' Cached by GetConditionLeaveUsersHtml and replayed by ResetConditionLeaveUsersHtml.
  ''' </summary>
  Private _conditionLeaveUsers As String
  ''' <summary>
  ''' Filled by LoadLeaveSettings from the "calendar_settings" value. Stays Nothing when that value
  ''' converts to Nothing or the lookup throws.
  ''' </summary>
  Public CalSettings As CalendarSettings

  ''' <summary>
  ''' Stores the workflow ID and works out the loading route before the form loads. A userName for
  ''' which IsMyOwnName is False makes Load request the details from the server instead of reading
  ''' them locally.
  ''' </summary>
  Public Sub New(id As Long, userName As String)
    MyBase.New()
    'This call is required by the designer.
    InitializeComponent()
    ' Double buffering on the form and then on every child control reduces flicker while the
    ' hosted page redraws.
    DoubleBuffered = True
    DoubleBufferedToAllControls(Me)
    'Add any initialization after the InitializeComponent() call.
    ServerWorkflowID = id
    ' Evaluated once here and never recomputed, so the loading route cannot change after
    ' construction.
    _isMyName = IsMyOwnName(userName)
  End Sub

  ''' <summary>
  ''' Handlers are attached before anything is requested, so a fast server reply to
  ''' RequestWorkflowDetails cannot be raised before OnLoadWorkflowDetailsFromServer is subscribed.
  ''' </summary>
  Private Sub AddWorkflow_Load(sender As Object, e As System.EventArgs) Handles Me.Load
    Try
      AddHandlers()
      LoadLeaveSettings()
      If Not _isMyName Then
        ' Shows the page's loading indicator. DoEvents lets it paint before the request goes out,
        ' and OnLoadWorkflowDetailsFromServer hides it again when the reply arrives.
        webWorkflow.Document.InvokeScript("showloading")
        Application.DoEvents()
        ' Fire-and-forget request; the result arrives later through
        ' WorkflowEventHandlers.LoadWorkflowDetails, not as a return value.
        RequestWorkflowDetails(ServerWorkflowID)
      Else
        ' Reads from the local database synchronously, so no loading indicator is shown on this
        ' route.
        LoadWorkflow()
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the page, injects its styles and script, then runs the page's ready logic. The two
  ''' InvokeScript calls only work after the script from AssignStyleSheet is in the page, which is
  ''' why the order here matters.
  ''' </summary>
  Public Sub Init()
    Try
      BrowserControlDocumentWrite()
      AssignStyleSheet()
      webWorkflow.Document.InvokeScript("ondocumentready")
      ' The Long ID is placed in a String array and converted implicitly, so an ID of 0 reaches
      ' the script as "0".
      webWorkflow.Document.InvokeScript("setisnewworkflow", New String() {ServerWorkflowID})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Reads the "calendar_settings" value and converts it to LeaveSettings. Only the Calendar part
  ''' is kept, in CalSettings.
  ''' </summary>
  Private Sub LoadLeaveSettings()
    Try
      Dim oSettings As LeaveSettings = ModCommon.ToClassObject(Of LeaveSettings)(New OTSettings().GetSettingValue(ModCommon.OTDB, "calendar_settings"))
      If oSettings IsNot Nothing Then
        CalSettings = oSettings.Calendar
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Entry point for the local route. A zero ID sets up a blank editor; any other ID is read from
  ''' the database and handed to the overload that fills the page.
  ''' </summary>
  Private Sub LoadWorkflow()
    Try
      ' New workflow: put focus in the name box and seed one blank web API condition row, then
      ' skip the database read entirely.
      If ServerWorkflowID = 0 Then
        webWorkflow.Document.InvokeScript("focuswfname")
        AddEmptyConditionRow()
        Return
      End If
      ' Local lookup by ID; the result goes through the same overload used for server replies, so
      ' both routes fill the page identically.
      Dim oWfArg As OTWorkflowArgs = New OTWorkflow().GetWorkflow(ModCommon.OTDB, ServerWorkflowID)
      LoadWorkflow(oWfArg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fills the page from a workflow record, shared by the local and server routes. The start date
  ''' is split into display strings, and the ten values are handed to the page's
  ''' assignworkflowvalues function in one call.
  ''' </summary>
  Private Sub LoadWorkflow(oWFArg As OTWorkflowArgs)
    Try
      Dim sDate As String = String.Empty
      Dim sTime As String = String.Empty
      ' Years up to 1900 count as no start date, so sDate and sTime stay empty. For example, a
      ' default DateTime (year 1) leaves both fields blank in the page.
      If oWFArg.StartDate.Year > 1900 Then
        sDate = DisplayRomeDateOnlyFormat(oWFArg.StartDate)
        ' Time is shown only when the hour or minute is non-zero. A start of 09:30 gives a time
        ' string; exactly midnight gives an empty one, and seconds alone do not count.
        If oWFArg.StartDate.Hour > 0 OrElse oWFArg.StartDate.Minute > 0 Then
          sTime = DisplayRomeTimeFormat(oWFArg.StartDate)
        End If
      End If
      ' Stored before the page is filled, so any later GetActionSuffix call routes task followers
      ' to the "-ftask" picker.
      _actionType = oWFArg.ActionType
      ' Positional arguments: the order here must match the parameter order of the page's
      ' assignworkflowvalues function, which receives all ten values as strings.
      webWorkflow.Document.InvokeScript("assignworkflowvalues", New String() {oWFArg.WorkflowName, oWFArg.Description, oWFArg.ConditionType,
                                        oWFArg.ConditionMessage, oWFArg.WhenType, oWFArg.ActionType, sDate, sTime, oWFArg.Repeat, oWFArg.ActionMessage})
      ' API conditions get no blank row here. LoadWebApi, which adds the stored method/key/value
      ' rows, appends its own blank row at the end.
      If oWFArg.ConditionType <> "API" Then
        AddEmptyConditionRow()
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Creates the page only once. If a document already exists, nothing is rewritten and existing
  ''' page state is kept.
  ''' </summary>
  Private Sub BrowserControlDocumentWrite()
    Try
      ' Navigating to about:blank gives the control a document. OpenNew(True) clears it, and Write
      ' puts in the generated markup wrapped in html and body tags.
      If webWorkflow.Document Is Nothing Then
        Dim sHTML As String = String.Format("<html><body>{0}</body></html>", GetHtml())
        webWorkflow.Navigate("about:blank")
        webWorkflow.Document.OpenNew(True)
        webWorkflow.Document.Write(sHTML)
      End If
      ' The scripting bridge is attached only once, so repeated Init calls keep the same helper
      ' instance.
      If webWorkflow.ObjectForScripting Is Nothing Then
        webWorkflow.ObjectForScripting = _workflowScript
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Adds the base stylesheet first, then a head script element holding the page logic, then the
  ''' theme layer through AppendStyleSheet.
  ''' </summary>
  Private Sub AssignStyleSheet()
    Try
      ' The base CSS is inserted at index 0, the start of the stylesheet list, so sheets added
      ' later with equal specificity override it.
      CType(CType(webWorkflow.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0), IHTMLStyleSheet2).cssText = GetAddStyles()
      Dim oHead As HtmlElement = webWorkflow.Document.GetElementsByTagName("head")(0)
      Dim oNewElement As HtmlElement = webWorkflow.Document.CreateElement("script")
      ' The script text is set through IHTMLScriptElement on a newly created element and then
      ' appended to head, which makes the browser run it in the page.
      CType(oNewElement.DomElement, IHTMLScriptElement).text = GetAddJS()
      oHead.AppendChild(oNewElement)
      AppendStyleSheet(webWorkflow)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Re-applies the theme. Called both during Init and from OnThemeChange, so it returns quietly
  ''' when the browser has been disposed or has no document yet.
  ''' </summary>
  Private Sub AppendStyleSheet(wBrowser As WebBrowser)
    Try
      If wBrowser.IsDisposed Then Return
      If wBrowser.Document Is Nothing Then Return
      SetBodyClassName()
      ' In dark theme the extra sheet is inserted at index styleSheets.length, the end of the
      ' list, so its rules come after and override the base CSS.
      If Template.IS_DARK_THEME Then
        Dim oDoc As IHTMLDocument2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
        CType(oDoc.createStyleSheet("", oDoc.styleSheets.length), IHTMLStyleSheet2).cssText = GetAddThemeCSS() & ControlChars.NewLine & GetRomeDarkThemeCss()
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Tells the page which theme to use. Light sends an empty body class with the button pair
  ''' ("btn-secondary", "btn-light"); dark sends "dark-theme" with the same two class names in the
  ''' opposite order.
  ''' </summary>
  Private Sub SetBodyClassName()
    Try
      Dim sClassName As String = String.Empty
      Dim sClassBtnLight As String = "btn-secondary"
      Dim sClassBtnSecondary As String = "btn-light"
      If Template.IS_DARK_THEME Then
        sClassName = "dark-theme"
        sClassBtnLight = "btn-light"
        sClassBtnSecondary = "btn-secondary"
      End If
      webWorkflow.Document.InvokeScript("setbodyclassname", New String() {sClassName})
      webWorkflow.Document.InvokeScript("changebuttonstheme", New String() {sClassBtnLight, sClassBtnSecondary})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The five events are shared, not per-form, so each subscription keeps this form reachable from
  ''' them until RemoveHandlers runs.
  ''' </summary>
  Private Sub AddHandlers()
    Try
      AddHandler Template.OnThemeChange, AddressOf OnThemeChange
      AddHandler WorkflowEventHandlers.AddResponse, AddressOf OnAddResponse
      AddHandler WorkflowEventHandlers.LoadWorkflowDetails, AddressOf OnLoadWorkflowDetailsFromServer
      AddHandler WorkflowEventHandlers.DeletedWorkflows, AddressOf OnDeletedWorkflows
      AddHandler WorkflowEventHandlers.TestApiWorkflowResult, AddressOf OnTestApiWorkflowResult
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Must list the same events and handler methods as AddHandlers. A handler left out here would
  ''' keep firing into a closed form.
  ''' </summary>
  Private Sub RemoveHandlers()
    Try
      RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
      RemoveHandler WorkflowEventHandlers.AddResponse, AddressOf OnAddResponse
      RemoveHandler WorkflowEventHandlers.LoadWorkflowDetails, AddressOf OnLoadWorkflowDetailsFromServer
      RemoveHandler WorkflowEventHandlers.DeletedWorkflows, AddressOf OnDeletedWorkflows
      RemoveHandler WorkflowEventHandlers.TestApiWorkflowResult, AddressOf OnTestApiWorkflowResult
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Raised by the shared theme event; it only re-applies the theme and does not rebuild the page.
  ''' </summary>
  Private Sub OnThemeChange()
    Try
      AppendStyleSheet(webWorkflow)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Called for every save response, not only this form's. The checks below decide whether the
  ''' response belongs to this editor before the UI is touched.
  ''' </summary>
  Private Sub OnAddResponse(success As Boolean, pWFArg As PostWorkflowArg, errorMessage As String)
    Try
      ' A disposed form cannot use BeginInvoke, so this handler unsubscribes everything at this
      ' point and drops the event.
      If IsDisposed Then
        RemoveHandlers()
        Return
      End If
      ' Ignored unless a save is pending. For an existing workflow the response ID must also
      ' match: with ID 12 pending, a response for 15 is dropped. A new workflow (ID 0), or a
      ' response with no pWFArg, is accepted.
      If Not IsSavePressed OrElse (ServerWorkflowID > 0 AndAlso pWFArg IsNot Nothing AndAlso pWFArg.workflow_id <> ServerWorkflowID) Then
        Return
      End If
      ' Runs on the UI thread because the event can be raised on another thread and the form and
      ' page may only be touched from the thread that created them.
      BeginInvoke(Sub()
                    ' An empty error message means the save worked, so the editor closes.
                    ' Otherwise the pending flag is cleared and the error is shown in the page.
                    If String.IsNullOrEmpty(errorMessage) Then
                      CloseMe()
                    Else
                      IsSavePressed = False
                      UpdateStatus(errorMessage)
                    End If
                  End Sub)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Server reply for RequestWorkflowDetails. It hides the loading indicator and fills the page
  ''' through the same overload the local route uses.
  ''' </summary>
  Private Sub OnLoadWorkflowDetailsFromServer(pWFArg As OTWorkflowArgs)
    Try
      If IsDisposed Then
        RemoveHandlers()
        Return
      End If
      BeginInvoke(Sub()
                    webWorkflow.Document.InvokeScript("hideloading")
                    ' DoEvents lets the hidden indicator repaint before the page is filled.
                    Application.DoEvents()
                    LoadWorkflow(pWFArg)
                  End Sub)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Closes the editor when its workflow is among the deleted IDs. For example, with ID 7 and the
  ''' list {3, 7}, the form closes; a new workflow closes only if 0 is in the list.
  ''' </summary>
  Private Sub OnDeletedWorkflows(wfIDs() As Long)
    Try
      If wfIDs.Where(Function(t) t = ServerWorkflowID).Count = 0 Then Return
      BeginInvoke(Sub() CloseMe())
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Shows the result of a test call on the API condition. On success the message is replaced with
  ''' the localized "Success"; on failure the server's error text is passed through unchanged.
  ''' </summary>
  Private Sub OnTestApiWorkflowResult(isSuccess As Boolean, errorMessage As String)
    Try
      If IsDisposed Then
        RemoveHandlers()
        Return
      End If
      BeginInvoke(Sub()
                    Dim resultMessage As String = errorMessage
                    If isSuccess Then resultMessage = ChangeLanguageForText("Success")
                    webWorkflow.Document.InvokeScript("updatetestapiwfresult", New String() {CBit(isSuccess), resultMessage})
                  End Sub)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Private Function GetHtml() As String
    Try
      ' The animated loading images come from the plugin host as ready-made source paths. The
      ' 20-pixel one is shown next to Save and Test API, the 40-pixel one in the loading overlay.
      Dim loadImage20 As String = PLUGIN_HOST.GetEmbedImageToSourcePath("load_20", "load_20_2", "load_20.gif", "load_20_2.gif")
      Dim loadImage40 As String = PLUGIN_HOST.GetEmbedImageToSourcePath("load_40", "load_40_2", "load_40.gif", "load_40_2.gif")
      ' Icons are embedded from resources as source paths. The template file names are passed
      ' alongside so the page can swap between normal and hover images.
      Dim clock20 As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("clock_20", "clock_20_g"), GetTemplateValue("clock_20.png", "clock_20_g.png"), True)
      Dim message20 As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("message_20", "message_20_g"), GetTemplateValue("message_20.png", "message_20_g.png"), True)
      Dim task20 As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("task_20", "task_20_g"), GetTemplateValue("task_20.png", "task_20_g.png"), True)

      ' The plain template name is kept separately because the markup uses it as the mouseoutimg
      ' value that changeimgonmouseover restores.
      Dim editdefault16 As String = GetTemplateValue("edit2_16.png", "edit2_16_g.png")
      Dim editsource16 As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("edit_16", "edit_16_g"), editdefault16, True)
      ' The blue edit icon is embedded so the edit2_16_b.png name used by the mouseinimg
      ' attributes refers to an image present in the page.
      Dim editblue16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_16_b, "edit2_16_b.png", True)

      ' Same scheme as the edit icons: a grey template name for mouse-out, the embedded normal
      ' image as src, and a red variant embedded for hover.
      Dim closeacn14grey As String = GetTemplateValue("close_14.png", "close_14_g.png")
      Dim closeacn14 As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("close_14", "close_14_g"), closeacn14grey, True)
      Dim closeacn14red As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_14_r, "close_14_r.png", True)

      ' An XML literal whose CDATA blocks hold the markup, with embedded expressions inserting
      ' localized labels and image paths. Its element ids are what the injected script and the
      ' InvokeScript calls work on. The sections are start, condition, when, action, buttons and a
      ' loading overlay; all but the start section begin hidden.
      Dim html = <html>
                 <![CDATA[
<div class="main-container">
  <div id="main" class="container-fluid timeline pl-5 pb-5">
    <div id="startworkflow" class="start-workflow">
      <div class="row pt-3">
        <div class="col w-75 timeline-step" style='display:inline;'>
          <h5>]]><%= ChangeLanguageForText("Workflow") %><![CDATA[</h5>
        </div>
        <div class="col-1 text-right p-0 pr-3 pt-1" style='float:right;'>
          <img class="hand-cursor" onclick='closeworkflow();' src="]]><%= closeacn14 %><![CDATA[" mouseinimg="close_14_r.png" mouseoutimg="]]><%= closeacn14grey %><![CDATA[" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" />
        </div>
      </div>
      <div id="editwfdetails" class="form-row pt-2">
        <div class="form-group col">
          <label>]]><%= ChangeLanguageForText("Name") %><![CDATA[</label>
          <input type="text" class="form-control form-control-sm" id="txtwfname">
        </div><div class="w-100"></div>
        <div class="form-group col">
          <label>]]><%= ChangeLanguageForText("Description") %><![CDATA[</label>
          <textarea id="txtwfdescription" class="form-control form-control-sm"></textarea>
        </div>
        <div class="w-100"></div>
        <div class="row w-100 m-0">
          <div class="col p-0">
            <div id="wfdetailsalert" class="alert alert-danger mb-0 p-2" style="display:none;">
              ]]><%= ChangeLanguageForText("Name is required") %><![CDATA[
            </div>
          </div>
          <div class="form-group col text-right pr-1">
            <button type="button" class="btn btn-primary btn-sm" onclick="showdisplaywfdetails();">]]><%= ChangeLanguageForText("Continue") %><![CDATA[</button>
            <button id="btnwfdetailscancel" class="btn btn-light btn-sm ml-1" type="button" onclick='canceleditwfdetails();' style="display:none;">]]><%= ChangeLanguageForText("Cancel") %><![CDATA[</button>
          </div>
        </div>
      </div>
      <div id="displaywfdetails" class="pt-1" style="display:none;">
        <div class="card">
          <div class="card-body">
            <h6 id="wfname" style="width:90%;display:inline;"></h6>
            <img class="mr-3 float-right hand-cursor" onclick="showeditwfdetails();" mouseinimg='edit2_16_b.png' mouseoutimg=']]><%= editdefault16 %><![CDATA[' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' src="]]><%= editsource16 %><![CDATA[">
            <div class="w-100"></div>
            <span id="wfdesc"></span>
          </div>
        </div>
      </div>
    </div>
    <div class="condition-schedule-wf" id="conditionwf" style="display: none;">
      <div class="row pt-4" id="">
        <div class="col timeline-step">
          <h5>]]><%= ChangeLanguageForText("Condition") %><![CDATA[</h5>
          <span>]]><%= ChangeLanguageForText("A Condition-Based Workflow") %><![CDATA[</span>
        </div>
      </div>
      <div class="form-row pt-2" id="editconditionwf">
        <div class="form-group col">
          <select class="form-control form-control-sm" id="cbocondition" onchange="onconditionchange(this);">
            <option value="]]><%= "" %><![CDATA[">]]><%= ChangeLanguageForText("None") %><![CDATA[</option>
            <option value="]]><%= "API" %><![CDATA[">]]><%= ChangeLanguageForText("Api") %><![CDATA[</option>
            <option value="]]><%= "MSGCONTAINS" %><![CDATA[">]]><%= ChangeLanguageForText("Received Message Contains") %><![CDATA[</option>
            ]]><%= GetManagerConditionOptions() %><![CDATA[
          </select>
        </div>
        <div class="w-100"></div>
        <div id="editwebapiwf" class="w-100" style="display:none;">
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("URL") %><![CDATA[</label>
            <input class="form-control form-control-sm" id="txturl" type="text">
          </div><div class="w-100"></div>
          <div class="col">
            <table class="table table-hover" id="webapi-table">
              <thead>
                <tr>
                  <th>]]><%= ChangeLanguageForText("Method") %><![CDATA[</th>
                  <th>]]><%= ChangeLanguageForText("Key") %><![CDATA[</th>
                  <th>]]><%= ChangeLanguageForText("Value") %><![CDATA[</th>
                  <th width="70"></th>
                </tr>
              </thead>
              <tbody>
              </tbody>
            </table>
          </div>
          <div class="w-100"></div>
          <div class="form-inline col mb-3">
            <label>]]><%= ChangeLanguageForText("Result") %><![CDATA[</label>
            <select class="form-control form-control-sm ml-3" id="cboapiresulttype" onchange="onchangeresulttype();">
              <option value="]]><%= "STRING" %><![CDATA[">]]><%= ChangeLanguageForText("String") %><![CDATA[</option>
              <option value="]]><%= "JSON" %><![CDATA[">]]><%= ChangeLanguageForText("JSON") %><![CDATA[</option>
            </select>
            <input class="form-control form-control-sm ml-3" id="txtapiresultkey" type="text">
            <div id="apijsonreultwf" style='display:none;'>
              <select class="form-control form-control-sm ml-3" id="cboapiresultcondition">
                <option value="=">=</option>
                <option value=">=">>=</option>
                <option value="<="><=</option>
                <option value=">">></option>
                <option value="<"><</option>
                <option value="!=">!=</option>
              </select>
              <input class="form-control form-control-sm ml-3" id="txtapiresultvalue" type="text">
            </div>
          </div>
        </div>
        <div class="w-100" id="editmsgcontainswf" style="display: none;">
          <div class="form-inline col mb-3">
            <label>]]><%= ChangeLanguageForText("Message") %><![CDATA[</label>
            <select class="form-control form-control-sm ml-3" id="cbomsgcontains">
              <option value="=">]]><%= ChangeLanguageForText("Contains") %><![CDATA[</option>
              <option value="!=">]]><%= ChangeLanguageForText("Not Contains") %><![CDATA[</option>
            </select>
            <input class="form-control form-control-sm ml-3" id="txtmsgcontains" type="text" >
          </div>          
          <div class="w-100"></div>
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Users/Rooms") %><![CDATA[</label>
            <ul class="search-user followers p-0 mb-0" id="ui-users-msgcontains" style="display: block;" onclick="document.getElementById('fsearch-msgcontains').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch-msgcontains" type="text">
                <input disabled="disabled" class="form-control form-control-sm text-input search-suggestion" id="fsuggestion-msgcontains" type="text">
                <div class="follower-search-list" id="follower-search-list-msgcontains"></div>
              </li>
            </ul>
          </div>   
          <div class="w-100"></div>
          <div class="form-group form-check form-inline">
            <label class="mr-1">]]><%= ChangeLanguageForText("Check message from") %><![CDATA[</label>
            <input class="form-control form-control-sm" id="txtchkmsgstarttime" type="text">
            <label class="ml-1 mr-1">]]><%= ChangeLanguageForText("to") %><![CDATA[</label>
            <input class="form-control form-control-sm pl-1" id="txtchkmsgendtime" type="text">
          </div>
        </div>
        <div class="w-100" id="editofflineuserswf" style="display: none;">
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Departments") %><![CDATA[</label>
            <ul class="search-user followers p-0 mb-0" id="ui-users-offlineuser" style="display: block;" onclick="document.getElementById('fsearch-offlineuser').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch-offlineuser" type="text">
                <input disabled="disabled" class="form-control form-control-sm text-input search-suggestion" id="fsuggestion-offlineuser" type="text">
                <div class="follower-search-list" id="follower-search-list-offlineuser"></div>
              </li>
            </ul>
          </div>
        </div>
        <div class="w-100" id="editleavereportwf" style="display: none;">
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Departments") %><![CDATA[</label>
            <ul class="search-user followers p-0 mb-0" id="ui-users-leavereport" style="display: block;" onclick="document.getElementById('fsearch-leavereport').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch-leavereport" type="text">
                <input disabled="disabled" class="form-control form-control-sm text-input search-suggestion" id="fsuggestion-leavereport" type="text">
                <div class="follower-search-list" id="follower-search-list-leavereport"></div>
              </li>
            </ul>
          </div>   
          <div class="w-100"></div>
          <div class="form-group form-check form-inline">
            <label class="mr-1">]]><%= ChangeLanguageForText("Leave from") %><![CDATA[</label>
            <input class="form-control form-control-sm" id="txtleavestartdate" type="text">
            <label class="ml-1 mr-1">]]><%= ChangeLanguageForText("to") %><![CDATA[</label>
            <input class="form-control form-control-sm pl-1" id="txtleaveenddate" type="text">
          </div>
          <div class="w-100"></div>
          <div class="form-group form-check form-inline">
            <label class="mr-1">]]><%= ChangeLanguageForText("Report") %><![CDATA[</label>
            <select class="form-control form-control-sm" id="cboleavereporttype">
              <option value="S">]]><%= ChangeLanguageForText("Summary") %><![CDATA[</option>
              <option value="D">]]><%= ChangeLanguageForText("Detail") %><![CDATA[</option>
            </select>
          </div>
        </div>
        <div class="w-100"></div>
        <div class="row m-0">
          <div class="col" >
            <div id="testapiwf" style="display:none;">
              <a id="testapilink" href="javascript:void(0);" onclick="testapiwf(this);">]]><%= ChangeLanguageForText("Test API") %><![CDATA[</a>
              <img id="testapiload" class="pl-3" style="display:none;" src="]]><%= loadImage20 %><![CDATA[" />
            </div>
            <div id="wfconditionalert" class="alert alert-danger mt-3" style="display:none;">
              ]]><%= ChangeLanguageForText("URL is required") %><![CDATA[
            </div>
          </div>
          <div class="form-group col text-right pr-1">
            <button class="btn btn-primary btn-sm" onclick="checkandshowdisplayconditionwf();" type="button">]]><%= ChangeLanguageForText("Continue") %><![CDATA[</button>
            <button class="btn btn-light btn-sm ml-1" id="btnwfconditioncancel" onclick="canceleditconditionwf();" type="button" style='display:none;'>]]><%= ChangeLanguageForText("Cancel") %><![CDATA[</button>
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayconditionwf" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 style="width: 90%; display: inline;">]]><%= ChangeLanguageForText("None") %><![CDATA[</h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditconditionwf();" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png" src="]]><%= editsource16 %><![CDATA[">
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayconditionapiwf" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 id="wfconditionname" style="width: 90%; display: inline;"></h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditconditionwf();" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png" src="]]><%= editsource16 %><![CDATA[">
            <div class="w-100"></div>
            <table class="table table-borderless table-sm w-auto mt-3 mb-2 pl-0" id="webapi-disp-table">
            </table>
            <span id="wfapiresultkey"></span><span id="wfapiresultcondition" class="pl-1"></span><span id="wfapiresultvalue" class="pl-1"></span>
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayconditionmcwf" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 style="width: 90%; display: inline;">]]><%= ChangeLanguageForText("Message") %><![CDATA[ <span id="wfmsgcontainstype"></span> '<span id="wfmsgcontains"></span>'</h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditconditionwf();" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png" src="]]><%= editsource16 %><![CDATA[">
          </div>
          <div class="card-footer">
            <div class="d-inline-block" id="wfmsgcontainsusers"></div>
            <div>]]><%= ChangeLanguageForText("Check message from") %><![CDATA[ <span id="spnchkmsgstarttime"></span> ]]><%= ChangeLanguageForText("to") %><![CDATA[ <span id="spnchkmsgendtime"></span></div>
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayconditionouwf" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 style="width: 90%; display: inline;">]]><%= ChangeLanguageForText("Offline Users") %><![CDATA[</h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditconditionwf();" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png" src="]]><%= editsource16 %><![CDATA[">
          </div>
          <div class="card-footer">
            <div class="d-inline-block" id="wfofflineusers"></div>
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayconditionleavewf" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 style="width: 90%; display: inline;">]]><%= ChangeLanguageForText("Leave Report") %><![CDATA[</h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditconditionwf();" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png" src="]]><%= editsource16 %><![CDATA[">
          </div>
          <div class="card-footer">
            <div class="d-inline-block" id="wfleavereportusers"></div>
            <div>]]><%= ChangeLanguageForText("Leave from") %><![CDATA[ <span id="spnleavestartdate"></span> ]]><%= ChangeLanguageForText("to") %><![CDATA[ <span id="spnleaveenddate"></span></div>
            <div>]]><%= ChangeLanguageForText("Report") %><![CDATA[ <span id="spnleavereporttype"></span></div>
          </div>
        </div>
      </div>
    </div>
    <div id="whenwf" style="display:none;">
      <div id="wfwhenlist" class="pt-4" style="display:none">
        <div class="row">
          <div class="col timeline-step">
            <h5>]]><%= ChangeLanguageForText("When") %><![CDATA[</h5>
          </div>
        </div>
        <div class="row pt-1">
          <div class="col">
            <ul class="list-group start-workflow-list hand-cursor-ul">
              <li class="list-group-item list-group-item-action" onclick="showwhenscheduleworkflow();"><img class="mr-3 img-fluid" src="]]><%= clock20 %><![CDATA["><span>]]><%= ChangeLanguageForText("On a Schedule") %><![CDATA[</span></li>
            </ul>
          </div>
        </div>
      </div>
      <div id="whenschedulewf" class="when-schedule-wf" style="display:none;">
        <div class="row pt-4">
          <div class="col timeline-step">
            <h5>]]><%= ChangeLanguageForText("When") %><![CDATA[</h5>
            <span>]]><%= ChangeLanguageForText("This workflow will start on a set date and time") %><![CDATA[</span>
          </div>
        </div>
        <div id="editwhenschedulewf" class="form-row pt-2">
          <div class="form-group col">
            <label for="exampleInputPassword1">]]><%= ChangeLanguageForText("Repeat") %><![CDATA[</label>
            <select id="cborepeat" class="form-control form-control-sm">
              <option value="">]]><%= ChangeLanguageForText("Once") %><![CDATA[</option>
              <option value="0">]]><%= ChangeLanguageForText("Every Day") %><![CDATA[</option>
              <option value="4">]]><%= ChangeLanguageForText("Every Working Day") %><![CDATA[</option>
              <option value="1">]]><%= ChangeLanguageForText("Every Week") %><![CDATA[</option>
              <option value="2">]]><%= ChangeLanguageForText("Every Month") %><![CDATA[</option>
              <option value="3">]]><%= ChangeLanguageForText("Every Year") %><![CDATA[</option>
            </select>
          </div>
          <div class="w-100"></div>
          <div class="form-group col-6">
            <label>]]><%= ChangeLanguageForText("Starts on") %><![CDATA[</label>
            <input type="text" class="form-control form-control-sm" id="txtstartdate">
          </div>
          <div class="form-group col-6">
            <label>]]><%= ChangeLanguageForText("at") %><![CDATA[</label>
            <input type="text" class="form-control form-control-sm" id="txtstartdatetime">
          </div>
          <div class="row m-1 w-100">
            <div class="col p-0">
              <div id="wfwhensalert" class="alert alert-danger mb-0 p-2" style="display:none;">
              </div>
            </div>
            <div class="form-group col text-right pr-1">
              <button type="button" class="btn btn-primary btn-sm" onclick="showwhenschedulewf();">]]><%= ChangeLanguageForText("Continue") %><![CDATA[</button>
              <button type="button" class="btn btn-light btn-sm ml-1" onclick="cancelwhenscheduleworkflow();">]]><%= ChangeLanguageForText("Cancel") %><![CDATA[</button>
            </div>
          </div>
        </div>
        <div id="displaywhenschedulewf" class="pt-2" style="display:none;">
          <div class="card">
            <div class="card-body">
              <img class="mr-3" src="]]><%= clock20 %><![CDATA["> <span id="wfdispschedule"></span>
              <img class="mr-3 float-right hand-cursor" onclick="showeditwhenschedulewf();" mouseinimg='edit2_16_b.png' mouseoutimg=']]><%= editdefault16 %><![CDATA[' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' src="]]><%= editsource16 %><![CDATA[">
            </div>
          </div>
        </div>
      </div>
    </div>
    <div id="actionschedulewf" class="action-schedule-wf" style="display:none;">
      <div class="row pt-4">
        <div class="col timeline-step">
          <h5>]]><%= ChangeLanguageForText("Action") %><![CDATA[</h5>
          <span id="wfactionlabel">]]><%= ChangeLanguageForText("Add action to workflow") %><![CDATA[</span>
          <span id="wfsendmsglabel" style="display:none">]]><%= ChangeLanguageForText("Send message") %><![CDATA[</span>
          <span id="wfcreatetasklabel" style="display: none;">]]><%= ChangeLanguageForText("Create Task") %><![CDATA[</span>
        </div>
      </div>
      <div id="actionlist" class="action-list" style="display:block;">
        <div class="row pt-2">
          <div class="col">
            <ul class="list-group hand-cursor-ul">
              <li class="list-group-item list-group-item-action" onclick="showeditactionmessages();"><img class="mr-3" src="]]><%= message20 %><![CDATA[">]]><%= ChangeLanguageForText("Messages") %><![CDATA[</li>
              <li id="liactiontask" class="list-group-item list-group-item-action" onclick="showeditactiontask();"><img class="mr-3" src="]]><%= task20 %><![CDATA[">]]><%= ChangeLanguageForText("Create Task") %><![CDATA[</li>
            </ul>
          </div>
        </div>
      </div>
      <div id="editactiontask" style="display: none;">
        <div class="row pt-2">
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Task Name") %><![CDATA[</label>
            <input class="form-control form-control-sm" id="txttaskname" type="text">
          </div>
          <div class="w-100"></div>
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Assignee") %><![CDATA[</label>
            <ul class="search-user followers p-0 mb-0" id="ui-users-atask" style="display: block;" onclick="document.getElementById('fsearch-atask').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch-atask" type="text">
                <input disabled="disabled" class="form-control form-control-sm text-input search-suggestion" id="fsuggestion-atask" type="text">
                <div class="follower-search-list" id="follower-search-list-atask"></div>
              </li>
            </ul>
          </div>
          <div class="w-100"></div>
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("Followers") %><![CDATA[</label>
            <ul class="search-user followers p-0 mb-0" id="ui-users-ftask" style="display: block;" onclick="document.getElementById('fsearch-ftask').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch-ftask" type="text">
                <input disabled="disabled" class="form-control form-control-sm text-input search-suggestion" id="fsuggestion-ftask" type="text">
                <div class="follower-search-list" id="follower-search-list-ftask"></div>
              </li>
            </ul>
          </div>
          <div class="w-100"></div>
          <div id="autoclosetask">
            <div class="form-group form-check form-inline">
              <input type="checkbox" class="form-check-input" id="chkautoclosetask" onchange="toggleautoclosetime(this)">
              <label class="form-check-label" for="chkautoclosetask">]]><%= ChangeLanguageForText("Automatically close the task if the above condition fails, Repeat every") %><![CDATA[</label>
              <input class="form-control form-control-sm ml-2 mr-2" id="txtautoclosehour" type="text" value="1" style="width:60px">
              <label class="form-check-label" for="chkautoclosetask">]]><%= ChangeLanguageForText("hours, up to") %><![CDATA[</label>
              <select class="form-control form-control-sm ml-2 mr-2" id="cboautoclosetime">
                <option value="1">1</option>
                <option value="2">2</option>
                <option value="3">3</option>
                <option value="4">4</option>
                <option value="5">5</option>
              </select><label class="form-check-label" for="chkautoclosetask">]]><%= ChangeLanguageForText("times") %><![CDATA[</label>
            </div>
            <div class="w-100"></div>
          </div>
        </div>
      </div>
      <div class="pt-2" id="displayactiontask" style="display: none;">
        <div class="card">
          <div class="card-body">
            <h6 id="wftaskname" style="width: 90%; display: inline;"></h6>
            <img class="mr-3 float-right hand-cursor" onmouseover="changeimgonmouseover(this);" onmouseout="changeimgonmouseover(this);" onclick="showeditactiontask();" src="]]><%= editsource16 %><![CDATA[" mouseoutimg="]]><%= editdefault16 %><![CDATA[" mouseinimg="edit2_16_b.png">
            <div class="w-100"></div> 
            <div class="float-left w-75 pt-3" id="wftaskactionassignee">
            </div>
          </div>
          <div class="card-footer text-muted">
            <div class="d-inline-block" id="wftaskactionfollowers">
            </div>
            <div id="wftaskautoclose">]]><%= ChangeLanguageForText("Automatically close the task if the above condition is not met, Repeat every") %><![CDATA[ <span id="spnrepeathour">1</span> ]]><%= ChangeLanguageForText("hours, up to") %><![CDATA[ <span id="spnrepeattime">5</span> ]]><%= ChangeLanguageForText("times") %><![CDATA[</div>
          </div>
        </div>
      </div>
      <div id="editactionsendmsg" class="action-send-message" style="display:none;">
        <div class="row pt-2">
          <div class="form-group col">
            <label>]]><%= ChangeLanguageForText("User / Room") %><![CDATA[</label>
            <ul class="search-user followers p-0" id="ui-users" style="display: block;" onclick="document.getElementById('fsearch').focus();">
              <li class="noborder b-border" style="display: inline-block;">
                <input class="form-control form-control-sm text-input search-input" id="fsearch" type="text">
                <input disabled='disabled' class='form-control form-control-sm text-input search-suggestion' id='fsuggestion' type='text'>
                <div id='follower-search-list' class='follower-search-list'></div>
              </li>
            </ul>
          </div>
          <div class="w-100"></div>
          <div id="dvactionmessage" class="form-group col">
            <label>]]><%= ChangeLanguageForText("Message") %><![CDATA[</label>
            <textarea id="txtactionmessage" class="form-control form-control-sm"></textarea>
          </div>
          <div class="w-100"></div>
        </div>
      </div>
      <div id="displayactionsendmsg" class="pt-2" style="display:none;">
        <div class="card">
          <div class="card-body">
            <div id="wfactionusers" class="float-left w-75"></div>
            <img class="mr-3 float-right hand-cursor" onclick="showeditactionmessages();" mouseinimg='edit2_16_b.png' mouseoutimg=']]><%= editdefault16 %><![CDATA[' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' src="]]><%= editsource16 %><![CDATA[">
          </div>
          <div id="wfactionmessage" class="card-footer text-muted">
          </div>
        </div>
      </div>
    </div>
    <div id="buttonsrow" class="row pt-3" style="display:none;">
      <div class="row pt-3 ml-3 mr-0">
        <div class="col p-0">
          <div id="wfactionalert" class="alert alert-danger mb-0 p-2" style="display:none;">
          </div>
        </div>
        <div class="form-group col text-right">
          <img class="pull-right add-load" src="]]><%= loadImage20 %><![CDATA[">
          <button type="button" id="btnsaveworkflow" class="btn btn-primary btn-sm" onclick='addworkflow(this);'>]]><%= ChangeLanguageForText("Save") %><![CDATA[</button>
          <button type="button" class="btn btn-light btn-sm ml-1" onclick='cancelactionmessages();'>]]><%= ChangeLanguageForText("Cancel") %><![CDATA[</button>
        </div>
      </div>
    </div>
  </div>
  <div id="loading"><img src="]]><%= loadImage40 %><![CDATA["></div>
</div>
               ]]></html>

      ' Value gives the concatenated text of the CDATA blocks and expression results without the
      ' outer html element. BrowserControlDocumentWrite supplies the html and body wrapper itself.
      Return html.Value
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Adds the Offline Users and Leave Report condition choices only for admins or managers. Other
  ''' users get an empty string, so the condition list keeps just None, Api and Received Message
  ''' Contains.
  ''' </summary>
  Private Function GetManagerConditionOptions() As String
    Try
      Dim sbHtml As New StringBuilder
      If IsAmAdmin() OrElse IsAmManager() Then
        sbHtml.AppendFormat("<option id='conditionouoption' value='{0}'>{1}</option>", "OFFLINEUSERS", ChangeLanguageForText("Offline Users"))
        sbHtml.AppendFormat("<option id='conditionleaveopt' value='{0}'>{1}</option>", "LEAVEREPORT", ChangeLanguageForText("Leave Report"))
      End If
      Return sbHtml.ToString
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Public and marshalled with BeginInvoke, so it can be called from any thread, including the
  ''' save-response handler.
  ''' </summary>
  Public Sub UpdateStatus(msg As String)
    Try
      BeginInvoke(Sub()
                    webWorkflow.Document.InvokeScript("updatestatus", New String() {msg})
                  End Sub)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

#Region "User Html"
  ''' <summary>
  ''' Caches the recipient string so the parameterless overload can re-render the same chips later.
  ''' The suffix follows the current action type.
  ''' </summary>
  Public Function GetActionUsersHtml(users As String) As String
    Try
      _actionUsers = users
      Return GetUsersRoomDepartmentHtml(users, GetActionSuffix)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Re-renders from the string cached by the other overload. The suffix is recomputed, so it
  ''' reflects _actionType as it is now.
  ''' </summary>
  Public Function GetActionUsersHtml() As String
    Try
      Return GetUsersRoomDepartmentHtml(_actionUsers, GetActionSuffix)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Picks the picker id suffix: "TASK" maps to "-ftask" (the task followers list), and any other
  ''' type maps to "", the send-message picker whose ids (fsearch, ui-users) carry no suffix.
  ''' </summary>
  Private Function GetActionSuffix() As String
    Try
      Dim suffix As String = String.Empty
      Select Case _actionType
        Case "TASK"
          suffix = "-ftask"
      End Select
      Return suffix
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Builds one user chip and, when wantAddList is True, also adds the user to the page's picker
  ''' selected by suffix. An unknown user ID gives an empty string and adds nothing.
  ''' </summary>
  Public Function GetUserHtml(userID As Long, suffix As String, Optional exClass As String = "", Optional separator As String = "", Optional wantAddList As Boolean = True) As String
    Try
      Dim html As String = String.Empty

      Dim uInfo As User.UserInfo = GetUser(userID)
      Dim imgPath As String = GetUserPhotoPath(uInfo, "")
      If uInfo IsNot Nothing Then
        Dim sName As String = uInfo.Name
        ' The signed-in user is labelled with the localized "Me" instead of their own name, both
        ' in the chip and in the picker entry.
        If uInfo.UserId = GetCurrentUserID() Then sName = ChangeLanguageForText("Me")
        imgPath = ToAbsolutePath(imgPath)
        ' Placeholders: {0} name, {1} photo path, {2} separator, {3} extra image class. Name and
        ' path are encoded because they sit inside single-quoted attributes and element text.
        html = String.Format("<div class='inline-user'><img class='circle-photo {3}' src='{1}' /> {0}{2}</div>", EncodeHtml(sName), EncodeHtml(imgPath), separator, exClass)
        If wantAddList Then
          ' addfollowertolist receives name, ID, photo, a type marker and the suffix. Users send
          ' an empty type; rooms send "C" and departments "D", matching the markers in the stored
          ' recipient string.
          webWorkflow.Document.InvokeScript("addfollowertolist", New String() {sName, uInfo.UserId, imgPath, String.Empty, suffix})
        End If
      End If
      Return html
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Same chip and picker logic for a chat room, looked up by key. An unknown key gives an empty
  ''' string.
  ''' </summary>
  Private Function GetRoomHtml(key As String, suffix As String, Optional exClass As String = "", Optional separator As String = "", Optional wantAddList As Boolean = True) As String
    Try
      Dim html As String = String.Empty

      Dim rInfo As User.ChatRoomInfo = GetChatRoom(key)
      If rInfo IsNot Nothing Then
        Dim imgPath As String = ToAbsolutePath(rInfo.PhotoPath)
        html = String.Format("<div class='inline-user'><img class='circle-photo {3}' src='{1}' /> {0}{2}</div>", EncodeHtml(rInfo.ChatRoomName), EncodeHtml(imgPath), separator, exClass)
        If wantAddList Then
          webWorkflow.Document.InvokeScript("addfollowertolist", New String() {rInfo.ChatRoomName, rInfo.ChatRoomKey, imgPath, "C", suffix})
        End If
      End If
      Return html
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Looks the department up by Groupname in a list the caller fetched once. The group name is used
  ''' both as the displayed name and as the ID given to the picker.
  ''' </summary>
  Private Function GetDepartmentHtml(gInfoList As List(Of User.GroupInfo), key As String, suffix As String, Optional exClass As String = "", Optional separator As String = "", Optional wantAddList As Boolean = True) As String
    Try
      Dim imgPath As String = GetDepartmentImagePath()
      Dim gInfo As User.GroupInfo = gInfoList.Where(Function(g) g.Groupname = key).FirstOrDefault
      Dim html As String = String.Format("<div class='inline-user'><img class='circle-photo {3}' src='{1}' /> {0}{2}</div>", EncodeHtml(gInfo.Groupname), EncodeHtml(imgPath), separator, exClass)
      If wantAddList Then
        webWorkflow.Document.InvokeScript("addfollowertolist", New String() {gInfo.Groupname, gInfo.Groupname, imgPath, "D", suffix})
      End If
      Return html
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Caches the message-contains recipients and renders them into the picker chosen by the caller's
  ''' suffix, which is "-msgcontains" when reset.
  ''' </summary>
  Public Function GetConditionMsgContiansUsersHtml(users As String, suffix As String, Optional wantAddList As Boolean = True) As String
    Try
      _conditionMsgContainsUsers = users
      Return GetUsersRoomDepartmentHtml(users, suffix, wantAddList)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Caches the offline-users condition recipients and renders them into the "-offlineuser" picker.
  ''' </summary>
  Public Function GetConditionOfflineUsersHtml(users As String, Optional wantAddList As Boolean = True) As String
    Try
      _conditionOfflineUsers = users
      Return GetUsersRoomDepartmentHtml(users, "-offlineuser", wantAddList)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Caches the leave-report condition recipients and renders them into the "-leavereport" picker.
  ''' </summary>
  Public Function GetConditionLeaveUsersHtml(users As String, Optional wantAddList As Boolean = True) As String
    Try
      _conditionLeaveUsers = users
      Return GetUsersRoomDepartmentHtml(users, "-leavereport", wantAddList)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Parses a comma-separated recipient string in which each entry is "id||type". For example,
  ''' "15,ops||C,Sales||D" gives user 15, room "ops" and department "Sales". Null or empty input
  ''' returns an empty string.
  ''' </summary>
  Public Function GetUsersRoomDepartmentHtml(users As String, suffix As String, Optional wantAddList As Boolean = True) As String
    Try
      Dim sb As New StringBuilder
      Dim asUsers() As String = Nothing
      If Not String.IsNullOrEmpty(users) Then
        asUsers = Split(users, ",")
      End If
      If asUsers IsNot Nothing AndAlso asUsers.Count > 0 Then
        Dim asDSN() As String
        Dim sType As String
        ' The group list is fetched once before the loop, so every department entry in one call is
        ' matched against the same list.
        Dim gInfoList As List(Of User.GroupInfo) = GetGroupList()
        For Each sUser As String In asUsers
          ' Visual Basic Split treats "||" as one two-character delimiter. An entry without it
          ' yields one element and falls through to the user case.
          asDSN = Split(sUser, "||")
          sType = String.Empty
          If asDSN.Length > 1 Then
            ' The type marker is trimmed, so "ops|| C" is still treated as a room.
            sType = asDSN(1).Trim
          End If
          Select Case sType
            Case "C"
              sb.Append(GetRoomHtml(asDSN(0), suffix, wantAddList:=wantAddList))
            Case "D"
              sb.Append(GetDepartmentHtml(gInfoList, asDSN(0), suffix, wantAddList:=wantAddList))
            Case Else
              ' Val reads the leading number from the text, so "15" becomes user 15 and a
              ' non-numeric ID becomes 0.
              sb.Append(GetUserHtml(Val(asDSN(0)), suffix, wantAddList:=wantAddList))
          End Select
        Next
      End If
      Return sb.ToString
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Replays the cached message-contains recipients with wantAddList True, which adds them to the
  ''' page picker again; the chip HTML produced is not returned.
  ''' </summary>
  Public Function ResetConditionMsgContainsUsersHtml() As String
    Try
      GetConditionMsgContiansUsersHtml(_conditionMsgContainsUsers, "-msgcontains", True)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Replays the cached offline-users recipients into the "-offlineuser" picker the same way.
  ''' </summary>
  Public Function ResetConditionOfflineUsersHtml() As String
    Try
      GetConditionOfflineUsersHtml(_conditionOfflineUsers, True)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Replays the cached leave-report recipients into the "-leavereport" picker the same way.
  ''' </summary>
  Public Function ResetConditionLeaveUsersHtml() As String
    Try
      GetConditionLeaveUsersHtml(_conditionLeaveUsers, True)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function
#End Region

#Region "Condition Form"
  ''' <summary>
  ''' Adds a condition row with no method, key or value; the method list then has nothing
  ''' preselected.
  ''' </summary>
  Public Function AddEmptyConditionRow() As String
    Try
      AddConditionRow(String.Empty, String.Empty, String.Empty)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function
  ''' <summary>
  ''' Adds one row per stored web API entry in list order, then a blank row for a new entry. An
  ''' empty list leaves just the blank row.
  ''' </summary>
  Public Sub LoadWebApi(whDetails As List(Of WorkflowWebApiDetails))
    Try
      For Each wh In whDetails
        AddConditionRow(wh.method, wh.key, wh.value)
      Next
      AddEmptyConditionRow()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Builds the four cells of one web API condition row (method list, key box, value box, delete
  ''' icon) and hands them to the page's addconditionrow function.
  ''' </summary>
  Private Function AddConditionRow(method As String, key As String, value As String) As String
    Try
      Dim imgPath As String = GetTemplateValue("delete_18.png", "delete_18_g.png")
      Dim imgDelete As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("delete_18", "delete_18_g"), imgPath, True)
      Dim imgDeleteHover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.delete_18_r, "delete_18_r.png", True)
      Dim sbMethod As New StringBuilder
      With sbMethod
        .Append("<select class='form-control form-control-sm webapi-method'>")
        ' Only an exact GET, POST or HEAD is marked selected. Any other value, including the empty
        ' string from blank rows, leaves none marked, so the browser shows the first option, GET.
        .AppendFormat("<option value='{0}' {1}>{0}</option>", "GET", IIf(method = "GET", "selected", ""))
        .AppendFormat("<option value='{0}' {1}>{0}</option>", "POST", IIf(method = "POST", "selected", ""))
        .AppendFormat("<option value='{0}' {1}>{0}</option>", "HEAD", IIf(method = "HEAD", "selected", ""))
        .Append("</select>")
      End With
      ' The key box runs onkeyupconditionevent on each keystroke. Both stored texts are encoded
      ' because they go into single-quoted value attributes; a key of O'Brien becomes O&#39;Brien.
      Dim sKey As String = String.Format("<input class='form-control form-control-sm webapi-key' type='text' onkeyup='onkeyupconditionevent(this);' value='{0}'>", EncodeHtml(key))
      Dim sValue As String = String.Format("<input class='form-control form-control-sm webapi-value' type='text' value='{0}'>", EncodeHtml(value))
      ' The delete icon swaps to the red variant on hover through changeimgonmouseover and removes
      ' its row through removeconditionrow.
      Dim sDelete As String = String.Format("<img class='cursor-p delete-row' src='{0}' onclick='removeconditionrow(this);' mouseinimg='delete_18_r.png' mouseoutimg='{1}' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' />", imgDelete, imgPath)
      webWorkflow.Document.InvokeScript("addconditionrow", New String() {sbMethod.ToString, sKey, sValue, sDelete})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function
#End Region
  ''' <summary>
  ''' Encodes text for element content and attributes. The Replace makes sure apostrophes become
  ''' &amp;#39;, since the generated markup uses single-quoted attributes. Nothing becomes an empty
  ''' string.
  ''' </summary>
  Private Shared Function EncodeHtml(text As String) As String
    If text Is Nothing Then Return String.Empty
    Return System.Net.WebUtility.HtmlEncode(text).Replace("'", "&#39;")
  End Function

  ''' <summary>
  ''' Writes the current body markup of the hosted page to the console.
  ''' </summary>
  Private Sub PrintHtml()
    Try
      Console.WriteLine(webWorkflow.Document.Body.InnerHtml)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Close runs FormClosed, which removes the event handlers, before CloseWorkflow is raised to
  ''' tell listeners the editor has gone.
  ''' </summary>
  Public Sub CloseMe()
    Try
      Close()
      WorkflowEventHandlers.RaiseCloseWorkflow()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Unsubscribes from the shared events whatever way the form closes, so the static event sources
  ''' stop holding it.
  ''' </summary>
  Private Sub AddWorkflow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    Try
      RemoveHandlers()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
End Class
