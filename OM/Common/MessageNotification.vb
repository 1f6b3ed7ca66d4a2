Namespace Common

    ''' <summary>
    ''' The pop-up of a new chat message, mail, note or call request (Modcommon.ShowMessageNotification and the other
    ''' Show…notify calls make it). Clicking it brings the chat (its tab in the chat window) to the front; a call request's Accept
    ''' and Decline answer the call through the chat form.
    ''' </summary>
    Public Class MessageNotification
        Inherits Notification

        ''' <summary>How long a message pop-up stays: 8 s in 100 ms ticks.</summary>
        Private Const SHOW_TICKS As Integer = 80

        Public ReadOnly Property ChatForm As Object

        Public Sub New(text As String, chatKey As String, count As Integer, chatForm As Object, msg As Packet.protocol.client.Message,
                       isCallRequest As Boolean, isMail As Boolean, isNotes As Boolean, isUnreadMails As Boolean,
                       callerName As String, channel As String, isVideo As Boolean, orgMessage As String, pluginName As String,
                       isRemoteDesktop As Boolean, isSilent As Boolean)
            MyBase.New(text, SHOW_TICKS)
            Key = If(String.IsNullOrEmpty(chatKey), GetUniqueAlphaNumericID(), chatKey)
            StackIndex = Math.Max(0, count)
            Me.ChatForm = chatForm
            _callrequest = isCallRequest
            Mmail = isMail
            Notes = isNotes
            UnReadmails = isUnreadMails
            pnlContent.Size = New Size(300, 48)
            pnlContent.BackColor = Template.SELECT_BLUE_COLOR
            lblContent.ForeColor = Color.White
            lblContent.Padding = New Padding(8, 0, 8, 0)
            ClientSize = pnlContent.Size
            If isUnreadMails Then ChangeUnreadMailcount()
            ' A call request is answered here as on the chat's call alert: the chat form accepts or declines it.
            If isCallRequest AndAlso chatForm IsNot Nothing Then
                _callType = If(isRemoteDesktop, "remotedesktop", If(isVideo, "video", "voice"))
                _callerName = callerName
                _channel = channel
                Dim accept As New LinkLabel With {.Text = ChangeLanguageForText("Accept"), .Dock = DockStyle.Right, .AutoSize = True, .LinkColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter}
                Dim decline As New LinkLabel With {.Text = ChangeLanguageForText("Decline"), .Dock = DockStyle.Right, .AutoSize = True, .LinkColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter}
                AddHandler accept.LinkClicked, Sub() AnswerCall(True)
                AddHandler decline.LinkClicked, Sub() AnswerCall(False)
                pnlContent.Controls.Add(decline)
                pnlContent.Controls.Add(accept)
            End If
        End Sub

        Private _callType As String
        Private _callerName As String
        Private _channel As String

        Private Sub AnswerCall(accept As Boolean)
            Try
                Dim xArg As Object = ICHAT_TABS.GetExtendsArg(Key)
                If accept Then
                    ChatForm.AcceptVideoVoiceRequest(xArg, _callType, _channel, _callerName)
                Else
                    ChatForm.CancelVideoVoiceRequest(xArg, _callType, _callerName)
                End If
            Catch ex As Exception
                LogData("MessageNotification-AnswerCall", ex)
            End Try
            Close()
        End Sub

        ''' <summary>Shows the unread mail count (UNREAD_MAIL) in a mail pop-up.</summary>
        Public Sub ChangeUnreadMailcount()
            ChangeNotificationMessage(String.Format("{0} ({1})", ChangeLanguageForText("New Mail Message"), UNREAD_MAIL))
        End Sub

        Protected Overrides Sub OnNotificationClick()
            Dim frm As Form = TryCast(ChatForm, Form)
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                frm.Show()
                frm.Activate()
            ElseIf Application.OpenForms.Count > 0 Then
                WinMod.ForceWindowToForeground(Application.OpenForms(0).Handle)
            End If
            If Not String.IsNullOrEmpty(Key) Then SetActiveChatWindow(Key, False)
        End Sub

    End Class

End Namespace
