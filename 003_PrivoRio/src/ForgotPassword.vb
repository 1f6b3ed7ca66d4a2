' Runs a three-step password-reset dialog. The user enters an email to receive a code, enters that
' code, then sets a new password, after which a success panel offers a way back to login. Load
' resolves _validServerIP, reads connection settings from the registry and sets _isLatestServer,
' and every step button depends on those values. Each step checks its inputs, then either sends a
' NUL-separated FORGOTPASSW request over a temporary XMPPClient connection, answered later in
' OnFeatures, or calls the web API over HTTP and reads a JSON ForgotPasswordResponse. Both routes
' advance the wizard only through ProcessStatus, which shows one panel at a time.
Imports OM.Client
Imports OM.Common
Imports OM.Packet.protocol.stream
Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Public Class ForgotPassword

    ''' <summary>
    ''' Address passed in by the caller; it is kept unchanged and handed to XMPPClient.ServerIPs
    ''' alongside the resolved address.
    ''' </summary>
    Private _serverIP As String
    ''' <summary>
    ''' Result of IPRangeHelper.GetValidIP, set once in Load; it is used for the web API URL and for
    ''' the temporary connection, including its port suffix.
    ''' </summary>
    Private _validServerIP As String
    ''' <summary>
    ''' Temporary connection for the request in flight, or Nothing when none is pending; OnFeatures
    ''' and FormClosed both close it and clear it.
    ''' </summary>
    Private _testXmppCon As XMPPClient
    ''' <summary>
    ''' Chooses the transport for all three steps: True sends FORGOTPASSW messages over XMPPClient,
    ''' False uses HTTP. It stays False when the registry holds no server version.
    ''' </summary>
    Private _isLatestServer As Boolean

    Public Sub New(ByVal serverIP As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _serverIP = serverIP
    End Sub


    ''' <summary>
    ''' Wizard stages in order. FORGOTPASSW request numbers 1 to 3 are the send, validate and change
    ''' steps, whose successful replies lead to ValidateCode, ChangePassword and Success.
    ''' </summary>
    Public Enum ChangePasswordStatus
        SendCode = 0
        ValidateCode = 1
        ChangePassword = 2
        Success = 3
    End Enum

    Private Sub ForgotPassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Must run before any step button is used, because every request reads _validServerIP;
            ' a failure is only logged.
            SetValidIP()

            ClearStatus()
            ChangeLanguage()
            ' Starts on the email panel with Step 1 in bold.
            ProcessStatus(ChangePasswordStatus.SendCode)

            ' The shadow boxes show the placeholder text for the password fields. Focusing one
            ' swaps in the real box, and leaving an empty real box swaps the shadow back.
            AddHandler stxtShadowNewPassw.TBox.GotFocus, AddressOf txtShadowNewPassw_GotFocus
            AddHandler stxtNewPassw.TBox.LostFocus, AddressOf txtNewPassword_LostFocus
            AddHandler stxtShadowConfirmPassw.TBox.GotFocus, AddressOf txtShadowConfirmPassw_GotFocus
            AddHandler stxtConfirmPassw.TBox.LostFocus, AddressOf txtConfirmPassword_LostFocus

            ' Enter in any input box triggers that panel's button, and all four password boxes
            ' share one handler.
            AddHandler stxtEmail.TBox.KeyDown, AddressOf txtEmail_KeyDown
            AddHandler stxtCode.TBox.KeyDown, AddressOf txtCode_KeyDown
            AddHandler stxtShadowNewPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
            AddHandler stxtNewPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
            AddHandler stxtShadowConfirmPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
            AddHandler stxtConfirmPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown

            SetTemplateColor()

            ' Registry values under Security, defaulting to 0 and 14125, are stored in shared
            ' globals; IsValidIP connects to WEB_API_PORT.
            IS_SSL_WEB_API = CBoolean(CInt(Val(RegistryHelper.GetValue("Security", RegistryKeyword.IsSSLWebApi, 0))))
            WEB_API_PORT = CType(RegistryHelper.GetValue("Security", RegistryKeyword.WebApiPort, 14125), Integer)

            Dim serverVersion As String = CStr(RegistryHelper.GetValue("Security", RegistryKeyword.ServerVersion, ""))
            If Not String.IsNullOrEmpty(serverVersion) Then
                SERVER_VERSION = Modcommon.ToVersion(serverVersion)
                ' Only evaluated when a server version is stored, so without one the HTTP route is
                ' used.
                _isLatestServer = Is_Above_2_0_17_Server()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' Layout is suspended while many colors change, and it is resumed even if one assignment
        ' throws, since the catch only logs.
        Me.SuspendLayout()

        Try
            Me.BackColor = Template.LEFT_BG_COLOR
            Me.PnlCenter.BackColor = Template.LEFT_BG_COLOR
            Me.pnlChangePassword.BackColor = Template.LEFT_BG_COLOR
            Me.pnlHeader.BackColor = Template.LEFT_BG_COLOR
            Me.pnlSendCode.BackColor = Template.LEFT_BG_COLOR
            Me.pnlStep1TBox.BackColor = Template.LEFT_BG_COLOR
            Me.pnlStep2TBox.BackColor = Template.LEFT_BG_COLOR
            Me.pnlSteps.BackColor = Template.LEFT_BG_COLOR
            Me.pnlSuccess.BackColor = Template.LEFT_BG_COLOR

            Me.lblForgotPassword.ForeColor = Template.HEADER_FORE_COLOR3
            Me.lblStep1.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblStep2.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblStep3.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblStep1Title.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblStep2Title.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblStep3Title.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblSuccess.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lnkLogin.LinkColor = Template.LINK_FORE_COLOR

            ' Each input control applies theme colors itself.
            stxtEmail.SetThemeColor()
            stxtCode.SetThemeColor()
            stxtNewPassw.SetThemeColor()
            stxtShadowConfirmPassw.SetThemeColor()
            stxtConfirmPassw.SetThemeColor()
            stxtShadowNewPassw.SetThemeColor()
        Catch ex As Exception
            LogData(ex)
        End Try


        Me.ResumeLayout()
    End Sub

    Private Sub SetValidIP()
        Try
            ' Any exception is logged and leaves _validServerIP unset.
            _validServerIP = IPRangeHelper.GetValidIP(_serverIP)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether a TCP connection to ip on WEB_API_PORT can be opened. A SocketException
    ''' yields False, other exceptions reach the caller, and the client is closed in both cases.
    ''' </summary>
    Private Function IsValidIP(ByVal ip As String) As Boolean
        Dim _TcpClient As TcpClient = Nothing
        Dim isValid = False
        Try
            _TcpClient = New TcpClient(ip, WEB_API_PORT)
            isValid = True
        Catch ex As SocketException
        Finally
            If _TcpClient IsNot Nothing Then
                _TcpClient.Close()
            End If
        End Try
        Return isValid
    End Function

    ''' <summary>
    ''' Escape closes the dialog from any stage of the wizard.
    ''' </summary>
    Private Sub ForgotPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Undoes every AddHandler made in Load, and detaches and closes a temporary connection whose
    ''' reply has not arrived, so OnFeatures is no longer raised for this form.
    ''' </summary>
    Private Sub ForgotPassword_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler stxtShadowNewPassw.TBox.GotFocus, AddressOf txtShadowNewPassw_GotFocus
        RemoveHandler stxtNewPassw.TBox.LostFocus, AddressOf txtNewPassword_LostFocus
        RemoveHandler stxtShadowConfirmPassw.TBox.GotFocus, AddressOf txtShadowConfirmPassw_GotFocus
        RemoveHandler stxtConfirmPassw.TBox.LostFocus, AddressOf txtConfirmPassword_LostFocus

        RemoveHandler stxtEmail.TBox.KeyDown, AddressOf txtEmail_KeyDown
        RemoveHandler stxtCode.TBox.KeyDown, AddressOf txtCode_KeyDown
        RemoveHandler stxtShadowNewPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
        RemoveHandler stxtNewPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
        RemoveHandler stxtShadowConfirmPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown
        RemoveHandler stxtConfirmPassw.TBox.KeyDown, AddressOf ChangePassword_KeyDown

        If _testXmppCon IsNot Nothing Then
            RemoveHandler _testXmppCon.OnFeatures, AddressOf OnFeatures
            _testXmppCon.CloseConnection()
            _testXmppCon = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Step 1: requests a reset code for the entered email.
    ''' </summary>
    Private Sub lblSendCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSendCode.Click
        Try
            ClearStatus()

            ' The validator writes its own error to lblStatus and focuses the email box, so
            ' nothing more is needed here.
            Dim isValid = CBool(IsValidSendCode())
            If Not isValid Then
                Exit Sub
            End If

            ' Busy state. The HTTP route undoes it after the Try, but the XMPP route exits early
            ' and leaves it for OnFeatures to undo when the reply arrives.
            Me.Cursor = Cursors.WaitCursor
            lblSendCode.Enabled = False

            Dim webapiAddress = CStr(GetWebApiUrl(_validServerIP))

            If (_isLatestServer) Then
                ' Request text is FORGOTPASSW, 1, the email and PRODUCT_FOLDER_NAME joined by NUL
                ' characters; the answer comes back through OnFeatures.
                CreateServerTempConnectionAndSendMessage(String.Format("FORGOTPASSW{0}1{0}{1}{0}{2}", ControlChars.NullChar, stxtEmail.TBox.Text, PRODUCT_FOLDER_NAME))
                Exit Sub
            Else
                'Send code to email
                Using client As New HttpClient
                    Dim url = String.Format("{0}?type=sendcode&arg1={1}&arg2={2}", webapiAddress, Uri.EscapeDataString(stxtEmail.TBox.Text), PRODUCT_FOLDER_NAME)
                    ' Waits on the UI thread for the reply. Failures from the task surface wrapped
                    ' in another exception, which is why the catch also shows the inner message.
                    Dim response = client.GetAsync(url).Result
                    If response.IsSuccessStatusCode Then
                        ' Get the response
                        Dim serverResponse = JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(response.Content.ReadAsStringAsync().Result)

                        ' Check the response
                        If serverResponse.success Then
                            ProcessStatus(ChangePasswordStatus.ValidateCode)
                        Else
                            ' The server refused the request; its message is shown as an alert and
                            ' the wizard stays on step 1.
                            SetStatus(serverResponse.message, False)
                        End If
                    Else
                        ' A non-success HTTP status shows its reason phrase, such as Not Found, as
                        ' an alert.
                        SetStatus(response.ReasonPhrase, False)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Task .Result wraps failures in an AggregateException, whose own message is generic,
            ' so the inner exception's message is appended on a new line.
            Dim errMessage = ex.Message

            If ex.InnerException IsNot Nothing Then
                errMessage &= vbCrLf & ex.InnerException.Message
            End If

            SetStatus(errMessage, False)
            LogData(ex)
        End Try

        Me.Cursor = Cursors.Default
        lblSendCode.Enabled = True
    End Sub

    Private Sub txtEmail_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Nothing can be passed because the click handler ignores sender and e;
            ' SuppressKeyPress stops the Enter from reaching the box.
            lblSendCode_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when an email is present, and text equal to the watermark counts as empty.
    ''' SetStatus runs in both cases, so a pass with an empty message clears the status line in the
    ''' normal color.
    ''' </summary>
    Private Function IsValidSendCode()
        Dim isValid = True
        Dim errMessage = String.Empty

        If String.IsNullOrEmpty(stxtEmail.TBox.Text) OrElse stxtEmail.TBox.Text.Equals(stxtEmail.WaterMarkText) Then
            errMessage = ChangeLanguageForText("Email is required!")
            isValid = False
            stxtEmail.TBox.Focus()
        End If

        SetStatus(errMessage, isValid)
        Return isValid
    End Function

    ''' <summary>
    ''' Step 2: checks the emailed code with the server, sending the email together with the code.
    ''' </summary>
    Private Sub lblValidateCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblValidateCode.Click
        Try
            ClearStatus()

            Dim isValid = CBool(IsValidCode())
            If Not isValid Then
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            lblValidateCode.Enabled = False

            Dim webapiAddress = CStr(GetWebApiUrl(_validServerIP))

            If (_isLatestServer) Then
                ' Request number 2 carries the email and the code; as in step 1, OnFeatures clears
                ' the busy state.
                CreateServerTempConnectionAndSendMessage(String.Format("FORGOTPASSW{0}2{0}{1}{0}{2}", ControlChars.NullChar, stxtEmail.TBox.Text, stxtCode.TBox.Text))
                Exit Sub
            Else
                'Validate the code
                Using client As New HttpClient
                    Dim url = String.Format("{0}?type=validatecode&arg1={1}&arg2={2}", webapiAddress, Uri.EscapeDataString(stxtEmail.TBox.Text), stxtCode.TBox.Text)
                    Dim response = client.GetAsync(url).Result
                    If response.IsSuccessStatusCode Then
                        ' Get the response
                        Dim serverResponse = JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(response.Content.ReadAsStringAsync().Result)

                        ' Check the response
                        SetStatus(serverResponse.message, serverResponse.success)

                        If serverResponse.success Then
                            ProcessStatus(ChangePasswordStatus.ChangePassword)
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
            Dim errMessage = ex.Message

            If ex.InnerException IsNot Nothing Then
                errMessage &= vbCrLf & ex.InnerException.Message
            End If

            SetStatus(errMessage, False)
            LogData(ex)
        End Try

        Me.Cursor = Cursors.Default
        lblValidateCode.Enabled = True
    End Sub

    Private Sub txtCode_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            lblValidateCode_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as IsValidSendCode, applied to the code box.
    ''' </summary>
    Private Function IsValidCode()
        Dim isValid = True
        Dim errMessage = String.Empty

        If String.IsNullOrEmpty(stxtCode.TBox.Text) OrElse stxtCode.TBox.Text.Equals(stxtCode.WaterMarkText) Then
            isValid = False
            errMessage = ChangeLanguageForText("Code is required!")
            stxtCode.TBox.Focus()
        End If

        SetStatus(errMessage, isValid)
        Return isValid
    End Function

    ''' <summary>
    ''' Step 3: sends the email, code and new password together, so the code entered in step 2 must
    ''' still be in stxtCode.
    ''' </summary>
    Private Sub lblChangePassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChangePassword.Click
        Try
            ' Validation runs before ClearStatus here, but the validator sets lblStatus itself in
            ' both outcomes.
            Dim isValid = CBool(IsValidPassword())
            If Not isValid Then
                Exit Sub
            End If

            ClearStatus()
            Me.Cursor = Cursors.WaitCursor
            lblChangePassword.Enabled = False

            Dim webapiAddress = CStr(GetWebApiUrl(_validServerIP))

            If (_isLatestServer) Then
                ' Request number 3 adds the new password as a fourth NUL-separated field.
                CreateServerTempConnectionAndSendMessage(String.Format("FORGOTPASSW{0}3{0}{1}{0}{2}{0}{3}", ControlChars.NullChar, stxtEmail.TBox.Text, stxtCode.TBox.Text, stxtNewPassw.TBox.Text))
                Exit Sub
            Else
                'Reset password
                Using client As New HttpClient
                    ' Posted as a JSON body to the bare web API address, with the property names
                    ' email, code and newpassw taken from ChangePasswordPostRequest.
                    Dim postRequest As New ChangePasswordPostRequest With {.email = stxtEmail.TBox.Text, .code = stxtCode.TBox.Text, .newpassw = stxtNewPassw.TBox.Text}
                    Dim request = JsonConvert.SerializeObject(postRequest)
                    Dim data = New StringContent(request, Encoding.UTF8, "application/json")
                    Dim response = client.PostAsync(webapiAddress, data).Result
                    If response.IsSuccessStatusCode Then
                        ' Get the response
                        Dim serverResponse = JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(response.Content.ReadAsStringAsync().Result)

                        ' Check the response
                        SetStatus(serverResponse.message, serverResponse.success)

                        If serverResponse.success Then
                            ProcessStatus(ChangePasswordStatus.Success)
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
            Dim errMessage = ex.Message

            If ex.InnerException IsNot Nothing Then
                errMessage &= vbCrLf & ex.InnerException.Message
            End If

            SetStatus(errMessage, False)
            LogData(ex)
        End Try

        Me.Cursor = Cursors.Default
        lblChangePassword.Enabled = True
    End Sub

    ''' <summary>
    ''' Focusing the placeholder box replaces it with the real password box.
    ''' </summary>
    Private Sub txtShadowNewPassw_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        stxtNewPassw.Visible = True
        stxtShadowNewPassw.Visible = False
        ' The focus goes on to the box that took the placeholder's place (Mono leaves it on the hidden one).
        stxtNewPassw.TBox.Focus()
    End Sub

    ''' <summary>
    ''' A password box that is empty when it loses focus is hidden again so the placeholder
    ''' reappears; a non-empty one stays visible.
    ''' </summary>
    Private Sub txtNewPassword_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrEmpty(stxtNewPassw.TBox.Text) Then
            stxtNewPassw.Visible = False
            stxtShadowNewPassw.Visible = True
        End If
    End Sub

    Private Sub txtShadowConfirmPassw_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        stxtConfirmPassw.Visible = True
        stxtShadowConfirmPassw.Visible = False
        stxtConfirmPassw.TBox.Focus()
    End Sub

    Private Sub txtConfirmPassword_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrEmpty(stxtConfirmPassw.TBox.Text) Then
            stxtConfirmPassw.Visible = False
            stxtShadowConfirmPassw.Visible = True
        End If
    End Sub

    Private Sub ChangePassword_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            lblChangePassword_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Checks in order that the new password is present, the confirmation is present and the two
    ''' are equal. The first failure wins because later checks require isValid to still be True. For
    ''' example, abc and abd gives Password Mismatch.
    ''' </summary>
    Private Function IsValidPassword()
        Dim isValid = True
        Dim errMessage = String.Empty

        If String.IsNullOrEmpty(stxtNewPassw.TBox.Text) Then
            errMessage = ChangeLanguageForText("New Password is required!")
            isValid = False
            ' Focusing the shadow box first fires txtShadowNewPassw_GotFocus, which makes the real
            ' box visible, so the next Focus call can land on it.
            stxtShadowNewPassw.TBox.Focus()
            stxtNewPassw.TBox.Focus()
        End If

        If isValid AndAlso String.IsNullOrEmpty(stxtConfirmPassw.TBox.Text) Then
            isValid = False
            errMessage = ChangeLanguageForText("Confirm Password is required!")
            stxtShadowConfirmPassw.TBox.Focus()
            stxtConfirmPassw.TBox.Focus()
        End If

        If isValid AndAlso Not stxtNewPassw.TBox.Text = stxtConfirmPassw.TBox.Text Then
            isValid = False
            errMessage = ChangeLanguageForText("Password Mismatch!")
            stxtShadowConfirmPassw.TBox.Focus()
            stxtConfirmPassw.TBox.Focus()
        End If

        SetStatus(errMessage, isValid)
        Return isValid
    End Function


    ''' <summary>
    ''' Called before each request so an earlier message doesn't stay beside a new attempt.
    ''' </summary>
    Private Sub ClearStatus()
        lblStatus.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Success uses the normal foreground color and anything else the alert color; an empty message
    ''' simply blanks the label.
    ''' </summary>
    Private Sub SetStatus(ByVal message As String, ByVal isSuccess As Boolean)
        lblStatus.Text = message

        If isSuccess Then
            lblStatus.ForeColor = Template.FORE_COLOR
            Exit Sub
        End If

        lblStatus.ForeColor = Template.ALERT_COLOR
    End Sub

    ''' <summary>
    ''' Hides all four panels and resets the three step labels to regular before showing the chosen
    ''' panel and bolding its step, so one panel at most is visible afterwards.
    ''' </summary>
    Private Sub ProcessStatus(ByVal status As ChangePasswordStatus)
        pnlSendCode.Visible = False
        pnlValidateCode.Visible = False
        pnlChangePassword.Visible = False
        pnlSuccess.Visible = False

        lblStep1.Font = New Font(lblStep1.Font, FontStyle.Regular)
        lblStep2.Font = New Font(lblStep2.Font, FontStyle.Regular)
        lblStep3.Font = New Font(lblStep3.Font, FontStyle.Regular)

        Select Case status
            Case ChangePasswordStatus.SendCode
                pnlSendCode.Visible = True
                lblStep1.Font = New Font(lblStep1.Font, FontStyle.Bold)
            Case ChangePasswordStatus.ValidateCode
                ' The replacement only works while the placeholder is still in the text; after the
                ' first call none remains, so later calls leave the title unchanged.
                lblStep2Title.Text = lblStep2Title.Text.Replace("[[email address]]", stxtEmail.TBox.Text)
                pnlValidateCode.Visible = True
                ' For translated text the panel height is recomputed as the wrapped title height,
                ' measured within the label's current size, plus the table, the code box and 10
                ' pixels.
                If OM_LANGUAGE <> "English" Then
                    Dim size = TextRenderer.MeasureText(lblStep2Title.Text, lblStep2Title.Font, lblStep2Title.Size, TextFormatFlags.WordBreak)
                    pnlValidateCode.Height = tlpValidateCode.Height + stxtCode.Height + size.Height + 10
                End If
                lblStep2.Font = New Font(lblStep2.Font, FontStyle.Bold)
            Case ChangePasswordStatus.ChangePassword
                pnlChangePassword.Visible = True
                lblStep3.Font = New Font(lblStep3.Font, FontStyle.Bold)
            ' Success hides the step indicator and the status line and shrinks the header to just
            ' the title label.
            Case ChangePasswordStatus.Success
                Me.pnlHeader.Height = Me.lblForgotPassword.Height
                Me.pnlSteps.Visible = False
                Me.pnlSuccess.Visible = True
                lblStatus.Visible = False
        End Select


    End Sub

    ''' <summary>
    ''' English keeps the designer text. Other languages replace each label and watermark through
    ''' ChangeLanguageForText, and the step 2 text must still contain [[email address]] for
    ''' ProcessStatus to fill it.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            stxtEmail.WaterMarkText = ChangeLanguageForText("Email")
            stxtCode.WaterMarkText = ChangeLanguageForText("Code")
            stxtShadowNewPassw.WaterMarkText = ChangeLanguageForText("New Password")
            stxtShadowConfirmPassw.WaterMarkText = ChangeLanguageForText("Confirm Password")

            lblSendCode.Text = ChangeLanguageForText("Send Code")
            lblValidateCode.Text = ChangeLanguageForText("Validate Code")
            lblChangePassword.Text = ChangeLanguageForText("Change Password")
            lblForgotPassword.Text = ChangeLanguageForText("Forgot Password")

            lblStep1.Text = ChangeLanguageForText("Step1")
            lblStep2.Text = ChangeLanguageForText("Step2")
            lblStep3.Text = ChangeLanguageForText("Step3")

            lblStep1Title.Text = ChangeLanguageForText("Enter your email address below and we'll send you password reset code.")
            lblStep2Title.Text = ChangeLanguageForText("Please enter the reset code that was sent to your email [[email address]]. This is not the same as your password.")
            lblStep3Title.Text = ChangeLanguageForText("Please provide your new password")
            lblSuccess.Text = ChangeLanguageForText("Your password updated successfully.")
            lnkLogin.Text = ChangeLanguageForText("Click here to go back to the Login screen.")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The login link just closes the dialog.
    ''' </summary>
    Private Sub lnkLogin_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLogin.LinkClicked
        picClose_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Opens a fresh temporary connection that carries msg; the server's answer arrives in
    ''' OnFeatures, not here.
    ''' </summary>
    Private Sub CreateServerTempConnectionAndSendMessage(ByVal msg As String)
        Try
            ' An earlier connection that is still open is closed before the field is replaced.
            If _testXmppCon IsNot Nothing Then
                _testXmppCon.CloseConnection()
            End If

            Dim _port = 14121
            Dim serverIP = _validServerIP
            Dim ips = serverIP.Split(":"c)
            If ips.Length = 2 Then
                _port = CInt(ips(1))
            ElseIf ips.Length > 2 AndAlso serverIP.Contains("]") Then
                _port = CInt(ips(ips.Length - 1))
            End If
            _testXmppCon = New XMPPClient()
            _testXmppCon.ServerIPs = _serverIP
            _testXmppCon.ServerIP = _validServerIP
            _testXmppCon.ServerPort = _port
            _testXmppCon.IsTempConnection = True
            _testXmppCon.TempMessage = msg

            AddHandler _testXmppCon.OnFeatures, AddressOf OnFeatures
            _testXmppCon.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the reply to a temporary request. The handler is removed and the connection closed
    ''' first, so each connection delivers one reply at most and FormClosed finds nothing left to
    ''' close.
    ''' </summary>
    Private Sub OnFeatures(ByVal sender As XMPPClient, ByVal feat As Features)
        Try
            RemoveHandler sender.OnFeatures, AddressOf OnFeatures
            sender.CloseConnection()
            _testXmppCon = Nothing

            ' A reply without tempmsg, or of another message type, changes nothing but still
            ' reaches the busy-state reset at the end.
            If Not feat.HasAttribute("tempmsg") Then Exit Sub

            ' The expected reply is FORGOTPASSW, the request number, 1 for success, and a message,
            ' separated by NUL. For example, request 2 with 1 shows the message normally and moves
            ' to the new-password panel. A reply with fewer than four parts throws and is shown as
            ' an error.
            Dim messages = Split(feat.GetAttribute("tempmsg"), ControlChars.NullChar)
            If Not messages(0) = "FORGOTPASSW" Then Exit Sub

            Dim _success As Boolean = messages(2).Equals("1")
            SetStatus(messages(3), _success)

            ' A failed reply only shows its message and leaves the current panel in place.
            Select Case messages(1)
                Case "1"
                    If (_success) Then
                        ProcessStatus(ChangePasswordStatus.ValidateCode)
                    End If
                Case "2"
                    If (_success) Then
                        ProcessStatus(ChangePasswordStatus.ChangePassword)
                    End If
                Case "3"
                    If (_success) Then
                        ProcessStatus(ChangePasswordStatus.Success)
                    End If
            End Select
        Catch ex As Exception
            Dim errMessage = ex.Message

            If ex.InnerException IsNot Nothing Then
                errMessage &= vbCrLf & ex.InnerException.Message
            End If

            SetStatus(errMessage, False)
            LogData(ex)
        End Try

        ' All three buttons are re-enabled because the reply may belong to any step, and this also
        ' ends the busy state that the XMPP route left set.
        Me.Cursor = Cursors.Default
        lblSendCode.Enabled = True
        lblValidateCode.Enabled = True
        lblChangePassword.Enabled = True
    End Sub

End Class
