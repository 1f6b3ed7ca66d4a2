' Provides the settings form's video and voice test buttons, hover icons for the add and delete
' labels, the custom chat background window, the new-message notification option and the reaction
' emoji editor. Both tests share one RemoteDesktop instance in _rd. lbltestvideo.Tag ("T" idle,
' "S" running) and the voice button's caption act as their running flags. Starting the video test
' stops any voice test first, and stopping video also stops voice before _rd is released. The
' emoji editor is built in order: page markup is written into webEditEmoji, then a stylesheet and
' script are injected, then script functions are invoked. Clicks in that page reach
' EmojiEditScriptHelper through ObjectForScripting.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports NAudio.Wave
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.RD
Imports PrivoRio.EmojiMenu
Partial Public Class frmSettings
    Inherits frmBorder


#Region "Video Chat"

    ''' <summary>
    ''' Each icon label here has a MouseHover handler that shows the hover variant of its image and
    ''' a MouseLeave handler that restores the plain one, so a new icon label needs both handlers to
    ''' avoid sticking in the hover state.
    ''' </summary>
    Private Sub lblPresetDelete_MouseLeave(sender As Object, e As EventArgs) Handles lblPresetDelete.MouseLeave
        lblPresetDelete.Image = My.Resources.delete_20px
    End Sub

    Private Sub lblEscapeAdd_MouseHover(sender As Object, e As EventArgs) Handles lblEscapeAdd.MouseHover
        lblEscapeAdd.Image = My.Resources.add_20px_hover
    End Sub

    Private Sub lblEscapeAdd_MouseLeave(sender As Object, e As EventArgs) Handles lblEscapeAdd.MouseLeave
        lblEscapeAdd.Image = My.Resources.add_20px
    End Sub

    Private Sub lblEscapeDelete_MouseHover(sender As Object, e As EventArgs) Handles lblEscapeDelete.MouseHover
        lblEscapeDelete.Image = My.Resources.delete_20px_hover
    End Sub

    Private Sub lblEscapeDelete_MouseLeave(sender As Object, e As EventArgs) Handles lblEscapeDelete.MouseLeave
        lblEscapeDelete.Image = My.Resources.delete_20px
    End Sub

    Private Sub lblCusAdd_MouseHover(sender As Object, e As EventArgs) Handles lblCusAdd.MouseHover
        lblCusAdd.Image = My.Resources.add_20px_hover
    End Sub

    Private Sub lblCusAdd_MouseLeave(sender As Object, e As EventArgs) Handles lblCusAdd.MouseLeave
        lblCusAdd.Image = My.Resources.add_20px
    End Sub

    Private Sub lblCusDelete_MouseHover(sender As Object, e As EventArgs) Handles lblCusDelete.MouseHover
        lblCusDelete.Image = My.Resources.delete_20px_hover
    End Sub

    Private Sub lblCusDelete_MouseLeave(sender As Object, e As EventArgs) Handles lblCusDelete.MouseLeave
        lblCusDelete.Image = My.Resources.delete_20px
    End Sub

    Private Sub lblAddCRoom_MouseHover(sender As Object, e As EventArgs) Handles lblAddCRoom.MouseHover
        lblAddCRoom.Image = My.Resources.add_20px_hover
    End Sub

    Private Sub lblAddCRoom_MouseLeave(sender As Object, e As EventArgs) Handles lblAddCRoom.MouseLeave
        lblAddCRoom.Image = My.Resources.add_20px
    End Sub

    ''' <summary>
    ''' The refresh label uses a blue image as its hover variant instead of a "_hover" resource.
    ''' </summary>
    Private Sub lblVideoRefresh_MouseHover(sender As Object, e As EventArgs) Handles lblVideoRefresh.MouseHover
        lblVideoRefresh.Image = My.Resources.refreshvideo_blue
    End Sub

    Private Sub lblVideoRefresh_MouseLeave(sender As Object, e As EventArgs) Handles lblVideoRefresh.MouseLeave
        lblVideoRefresh.Image = My.Resources.refreshvideo
    End Sub

    ''' <summary>
    ''' Pairs a display name with a device key for combo box items; ToString returns only the name,
    ''' so the list shows names and FindStringExact in LoadOutputDevices matches on the name, while
    ''' callers read id to get the key.
    ''' </summary>
    Structure ItemData
        Public text As String
        Public id As String

        Sub New(text As String, id As String)
            Me.text = text
            Me.id = id
        End Sub

        Public Overrides Function ToString() As String
            Return text
        End Function
    End Structure

    ''' <summary>
    ''' Once attached to a control's window handle, this drops mouse button, wheel and keyboard
    ''' messages and CB_SHOWDROPDOWN before the control sees them, so the control cannot be clicked,
    ''' scrolled, typed into or dropped open, while painting and all other messages still pass
    ''' through.
    ''' </summary>
    Private Class IdleComboBoxBlocker
        Inherits NativeWindow

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONUP As Integer = &H202
        Private Const WM_LBUTTONDBLCLK As Integer = &H203
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_RBUTTONUP As Integer = &H205
        Private Const WM_MBUTTONDOWN As Integer = &H207
        Private Const WM_MBUTTONUP As Integer = &H208
        Private Const WM_MOUSEWHEEL As Integer = &H20A
        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_CHAR As Integer = &H102
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_SYSKEYUP As Integer = &H105
        ''' <summary>
        ''' CB_SHOWDROPDOWN is also how code opens a combo box list, so blocking it stops
        ''' programmatic drop-downs sent as this message too.
        ''' </summary>
        Private Const CB_SHOWDROPDOWN As Integer = &H14F

        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WM_LBUTTONDOWN, WM_LBUTTONUP, WM_LBUTTONDBLCLK,
                     WM_RBUTTONDOWN, WM_RBUTTONUP,
                     WM_MBUTTONDOWN, WM_MBUTTONUP,
                     WM_MOUSEWHEEL,
                     WM_KEYDOWN, WM_KEYUP, WM_CHAR,
                     WM_SYSKEYDOWN, WM_SYSKEYUP,
                     CB_SHOWDROPDOWN
                    ' Returning without calling MyBase.WndProc discards the message; the default
                    ' window procedure never handles it.
                    Return
            End Select
            MyBase.WndProc(m)
        End Sub
    End Class

#Region "VoiceChat"

    ''' <summary>
    ''' Fills the message-sound output list from RemoteDesktop.SoundoutputDev1, using each entry's
    ''' value as the shown name and its key as the ItemData id, then selects the saved device by
    ''' name.
    ''' </summary>
    Private Sub LoadOutputDevices()
        Try

            cboMessageOutputDevices.SuspendLayout()
            cboMessageOutputDevices.CBox.Items.Clear()
            For Each i In RemoteDesktop.SoundoutputDev1.Keys
                cboMessageOutputDevices.CBox.Items.Add( _
                        New ItemData(RemoteDesktop.SoundoutputDev1(i), CStr(i)))
            Next

            ' FindStringExact gives -1 when no item's text equals MESSAGE_SOUND_DEVICE; for
            ' example, a saved device that is no longer present falls back to the first entry,
            ' index 0.
            Dim FoundIndex As Short = cboMessageOutputDevices.CBox.FindStringExact(MESSAGE_SOUND_DEVICE)
            If FoundIndex < 0 Then
                FoundIndex = 0
            End If
            ' With no devices, the list is empty and setting SelectedIndex to 0 would throw, so
            ' selection is skipped.
            If cboMessageOutputDevices.CBox.Items.Count > 0 Then
                cboMessageOutputDevices.CBox.SelectedIndex = FoundIndex
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' ResumeLayout sits outside the Try, so layout resumes even when filling the list fails
        ' partway.
        cboMessageOutputDevices.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Acts as a toggle: if CloseTestVoiceChat reports that a test was running, the click only
    ''' stops it; otherwise it starts a test with the selected input and output devices' ids and the
    ''' echo-cancel option.
    ''' </summary>
    Private Sub lblTestVoiceChat_Click(sender As Object, e As EventArgs) Handles lblTestVoiceChat.Click
        Try
            If CloseTestVoiceChat() = True Then Return
            Dim SndInDeviceID = DirectCast(cboSndinput.CBox.SelectedItem, ItemData)
            Dim SndOutDeviceID = DirectCast(cboSndoutput.CBox.SelectedItem, ItemData)
            Dim ErrMessage As String = String.Empty
            ' The caption must change to "Stop Test Voice" before the test starts, because
            ' CloseTestVoiceChat treats that caption as the sign that a test is running.
            lblTestVoiceChat.Text = ChangeLanguageForText("Stop Test Voice")
            lblTestVoiceChat.FillColor = ToColor("#FC4136")
            lblTextVoiceChatStatus.Visible = False
            lblTextVoiceChatStatus.Text = String.Empty
            ' An instance left by a running video test is reused, so both tests share one
            ' RemoteDesktop; a new one is created and initialized only when none exists.
            If _rd Is Nothing Then
                _rd = New RemoteDesktop
                _rd.Init()
            End If
            ' On failure, TestVoiceChat fills ErrMessage by reference; it is shown in the status
            ' label and the button is reset so the next click starts a test again.
            If _rd.TestVoiceChat(SndInDeviceID.id, SndOutDeviceID.id, chkechocancel.Checked, ErrMessage) = False Then
                lblTextVoiceChatStatus.Visible = True
                lblTextVoiceChatStatus.Text = ErrMessage
                ResetTestVoiceChat()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub ResetTestVideoChat()
        lbltestvideo.Text = ChangeLanguageForText("Test Video")
        lbltestvideo.FillColor = ToColor("#5CB85C")
    End Sub

    Private Sub ResetTestVoiceChat()
        lblTestVoiceChat.Text = ChangeLanguageForText("Test Voice")
        lblTestVoiceChat.FillColor = ToColor("#5CB85C")
    End Sub


    ''' <summary>
    ''' Stops the video test only when Tag is "S", doing the same steps as the stop branch of
    ''' lbltestvideo_Click; with any other tag it does nothing.
    ''' </summary>
    Private Sub closeTestvideochat()
        Try

            If lbltestvideo.Tag = "S" Then
                lbltestvideo.Tag = "T"
                RemoteDesktop.VideoBmp = Nothing

                picvideo.Image = Nothing
                If Not _rd Is Nothing Then
                    _rd.closeVideo()
                End If
                ResetTestVideoChat()
                ' The voice test is closed before _rd is cleared because CloseTestVoiceChat calls
                ' into _rd.
                CloseTestVoiceChat()
                _rd = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Close test voice chat
    ''' </summary>
    Private Function CloseTestVoiceChat() As Boolean
        ' Uses the translated caption as the running flag, returning True only when it stopped a
        ' test; if an exception is logged, the function ends without Return and yields the default
        ' False.
        Try

            If lblTestVoiceChat.Text <> ChangeLanguageForText("Stop Test Voice") Then Return False
            ' Relies on _rd being set whenever the button shows the stop caption, as both start
            ' paths ensure.
            _rd.CloseTestVoiceChat()
            ResetTestVoiceChat()
            Return True

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

