' Lets the user pick, preview, clear and save a background image for conversations, shown in a
' page inside an embedded WebBrowser. On load the page is written, styled and wired to script and
' key handling. Then the stored image is previewed and the title is translated. Choosing or
' clearing an image goes through SaveTheme, which copies the picked file into THEME_PATH, deletes
' the old one, stores the file name with the colour index in user settings and raises the theme
' change event. _cThemeOptions.ChatThemeFile carries the pending choice between these steps:
' Nothing means no file change, and an empty string means clear.
Imports OM.Common
Imports OM.Common.Modcommon

Public Class ChooseTheme
    ''' <summary>
    ''' Exposed to the page as window.external, so the page's onclick handlers call into this
    ''' object, which is created with this form.
    ''' </summary>
    Private _chooseThemeScript As New ChatScriptHelper(Me)
    Private _htmlDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' The order matters. LoadTheme invokes the page's addimage function, so the page must be
    ''' written and styled first. ChangeLanguage only touches the title label.
    ''' </summary>
    Private Sub ChooseTheme_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Call BrowserControlDocumentWrite()
            Call LoadTheme()
            Call ChangeLanguage()
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' Only non-English languages replace the title; in English the designer text stays.
            If Not OM_LANGUAGE.Equals("English") Then
                lblTitle.Text = ChangeLanguageForText("Pick a image for conversation")
            End If
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Pending choice read by SaveTheme: Nothing leaves the stored file alone, String.Empty clears
    ''' it, and a path selects a new image.
    ''' </summary>
    Private _cThemeOptions As New ChatThemeOptions
    Private Sub LoadTheme()
        Try

            ' When settings hold a theme, its file name replaces the current template name;
            ' otherwise the current Template.TEMPLATE_FILE_NAME is kept.
            Dim chtheme = UserSettings.GetChatTheme
            If chtheme IsNot Nothing Then
                Template.TEMPLATE_FILE_NAME = chtheme.ChatThemeFile
                ' Nothing becomes an empty string because IO.Path.Combine throws on a Nothing
                ' argument.
                If Template.TEMPLATE_FILE_NAME Is Nothing Then Template.TEMPLATE_FILE_NAME = String.Empty
            End If

            _cThemeOptions.ChatTheme = Template.TEMPLATE_COLOR_INDEX
            ' Reset so that a later SaveTheme call without a fresh selection keeps the stored
            ' file.
            _cThemeOptions.ChatThemeFile = Nothing
            Dim file As String = IO.Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME)
            ' With an empty name the combined path is THEME_PATH itself, which is a folder, so
            ' File.Exists is False and no preview is added.
            If IO.File.Exists(file) Then
                webTheme.Document.InvokeScript("addimage", New String() {ToAbsPath(file)})
            End If
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub BrowserControlDocumentWrite()
        Try
            ' ReSharper disable once HeuristicUnreachableCode
            If webTheme.Document Is Nothing Then
                ' The XML literal splices translated labels between CDATA blocks, and .Value joins
                ' the text into one HTML string. The clear button starts hidden with display:none.
                Dim xBuilder = <html><![CDATA[
<html><body>
  <div class='preview'>
    <div class='radius_box'><span class='add-image' onclick='javascript: window.external.SelectImage();'>]]><%= ChangeLanguageForText("No Image") %><![CDATA[</span></div>
  </div>
    <div class='buttons'>
    <button class='btn btn-xs btn-success' type='button' onclick='javascript:window.external.SelectImage();'>&nbsp;]]><%= ChangeLanguageForText("Select Image") %><![CDATA[...&nbsp;</button>
    <button id='clearimage' class='btn btn-xs btn-success btn-closed' type='button' onclick='javascript: removeimage();' style='display:none;'>&nbsp;]]><%= ChangeLanguageForText("Clear Image") %><![CDATA[&nbsp;</button>
  </div>
</body></html>
]]></html>
                Dim xml = xBuilder.Value
                ' Loading about:blank gives a Document that can be opened and written with the
                ' markup.
                webTheme.Navigate("about:blank")
                webTheme.Document.OpenNew(True)
                webTheme.Document.Write(xml)
            End If

            ' Assigned once, so the page's window.external calls reach _chooseThemeScript.
            If webTheme.ObjectForScripting Is Nothing Then
                webTheme.ObjectForScripting = _chooseThemeScript
            End If

            'Set the style sheet for output
            AssignStyleSheet(webTheme)
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet(ByVal wBrowser As System.Windows.Forms.WebBrowser)
        Try
            Dim thisBrowser As String = wBrowser.Name

            ' The style sheet is created through the mshtml interface and filled with the theme
            ' CSS in one cssText assignment.
            Dim doc2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim sheet As Object = CType(doc2.createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            sheet.cssText = HtmlHelper.GetThemeCSS

            Dim head As System.Windows.Forms.HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            ' The theme script goes in as a script element whose text is set through its mshtml
            ' element, then appended to the head.
            Dim s As System.Windows.Forms.HtmlElement = wBrowser.Document.CreateElement("script")
            Dim domElement As mshtml.IHTMLScriptElement = s.DomElement
            domElement.text = HtmlHelper.GetThemeJS
            head.AppendChild(s)
            ' Key handling is attached again each time the page is styled; AddMessageHandler
            ' removes any earlier handler first.
            AddMessageHandler()
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveThemeImage()
        Try
            ' An empty string rather than Nothing, so SaveTheme enters its file branch, deletes
            ' the stored image and saves an empty name.
            _cThemeOptions.ChatThemeFile = String.Empty
            SaveTheme()
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The current image is deleted first unless it is the chosen file, then the new one is copied
    ''' into THEME_PATH under its own name. For example, C:\pics\a.png becomes THEME_PATH\a.png,
    ''' and "a.png" is stored.
    ''' </summary>
    Public Sub SaveTheme()
        Try
            ' When this is Nothing, only the colour index and the current name are saved again,
            ' with no file changes.
            If _cThemeOptions.ChatThemeFile IsNot Nothing Then
                Dim file As String
                If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                    file = IO.Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME)
                    ' Skipped when the stored file is the one being chosen, so picking the current
                    ' image again does not delete it.
                    If Not CustomBackground.IsSameFile(file, _cThemeOptions.ChatThemeFile) Then Call Func.DeleteFile(file)
                End If
                Dim filename As String = String.Empty
                If Not String.IsNullOrEmpty(_cThemeOptions.ChatThemeFile) Then
                    filename = IO.Path.GetFileName(_cThemeOptions.ChatThemeFile)
                    file = IO.Path.Combine(Modcommon.THEME_PATH, filename)
                    ' A file is never copied onto itself. The delete before IO.File.Copy is needed
                    ' because Copy without overwrite throws when the target exists.
                    If Not CustomBackground.IsSameFile(_cThemeOptions.ChatThemeFile, file) Then
                        Call Func.DeleteFile(file)
                        IO.File.Copy(_cThemeOptions.ChatThemeFile, file)
                    End If
                End If
                Template.TEMPLATE_FILE_NAME = filename
                If Template.TEMPLATE_FILE_NAME Is Nothing Then Template.TEMPLATE_FILE_NAME = String.Empty
            End If
            ' Both values are written together, so the colour index is kept when only the image
            ' changes.
            UserSettings.SetChatTheme(New ChatThemeOptions() With {
                                     .ChatTheme = Template.TEMPLATE_COLOR_INDEX,
                                     .ChatThemeFile = Template.TEMPLATE_FILE_NAME})

            ' In compact chat view no theme change event is raised.
            If Not COMPACT_CHAT_VIEW Then
                Template.RaiseEvent_OnThemeChange()
            End If
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub


    Public Function SelectImage()
        Try
            Using ofdImage As New OpenFileDialog
                ' Only one file can be picked, so the loop below takes just the first name.
                ofdImage.Multiselect = False
                ofdImage.Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                If ofdImage.ShowDialog = DialogResult.OK Then
                    Dim filepath As String
                    For Each path In ofdImage.FileNames
                        filepath = path
                        Exit For
                    Next
                    ' The preview uses the picked file's own path, before SaveTheme copies it into
                    ' THEME_PATH. Cancelling the dialog changes nothing.
                    webTheme.Document.InvokeScript("addimage", New String() {ToAbsPath(filepath)})
                    _cThemeOptions.ChatThemeFile = filepath
                    SaveTheme()
                End If
            End Using
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub CloseForm()
        Try
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Escape on the page closes the form: the page's key presses go to WebBrowser_keypress.</summary>
    Private Sub AddMessageHandler()
        Try
            ' A document that does not expose mshtml events gives Nothing, and no handler is
            ' attached.
            Dim doc = TryCast(webTheme.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc Is Nothing Then Exit Sub
            ' Removing first keeps a single handler even though this runs on every
            ' AssignStyleSheet call.
            RemoveHandler doc.onkeypress, AddressOf WebBrowser_keypress
            AddHandler doc.onkeypress, AddressOf WebBrowser_keypress
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveMessageHandler()
        Try
            Dim doc = TryCast(webTheme.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then RemoveHandler doc.onkeypress, AddressOf WebBrowser_keypress
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function WebBrowser_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            ' Only Escape has an action. Every key handled without an exception returns True.
            Select Case pEvtObj.keyCode
                Case Keys.Escape
                    CloseForm()
            End Select
            Return True
        Catch ex As Exception
            Call OM.Common.Func.LogData(ex)
        End Try
    End Function
    Private Sub ChooseTheme_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Detaches the page's key handler when the form closes.
        RemoveMessageHandler()
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        CloseForm()
    End Sub
End Class
