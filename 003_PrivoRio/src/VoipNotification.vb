' Shows incoming voice, video and remote desktop call prompts in a window that stays on top of
' ordinary windows and hosts a WebBrowser page. On load the prompt markup, with its icons built
' in, is written to the page, and the CSS and script are injected into its head. They are injected
' again on DocumentCompleted, because that load replaces the first document. ShowVoipNotification
' fills the prompt by calling the page function showvoipnotification. HideVoipNotification hides
' the prompt, then closes and disposes the form, so an instance serves one call.
Imports OM.Common
Public Class VoipNotification

    ''' <summary>
    ''' Set as the page's ObjectForScripting so script in the page, such as the accept and decline
    ''' handlers, can call back into .NET.
    ''' </summary>
    Private _notificationScript As ChatScriptHelper = New ChatScriptHelper(Me)

    Public Sub New()
        InitializeComponent()
        ' With HWND_TOPMOST and the no-move, no-size flags, the zero coordinates and sizes are
        ' ignored and only the z-order changes.
        SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, TOPMOST_FLAGS)
    End Sub

    Private Sub VoipNotification_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            BrowserControlDocumentWrite()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' The markup is built only while no document exists. Setting DocumentText loads it
            ' asynchronously, and writing the same text into the current document lets the styling
            ' below find a head element before that load finishes.
            If webNotification.Document Is Nothing Then
                Dim documentText As String = String.Format("<html><body>{0}</body></html>", GetVoipNotificationHtml())
                webNotification.DocumentText = documentText
                webNotification.Document.Write(documentText)
            End If
            ' This runs even when a document already existed. DocumentCompleted repeats it for the
            ' final document.
            AssignStyleSheet()

            If webNotification.ObjectForScripting Is Nothing Then
                webNotification.ObjectForScripting = _notificationScript
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub webNotification_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles webNotification.DocumentCompleted
        ' The DocumentText load replaces the interim document, so style and script go in again.
        AssignStyleSheet()
    End Sub

    Private Sub AssignStyleSheet()
        Try
            ' An empty stylesheet is inserted at index 0 and then given the notification CSS
            ' through late binding.
            Dim sheet As Object = CType(CType(webNotification.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            sheet.cssText = HtmlHelper.GetVoipNotificationCSS()

            ' If the page has no head element yet, indexing throws, and the exception is logged
            ' with the styling skipped.
            Dim headelem As HtmlElement = webNotification.Document.GetElementsByTagName("head")(0)
            Dim script1 As HtmlElement = webNotification.Document.CreateElement("script")
            Dim iScript1 As mshtml.IHTMLScriptElement = script1.DomElement
            ' The common script comes first in the same block, joined by a line break, so its
            ' definitions precede the notification script.
            iScript1.text = HtmlHelper.GetCommonJs() & vbCrLf & HtmlHelper.GetVoipNotificationJS()
            headelem.AppendChild(script1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetVoipNotificationHtml() As String
        Try
            Dim voiceIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_accept_32_green, "voice_call_accept_32_green.png")
            Dim videoIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_call_accept_32_green, "video_call_accept_32_green.png")
            Dim remotedesktopIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.remote_desktop_accept_32_green, "remote_call_accept_32_green.png")
            Dim voiceDeclineIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_close_32, "voice_call_close_32.png")
            Dim remoteDeclineIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.remote_desktop_accept_32_red, "remote_call_close_32.png")
            Dim stringAccept As String = ChangeLanguageForText("Accept")
            Dim stringDecline As String = ChangeLanguageForText("Decline")

            ' An XML literal whose CDATA sections hold the raw HTML. The embedded icon sources and
            ' localized titles are spliced in between those sections.
            Dim vNotification As XElement = <html><![CDATA[
<div id="voip-notification">
	<div class="uphoto"><img class="photo middle" src=""></div>
	<div class="uname"><span class="name"></span>
	<div class="group-name hide">
		<img class='gphoto' />
		<span class='gname'></span>
	</div>
		<span class="call-status"></span></div>
	<div class="call-buttons">
		<img id='voice-accept' src="]]><%= voiceIcon %><![CDATA[" onclick="voicevideoaccept('voice');" title="]]><%= stringAccept %><![CDATA[" />
		<img id='video-accept' src="]]><%= videoIcon %><![CDATA[" onclick="voicevideoaccept('video');" title="]]><%= stringAccept %><![CDATA[" />
  <img id='remotedesktop-accept' src="]]><%= remotedesktopIcon %><![CDATA[" onclick="voicevideoaccept('remotedesktop');" title="]]><%= stringAccept %><![CDATA[" />
		<img id='voice-decline' src="]]><%= voiceDeclineIcon %><![CDATA[" onclick='voicevideodecline();' title="]]><%= stringDecline %><![CDATA[" />
  <img id='remotedesktop-decline' src="]]><%= remoteDeclineIcon %><![CDATA[" onclick='voicevideodecline();' title="]]><%= stringDecline %><![CDATA[" />
	</div>
</div>
]]></html>

            ' Value joins the CDATA text and the embedded strings without the html wrapper, giving
            ' plain markup for the page body.
            Return vNotification.Value
        Catch ex As Exception
            ' On failure the function returns Nothing, so String.Format produces the empty page
            ' "<html><body></body></html>".
            Func.LogData(ex)
        End Try
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' The value -1 asks SetWindowPos to place the window above all non-topmost windows.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOMOVE As UInteger = &H2
    ''' <summary>
    ''' 2 Or 1 = 3: keep the current position and size.
    ''' </summary>
    Private Const TOPMOST_FLAGS As UInteger = SWP_NOMOVE Or SWP_NOSIZE

    Public Sub ShowVoipNotification(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal isVoice As Boolean, ByVal isremotedesktop As Boolean)
        Try
            Dim imagepath As String = HtmlHelper.GetUserImagePathOnly(UserCollection.GetUserByName(name), name, True)
            ' IIf evaluates both translations. The remote desktop text then replaces either one,
            ' for example when isVoice is False and isremotedesktop is True.
            Dim status As String = IIf(isVoice, ChangeLanguageForText("Incoming voice call..."), ChangeLanguageForText("Incoming video call..."))
            If (isremotedesktop) Then
                status = ChangeLanguageForText("Incoming remote desktop request")
            End If
            Dim isPhoto As Short = 1
            Dim photopath As String = String.Empty
            Dim roomtitle As String = String.Empty
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)

            ' Only keys containing "conference." get a room title and group photo. Other keys send
            ' empty strings.
            If key.Contains("conference.") Then
                roomtitle = GetGroupTitle(xArg, False)
                photopath = GetGroupPhotoPath(xArg, True, False)
            End If
            ' The ten values are passed positionally as strings, and their order must match the
            ' parameters of showvoipnotification. The Booleans go through Func.CBit, and isPhoto
            ' is always "1".
            webNotification.Document.InvokeScript("showvoipnotification", {name, imagepath, status, CStr(Func.CBit(isVoice)), key, channel, CStr(CInt(isPhoto)), roomtitle, photopath, CStr(Func.CBit(isremotedesktop))})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub HideVoipNotification()
        Try
            ' Close and Dispose run in Finally, so the form goes away even if the script call
            ' fails. Errors from Close and Dispose are discarded.
            webNotification.Document.InvokeScript("hidevoipnotification")
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            Try
                Me.Close()
                Me.Dispose()
            Catch
            End Try
        End Try
    End Sub
End Class
