' Edits one assistant connection record (server URL, name, API key, model, system prompt and
' history size) through an HTML form rendered in a WebBrowser control rather than through WinForms
' input controls. On Load the form creates a scripting object bound to itself, builds the page and
' loads it; when the document completes it attaches that object, applies the theme and fills the
' fields from the database. Values move between .NET and the page only through InvokeScript calls
' to the page's small JavaScript helpers, while page buttons call methods such as OnSave and
' OnLoadModels through window.external on that scripting object. Model loading and connection
' tests run on a background task and report back on the UI thread through a continuation on the
' captured synchronization context. The window height switches between two fixed sizes as the
' Advanced section opens and closes.
Imports System.Text
Imports mshtml
Imports OM.Common

Public Class AIChatSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Client heights for the collapsed and expanded Advanced section; Load starts collapsed and
    ''' OnAdvancedToggle picks between the two.
    ''' </summary>
    Private Const FORM_HEIGHT_COLLAPSED As Integer = 460
    Private Const FORM_HEIGHT_EXPANDED As Integer = 760

#Region "Properties"

#Region "Database Properties"

    ''' <summary>
    ''' Database key of the record being edited; 0 means a new assistant, so LoadFromDB skips
    ''' loading and InvokeSave inserts, then keeps the returned ID.
    ''' </summary>
    Private _aichatId As Long = 0
    Public Property AIChatID() As Long
        Get
            Return _aichatId
        End Get
        Set(value As Long)
            _aichatId = value
        End Set
    End Property

    ''' <summary>
    ''' Provider derived from the server URL; when it is empty, InvokeSave looks it up again before
    ''' saving.
    ''' </summary>
    Private _providerName As String = String.Empty
    Public Property ProviderName() As String
        Get
            Return _providerName
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so later comparisons and IsNullOrEmpty checks
            ' on this field behave the same for both.
            _providerName = If(value, String.Empty)
        End Set
    End Property

#End Region

#Region "Web Document Readers"

    Private Function GetFieldValue(fieldId As String) As String
        Try
            If webSettings.Document IsNot Nothing Then
                Dim element = webSettings.Document.GetElementById(fieldId)
                If element IsNot Nothing Then
                    ' InvokeScript returns Object; CStr of Nothing gives Nothing, so If falls back
                    ' to an empty string before Trim is called.
                    Return If(CStr(webSettings.Document.InvokeScript("getvalue", New Object() {fieldId})), String.Empty).Trim()
                End If
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes a field through the page's setvalue script, sending Nothing as an empty string; calls
    ''' before the document exists do nothing, and script errors are swallowed.
    ''' </summary>
    Private Sub SetFieldValue(fieldId As String, value As String)
        Try
            If webSettings.Document IsNot Nothing Then
                webSettings.Document.InvokeScript("setvalue", New Object() {fieldId, If(value, String.Empty)})
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These properties have no backing fields: each get or set goes to the live page, so they read
    ''' as empty until DocumentCompleted has loaded the HTML.
    ''' </summary>
    Public Property ServerUrl() As String
        Get
            Return GetFieldValue("txtUrl")
        End Get
        Set(value As String)
            SetFieldValue("txtUrl", value)
        End Set
    End Property

    Public Property AIChatName() As String
        Get
            Return GetFieldValue("txtName")
        End Get
        Set(value As String)
            SetFieldValue("txtName", value)
        End Set
    End Property

    Public Property ApiKey() As String
        Get
            Return GetFieldValue("txtKey")
        End Get
        Set(value As String)
            SetFieldValue("txtKey", value)
        End Set
    End Property

    Public Property ModelName() As String
        Get
            ' For the select element, value is the selected option's value, which is empty while
            ' no models are loaded; InvokeSave and InvokeTestConnection treat that as no model
            ' chosen.
            Return GetFieldValue("cmbModel")
        End Get
        Set(value As String)
            SetFieldValue("cmbModel", value)
        End Set
    End Property

    ''' <summary>
    ''' The prompt is written through setprompt, which targets the textarea directly, and read
    ''' through getvalue without the element check that GetFieldValue performs.
    ''' </summary>
    Public Property SystemPrompt() As String
        Get
            Try
                If webSettings.Document IsNot Nothing Then
                    Dim result As String = CStr(webSettings.Document.InvokeScript("getvalue", New Object() {"txtPrompt"}))
                    If result IsNot Nothing Then
                        Return result.Trim()
                    End If
                End If
            Catch ex As Exception
            End Try
            Return String.Empty
        End Get
        Set(value As String)
            Try
                If webSettings.Document IsNot Nothing Then
                    webSettings.Document.InvokeScript("setprompt", New Object() {If(value, String.Empty)})
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Blank or non-numeric text returns 10, the same value the HTML field starts with; " 25 "
    ''' parses to 25 after GetFieldValue trims it, and "abc" gives 10.
    ''' </summary>
    Public Property MaxHistory() As Integer
        Get
            Dim result As Integer
            If Integer.TryParse(GetFieldValue("nudHistory"), result) Then
                Return result
            End If
            Return 10
        End Get
        Set(value As Integer)
            SetFieldValue("nudHistory", value.ToString())
        End Set
    End Property

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The parameterless form edits a new assistant, since ID 0 makes LoadFromDB skip loading and
    ''' makes InvokeSave add a record.
    ''' </summary>
    Public Sub New()
        Me.New(0)
    End Sub

    Public Sub New(ByVal aiID As Long)
        MyBase.New()
        InitializeComponent()
        ' Set before Load runs, because LoadFromDB reads this ID once the page has finished
        ' loading.
        AIChatID = aiID
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