#Region "VideoChat"

    Private Sub lblVideoRefresh_Click(sender As Object, e As EventArgs) Handles lblVideoRefresh.Click
        Try
            ' ThreadLoadRDInit runs on a thread-pool thread so the UI stays responsive; this Try
            ' only covers queuing the work item, not the work itself.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub() ThreadLoadRDInit())
        Catch ex As Exception
            Func.LogData("lblVideoRefresh_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tag drives a three-way switch: "T" starts a test, "S" stops one, and any other value, such
    ''' as an unset tag, is set to "T" and the button restored without starting anything.
    ''' </summary>
    Private Sub lbltestvideo_Click(sender As Object, e As EventArgs) Handles lbltestvideo.Click
        Try
            If lbltestvideo.Tag = "T" Then
                lbltestvideo.Text = ChangeLanguageForText("Stop Test Video")
                lbltestvideo.FillColor = ToColor("#FC4136")
                ' Any voice test is closed first because _rd is replaced by a fresh instance on
                ' the next line.
                CloseTestVoiceChat()
                _rd = New RemoteDesktop
                _rd.Init()
                If _rd.TestVideo() Then

                    lbltestvideo.Tag = "S"
                    ' Local video frames are routed to SendLocalVideoImg only after TestVideo
                    ' succeeds; on failure the new instance is closed and dropped.
                    AddHandler _rd.SendLocalVideo, AddressOf SendLocalVideoImg
                Else

                    lbltestvideo.Tag = "T"
                    _rd.closeVideo()
                    ResetTestVideoChat()
                    _rd = Nothing
                End If
            ElseIf lbltestvideo.Tag = "S" Then

                lbltestvideo.Tag = "T"

                ' The shared frame bitmap and the preview image are cleared before the video is
                ' closed, so the picture box stops showing the last frame.
                RemoteDesktop.VideoBmp = Nothing

                picvideo.Image = Nothing
                _rd.closeVideo()
                ResetTestVideoChat()
                CloseTestVoiceChat()
                _rd = Nothing
            Else
                lbltestvideo.Tag = "T"
                ResetTestVideoChat()
            End If
        Catch ex As Exception
            Func.LogData("lblVideoRefresh_Click", ex)
        End Try
    End Sub

#End Region
#End Region

#Region "Custom Background"

    Private Sub lnkCustomChatBackground_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) _
        Handles lnkChatAppearance.LinkClicked

        ' Both the link and the label open the same single background window.
        ShowCustomChatBackground()

    End Sub

    Private Sub lblChatAppearance_Click(sender As Object, e As EventArgs) Handles lblChatAppearance.Click
        ShowCustomChatBackground()
    End Sub

    Private Sub lblChatAppearance_MouseMove(sender As Object, e As EventArgs) Handles lblChatAppearance.MouseMove
        lblChatAppearance.BackColor = ToColor("#05BD05")
    End Sub

    Private Sub lblChatAppearance_MouseLeave(sender As Object, e As EventArgs) Handles lblChatAppearance.MouseLeave
        lblChatAppearance.BackColor = ToColor("#5CB85C")
    End Sub

    ''' <summary>
    ''' Keeps at most one background window: if one exists it is restored from minimized and raised;
    ''' otherwise a new one is created with a FormClosed handler that clears the field.
    ''' </summary>
    Private Sub ShowCustomChatBackground()
        Try

            If Not _customBackground Is Nothing Then
                If (_customBackground.WindowState = FormWindowState.Minimized) Then
                    _customBackground.WindowState = FormWindowState.Normal
                End If
                _customBackground.BringToFront()
                Return
            End If

            _customBackground = New CustomBackground()
            AddHandler _customBackground.FormClosed, AddressOf CloseCustomChatBackground
            _customBackground.Show()
            _customBackground.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the background window closes; it unhooks itself, disposes the form and clears the
    ''' field so the next ShowCustomChatBackground creates a fresh window instead of reusing a
    ''' closed one.
    ''' </summary>
    Private Sub CloseCustomChatBackground()
        Try

            If Not _customBackground Is Nothing Then

                RemoveHandler _customBackground.FormClosed, AddressOf CloseCustomChatBackground
                _customBackground.Dispose()

            End If
            _customBackground = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region


#Region "NewMessageLabelText"

    Private Sub lblarrowbottom_Click(sender As Object, e As EventArgs) _
        Handles lnkchatbottom.Click, lblArrowChatBottom.Click
        Try
            ' The menu opens 15 pixels below the top-left of the link, just under its text.
            mnuchatbottom.Show(lnkchatbottom, New Point(0, 15))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuMessageNotification_Click(sender As Object, e As EventArgs) Handles mnuMessageNotification.Click
        Try
            ' The message-notification choice sets isMsgNotify to False and the alert choice sets
            ' it to True; the link takes the item's text, so its width changes and the
            ' neighbouring labels are repositioned.
            isMsgNotify = False
            lnkchatbottom.Text = mnuMessageNotification.Text
            SetNewMessageLabelLocation()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAlertNotification_Click(sender As Object, e As EventArgs) Handles mnuAlertNotification.Click
        Try
            isMsgNotify = True
            lnkchatbottom.Text = mnuAlertNotification.Text
            SetNewMessageLabelLocation()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lays the labels out left to right. The arrow goes 1 pixel after the link's right edge. The
    ''' new-message label goes after the checkbox, link and arrow widths plus 2. For example,
    ''' chkBottom at X 10 and width 20, link width 100 and arrow width 12 place it at 10+20+100+12+2
    ''' = 144.
    ''' </summary>
    Private Sub SetNewMessageLabelLocation()
        Try
            lblArrowChatBottom.Location = New Point(lnkchatbottom.Location.X + lnkchatbottom.Width + 1,
                                                    lblArrowChatBottom.Location.Y)
            lblShowNewMessage.Location = New Point(chkBottom.Location.X + chkBottom.Width + lnkchatbottom.Width +
                                                    lblArrowChatBottom.Width + 2, lblShowNewMessage.Location.Y)
            lblShowNewMessage.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblShowNewMessage_Click(sender As Object, e As EventArgs) Handles lblShowNewMessage.Click
        Try
            ' Clicking the caption toggles the checkbox, as a checkbox's own text would.
            chkBottom.Checked = Not chkBottom.Checked
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>A call request still unanswered rings again after a test sound (a new sound cuts the ring).</summary>
    Private Sub StartRingingForVoiceCall()
        Try
            ' Rings only while a call request is pending with a non-empty key and a tab host
            ' exists; the key is looked up as a one-to-one chat first, then as a group chat, and
            ' nothing plays if neither exists.
            If Not CALLREQUEST OrElse ICHAT_TABS Is Nothing OrElse String.IsNullOrEmpty(CALLREQUEST_KEY) Then Exit Sub
            Dim chat As ChatMaster = If(ICHAT_TABS.IsChatFormExsits(CALLREQUEST_KEY), ICHAT_TABS.GetChatForm(CALLREQUEST_KEY),
                                        If(ICHAT_TABS.IsGroupChatFormExsits(CALLREQUEST_KEY), ICHAT_TABS.GetGroupChatForm(CALLREQUEST_KEY), Nothing))
            If chat IsNot Nothing Then chat.Playring()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Load ReactEmoji"

    Private Sub ThreadLoadReactEmoji()
        Try
            ' BeginInvoke queues LoadReactEmoji on the form's UI thread, because the WebBrowser
            ' control may only be used from the thread that created it.
            BeginInvoke(New MethodInvoker(Sub() LoadReactEmoji()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The reaction emoji editor: the page with the six emojis, its styles and script; clicks reach EmojiEditScriptHelper.</summary>
    Private Sub LoadReactEmoji()
        Try
            ' The scripting helper is created once and reused on later loads.
            If _emojiEditScript Is Nothing Then _emojiEditScript = New EmojiEditScriptHelper(Me)
            webEditEmoji.ObjectForScripting = _emojiEditScript
            ' The page must be written before AssignStyleSheet runs, because that method reads the
            ' document's head and DOM.
            BrowserControlDocumentWrite()
            AssignStyleSheet(webEditEmoji)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The editor's row of emojis: one line of boxes, the chosen one framed.</summary>
    Private Function GetEditEmojiStyles() As String
        Return "body{margin:0;overflow:hidden;font-family:'Segoe UI'}" &
               "#emoji-box ul{list-style:none;margin:4px;padding:0;white-space:nowrap}" &
               "#emoji-box li{display:inline-block;width:28px;height:28px;margin:2px;text-align:center;cursor:pointer;border:1px solid transparent;border-radius:4px}" &
               "#emoji-box li:hover,#emoji-box li.selected{border-color:#5CB85C}" &
               "#emoji-box img.emojione{width:22px;height:22px;margin-top:3px}"
    End Function

    Private Sub BrowserControlDocumentWrite()
        Try

            ' The page is built only while the browser has no document, so repeated loads do not
            ' rebuild it; the same markup is set as DocumentText and also written through
            ' Document.Write.
            If webEditEmoji.Document Is Nothing Then
                Dim strhtml As String = GetReactEmojiChooserHtml()
                webEditEmoji.DocumentText =
                    String.Format(
                        "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body><div id='emoji-box'>{0}</div></body></html>",
                        strhtml)
                webEditEmoji.Document.Write(
                    String.Format(
                        "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body><div id='emoji-box'>{0}</div></body></html>",
                        strhtml))
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a stylesheet from GetEditEmojiStyles through the mshtml document interface, then
    ''' appends one script holding this form's GetJavascript and EmojiMenu.GetJavascript, and calls
    ''' the page's emojishow with an empty string and then refresh.
    ''' </summary>
    Public Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            ' Declared as Object, so the cssText assignment below is resolved by late binding.
            Dim mySheet As Object =
                    CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0),
                          mshtml.IHTMLStyleSheet2)
            mySheet.cssText = GetEditEmojiStyles()
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = CType(scriptEl.DomElement, mshtml.IHTMLScriptElement)
            element.text = GetJavascript() & vbNewLine & EmojiMenu.GetJavascript()
            head.AppendChild(scriptEl)
            If Not wBrowser.Document Is Nothing Then
                wBrowser.Document.InvokeScript("emojishow", New String() {String.Empty})
                wBrowser.Document.InvokeScript("refresh")
                ' Below version 9, after the scripts run, the whole page is replaced by a notice
                ' that the picker needs a newer browser.
                If IE_VERSION < 9 Then
                    webEditEmoji.DocumentText =
                        "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>"
                    webEditEmoji.Document.Write(
                        "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>")
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the popover list from the comma-separated EmojiList setting, or the six defaults when
    ''' it is empty. Each emoji becomes an li with id emoimg plus its position and an onclick
    ''' calling replacereactmessage. For example, a setting of two emojis yields emoimg0 and
    ''' emoimg1. On an exception, it returns Nothing.
    ''' </summary>
    Public Function GetReactEmojiChooserHtml() As String
        Try
            ' The plus images are embedded first so markup from the page's script can refer to
            ' them by file name.
            HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20, "plus_math_20.png")
            HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20_b, "plus_math_20_b.png")
            Dim strSb As New StringBuilder
            _reactEmojiList = OMDB.GetSettingsValue("EmojiList", "", False)
            If String.IsNullOrEmpty(_reactEmojiList) Then _reactEmojiList = "👍,❤,😂,😳,😢,🙏"
            Dim chars() As String = _reactEmojiList.Split(",")
            With strSb
                .Append("<div class='popover bottom' id='au_react-emoji' style='display: block;'>")
                .Append("<div class='unset' style='top:-11px;left:18px;'></div>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='emo-list'>")
                For i As Int16 = 0 To chars.Count - 1
                    .AppendFormat("<li id='emoimg{0}' onclick='replacereactmessage(this);'>", i)
                    .Append(ReplaceEmojiSymbolToImage(chars(i)))
                    .Append("</li>")
                Next
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return strSb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub lnkResetEmoji_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) _
        Handles lnkResetEmoji.LinkClicked
        Try
            ' The defaults are applied only to the field and the page here; this method writes
            ' nothing to the settings store.
            _reactEmojiList = "👍,❤,😂,😳,😢,🙏"
            Dim chars() As String = _reactEmojiList.Split(",")
            For i As Int32 = 0 To chars.Length - 1
                Dim s As String = ReplaceEmojiSymbolToImage(chars(i))
                ' Each default is turned into image markup and passed with its position's element
                ' id to the page's editreactemoji, replacing the emojis in place without reloading
                ' the page.
                webEditEmoji.Document.InvokeScript("editreactemoji",
                                                   {s, [String].Format("emoimg{0}", i)})
            Next
            lnkResetEmoji.Visible = False
            ' The first default emoji becomes EmojiCode, and pnlchat.Tag is set to "1".
            EmojiCode = chars(0)
            pnlchat.Tag = "1"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub pctPhoto_Click(sender As Object, e As EventArgs) Handles pctPhoto.Click
        Try
            ' Looks first for the key plus ".jpg" in PROFILE_BIG_PATH. Only when that is missing
            ' and the key is exactly "UserPhoto.jpg" does it fall back to that name in
            ' PROFILE_PATH. So that key first tries "UserPhoto.jpg.jpg". If neither file exists,
            ' nothing opens.
            If String.IsNullOrEmpty(_photoKey) Then Exit Sub
            Dim PhotoPath = Path.Combine(PROFILE_BIG_PATH, String.Format("{0}.jpg", _photoKey))
            If Not IO.File.Exists(PhotoPath) AndAlso _photoKey = "UserPhoto.jpg" Then
                PhotoPath = Path.Combine(PROFILE_PATH, _photoKey)
            End If
            If IO.File.Exists(PhotoPath) Then

                HtmlHelper.OpenUserProfile(PhotoPath)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblChatAppearance_MouseMove(sender As Object, e As MouseEventArgs)

    End Sub

#End Region

End Class
