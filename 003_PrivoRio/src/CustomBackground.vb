' Drives a chat-appearance dialog whose controls are an HTML page inside the webTheme browser
' rather than WinForms widgets. On load the page is written once, a base stylesheet and script are
' injected, and the stored theme, bubble settings and font lists are pushed in through
' InvokeScript calls. The page calls back through window.external to pick or clear a background
' image and to change fonts. A chosen image is copied into THEME_PATH and its bare file name is
' saved to user settings. _cThemeOptions.ChatThemeFile tells SaveTheme whether there is a pending
' image change, and _isModified decides whether settings are synced when the form closes.
Imports System.IO
Imports System.Text
Imports OM.Common
Imports mshtml
Imports System.Threading

Public Class CustomBackground
    ''' <summary>
    ''' Set as the browser's ObjectForScripting, so page calls such as window.external.SelectImage
    ''' and window.external.ChangeFont go to this object. It is built with this form as its
    ''' argument.
    ''' </summary>
    Private _customBackgroundScript As New ChatScriptHelper(Me)
    Private _htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' ChatThemeFile has three states that SaveTheme relies on. Nothing means no image change is
    ''' pending, an empty string means clear the image, and a path means copy that file in.
    ''' </summary>
    Private _cThemeOptions As New ChatThemeOptions
    ''' <summary>
    ''' Set only through SetModified. When true at FormClosed, the appearance settings are sent on a
    ''' thread-pool thread.
    ''' </summary>
    Private _isModified As Boolean

    ''' <summary>
    ''' The order matters. The page and its script must exist before LoadTheme and loadselectbox
    ''' invoke page functions, and InvokeScript on a document without them has nothing to call.
    ''' </summary>
    Private Sub CustomBackground_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            BrowserControlDocumentWrite()
            LoadTheme()
            ChangeLanguage()
            loadselectbox()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills both font selects in the page, then selects the current bubble font and size.
    ''' </summary>
    Private Sub loadselectbox()
        Try
            Dim font_size_list As String = "8;9;10;11;12;13;14;15;16;18;20;22;24"

            Dim sb As New StringBuilder()
            ' Joins every installed family name with a trailing separator. For example, Arial and
            ' Calibri give "Arial;Calibri;", and the Remove below trims this to "Arial;Calibri".
            For Each _font As FontFamily In FontFamily.Families
                sb.AppendFormat("{0};", _font.Name)
            Next

            ' With no families installed, the family select is left unfilled, but the size list is
            ' still loaded.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                webTheme.Document.InvokeScript("loadfontfamilyselectbox", New String() {"cbofont-family", sb.ToString()})
            End If

            webTheme.Document.InvokeScript("loadfontfamilyselectbox", New String() {"cbofont-size", font_size_list})

            ChangeChatfontFamily()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeChatfontFamily()
        Try
            ' Passes the stored family and size so the page can mark them as selected in the
            ' selects filled by loadselectbox.
            webTheme.Document.InvokeScript("selectbubblefontfamily", New String() {CHAT_BUBBLE_FONTFAMILY, CHAT_BUBBLE_FONTSIZE})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' English is the source text, so no translation is applied to the title.
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            lblBGTitle.Text = Modcommon.ChangeLanguageForText("Chat Appearance")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the saved background image and bubble settings into the page, and resets the
    ''' pending image state.
    ''' </summary>
    Private Sub LoadTheme()
        Try
            Dim CTheme As ChatThemeOptions = UserSettings.GetChatTheme
            If CTheme IsNot Nothing Then
                ' Template.TEMPLATE_FILE_NAME is shared state that SaveTheme later reads as the
                ' previous file to delete. Null is normalised to empty so Path.Combine and the
                ' IsNullOrEmpty checks work.
                Template.TEMPLATE_FILE_NAME = CTheme.ChatThemeFile
                If Template.TEMPLATE_FILE_NAME Is Nothing Then Template.TEMPLATE_FILE_NAME = String.Empty
            End If

            _cThemeOptions.ChatTheme = Template.TEMPLATE_COLOR_INDEX
            ' Nothing marks that no image change is pending, so a SaveTheme call before any choice
            ' keeps the current file name untouched.
            _cThemeOptions.ChatThemeFile = Nothing

            ' With an empty file name this is just THEME_PATH, a directory, so File.Exists returns
            ' false and no image is added.
            Dim thumbnail As String = Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME)

            If IO.File.Exists(thumbnail) Then webTheme.Document.InvokeScript("addimage", New String() {ToAbsPath(thumbnail)})

            SetBodyClass()

            ' Each bubble setting is sent only when it has a value, so the page keeps its own
            ' "active" default card for any unset option.
            If Not String.IsNullOrEmpty(CHAT_BUBBLE_STYLE) Then webTheme.Document.InvokeScript("selectbubblestyle", New String() {CHAT_BUBBLE_STYLE})

            If Not String.IsNullOrEmpty(CHAT_BUBBLE_SEND_COLOR) Then webTheme.Document.InvokeScript("findandchoosebubblecolor", New String() {CHAT_BUBBLE_SEND_COLOR})

            If Not String.IsNullOrEmpty(CHAT_BUBBLE_RECEIVE_COLOR) Then webTheme.Document.InvokeScript("findandchoosebubblecolor", New String() {CHAT_BUBBLE_RECEIVE_COLOR})

            If Not String.IsNullOrEmpty(CHAT_BUBBLE_SHADOW) Then webTheme.Document.InvokeScript("selectbubbleshadow", New String() {CHAT_BUBBLE_SHADOW})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the body's HTML is missing or when reading it throws, because the flag
    ''' keeps its default value.
    ''' </summary>
    Public Function HasContent() As Boolean
        Dim flag As Boolean
        Try
            flag = (webTheme.Document.Body.InnerHtml IsNot Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return flag
    End Function

    Private Sub SetBodyClass()
        Try
            Dim bodyClass As String = "ca-shell"
            If Template.IS_DARK_THEME Then
                bodyClass &= " dark-theme"
            End If
            ' Builds the class list in a fixed order. For example, a dark theme with style
            ' "chat-style2", send "scolor8", receive "rcolor7" and shadow "dark" gives "ca-shell
            ' dark-theme chat-style2 scolor8 rcolor7 dark". Empty settings leave only extra
            ' spaces.
            bodyClass = String.Format("{0} {1} {2} {3} {4}", bodyClass, CHAT_BUBBLE_STYLE, CHAT_BUBBLE_SEND_COLOR, CHAT_BUBBLE_RECEIVE_COLOR, CHAT_BUBBLE_SHADOW)
            webTheme.Document.InvokeScript("setbodyclassname", New String() {bodyClass})

            ' The dark-theme sheet is appended on every call, whatever IS_DARK_THEME is.
            AppendStyleSheet()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet()
        Try
            Dim objHTML As mshtml.HTMLDocument
            objHTML = webTheme.Document.DomDocument
            ' Inserting at index styleSheets.length places the sheet last, so its rules follow the
            ' base sheet that AssignStyleSheet inserts at index 0.
            objHTML.createStyleSheet("", objHTML.styleSheets.length).cssText = HtmlHelper.GetCustomBackgroundDarkThemeCSS()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AppendFontStyleSheet()
        Try
            Dim objHTML As HTMLDocument = webTheme.Document.DomDocument
            ' Also appended last, after all sheets already present, each time this is called.
            objHTML.createStyleSheet("", objHTML.styleSheets.length).cssText = HtmlHelper.GetFontCSS()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub BrowserControlDocumentWrite()
        Try
            ' The page is built only when the browser has no document yet. The script object and
            ' stylesheet steps below run on every call.
            If webTheme.Document Is Nothing Then
                ' The arrow image is turned into a source path once and used as the src of both
                ' gradient-direction pickers in the markup.
                Dim str_path As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.downarrow2, "downarrow2.png")

                ' The XML literal holds the page as CDATA text with translated labels spliced in
                ' through embedded expressions. The select ids cbofont-family and cbofont-size
                ' must match the ids that loadselectbox passes to loadfontfamilyselectbox.
                Dim str_body As XElement = <html><![CDATA[
<html><body class="ca-shell">
<div class="ca-dialog">
 <div class="ca-tabs">
   <ul id="theme-menu">
     <li id="li_bubblestyle" class="active" onclick="selectmenu(this, 'bubble-style');">]]><%= ChangeLanguageForText("Bubble Style & Shadow") %><![CDATA[</li>
     <li id="li_bubblecolor" onclick="selectmenu(this, 'bubble-color');">]]><%= ChangeLanguageForText("Bubble Color") %><![CDATA[</li>
     <li id="li_bgchat" onclick="selectmenu(this, 'bg-chat');">]]><%= ChangeLanguageForText("Background") %><![CDATA[</li>
     <li id="li_bubblefont" onclick="selectmenu(this, 'bubble-font');">]]><%= ChangeLanguageForText("Bubble Font") %><![CDATA[</li>
   </ul>
 </div>
 <div class="ca-body">
  <div class="content-container">
    <div id="bubble-style">
      <div class="content-header">]]><%= ChangeLanguageForText("Bubble Style") %><![CDATA[</div>
      <div class="ca-cards">
        <div class="chat-style chat-style1 active" onclick="choosebubblestyle('chat-style1');">Default</div>
        <div class="chat-style chat-style2" onclick="choosebubblestyle('chat-style2');"></div>
        <div class="chat-style chat-style3" onclick="choosebubblestyle('chat-style3');"></div>
      </div>
      <div class="sep"></div>
      <div id="bubble-shadow">
        <div class="content-header">]]><%= ChangeLanguageForText("Bubble Shadow") %><![CDATA[</div>
        <div class="ca-cards">
          <div class="box-shadow none active" onclick="choosebubbleshadow(this);">Default</div>
          <div class="box-shadow dark" onclick="choosebubbleshadow(this);"></div>
          <div class="box-shadow light" onclick="choosebubbleshadow(this);"></div>
          <div class="box-shadow inset" onclick="choosebubbleshadow(this);"></div>
          <div class="box-shadow border" onclick="choosebubbleshadow(this);"></div>
          <div class="box-shadow embossed-light" onclick="choosebubbleshadow(this);"></div>
          <div class="box-shadow embossed-heavy" onclick="choosebubbleshadow(this);"></div>
        </div>
      </div>
    </div>
    <div id="bubble-color">
      <div class="content-header">]]><%= ChangeLanguageForText("Incoming") %><![CDATA[</div>
      <div>
        <ul id="r-bubble-color" class="bubble-colors">
          <li class="bcolor rcolor19 active" onclick="choosebubblecolor(this)">Default</li>
          <li class="bcolor rcolor7" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor8" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor9" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor10" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor11" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor20" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor12" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor13" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor14" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor15" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor16" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor17" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor21" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor18" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor1" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor2" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor3" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor4" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor5" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor rcolor6" onclick="choosebubblecolor(this)"></li>
        </ul>
        <div class="color-gradient">
          <input id="chkrgradient" type="checkbox" onchange="togglegdirection(this);" /><label for="chkrgradient">Gradient </label>
          <div id="bubblergcolor" class="bubblegcolor disabled" onclick='javascript: validateandshowackusers("bubblergcolor", 10);'>
            <label id="rg-direction" class="g-direction">Right</label>&nbsp;<img id="img-rg-direction" class="img-direction" src="]]><%= str_path %><![CDATA[" />

            <div class="popover-container left">
              <div class="popover left" id="au_bubblergcolor" style="display: none;">
                <div class="popover-content">
                  <ul id="rpopover-list" class="popover-list">
                    <li class="popover-item active Right" onclick="selectgradientdirection(this);">Right</li>
                    <li class="popover-item Left" onclick="selectgradientdirection(this);">Left</li>
                    <li class="popover-item Bottom" onclick="selectgradientdirection(this);">Bottom</li>
                    <li class="popover-item Top" onclick="selectgradientdirection(this);">Top</li>
                    <li class="popover-item Diagonally" onclick="selectgradientdirection(this);">Diagonally</li>
                    <li class="popover-item Full" onclick="selectgradientdirection(this);">Full</li>
                  </ul>
                </div>
              </div>
            </div>
          </div>
        </div>
      </div><br /><br />
      <div class="content-header">]]><%= ChangeLanguageForText("Outgoing") %><![CDATA[</div>
      <div>
        <ul id="s-bubble-color" class="bubble-colors">
          <li class="bcolor scolor6 active" onclick="choosebubblecolor(this)">Default</li>
          <li class="bcolor scolor12" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor8" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor9" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor10" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor11" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor20" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor7" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor18" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor14" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor15" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor16" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor17" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor21" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor13" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor2" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor3" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor4" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor5" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor19" onclick="choosebubblecolor(this)"></li>
          <li class="bcolor scolor1" onclick="choosebubblecolor(this)"></li>
        </ul>
        <div class="color-gradient">
          <input id="chksgradient" type="checkbox" onchange="togglegdirection(this);" /><label for="chksgradient">Gradient </label>
          <div id="bubblesgcolor" class="bubblegcolor disabled" onclick='javascript: validateandshowackusers("bubblesgcolor", -140);'>
            <label id="sg-direction" class="g-direction">Right</label>&nbsp;<img id="img-sg-direction" class="img-direction" src="]]><%= str_path %><![CDATA[" />

            <div class="popover-container left">
              <div class="popover left" id="au_bubblesgcolor" style="display: none;">
                <div class="popover-content">
                  <ul id="spopover-list" class="popover-list">
                    <li class="popover-item active Right" onclick="selectgradientdirection(this);">Right</li>
                    <li class="popover-item Left" onclick="selectgradientdirection(this);">Left</li>
                    <li class="popover-item Bottom" onclick="selectgradientdirection(this);">Bottom</li>
                    <li class="popover-item Top" onclick="selectgradientdirection(this);">Top</li>
                    <li class="popover-item Diagonally" onclick="selectgradientdirection(this);">Diagonally</li>
                    <li class="popover-item Full" onclick="selectgradientdirection(this);">Full</li>
                  </ul>
                </div>
              </div>
            </div>
          </div>
        </div>
      </div>
    </div>
    <div id="bg-chat">
      <div id="bg-custom-image">
        <div class="content-header">]]><%= ChangeLanguageForText("Chat Background") %><![CDATA[</div>
        <div class='preview'>
          <div class='radius_box' onclick='javascript: window.external.SelectImage();'>
            <span class='add-image'>
              <span class='bg-icon'>&#9788;</span>
              <span class='bg-line1'>]]><%= ChangeLanguageForText("No image selected") %><![CDATA[</span>
              <span class='bg-line2'>Recommended: 1080 &times; 1920</span>
            </span>
          </div>
        </div>
        <div class='buttons'>
          <button class='btn btn-xs btn-success' type='button' onclick='javascript:window.external.SelectImage();'>&nbsp;]]><%= ChangeLanguageForText("Select Image") %><![CDATA[...&nbsp;</button>
          <button id='clearimage' class='btn btn-xs btn-success btn-closed' type='button' onclick='javascript: removeimage();' style='display:none;'>&nbsp;Clear Image&nbsp;</button>
        </div>
      </div>
    </div>
    <div id="bubble-font">
      <div class="content-header f-row">]]><%= ChangeLanguageForText("Bubble Font") %><![CDATA[</div>
      <div class="f-row">
        <span class="caption-font">]]><%= ChangeLanguageForText("Font Family") %><![CDATA[</span>
        <select id="cbofont-family" onchange='window.external.ChangeFont(this.value)'></select>
      </div>
      <div class="f-row">
        <span class="caption-font">]]><%= ChangeLanguageForText("Font Size") %><![CDATA[</span>
        <select id="cbofont-size" onchange='window.external.ChangeFontSize(this.value)'></select>
      </div>
      <div class='f-row'>
        <a id='resetfont' class='resetfont' onclick='window.external.ChangeDefaultFont();'>]]><%= ChangeLanguageForText("Reset") %><![CDATA[</a>
      </div>
    </div>
  </div>
  <div id="chat-preview" class="chat-preview">
    <div class="content-header">]]><%= ChangeLanguageForText("Chat Preview") %><![CDATA[</div>
    <div class="message my-message edge-free">
      <pre>Hey ! How's work going?</pre>
    </div>
    <div class="sep"></div>
    <div class="message other-message  hide_message_arrow edge-free">
      <pre>Great, I am really happy to work in this new project.</pre>
    </div>
    <div class="sep"></div>
    <div class="message my-message  hide_message_arrow edge-free">
      <pre>That sounds good. Hey do try the new chat themes in PrivoRio. It's really awesome.</pre>
    </div>
    <div class="sep"></div>
    <div class="message other-message  hide_message_arrow edge-free">
      <pre>Nice! Will try it out</pre>
    </div>
    <div class="sep"></div>
  </div>
 </div>
</div>
</body></html>
]]></html>

                ' Value concatenates the CDATA pieces and the embedded strings into one raw HTML
                ' string; the outer html element itself is not part of it.
                Dim html_text As String = str_body.Value

                ' Navigating to about:blank gives the control a document, so OpenNew and Write
                ' have something to act on.
                webTheme.Navigate("about:blank")
                webTheme.Document.OpenNew(True)
                webTheme.Document.Write(html_text)

            End If

            ' Assigned only once, so repeat calls keep the same scripting object.
            If webTheme.ObjectForScripting Is Nothing Then
                webTheme.ObjectForScripting = _customBackgroundScript
            End If

            AssignStyleSheet(webTheme)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Injects the base CSS and the page script, then hooks key presses. It operates on whichever
    ''' browser is passed in, even though AddMessageHandler always uses webTheme.
    ''' </summary>
    Public Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            Dim wBrowserName As String = wBrowser.Name

            Dim objHTML As HTMLDocument
            objHTML = wBrowser.Document.DomDocument
            ' Index 0 puts the base CSS first, so sheets later appended at the end by
            ' AppendStyleSheet and AppendFontStyleSheet come after it.
            objHTML.createStyleSheet("", 0).cssText = HtmlHelper.GetCustomBackgroundCSS()

            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = wBrowser.Document.CreateElement("script")
            ' The script text is set through the mshtml script interface on the created element,
            ' then the element is appended to the head so the page's functions are defined for
            ' later InvokeScript calls.
            Dim element As IHTMLScriptElement = (CType(scriptElement.DomElement, IHTMLScriptElement))
            element.text = HtmlHelper.GetChatBackgroundJS
            head.AppendChild(scriptElement)

            AddMessageHandler()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Escape on the page closes the form: the page's key presses go to WebBrowser_keypress.</summary>
    Private Sub AddMessageHandler()
        Try
            ' The null-conditional yields Nothing when there is no document, and the cast fails if
            ' the DOM does not expose the event interface; either way nothing is hooked.
            Dim doc = TryCast(webTheme.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc Is Nothing Then Exit Sub
            ' Removing before adding keeps one subscription, even though AssignStyleSheet, and
            ' with it this method, can run more than once.
            RemoveHandler doc.onkeypress, AddressOf WebBrowser_keypress
            AddHandler doc.onkeypress, AddressOf WebBrowser_keypress
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called at FormClosed so the document's key event no longer refers to the closed form.
    ''' </summary>
    Private Sub RemoveMessageHandler()
        Try
            Dim doc = TryCast(webTheme.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then RemoveHandler doc.onkeypress, AddressOf WebBrowser_keypress
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Dim flag As Boolean
        Try
            Dim keyCode As Integer = pEvtObj.keyCode
            ' 27 is the Escape key code.
            If keyCode = 27 Then
                Me.CloseForm()
            End If
            ' Set to True after the key is handled; it stays False only if reading the event or
            ' closing the form throws.
            flag = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return flag
    End Function

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblBGClose.Click
        CloseForm()
    End Sub

    Private Sub lblClose_MouseEnter(sender As Object, e As EventArgs) Handles lblBGClose.MouseEnter
        lblBGClose.BackColor = ColorTranslator.FromHtml("#c75050")
    End Sub

    Private Sub lblClose_MouseLeave(sender As Object, e As EventArgs) Handles lblBGClose.MouseLeave
        lblBGClose.BackColor = ColorTranslator.FromHtml("#318CE7")
    End Sub

    ''' <summary>
    ''' Dispose follows Close, so the form cannot be reused after this call.
    ''' </summary>
    Public Sub CloseForm()
        Try
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CustomBackground_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Unhooked first so no key press can reach a form that is shutting down.
            RemoveMessageHandler()

            If (_isModified) Then
                'Queue User Item as Data To DB
                ThreadPool.QueueUserWorkItem(Sub()
                                                 Call SyncClientSettings.SendChatAppearanceSettings()
                                             End Sub)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to True. Passing False clears the flag, so no sync is queued at close.
    ''' </summary>
    Public Sub SetModified(Optional val As Boolean = True)
        Try
            _isModified = val
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveThemeImage()
        Try
            ' An empty string, unlike Nothing, makes SaveTheme delete the current background and
            ' store an empty file name.
            _cThemeOptions.ChatThemeFile = String.Empty
            SaveTheme()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies any pending image change to THEME_PATH, then saves the color index and file name and
    ''' raises the theme-change event.
    ''' </summary>
    Public Sub SaveTheme()
        Try
            ' With ChatThemeFile Nothing the file steps are skipped and the current name is saved
            ' again as it is.
            If _cThemeOptions.ChatThemeFile IsNot Nothing Then
                Dim thumbnail As String
                ' The previous background file is deleted before the new one is copied in, unless
                ' it is the chosen file itself.
                If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                    thumbnail = Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME)
                    ' For example, with old name "old.png" and chosen "C:\pics\new.jpg",
                    ' THEME_PATH\old.png is deleted. If the chosen path is that same file, it is
                    ' kept so the copy below still has a source.
                    If Not IsSameFile(thumbnail, _cThemeOptions.ChatThemeFile) Then Func.DeleteFile(thumbnail)
                End If

                Dim new_file_name As String = String.Empty
                If Not String.IsNullOrEmpty(_cThemeOptions.ChatThemeFile) Then
                    new_file_name = Path.GetFileName(_cThemeOptions.ChatThemeFile)
                    thumbnail = Path.Combine(THEME_PATH, new_file_name)

                    ' Continuing the example, new_file_name is "new.jpg". Any existing
                    ' THEME_PATH\new.jpg is deleted first because File.Copy without overwrite
                    ' throws when the target exists.
                    If Not IsSameFile(thumbnail, _cThemeOptions.ChatThemeFile) Then
                        Func.DeleteFile(thumbnail)
                        IO.File.Copy(_cThemeOptions.ChatThemeFile, thumbnail)
                    End If
                End If

                ' Only the bare file name is stored; LoadTheme combines it with THEME_PATH again.
                ' After a clear this becomes empty.
                Template.TEMPLATE_FILE_NAME = new_file_name

                If Template.TEMPLATE_FILE_NAME Is Nothing Then Template.TEMPLATE_FILE_NAME = String.Empty
            End If

            Dim CTheme As New ChatThemeOptions With {.ChatTheme = Template.TEMPLATE_COLOR_INDEX, .ChatThemeFile = Template.TEMPLATE_FILE_NAME}
            UserSettings.SetChatTheme(CTheme)

            ' The theme-change event is raised only when the compact chat view is off; the
            ' settings are saved either way.
            If Not COMPACT_CHAT_VIEW Then Template.RaiseEvent_OnThemeChange()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called from the page. A Cancel result changes nothing, and a chosen file is shown in the
    ''' page before it is saved.
    ''' </summary>
    Public Function SelectImage() As Object
        Try
            Dim ofd As New OpenFileDialog
            ofd.Multiselect = False
            ofd.Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"

            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fileName As String
                ' Multiselect is off, so the loop just takes the single chosen name and exits.
                For Each fileName In ofd.FileNames
                    Exit For
                Next

                webTheme.Document.InvokeScript("addimage", New String() {ToAbsPath(fileName)})

                _cThemeOptions.ChatThemeFile = fileName
                SaveTheme()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Empty or null paths never match. Both sides are resolved by GetFullPath against the current
    ''' directory and compared ignoring case, so "themes\a.png" and "C:\app\themes\A.PNG" match when
    ''' the current directory is C:\app.
    ''' </summary>
    Friend Shared Function IsSameFile(a As String, b As String) As Boolean
        If String.IsNullOrEmpty(a) OrElse String.IsNullOrEmpty(b) Then Return False
        Return String.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