#End Region

#Region "Form Escape"

    ''' <summary>
    ''' Escape cancels the dialog from anywhere, including inside the browser. While the browser has
    ''' focus, other keys return False so they reach the page (Tab between fields, Enter in the
    ''' textarea) instead of being handled as form dialog keys.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Return True
        ElseIf webSettings.Focused Then
            Return False
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "HTML Settings Form"

    ''' <summary>
    ''' Assembles the whole page: styles go in the head, then the form markup, and the script comes
    ''' after the markup so its startup code runs once the elements exist. The X-UA-Compatible meta
    ''' asks the Internet Explorer–based control for its newest document mode; older modes lack
    ''' features the script uses, such as JSON.parse and querySelector.
    ''' </summary>
    Private Function GetSettingsHtml() As String
        Dim sb As New StringBuilder()
        sb.Append("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'>")
        sb.Append("<style>")
        sb.Append(GetBaseCSS())
        sb.Append(GetSlimScrollBarCSS())
        sb.Append("</style></head>")
        sb.Append("<body>")
        sb.Append(GetFormHtml())
        sb.Append("<script>")
        sb.Append(GetJavaScript())
        sb.Append(GetSlimScrollBarJS())
        sb.Append("</script>")
        sb.Append("</body></html>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The form area is absolutely positioned above the 56px button bar, so only the fields scroll
    ''' while the buttons stay visible. Dark colors key off the body class that settheme sets, and
    ''' the advanced section stays hidden until it has the open class.
    ''' </summary>
    Private Function GetBaseCSS() As String
        Return "
* { margin:0; padding:0; box-sizing:border-box; }
html, body {
  height: 100%;
}
body {
  font-family: 'Segoe UI', sans-serif;
  font-size: 10pt;
  background: #F0F2F5;
  color: #1A1A2E;
  padding: 0;
  overflow: hidden;
  position: relative;
}
.form-area {
  position: absolute;
  top: 0;
  left: 0;
  right: 0;
  bottom: 56px;
  overflow-y: auto;
  overflow-x: hidden;
  padding: 16px 20px 10px 20px;
}
.control-box {
  width: 100%;
  position: relative;
  margin-bottom: 14px;
}
.caption {
  color: #6B7280;
  font-size: 8.5pt;
  font-weight: 600;
  display: block;
  margin-bottom: 6px;
  user-select: none;
  letter-spacing: 0.3px;
}
.form-intro {
  color: #4B5563;
  font-size: 9pt;
  line-height: 1.45;
  margin-bottom: 16px;
  padding-bottom: 14px;
  border-bottom: 1px solid #E5E7EB;
  user-select: none;
}
.hint {
  color: #9CA3AF;
  font-size: 8pt;
  line-height: 1.35;
  display: block;
  margin-top: 5px;
  user-select: none;
}
.text-input {
  width: 100%;
  border: 1px solid #D1D5DB;
  border-radius: 6px;
  outline: none;
  background: #FFFFFF;
  color: #1A1A2E;
  font-family: 'Segoe UI', sans-serif;
  font-size: 10pt;
  padding: 8px 12px;
  transition: border-color 0.2s, box-shadow 0.2s;
}
.text-input:focus {
  border-color: #3B82F6;
  box-shadow: 0 0 0 3px rgba(59,130,246,0.15);
}
.text-input[type='password'] {
  letter-spacing: 2px;
}
.text-area {
  width: 100%;
  border: 1px solid #D1D5DB;
  border-radius: 6px;
  outline: none;
  background: #FFFFFF;
  color: #1A1A2E;
  font-family: 'Segoe UI', sans-serif;
  font-size: 10pt;
  padding: 8px 12px;
  resize: none;
  min-height: 64px;
  transition: border-color 0.2s, box-shadow 0.2s;
}
.text-area:focus {
  border-color: #3B82F6;
  box-shadow: 0 0 0 3px rgba(59,130,246,0.15);
}
.model-row {
  display: table;
  width: 100%;
}
.model-row .model-select-wrap {
  display: table-cell;
  width: 100%;
  vertical-align: middle;
  padding-right: 10px;
}
.model-row .btn-inline-wrap {
  display: table-cell;
  vertical-align: middle;
  white-space: nowrap;
}
.model-select {
  width: 100%;
  border: 1px solid #D1D5DB;
  border-radius: 6px;
  outline: none;
  background: #FFFFFF;
  color: #1A1A2E;
  font-family: 'Segoe UI', sans-serif;
  font-size: 10pt;
  padding: 7px 10px;
  cursor: pointer;
  transition: border-color 0.2s, box-shadow 0.2s;
}
.model-select:focus {
  border-color: #3B82F6;
  box-shadow: 0 0 0 3px rgba(59,130,246,0.15);
}
.btn-inline {
  background: #3B82F6;
  color: #fff;
  border: none;
  padding: 7px 20px;
  cursor: pointer;
  font-size: 9pt;
  font-weight: 600;
  font-family: 'Segoe UI', sans-serif;
  white-space: nowrap;
  border-radius: 6px;
  transition: background 0.2s;
}
.btn-inline:hover {
  background: #2563EB;
}

/* Button bar */
.button-bar {
  position: absolute;
  bottom: 0;
  left: 0;
  right: 0;
  padding: 12px 20px;
  display: table;
  width: 100%;
  background: #F0F2F5;
  border-top: 1px solid #E5E7EB;
}
.button-bar .spacer {
  display: table-cell;
  width: 100%;
}
.btn {
  display: table-cell;
  border: none;
  padding: 8px 24px;
  cursor: pointer;
  font-size: 9.5pt;
  font-weight: 600;
  font-family: 'Segoe UI', sans-serif;
  border-radius: 6px;
  white-space: nowrap;
}
.btn-test {
  background: #3B82F6;
  color: #fff;
  padding: 8px 10px;
  float: left;
}
.btn-save, .btn-cancel {
  float: right;
  padding: 8px 15px;
}
.btn-save {
  background: #10B981;
  color: #fff;
  margin-right: 8px;
}
.btn-cancel {
  background: #E5E7EB;
  color: #374151;
}

/* ===== DARK THEME ===== */
body.dark-theme {
  background: #1E1E2E;
  color: #CDD6F4;
}
body.dark-theme .caption {
  color: #9399B2;
}
body.dark-theme .form-intro {
  color: #BAC2DE;
  border-bottom-color: #45475A;
}
body.dark-theme .hint {
  color: #7F849C;
}
body.dark-theme .text-input,
body.dark-theme .text-area,
body.dark-theme .model-select {
  background: #313244;
  border-color: #45475A;
  color: #CDD6F4;
}
body.dark-theme .text-input:focus,
body.dark-theme .text-area:focus,
body.dark-theme .model-select:focus {
  border-color: #89B4FA;
  box-shadow: 0 0 0 3px rgba(137,180,250,0.2);
}
body.dark-theme .model-select option {
  background: #313244;
  color: #CDD6F4;
}
body.dark-theme .button-bar {
  background: #1E1E2E;
  border-top-color: #45475A;
}
body.dark-theme .btn-test,
body.dark-theme .btn-inline {
  background: #89B4FA;
  color: #1E1E2E;
}
body.dark-theme .btn-test:hover,
body.dark-theme .btn-inline:hover {
  background: #74C7EC;
}
body.dark-theme .btn-save {
  background: #A6E3A1;
  color: #1E1E2E;
}
body.dark-theme .btn-save:hover {
  background: #94E2D5;
}
body.dark-theme .btn-cancel {
  background: #45475A;
  color: #CDD6F4;
}
body.dark-theme .btn-cancel:hover {
  background: #585B70;
}

/* Advanced toggle */
.advanced-toggle {
  display: flex;
  align-items: center;
  cursor: pointer;
  user-select: none;
  color: #3B82F6;
  font-size: 9pt;
  font-weight: 600;
  margin-bottom: 14px;
  padding: 4px 0;
}
.advanced-toggle:hover {
  color: #2563EB;
}
.advanced-toggle .chevron {
  display: inline-block;
  margin-right: 6px;
  transition: transform 0.25s ease;
  font-size: 8pt;
}
.advanced-toggle .chevron.open {
  transform: rotate(90deg);
}
.advanced-section {
  display: none;
}
.advanced-section.open {
  display: block;
}
body.dark-theme .advanced-toggle {
  color: #89B4FA;
}
body.dark-theme .advanced-toggle:hover {
  color: #74C7EC;
}
"
    End Function

    ''' <summary>
    ''' The element IDs here are shared with the .NET field readers and with the script, so renaming
    ''' one means changing all three. The URL box reports both change and blur, so leaving the field
    ''' also triggers the provider check.
    ''' </summary>
    Private Function GetFormHtml() As String
        Return "
<div class='form-area'>

  <div class='form-intro'>
    Connect an Assistant to PrivoRio.
    Fill in your server details below, then chat with the assistant right inside your message window.
  </div>

  <div class='control-box'>
    <label class='caption'>Server URL</label>
    <input type='text' id='txtUrl' class='text-input' tabindex='1'
           placeholder='https://api.example.com/v1'
           onchange='onurlchange(this)' onblur='onurlchange(this)' />
    <span class='hint'>Base address of your AI provider's API (OpenAI-compatible). Example: https://api.openai.com/v1</span>
  </div>

  <div class='control-box'>
    <label class='caption'>Assistant Name</label>
    <input type='text' id='txtName' class='text-input' tabindex='2'
           placeholder='Enter chat name' />
    <span class='hint'>Name shown for this assistant in your chat list.</span>
  </div>

  <div class='control-box'>
    <label class='caption'>API Key (optional)</label>
    <input type='password' id='txtKey' class='text-input' tabindex='3'
           placeholder='sk-...' />
    <span class='hint'>Secret key for authentication. Leave blank for local servers that don't require one.</span>
  </div>

  <div class='advanced-toggle' onclick='toggleadvanced()'>
    <span class='chevron' id='advChevron'>&#9656;</span>
    <span>Advanced Settings</span>
  </div>

  <div class='advanced-section' id='advSection'>
    <div class='control-box'>
      <label class='caption'>Model Name</label>
      <div class='model-row'>
        <div class='model-select-wrap'>
          <select id='cmbModel' class='model-select' tabindex='4'>
          </select>
        </div>
        <div class='btn-inline-wrap'><button class='btn-inline' tabindex='5' onclick='onloadmodels()'>Load</button></div>
      </div>
      <span class='hint'>Click Load to fetch the models available on your server, then pick one.</span>
    </div>

    <div class='control-box'>
      <label class='caption'>System Prompt</label>
      <textarea id='txtPrompt' class='text-area' rows='3' tabindex='6'
                placeholder='Enter system prompt...'></textarea>
      <span class='hint'>Instructions that define the assistant's role and behavior for every conversation.</span>
    </div>

    <div class='control-box'>
      <label class='caption'>Max History Messages</label>
      <input type='text' id='nudHistory' class='text-input' tabindex='7'
             value='10' />
      <span class='hint'>How many recent messages are sent as context with each request. Higher keeps more memory but is slower and uses more tokens.</span>
    </div>
  </div>

</div>

<div class='button-bar'>
  <button class='btn btn-test' tabindex='8' onclick='ontestconnection()'>Test Connection</button>
  <button class='btn btn-cancel' tabindex='10' onclick='oncancel()'>Cancel</button>
  <button class='btn btn-save' tabindex='9' onclick='onsave()'>Save</button>
</div>
"
    End Function

    ''' <summary>
    ''' Two groups of functions: helpers that .NET calls through InvokeScript (get/set values,
    ''' setmodels, settheme, original URL, showadvanced, focusfield, enabletestbutton) and event
    ''' handlers that forward clicks to window.external. ontestconnection disables its button until
    ''' .NET calls enabletestbutton. setmodels rebuilds the option list and selects the current
    ''' model if it appears in the list, otherwise the first one. toggleadvanced reports the new
    ''' open state so the window can resize; showadvanced opens the section without that callback,
    ''' so its callers resize the window themselves.
    ''' </summary>
    Private Function GetJavaScript() As String
        Return "
function setvalue(id, val) {
  var el = document.getElementById(id);
  if (el) el.value = val;
}
function setprompt(val) {
  var el = document.getElementById('txtPrompt');
  if (el) el.value = val;
}
function getvalue(id) {
  var el = document.getElementById(id);
  return el ? el.value : '';
}
function onurlchange(el) {
  window.external.OnUrlChanged(el.value);
}
function onloadmodels() {
  window.external.OnLoadModels();
}
function ontestconnection() {
  var btn = document.querySelector('.btn-test');
  if (btn) { btn.disabled = true; btn.style.opacity = '0.6'; }
  window.external.OnTestConnection();
}
function enabletestbutton() {
  var btn = document.querySelector('.btn-test');
  if (btn) { btn.disabled = false; btn.style.opacity = '1'; }
}
function onsave() {
  window.external.OnSave();
}
function oncancel() {
  window.external.OnCancel();
}
function setmodels(modelsJson, currentModel) {
  var sel = document.getElementById('cmbModel');
  sel.innerHTML = '';
  var models = JSON.parse(modelsJson);
  for (var i = 0; i < models.length; i++) {
    var opt = document.createElement('option');
    opt.value = models[i];
    opt.text = models[i];
    sel.appendChild(opt);
  }
  if (currentModel && models.indexOf(currentModel) >= 0) {
    sel.value = currentModel;
  } else if (models.length > 0) {
    sel.selectedIndex = 0;
  }
}
function settheme(isDark) {
  if (isDark) {
    document.body.className = 'dark-theme';
  } else {
    document.body.className = '';
  }
}
function setoriginalurl(url) {
  var el = document.getElementById('txtUrl');
  if (el) el.setAttribute('data-original', url);
}
function getoriginalurl() {
  var el = document.getElementById('txtUrl');
  return el ? (el.getAttribute('data-original') || '') : '';
}
function toggleadvanced() {
  var section = document.getElementById('advSection');
  var chevron = document.getElementById('advChevron');
  var isOpen = section.className.indexOf('open') >= 0;
  if (isOpen) {
    section.className = 'advanced-section';
    chevron.className = 'chevron';
  } else {
    section.className = 'advanced-section open';
    chevron.className = 'chevron open';
  }
  window.external.OnAdvancedToggle(!isOpen);
}
function showadvanced() {
  var section = document.getElementById('advSection');
  var chevron = document.getElementById('advChevron');
  section.className = 'advanced-section open';
  chevron.className = 'chevron open';
}
function focusfield(id) {
  var el = document.getElementById(id);
  if (el) { el.focus(); }
}
"
    End Function

#End Region

    ''' <summary>
    ''' Fills the page from the stored record, so it runs only after the document has loaded. It
    ''' returns early when there is no database or when the ID is 0. Assigning values through script
    ''' does not raise the page's change events, so OnUrlChanged is not triggered here, and the
    ''' provider name is copied directly from the record.
    ''' </summary>
    Public Sub LoadFromDB()
        Try
            If DBHelper.OMDB Is Nothing Then Return
            If AIChatID = 0 Then Return
            Dim AIChat = DBHelper.OMDB.GetAIChat(AIChatID)
            If AIChat IsNot Nothing Then
                _aichatId = AIChat.AIChatID
                SetFieldValue("txtName", AIChat.AIChatName)
                SetFieldValue("txtUrl", AIChat.ServerUrl)
                ' The loaded URL is kept as a data attribute so that InvokeSave can tell whether
                ' the user changed it.
                webSettings.Document.InvokeScript("setoriginalurl", New Object() {If(AIChat.ServerUrl, "")})
                SetFieldValue("txtKey", AIChat.ApiKey)
                _providerName = If(AIChat.ProviderName, String.Empty)
                ' Runs after the URL and key fields are filled because InvokeLoadModels reads both
                ' from the page when it is called; the saved model is passed explicitly since the
                ' list is still empty. The list arrives asynchronously and silently, so the model
                ' box stays empty until the request completes.
                InvokeLoadModels(True, AIChat.ModelName)
                ' An empty stored prompt leaves the textarea as it is.
                If Not String.IsNullOrEmpty(AIChat.SystemPrompt) Then
                    webSettings.Document.InvokeScript("setprompt", New Object() {AIChat.SystemPrompt})
                End If
                ' With no stored history size, the field keeps its default of 10.
                If AIChat.MaxHistoryMessages.HasValue Then
                    SetFieldValue("nudHistory", AIChat.MaxHistoryMessages.Value.ToString())
                End If
            End If
        Catch ex As Exception
            Func.LogData("AIChatSettings.LoadFromDB", ex)
        End Try
    End Sub

#Region "Load WebBrowser"

    ''' <summary>
    ''' Scripting object that the page reaches through window.external; it is created in Load and
    ''' attached in DocumentCompleted.
    ''' </summary>
    Private _settingsScript As AIChatSettingsScript

    ''' <summary>
    ''' The scripting object is created before LoadWebBrowser so that it already exists when
    ''' DocumentCompleted fires. The form opens at the collapsed height to match the hidden Advanced
    ''' section.
    ''' </summary>
    Private Sub AIChatSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            lblTitle.Text = ChangeLanguageForText("Assistant Settings") & " - " & OM.Common.Modcommon.PRODUCT_NAME
            HideMinMaxButton()
            Me.ClientSize = New Size(Me.ClientSize.Width, FORM_HEIGHT_COLLAPSED)
            _settingsScript = New AIChatSettingsScript(Me)
            LoadWebBrowser()
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadWebBrowser()
        Try
            ' Setting DocumentText loads the page asynchronously; the fields become usable only in
            ' DocumentCompleted.
            webSettings.DocumentText = GetSettingsHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the scripting object is attached first so page callbacks work, then the
    ''' theme is applied, the data is loaded and the URL field gets focus. The Nothing check keeps
    ''' the first object attached if this event fires again.
    ''' </summary>
    Private Sub webSettings_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles webSettings.DocumentCompleted
        Try
            If webSettings.ObjectForScripting Is Nothing Then
                webSettings.ObjectForScripting = _settingsScript
            End If
            ApplyThemeToWeb()
            LoadFromDB()
            webSettings.Document.InvokeScript("focusfield", New Object() {"txtUrl"})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Theme"

    ''' <summary>
    ''' Handler for the template's theme-change event, which is subscribed in Load.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetThemeColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the template background color for the form and its panel, then re-themes the page to
    ''' match.
    ''' </summary>
    Private Sub SetThemeColor()
        Try
            Dim bgColor As Color = Template.LEFT_BG_COLOR
            Me.BackColor = bgColor
            pnlSettings.BackColor = bgColor
            ApplyThemeToWeb()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the page's dark-theme class and appends another copy of the scrollbar stylesheet.
    ''' Before the document exists it does nothing, and it swallows errors because it can run during
    ''' theme changes.
    ''' </summary>
    Private Sub ApplyThemeToWeb()
        Try
            If webSettings.Document IsNot Nothing Then
                webSettings.Document.InvokeScript("settheme", New Object() {Template.IS_DARK_THEME})
                AppendSlimScrollBarCSS()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Slim Scroll Bar"

    ''' <summary>
    ''' Scrollbar styles from the shared helper, scoped to the scrolling form area; the same text is
    ''' used both inline in the page and in the sheet appended later.
    ''' </summary>
    Private Function GetSlimScrollBarCSS() As String
        Return SlimScrollBarHtml.GetCSS(".form-area", ".form-area:hover ~ .slim-rail.on", False)
    End Function

    ''' <summary>
    ''' Combines the shared scrollbar script with a page-specific bootstrap. The CDATA XML literal
    ''' keeps the JavaScript as raw text without escaping quotes. SLIM_FINDER returns the visible
    ''' form-area elements, and the start function polls every 50 ms until the body exists before
    ''' calling slimbarpoll. On failure an empty string is returned, so the page still builds
    ''' without the scrollbar.
    ''' </summary>
    Private Function GetSlimScrollBarJS() As String
        Try
            Dim xml = <string><![CDATA[
(function () {
  window.SLIM_FINDER = function () {
    var out = [];
    if (!document.getElementsByClassName) return out;
    var a = document.getElementsByClassName('form-area');
    for (var i = 0; i < a.length; i++) {
      if (a[i].offsetHeight > 0) out.push({ el: a[i], narrow: true });
    }
    return out;
  };
  function slimbarsettingsstart() {
    if (document.body) {
      slimbarpoll();
      return;
    }
    setTimeout(slimbarsettingsstart, 50);
  }
  slimbarsettingsstart();
})();
]]></string>
            Dim script = xml.Value
            Return SlimScrollBarHtml.GetJS() & vbCrLf & script
        Catch ex As Exception
            Func.LogData("GetSlimScrollBarJS", ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' createStyleSheet at index styleSheets.length places the new sheet last, so its rules
    ''' override earlier rules of equal specificity, including those applied after settheme switches
    ''' the body class.
    ''' </summary>
    Private Sub AppendSlimScrollBarCSS()
        Try
            Dim doc As IHTMLDocument2 = webSettings.Document.DomDocument
            Dim styleSheet As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            styleSheet.cssText = GetSlimScrollBarCSS()
        Catch ex As Exception
            Func.LogData("AppendSlimScrollBarCSS", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the page's toggle and by the save and test checks that open the section; it only
    ''' changes the client height and keeps the width.
    ''' </summary>
    Public Sub OnAdvancedToggle(ByVal isOpen As Boolean)
        Try
            Dim h As Integer = If(isOpen, FORM_HEIGHT_EXPANDED, FORM_HEIGHT_COLLAPSED)
            Me.ClientSize = New Size(Me.ClientSize.Width, h)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub OnUrlChanged(ByVal url As String)
        Try
            If String.IsNullOrEmpty(url) Then Return
            Dim trimmed = url.Trim()
            If Not trimmed.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso _
               Not trimmed.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                trimmed = "https://" & trimmed
            End If
            Dim newProvider = ProviderImageHelper.GetProviderName(trimmed)
            If Not String.Equals(_providerName, newProvider, StringComparison.OrdinalIgnoreCase) Then
                _providerName = newProvider
                ' A real provider name replaces whatever the user typed in the name field, with
                ' its first letter capitalized ("acme" becomes "Acme"); an empty name or "default"
                ' leaves the name field alone.
                If Not String.IsNullOrEmpty(newProvider) AndAlso Not newProvider.Equals("default", StringComparison.OrdinalIgnoreCase) Then
                    SetFieldValue("txtName", Char.ToUpper(newProvider(0)) & newProvider.Substring(1))
                End If
                ' A new provider means a new model list, so the list is fetched again silently,
                ' keeping the current selection if the server offers it.
                InvokeLoadModels(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Save, Cancel & Events"

    ''' <summary>
    ''' Checks URL, then name, then model; the first missing value shows a warning, focuses its
    ''' field and returns without closing. Otherwise it builds the record from the page, inserts or
    ''' updates it, and sets DialogResult to OK, which closes the modal dialog.
    ''' </summary>
    Public Sub InvokeSave()
        Try
            If DBHelper.OMDB Is Nothing Then Return
            If String.IsNullOrEmpty(ServerUrl) Then
                MessageBox.Show(ChangeLanguageForText("Server URL is required."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                webSettings.Document.InvokeScript("focusfield", New Object() {"txtUrl"})
                Return
            ElseIf String.IsNullOrEmpty(AIChatName) Then
                MessageBox.Show(ChangeLanguageForText("Assistant Name is required."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                webSettings.Document.InvokeScript("focusfield", New Object() {"txtName"})
                Return
            ElseIf String.IsNullOrEmpty(ModelName) Then
                Try
                    webSettings.Document.InvokeScript("showadvanced")
                Catch ex As Exception
                End Try
                OnAdvancedToggle(True)
                MessageBox.Show(ChangeLanguageForText("Please select a model. Click Load under Advanced Settings to fetch the available models, then choose one."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                InvokeLoadModels(True)
                Try
                    webSettings.Document.InvokeScript("focusfield", New Object() {"cmbModel"})
                Catch ex As Exception
                End Try
                Return
            Else
                Dim origUrl = ServerUrl
                Dim urlChanged As Boolean = False

                ' Only existing records can have a changed URL. The comparison ignores case and
                ' uses the trimmed current URL against the attribute that LoadFromDB stored; if
                ' the script fails, urlChanged stays False.
                If _aichatId > 0 Then
                    Try
                        urlChanged = Not String.Equals(CStr(webSettings.Document.InvokeScript("getoriginalurl")), origUrl, StringComparison.OrdinalIgnoreCase)
                    Catch ex As Exception
                    End Try
                End If

                Dim AIChat As New OMDB.DTO.AIChat()
                AIChat.AIChatID = _aichatId
                AIChat.AIChatName = AIChatName
                AIChat.ServerUrl = origUrl
                AIChat.ApiKey = ApiKey
                AIChat.ModelName = ModelName
                AIChat.SystemPrompt = SystemPrompt
                ' MaxHistory falls back to 10 when the field text is not a number.
                AIChat.MaxHistoryMessages = MaxHistory

                ' The provider name comes from OnUrlChanged when already set. It is looked up
                ' again for a new assistant, when still empty, or when the URL differs from the
                ' loaded one, and the provider image is fetched into the temporary folder at that time.
                If String.IsNullOrEmpty(_providerName) OrElse urlChanged OrElse _aichatId = 0 Then
                    _providerName = ProviderImageHelper.GetProviderName(AIChat.ServerUrl)
                    ProviderImageHelper.GetProviderImage(ModCommon.TEMP_AI_CHAT_PATH, AIChat.ServerUrl, _providerName)
                End If
                AIChat.ProviderName = _providerName

                ' Every saved record is marked active, including updates.
                AIChat.IsActive = True

                ' AddAIChat returns the new ID, which is kept in _aichatId, so saving again in the
                ' same dialog updates that record instead of adding another.
                If _aichatId > 0 Then
                    DBHelper.OMDB.UpdateAIChat(AIChat)
                Else
                    _aichatId = DBHelper.OMDB.AddAIChat(AIChat)
                End If
                ' Runs after the save so that a new record's assigned ID is part of the key passed
                ' to the plugin host.
                ModCommon.PLUGIN_HOST.UpdatePluginItem("Obo", OM.Plugin.Func.GetPluginGroupChatKey("Obo", CStr(_aichatId)))
                Me.DialogResult = DialogResult.OK
            End If
        Catch ex As Exception
            Func.LogData("AIChatSettings.InvokeSave", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the dialog without saving; it is called from the page's Cancel button.
    ''' </summary>
    Public Sub InvokeCancel()
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Overload for the page's Load button, which reports its results and errors to the user.
    ''' </summary>
    Public Sub InvokeLoadModels()
        InvokeLoadModels(False)
    End Sub

    ''' <summary>
    ''' URL, key and selection are read on the UI thread before the task starts, because the page
    ''' cannot be accessed from the worker. selectModel takes precedence over the current list
    ''' value. The client is disposed in Finally even when the fetch throws, and the continuation
    ''' runs on the UI scheduler so it can update the page. When silent is True, every message box
    ''' is suppressed, including errors.
    ''' </summary>
    Public Sub InvokeLoadModels(ByVal silent As Boolean, Optional selectModel As String = Nothing)
        Dim url As String = Me.ServerUrl
        Dim key As String = Me.ApiKey
        Dim selected As String = If(selectModel, Me.ModelName)

        Dim uiScheduler As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
        Task.Factory.StartNew(Function()
                                  Dim client As New AIChatClient With {.ServerUrl = url, .ApiKey = key}
                                  Try
                                      Return client.GetAvailableModels()
                                  Finally
                                      client.Dispose()
                                  End Try
                              End Function).ContinueWith(Sub(t)
                                                             Try
                                                                 ' A faulted task carries an AggregateException;
                                                                 ' InnerException is the error raised inside
                                                                 ' GetAvailableModels.
                                                                 If t.Exception IsNot Nothing Then
                                                                     If Not silent Then
                                                                         MessageBox.Show(String.Format(ChangeLanguageForText("Failed to load models: {0}"), t.Exception.InnerException.Message), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                                     End If
                                                                     Return
                                                                 End If
                                                                 Dim models = t.Result
                                                                 ' An empty result leaves the existing options
                                                                 ' untouched.
                                                                 If models.Count > 0 Then
                                                                     ' Builds a JSON array by quoting each name and
                                                                     ' escaping embedded double quotes; for example,
                                                                     ' models a and b"c become ["a","b\"c"].
                                                                     Dim modelsJson = "[" & String.Join(",", models.Select(Function(m) """" & m.Replace("""", "\""") & """")) & "]"
                                                                     webSettings.Document.InvokeScript("setmodels", New Object() {modelsJson, selected})
                                                                     If Not silent Then
                                                                         MessageBox.Show(String.Format(ChangeLanguageForText("{0} model(s) loaded."), models.Count), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                     End If
                                                                 ElseIf Not silent Then
                                                                     MessageBox.Show(ChangeLanguageForText("No models found on server."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                 End If
                                                             Catch ex As Exception
                                                                 If Not silent Then
                                                                     MessageBox.Show($"{ChangeLanguageForText("Failed to load models:")} {ex.Message}", OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                                 End If
                                                             End Try
                                                         End Sub, uiScheduler)
    End Sub

    ''' <summary>
    ''' Checks for a URL and then a model. Each early return re-enables the Test button, because the
    ''' page disabled it when it was clicked. The test itself runs on a background task, and the
    ''' continuation re-enables the button before reporting the result.
    ''' </summary>
    Public Sub InvokeTestConnection()
        Dim url As String = Me.ServerUrl
        Dim key As String = Me.ApiKey
        Dim model As String = Me.ModelName
        If String.IsNullOrEmpty(url) Then
            Try
                webSettings.Document.InvokeScript("enabletestbutton")
            Catch ex As Exception
            End Try
            MessageBox.Show(ChangeLanguageForText("Server URL is required."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Try
                webSettings.Document.InvokeScript("focusfield", New Object() {"txtUrl"})
            Catch ex As Exception
            End Try
            Return
        ElseIf String.IsNullOrEmpty(model) Then
            Try
                webSettings.Document.InvokeScript("enabletestbutton")
            Catch ex As Exception
            End Try
            Try
                webSettings.Document.InvokeScript("showadvanced")
            Catch ex As Exception
            End Try
            OnAdvancedToggle(True)
            MessageBox.Show(ChangeLanguageForText("Please select a model before testing the connection. Click Load under Advanced Settings to fetch the available models, then choose one."), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            InvokeLoadModels(True)
            Try
                webSettings.Document.InvokeScript("focusfield", New Object() {"cmbModel"})
            Catch ex As Exception
            End Try
            Return
        Else
            Dim uiScheduler As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
            Task.Factory.StartNew(Function()
                                      ' Values captured on the UI thread are passed in, because
                                      ' the page cannot be read from the worker thread.
                                      Dim client As New AIChatClient With {.ServerUrl = url, .ApiKey = key, .ModelName = model}
                                      Try
                                          Return client.TestConnection()
                                      Finally
                                          client.Dispose()
                                      End Try
                                  End Function).ContinueWith(Sub(t)
                                                                 Try
                                                                     webSettings.Document.InvokeScript("enabletestbutton")
                                                                 Catch ex As Exception
                                                                 End Try
                                                                 Try
                                                                     If t.Exception IsNot Nothing Then
                                                                         MessageBox.Show(t.Exception.InnerException.Message, OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                                     ElseIf t.Result.Success Then
                                                                         MessageBox.Show(ChangeLanguageForText("Connection successful!"), OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                     Else
                                                                         MessageBox.Show(t.Result.ErrorMessage, OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                                     End If
                                                                 Catch ex As Exception
                                                                     MessageBox.Show(ex.Message, OM.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                                 End Try
                                                             End Sub, uiScheduler)
        End If
    End Sub

#End Region

End Class
