Imports OM.Client
Imports OM.Common
Imports System.Net

''' <summary>
''' Runs sign-in to a server in stages: finding the server, then user details, then an optional
''' authentication-code step. The first stage uses a UDP discovery reply or a typed address checked
''' by a test XMPPClient on pnlServerIP; the second collects user name, password and server address
''' on pnlUserDetail; the third takes the code on pnlValidateCode. Load reads the saved config and
''' registry values to pick a stage, and it may connect straight away when a kept password exists.
''' ServerConnect checks the input, saves the address and the keep-signed-in choice, copies the
''' credentials into the shared ExClient.Client and calls Connect. Progress comes back through the
''' public EnableControls, ChangeStatus and EnableAuthenticateCode, which swap panels and status
''' text. Callbacks from the UDP and test connections are moved onto the form's thread with
''' BeginInvoke before any control is touched.
''' </summary>
Public Class frmLogin

    Sub New()
        InitializeComponent()
        ' Buffering is set after InitializeComponent, once the designer has created the controls
        ' that are handed over with the form.
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

    ''' <summary>
    ''' English is the source text, so nothing is replaced for it. Other languages pass each English
    ''' caption through ChangeLanguageForText. Placeholder boxes get both Text and WaterMarkText,
    ''' because ValideteLogin and txtUsername_TextChanged compare the box text with the watermark to
    ''' tell a placeholder from real input.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            lblTitle.Text = ChangeLanguageForText("Sign In")
            lblLogin.Text = ChangeLanguageForText("Sign in")
            lblCancel.Text = ChangeLanguageForText("Cancel")
            stxtUsername.Text = ChangeLanguageForText("User Name")
            stxtUsername.WaterMarkText = ChangeLanguageForText("User Name")
            stxtShadowPassw.Text = ChangeLanguageForText("Password")
            stxtShadowPassw.WaterMarkText = ChangeLanguageForText("Password")
            stxtServerIP2.Text = ChangeLanguageForText("Server IP Address/Host Name")
            stxtServerIP2.WaterMarkText = ChangeLanguageForText("Server IP Address/Host Name")

            stxtCode.WaterMarkText = ChangeLanguageForText("Code")

            chkPassword.Text = ChangeLanguageForText("Keep me signed in")


            lblContinue.Text = ChangeLanguageForText("Continue")

            lblIPDescription.Text = ChangeLanguageForText("Provide the IP Address where the Server Service is running.")

            lnkForgotPassword.Text = ChangeLanguageForText("Forgot Password")
            lblValidateCode.Text = ChangeLanguageForText("Validate Code")
            lnkLoginAgain.Text = ChangeLanguageForText("Login Again")
            chkAuthenticateCode.Text = ChangeLanguageForText("Don't need authentication code for next login")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are detached before the form is disposed, so the shared Template.OnThemeChange
    ''' event no longer calls SetTemplateColor on a disposed form.
    ''' </summary>
    Private Sub frmViewLog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            RemoveHandlers()
            Me.Dispose(True)
        End If
    End Sub

    ''' <summary>
    ''' Closing the form also detaches the handlers, so both the Escape path and a normal close drop
    ''' the subscriptions.
    ''' </summary>
    Private Sub frmLogin_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandlers()
    End Sub

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' The server-install help icon is shown only when HaveProductName returns true;
            ' ReplaceStatus applies the same check to the other help icons.
            If Not HaveProductName() Then
                picTestServerHelp.Visible = False
            End If

            ChangeLanguage()

            ' Load runs again after each sign-out: the handlers are attached once.
            RemoveHandlers()
            AddHandlers()
            SetTemplateColor()
            ' The second server box starts hidden; ToggleServerIP2 also shrinks pnlSigninTop to
            ' match.
            ToggleServerIP2(False)



            Dim tt As New ToolTip
            tt.SetToolTip(picServer, ChangeLanguageForText("Server IP Address/Host Name"))

            ' An empty LinkserverIP in the config means no server is known yet. UDP discovery
            ' starts and the server panel stays up until ProcessUDPMessage or a successful test
            ' connection calls ToggleUserPanel(True).
            Dim opt = ConfigHelper.Read()
            If String.IsNullOrEmpty(opt.LinkserverIP) Then
                FindServerIP()

                ToggleUserPanel(False)
                stxtServerIP.TBox.Focus()

            Else
                ' ChangeServerImage is read from pnlUserDetail.Visible, so it shows whatever panel
                ' state the form already has.
                ChangeServerImage()

                ' The address list (LinkserverIPs), not the single LinkserverIP, fills the second
                ' server box, and ServerConnect later sends that box's text.
                SetServerIP2(opt.LinkserverIPs)

                Dim uname As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverUsername)
                If Not String.IsNullOrEmpty(uname) Then
                    stxtUsername.TBox.Text = uname
                    ' A restored name is shown in the style's normal text colour, the same colour
                    ' EnableAuthenticateCode uses for a filled-in name.
                    stxtUsername.TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
                End If

                ' The saved password is restored only when SavePassword is true. It is kept
                ' encrypted and goes through Func.Decrypt before it reaches the box.
                If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) Then
                    chkPassword.Checked = True
                    Dim pw As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
                    If Not String.IsNullOrEmpty(pw) Then
                        stxtPassw.TBox.Text = Func.Decrypt(pw, "PASSWORD_KEY_PLACEHOLDER")
                        ' The form connects on its own only when frmMain.lblServer.Tag is "" or
                        ' "SS". lblCancel_Click sets the tag to "S", which fails this check. The
                        ' Return skips the placeholder reset below, so the decrypted password
                        ' stays in stxtPassw for the connection.
                        If frmMain.lblServer.Tag = "" OrElse frmMain.lblServer.Tag = "SS" Then
                            ExClient.Client.ManualConnect = True
                            ServerConnect()
                            Return
                        End If
                    End If
                Else
                    chkPassword.Checked = False
                End If

                ' The password box is put back behind its placeholder even when SavePassword is
                ' false.
                lnkForgotPassword.Visible = RegistryHelper.GetShowForgotPassword()
                stxtPassw.Visible = False
                ' Also after a sign-out: the password box starts empty behind its placeholder.
                stxtPassw.TBox.Text = String.Empty
                stxtShadowPassw.Visible = True

                stxtUsername.TBox.Focus()
                ' The handler is called directly because TextChanged fires only when the text
                ' actually changes. For example, no saved name leaves the box untouched, yet the
                ' clear button still has to be set.
                txtUsername_TextChanged(Nothing, Nothing)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SetTemplateColor is also run by OnThemeChange. ResumeLayout sits outside the Try, so layout
    ''' resumes even when a colour assignment throws and is only logged.
    ''' </summary>
    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            Me.BackColor = Template.LEFT_BG_COLOR
            pnlForgotPassword.BackColor = Template.LEFT_BG_COLOR
            pnlLogin.BackColor = Template.LEFT_BG_COLOR
            pnlServerIP.BackColor = Template.LEFT_BG_COLOR
            pnlSignin.BackColor = Template.LEFT_BG_COLOR
            pnlSigninTop.BackColor = Template.LEFT_BG_COLOR
            pnlUserDetail.BackColor = Template.LEFT_BG_COLOR
            pnlStep2TBox.BackColor = Template.LEFT_BG_COLOR

            chkPassword.ForeColor = Template.CONTROL_CAPTION_COLOR
            lnkForgotPassword.LinkColor = Template.LINK_FORE_COLOR

            lblTitle.ForeColor = Template.HEADER_FORE_COLOR3
            lblLogin.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR

            lblAuthenticateTitle.ForeColor = Template.HEADER_FORE_COLOR2
            lnkLoginAgain.LinkColor = Template.LINK_FORE_COLOR
            chkAuthenticateCode.ForeColor = Template.CONTROL_CAPTION_COLOR

            picClearUser.BackColor = Template.STYLE_CONTROL_BG_COLOR

            stxtUsername.SetThemeColor()
            stxtPassw.SetThemeColor()
            stxtShadowPassw.SetThemeColor()
            stxtServerIP.SetThemeColor()
            stxtServerIP2.SetThemeColor()
            stxtCode.SetThemeColor()

            lblIPDescription.ForeColor = Template.LIGHT_COLOR
            lblLinkserver.ForeColor = Template.HEADER_FORE_COLOR3
            stxtServerIP.SetThemeColor()
            lblContinue.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' An empty address leaves the box's current text colour as it is.
    ''' </summary>
    Private Sub SetServerIP2(ip As String)
        stxtServerIP2.TBox.Text = ip

        If Not String.IsNullOrEmpty(ip) Then
            stxtServerIP2.TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
        End If
    End Sub

    ''' <summary>
    ''' needTwoWayAuthentication is handed to ExClient.Client as-is. OnLogin passes true unless the
    ''' user's registry flag says no code is needed. Nothing happens when ValideteLogin fails, apart
    ''' from the status and focus it sets.
    ''' </summary>
    Public Sub ServerConnect(Optional needTwoWayAuthentication As Boolean = False)
        Try
            picHelp.Visible = False
            If ValideteLogin() Then
                EnableControls(False)
                ' ConfigHelper.Read receives the typed values, and its result is written back into
                ' the boxes. What ExClient.Client receives is therefore what the options hold, not
                ' the raw typed text.
                Dim opt = ConfigHelper.Read(stxtUsername.TBox.Text, stxtPassw.TBox.Text, stxtServerIP2.TBox.Text)
                stxtUsername.TBox.Text = opt.UserName
                stxtPassw.TBox.Text = opt.Password
                ' The address is saved to the registry and the config before the connection is
                ' attempted, so the next Load finds it whatever the outcome.
                RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP2.TBox.Text)
                ConfigHelper.Save(stxtServerIP2.TBox.Text)
                RegistryHelper.SaveKeepMeSignedIn(chkPassword.Checked)
                ExClient.Client.NeedTwoWayAuthentication = needTwoWayAuthentication
                ExClient.Client.ServerIPs = opt.LinkserverIPs
                ExClient.Client.ServerIP = opt.LinkserverIP
                ExClient.Client.ServerPort = opt.LinkserverPort
                ExClient.Client.Username = stxtUsername.TBox.Text
                ExClient.Client.IsKeepMeSignedIn = chkPassword.Checked
                Actions.AssignDeviceInfo()
                ' The Windows-authentication choice is stored next to the address; lblLogin_Click
                ' and lblWindowsLogin_Click set it before each attempt.
                RegistryHelper.SetValue("Security", RegistryKeyword.WinAuth, ExClient.Client.IsWinAuth)

                ' With no display name yet, the user name stands in for it and is shown on
                ' frmMain.
                If String.IsNullOrEmpty(ExClient.Client.Displayname) Then
                    ExClient.Client.Displayname = ExClient.Client.Username
                    frmMain.lblUsername.Text = ExClient.Client.Displayname
                End If

                ExClient.Client.Password = stxtPassw.TBox.Text
                ' The sign-in controls were disabled by EnableControls(False) above. They stay
                ' disabled until something calls EnableControls(True), for example
                ' lnkLoginAgain_LinkClicked.
                ExClient.Client.Connect()
                ChangeStatus(ChangeLanguageForText("Connecting") + "...")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks stop at the first failure, and each failure sets an alert status and focuses the box
    ''' at fault. Under Windows authentication only the server address is checked. A user name fails
    ''' when it is blank, the literal "User Name", or the current watermark. In a translated UI, for
    ''' example, the box still showing the translated placeholder fails the third test.
    ''' </summary>
    Private Function ValideteLogin() As Boolean
        Dim ret As Boolean = True
        If Not ExClient.Client.IsWinAuth Then
            If stxtUsername.TBox.Text.Trim.Equals("") OrElse stxtUsername.TBox.Text.Equals("User Name") OrElse stxtUsername.TBox.Text.Equals(stxtUsername.WaterMarkText) Then
                ChangeStatus(ChangeLanguageForText("User Name is required!"), Template.ALERT_COLOR)
                stxtUsername.TBox.Focus()
                ret = False
            End If

            If ret Then
                If String.IsNullOrEmpty(stxtPassw.TBox.Text.Trim) Then
                    ChangeStatus(ChangeLanguageForText("Password is required!"), Template.ALERT_COLOR)
                    ' The placeholder box is focused first so its GotFocus handler swaps in
                    ' stxtPassw, and then the real box gets the focus.
                    stxtShadowPassw.TBox.Focus()
                    stxtPassw.TBox.Focus()
                    ret = False
                End If
            End If
        End If

        If ret Then
            If Not IsValidServerIP() Then
                ret = False
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The address fails when it is blank or shows the English placeholder. The box is made visible
    ''' if it was hidden, so the user can see where to type.
    ''' </summary>
    Private Function IsValidServerIP() As Boolean
        Dim ret As Boolean = True

        If stxtServerIP2.TBox.Text.Trim.Equals("") OrElse stxtServerIP2.TBox.Text.Equals("Server IP Address/Host Name") Then
            ChangeStatus(ChangeLanguageForText("Server IP Address/Host Name!"), Template.ALERT_COLOR)
            If Not stxtServerIP2.Visible Then
                ToggleServerIP2(True)
            End If
            stxtServerIP2.TBox.Focus()
            Return False
        End If

        Return ret
    End Function

    Private Sub lblLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLogin.Click
        ' Clearing IsWinAuth makes ValideteLogin check the user name and password as well.
        ExClient.Client.IsWinAuth = False
        OnLogin()
    End Sub

    Private Sub lblCancel_Click(sender As Object, e As System.EventArgs) Handles lblCancel.Click
        Try
            ' The button is disabled and DoEvents lets that paint before CloseConnection runs. The
            ' "S" tag stops Load from connecting on its own next time. EnableControls enables the
            ' button again.
            lblCancel.Enabled = False
            System.Windows.Forms.Application.DoEvents()
            frmMain.lblServer.Tag = "S"
            ExClient.Client.CloseConnection()
            ChangeStatus(String.Empty)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnLogin()
        Try
            ' ManualConnect is set on every sign-in from this form, as Load does before connecting
            ' on its own.
            frmMain.ShowRetryIcon(False)

            ExClient.Client.ManualConnect = True

            ' When the registry says this user needs no code, two-way authentication is turned
            ' off. For example, a stored True becomes ServerConnect(False). A read error yields
            ' False, so the code is then requested.
            Dim ret As Boolean = GetAuthCodeFromReg()

            ServerConnect(Not ret)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The status "Authentication Code Mismatched!" only re-enables the code controls, so the user
    ''' can retype the code while the sign-in controls stay as they are. Any other status enables or
    ''' disables the sign-in controls and swaps the sign-in and cancel buttons. Enabling also clears
    ''' the code and leaves the code panel. The status is shown in both cases.
    ''' </summary>
    Public Sub EnableControls(ByVal isEnable As Boolean, Optional status As String = "", Optional isAlertColor As Boolean = False)
        Try

            Select Case status
                Case "Authentication Code Mismatched!"
                    EnableControlsAuthenticateControls(True)
                Case Else
                    stxtUsername.TBox.Enabled = isEnable
                    stxtPassw.TBox.Enabled = isEnable
                    stxtShadowPassw.TBox.Enabled = isEnable
                    stxtServerIP2.TBox.Enabled = isEnable
                    chkPassword.Enabled = isEnable

                    lblLogin.Enabled = isEnable
                    tlpSignin.Visible = isEnable

                    tlpCancel.Visible = Not isEnable

                    lnkForgotPassword.Enabled = isEnable
                    ' Cancel is enabled in every call, which undoes the disable done in
                    ' lblCancel_Click.
                    lblCancel.Enabled = True

                    If isEnable Then
                        stxtCode.TBox.Text = String.Empty
                        ToggleAuthenticateCode(False)

                        tlpCancel.SendToBack()
                    Else
                        tlpCancel.BringToFront()
                    End If
            End Select

            If isAlertColor Then
                ChangeStatus(status, Template.ALERT_COLOR)
            Else
                ChangeStatus(status)
            End If

            ' DoEvents repaints the changed controls at once.
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeStatus(ByVal status As String)
        ChangeStatus(status, Template.STATUS_COLOR)
    End Sub

    ''' <summary>
    ''' The status "Success" leaves the previous text in place. Other statuses go through
    ''' ReplaceStatus first.
    ''' </summary>
    Public Sub ChangeStatus(status As String, clr As Color)
        Try
            If status = "Success" Then
                Exit Sub
            End If
            lblStatus.Text = ReplaceStatus(status)
            lblStatus.ForeColor = clr
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only "connectionrefused", in any letter case, is rewritten. Its help icon appears next to
    ''' whichever panel is showing, and only when HaveProductName is true. Every other status,
    ''' including Nothing or empty, comes back unchanged.
    ''' </summary>
    Private Function ReplaceStatus(status As String) As String
        If Not String.IsNullOrEmpty(status) Then
            If status.ToLower.Equals("connectionrefused") Then
                status = ChangeLanguageForText("Connection to Server has failed")

                If HaveProductName() Then
                    If pnlUserDetail.Visible Then
                        picHelp.Visible = True
                    Else
                        picTestHelp.Visible = True
                    End If
                End If
            End If
        End If

        Return status
    End Function

    ''' <summary>
    ''' The real password box and its placeholder take turns: focusing the placeholder shows the
    ''' real box, and leaving an empty real box brings the placeholder back.
    ''' </summary>
    Private Sub txtShadowPassw_GotFocus(sender As Object, e As System.EventArgs)
        stxtPassw.Visible = True
        stxtShadowPassw.Visible = False
        ' The focus goes on to the box that took the placeholder's place (Mono leaves it on the hidden one).
        stxtPassw.TBox.Focus()
    End Sub

    Private Sub txtPassword_LostFocus(sender As Object, e As System.EventArgs)
        ' A non-empty password keeps the real box on screen.
        If String.IsNullOrEmpty(stxtPassw.TBox.Text) Then
            stxtPassw.Visible = False
            stxtShadowPassw.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Character 13 is Enter and signs in; character 27 is Escape and is swallowed so the box does
    ''' not act on it.
    ''' </summary>
    Private Sub TextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = Convert.ToChar(13) Then
            lblLogin_Click(Nothing, Nothing)
            e.Handled = True
        ElseIf e.KeyChar = Convert.ToChar(27) Then
            e.Handled = True
        End If
    End Sub

    Private Sub chkPassword_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkPassword.CheckedChanged
        ' Only unchecking is written here. A checked box is stored when ServerConnect passes it to
        ' RegistryHelper.SaveKeepMeSignedIn.
        If Not chkPassword.Checked Then
            RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, chkPassword.Checked)
        End If
    End Sub

    Private Sub lblContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblContinue.Click
        CheckServerConnection()
    End Sub

    Private Sub CheckServerConnection()
        Try
            picTestHelp.Visible = False
            Dim IPAddress As String = stxtServerIP.TBox.Text

            Dim ip As String = String.Empty
            Dim pt = 14121
            Dim words() As String
            words = IPAddress.Split(":"c)
            ip = words(0)

            If words.Length = 2 Then
                pt = words(1)
            ElseIf words.Length > 2 Then  '//ipv6
                If IPAddress.Contains("]") Then  '//with port
                    pt = words(words.Length - 1)
                    ip = String.Join(":", words, 0, words.Length - 1)
                Else '//without port
                    ip = IPAddress
                End If
            End If

            ' The test client gets the raw text as ServerIPs, with the parsed host and port set
            ' separately. Continue stays disabled until a status arrives.
            Dim xmpp As New XMPPClient With {.IsTestConnection = True, .ServerIPs = IPAddress}
            xmpp.ServerIP = ip
            xmpp.ServerPort = pt
            AddHandler xmpp.ServerStatusChange, AddressOf OnServerStatusChange

            ShowTextConnectionStatus("")
            ToggleNextButton(False)
            xmpp.Connect()


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnServerStatusChange(sender As Object, s As OM.Client.ConnectionState, details As String)
        Try
            ' BeginInvoke moves the status onto the form's thread and returns without waiting.
            Me.BeginInvoke(DirectCast(Sub() ServerStatusChange(sender, s, details), Windows.Forms.MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ServerStatusChange(sender As Object, s As OM.Client.ConnectionState, details As String)
        Try

            ' Retry re-enables Continue and shows the details. Connected saves the tested address
            ' and moves to the user panel. Closed changes nothing, and every other state only
            ' re-enables Continue.
            Select Case s
                Case OM.Client.ConnectionState.Retry
                    ToggleNextButton(True)
                    ShowTextConnectionStatus(details)

                Case OM.Client.ConnectionState.Connected
                    RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP.TBox.Text)
                    ConfigHelper.Save(stxtServerIP.TBox.Text)

                    ToggleNextButton(True)
                    ToggleUserPanel(True)

                Case OM.Client.ConnectionState.Closed
                Case Else
                    ToggleNextButton(True)
            End Select

        Catch ex As Exception
            ShowTextConnectionStatus(ex.Message)
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowTextConnectionStatus(ByVal details As String)
        lblTestStatus.Text = ReplaceStatus(details)
    End Sub

    Private Sub ToggleNextButton(val As Boolean)
        lblContinue.Enabled = val
    End Sub

    ''' <summary>
    ''' The two panels are swapped. Moving forward copies the tested address into the second server
    ''' box, hides that box, and runs frmMain.DirectConnection after the server icon is updated.
    ''' </summary>
    Private Sub ToggleUserPanel(val As Boolean)
        Try
            pnlServerIP.Visible = Not val
            pnlUserDetail.Visible = val
            If val Then
                SetServerIP2(stxtServerIP.TBox.Text)
                ToggleServerIP2(False)
            End If
            ChangeServerImage()
            If val Then
                frmMain.DirectConnection()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeServerImage()

        If pnlUserDetail.Visible Then
            frmMain.ChangeServerImage(OM.Client.ConnectionState.Connected)
        Else
            frmMain.ChangeServerImage(OM.Client.ConnectionState.ServerIPAdress)
        End If

    End Sub

    Private Sub txtServerIP_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' SuppressKeyPress keeps the Enter from reaching the box after Continue has run.
        If e.KeyCode = Keys.Return Then
            lblContinue_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub



    ''' <summary>
    ''' The sign-in boxes and chkPassword share this handler, so Enter in any of them signs in.
    ''' </summary>
    Private Sub ServerConnect_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Return Then
            lblLogin_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub txtUsername_TextChanged(sender As Object, e As System.EventArgs)
        Try
            ' The clear button shows only for a real name, not for empty or placeholder text.
            If String.IsNullOrEmpty(stxtUsername.TBox.Text) OrElse stxtUsername.TBox.Text = stxtUsername.WaterMarkText Then
                picClearUser.Visible = False
            Else
                picClearUser.Visible = True
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub chkPassword_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles chkPassword.KeyDown
        ServerConnect_KeyDown(sender, e)
    End Sub

    Private Sub picServer_Click(sender As System.Object, e As System.EventArgs) Handles picServer.Click
        ToggleServerIP2(Not stxtServerIP2.Visible)
        If stxtServerIP2.Visible Then
            stxtServerIP2.Focus()
        End If

    End Sub

    ''' <summary>
    ''' The top panel is 115 tall with the box shown and loses the box height plus a 7-pixel gap
    ''' without it; a box 30 tall gives 78.
    ''' </summary>
    Private Sub ToggleServerIP2(val As Boolean)
        stxtServerIP2.Visible = val
        If val Then
            pnlSigninTop.Height = 115
        Else
            pnlSigninTop.Height = 115 - stxtServerIP2.Height - 7
        End If
    End Sub

    Private Sub picTestServerHelp_Click(sender As System.Object, e As System.EventArgs) Handles picTestServerHelp.Click
        ' Process.Start with a web address opens it in the default browser.
        Process.Start("https://help.vendor.example/install-server/")
    End Sub


    Private Sub picHelp_Click(sender As System.Object, e As System.EventArgs) Handles picHelp.Click, picTestHelp.Click
        Process.Start("https://help.vendor.example/client-not-able-to-connect-with-server/")
    End Sub

    ''' <summary>
    ''' One tooltip is shared by every help icon and set again on each mouse move.
    ''' </summary>
    Private ReadOnly helpToolTip As New ToolTip

    Private Sub picHelp_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picHelp.MouseMove, picTestHelp.MouseMove, picTestServerHelp.MouseMove
        Try
            helpToolTip.SetToolTip(CType(sender, Control), ChangeLanguageForText("Help"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub FindServerIP()
        Try

            Dim udp As New UDPConnection
            ' Each reply is passed to ProcessUDPMessage.
            udp.Connect(CStr(2), AddressOf ProcessUDPMessage)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessUDPMessage(sender As UDPConnection, dataArgs As UDPReceivedDataArgs)
        Try
            ' The reply is handed to the overload below on the form's thread.
            Me.BeginInvoke(DirectCast(Sub() ProcessUDPMessage(dataArgs), Windows.Forms.MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessUDPMessage(dataArgs As UDPReceivedDataArgs)
        Try
            If dataArgs.RemoteIpEndPoint IsNot Nothing Then
                ' Replies are ignored once the server panel is hidden, for example after an
                ' earlier reply or a tested address. The sender's address, without a port, is
                ' taken as the server, saved and shown on the user panel.
                If Not pnlServerIP.Visible Then Exit Sub
                stxtServerIP.TBox.Text = dataArgs.RemoteIpEndPoint.Address.ToString
                RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP.TBox.Text)
                ConfigHelper.Save(stxtServerIP.TBox.Text)
                ToggleUserPanel(True)

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblForgotPassword_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkForgotPassword.LinkClicked
        ' The form needs a server address, which it passes to ForgotPassword.
        If Not IsValidServerIP() Then Exit Sub

        ToggleForgotPasswrodPanel(True)
        ' Any earlier instance is cleared before the new one is added, so the panel never holds
        ' two.
        DisposeForgotPassword()

        Dim frm As New ForgotPassword(stxtServerIP2.TBox.Text)

        Try
            ' The form becomes a non-top-level child that fills the panel. Its FormClosed event
            ' restores the sign-in view.
            frm.TopLevel = False
            frm.Dock = DockStyle.Fill
            frm.Show()
            AddHandler frm.FormClosed, Sub(a, b) OnForgotPasswordClosed()
            pnlForgotPassword.Controls.Add(frm)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub OnForgotPasswordClosed()
        pnlForgotPassword.Controls.Clear()
        ToggleForgotPasswrodPanel(False)
        ' The keyboard goes back to the user name (it stayed with the closed form's controls).
        stxtUsername.TBox.Focus()
    End Sub

    Private Sub DisposeForgotPassword()
        For Each ctrl As Control In pnlForgotPassword.Controls
            ' ForgotPassword instances are closed before being disposed.
            If ctrl.GetType.Equals(GetType(ForgotPassword)) Then
                CType(ctrl, ForgotPassword).Close()

            End If
            ctrl.Dispose()
        Next
        pnlForgotPassword.Controls.Clear()
    End Sub

    Private Sub ToggleForgotPasswrodPanel(val As Boolean)
        pnlForgotPassword.Visible = val
        pnlUserDetail.Visible = Not val
    End Sub
    ''' <summary>
    ''' The web API at the server address is asked whether the "adenabled" option is on, blocking on
    ''' .Result. ret stays False on any failure or non-success reply, and that value goes to
    ''' ToggleWindowsLoginPanel.
    ''' </summary>
    Private Sub CheckAdEnabled()
        Dim ret As Boolean
        Try

            Dim baseUri As String = GetWebApiUrl(IPRangeHelper.GetValidIP(stxtServerIP2.TBox.Text))

            Using client = New Net.Http.HttpClient()

                Dim url = String.Format("{0}?type=adenabled&arg1=", baseUri)
                Dim response = client.GetAsync(url).Result

                If response.IsSuccessStatusCode Then
                    Dim json = response.Content.ReadAsStringAsync().Result
                    Dim obj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(json)
                    ret = obj.success
                Else
                    ChangeStatus(response.ReasonPhrase, Template.ALERT_COLOR)
                End If

            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        ToggleWindowsLoginPanel(ret)
    End Sub

    Private Sub ToggleWindowsLoginPanel(val As Boolean)
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub lblWindowsLogin_Click(sender As Object, e As System.EventArgs)
        Try
            ' IsWinAuth makes ValideteLogin skip the user name and password and check only the
            ' address.
            ExClient.Client.IsWinAuth = True

            OnLogin()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each AddHandler must be matched in RemoveHandlers. Removing a handler that isn't attached
    ''' does nothing in Visual Basic, so Load can call RemoveHandlers before AddHandlers.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler stxtServerIP.TBox.KeyDown, AddressOf txtServerIP_KeyDown
            AddHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
            AddHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus


            AddHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtUsername.TBox.TextChanged, AddressOf txtUsername_TextChanged
            AddHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtServerIP2.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtCode.TBox.KeyDown, AddressOf txtCode_KeyDown

            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler stxtServerIP.TBox.KeyDown, AddressOf txtServerIP_KeyDown
            RemoveHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
            RemoveHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus

            RemoveHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtUsername.TBox.TextChanged, AddressOf txtUsername_TextChanged
            RemoveHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtServerIP2.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtCode.TBox.KeyDown, AddressOf txtCode_KeyDown

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Authenticate Code"
    ''' <summary>
    ''' The user name is filled in only when the box is empty or shows its placeholder, so a typed
    ''' name is kept.
    ''' </summary>
    Public Sub EnableAuthenticateCode(arg1 As String, Optional userName As String = "")
        Try
            If Not String.IsNullOrEmpty(userName) Then
                If String.IsNullOrEmpty(stxtUsername.TBox.Text) OrElse stxtUsername.TBox.Text = stxtUsername.WaterMarkText Then
                    stxtUsername.TBox.Text = userName
                    stxtUsername.TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
                End If
            End If

            ' The token is translated too, so it matches inside the translated sentence before
            ' arg1 takes its place.
            lblAuthenticateTitle.Text = ChangeLanguageForText("Please enter the authentication code that was sent to your email [[email address]]. This is not the same as your password.").Replace(ChangeLanguageForText("[[email address]]"), arg1)
            ToggleAuthenticateCode(True)
            ChangeStatus(String.Empty)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enabling also focuses the code box, ready for typing.
    ''' </summary>
    Public Sub EnableControlsAuthenticateControls(ByVal isEnable As Boolean)
        Try
            stxtCode.TBox.Enabled = isEnable
            lnkLoginAgain.Enabled = isEnable
            lblValidateCode.Enabled = isEnable
            chkAuthenticateCode.Enabled = isEnable
            If isEnable Then
                stxtCode.TBox.Focus()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The sign-in panels and the code panel take turns. In a translated UI the code panel height
    ''' is fitted to the wrapped title: buttons plus code box plus text height plus 10. For example,
    ''' 40 + 30 + 48 + 10 gives 128.
    ''' </summary>
    Public Sub ToggleAuthenticateCode(ByVal val As Boolean)
        Try
            pnlSigninTop.Visible = Not val
            pnlSigninButton.Visible = Not val
            pnlValidateCode.Visible = val
            If val Then
                EnableControlsAuthenticateControls(True)

            End If

            If val AndAlso OM_LANGUAGE <> "English" Then
                Dim TextSize As Size = TextRenderer.MeasureText(lblAuthenticateTitle.Text, lblAuthenticateTitle.Font, lblAuthenticateTitle.Size, TextFormatFlags.WordBreak)
                pnlValidateCode.Height = pnlAuthenticateCodeButtons.Height + stxtCode.Height + TextSize.Height + 10

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lnkLoginAgain_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLoginAgain.LinkClicked
        Try
            ' The client is closed and EnableControls(True) clears the code and returns to the
            ' sign-in controls.
            ExClient.Client.Close()
            EnableControls(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblValidateCode_Click(sender As Object, e As System.EventArgs) Handles lblValidateCode.Click
        Try
            ChangeStatus(String.Empty)
            ' The code controls stay disabled while the code is checked, and are enabled again
            ' here only when the code is missing. After SuccessAuthenticateCode they wait for
            ' another call, such as EnableControls with the mismatch status.
            EnableControlsAuthenticateControls(False)

            Dim ret As Boolean = True
            If String.IsNullOrEmpty(stxtCode.TBox.Text.Trim) OrElse stxtCode.TBox.Text.Equals(stxtCode.WaterMarkText) Then
                ChangeStatus(ChangeLanguageForText("Code is required!"), Template.ALERT_COLOR)
                stxtCode.TBox.Focus()
                ret = False
            End If

            If Not ret Then
                EnableControlsAuthenticateControls(True)
                Exit Sub
            End If

            ExClient.Client.SuccessAuthenticateCode(stxtCode.TBox.Text)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub chkAuthenticateCode_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkAuthenticateCode.CheckedChanged
        ' The key is built from the name currently in the box. Changing the name after ticking the
        ' box writes to a different user's key.
        RegistryHelper.SetValue("Security", GetAuthCodeRegKey(), chkAuthenticateCode.Checked)
    End Sub

    Private Function GetAuthCodeRegKey() As String
        Return RegistryHelper.GetAuthCodeRegKey(stxtUsername.TBox.Text)
    End Function

    Private Function GetAuthCodeFromReg() As Boolean
        Dim ret As Boolean
        Try
            ' A read error leaves ret False, which OnLogin treats as code required.
            ret = RegistryHelper.GetAuthCodeFromReg(stxtUsername.TBox.Text)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return ret
    End Function

    Private Sub picClearUser_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picClearUser.MouseMove
        picClearUser.Image = My.Resources.closegc1
    End Sub

    Private Sub picClearUser_MouseLeave(sender As Object, e As System.EventArgs) Handles picClearUser.MouseLeave
        picClearUser.Image = My.Resources.closegc
    End Sub

    Private Sub picClearUser_Click(sender As Object, e As System.EventArgs) Handles picClearUser.Click
        Try
            ' The code key is built before the name box is cleared, because GetAuthCodeRegKey
            ' reads that box.
            RegistryHelper.DeleteValue("Security", GetAuthCodeRegKey())

            RegistryHelper.DeleteValue("Security", RegistryKeyword.LinkserverUsername)
            RegistryHelper.DeleteValue("Security", RegistryKeyword.LinkserverPassword)
            stxtUsername.TBox.Text = String.Empty
            stxtPassw.TBox.Text = String.Empty
            stxtUsername.TBox.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtCode_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Enter in the code box validates the code, and SuppressKeyPress keeps the key from
            ' reaching the box.
            If e.KeyCode = Keys.Return Then
                lblValidateCode_Click(Nothing, Nothing)
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
