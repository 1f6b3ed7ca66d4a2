<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlLogin = New System.Windows.Forms.Panel()
        Me.pnlUserDetail = New System.Windows.Forms.Panel()
        Me.pnlSignin = New System.Windows.Forms.Panel()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.picHelp = New System.Windows.Forms.PictureBox()
        Me.pnlSigninButton = New System.Windows.Forms.Panel()
        Me.chkPassword = New System.Windows.Forms.CheckBox()
        Me.lnkForgotPassword = New System.Windows.Forms.LinkLabel()
        Me.picServer = New System.Windows.Forms.PictureBox()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.lblCancel = New System.Windows.Forms.Label()
        Me.pnlValidateCode = New System.Windows.Forms.Panel()
        Me.lblAuthenticateTitle = New System.Windows.Forms.Label()
        Me.pnlAuthenticateCodeButtons = New System.Windows.Forms.Panel()
        Me.chkAuthenticateCode = New System.Windows.Forms.CheckBox()
        Me.lblValidateCode = New System.Windows.Forms.Label()
        Me.lnkLoginAgain = New System.Windows.Forms.LinkLabel()
        Me.pnlSigninTop = New System.Windows.Forms.Panel()
        Me.picClearUser = New System.Windows.Forms.PictureBox()
        Me.stxtServerIP2 = New OM.Common.StyleTextBox()
        Me.stxtUsername = New OM.Common.StyleTextBox()
        Me.stxtShadowPassw = New OM.Common.StyleTextBox()
        Me.stxtPassw = New OM.Common.StyleTextBox()
        Me.pnlHeaderTop = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlForgotPassword = New System.Windows.Forms.Panel()
        Me.pnlServerIP = New System.Windows.Forms.Panel()
        Me.picTestServerHelp = New System.Windows.Forms.PictureBox()
        Me.picTestHelp = New System.Windows.Forms.PictureBox()
        Me.lblContinue = New System.Windows.Forms.Label()
        Me.stxtServerIP = New OM.Common.StyleTextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblIPDescription = New System.Windows.Forms.Label()
        Me.lblTestStatus = New System.Windows.Forms.Label()
        Me.lblLinkserver = New System.Windows.Forms.Label()
        Me.tlpSignin = New System.Windows.Forms.TableLayoutPanel()
        Me.tlpCancel = New System.Windows.Forms.TableLayoutPanel()
        Me.tlpValidateCode = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlStep2TBox = New PrivoRio.PanelEx()
        Me.stxtCode = New OM.Common.StyleTextBox()
        Me.pnlLogin.SuspendLayout()
        Me.pnlUserDetail.SuspendLayout()
        Me.pnlSignin.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        CType(Me.picHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSigninButton.SuspendLayout()
        CType(Me.picServer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlValidateCode.SuspendLayout()
        Me.pnlAuthenticateCodeButtons.SuspendLayout()
        Me.pnlSigninTop.SuspendLayout()
        CType(Me.picClearUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeaderTop.SuspendLayout()
        Me.pnlServerIP.SuspendLayout()
        CType(Me.picTestServerHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTestHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpSignin.SuspendLayout()
        Me.tlpCancel.SuspendLayout()
        Me.tlpValidateCode.SuspendLayout()
        Me.pnlStep2TBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlLogin
        '
        Me.pnlLogin.BackColor = System.Drawing.Color.White
        Me.pnlLogin.Controls.Add(Me.pnlUserDetail)
        Me.pnlLogin.Controls.Add(Me.pnlForgotPassword)
        Me.pnlLogin.Controls.Add(Me.pnlServerIP)
        Me.pnlLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLogin.Location = New System.Drawing.Point(0, 0)
        Me.pnlLogin.Name = "pnlLogin"
        Me.pnlLogin.Size = New System.Drawing.Size(290, 480)
        Me.pnlLogin.TabIndex = 0
        '
        'pnlUserDetail
        '
        Me.pnlUserDetail.BackColor = System.Drawing.Color.White
        Me.pnlUserDetail.Controls.Add(Me.pnlSignin)
        Me.pnlUserDetail.Controls.Add(Me.pnlValidateCode)
        Me.pnlUserDetail.Controls.Add(Me.pnlSigninTop)
        Me.pnlUserDetail.Controls.Add(Me.pnlHeaderTop)
        Me.pnlUserDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUserDetail.Location = New System.Drawing.Point(0, 0)
        Me.pnlUserDetail.Name = "pnlUserDetail"
        Me.pnlUserDetail.Size = New System.Drawing.Size(290, 480)
        Me.pnlUserDetail.TabIndex = 1
        '
        'pnlSignin
        '
        Me.pnlSignin.BackColor = System.Drawing.Color.White
        Me.pnlSignin.Controls.Add(Me.pnlStatus)
        Me.pnlSignin.Controls.Add(Me.pnlSigninButton)
        Me.pnlSignin.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSignin.Location = New System.Drawing.Point(0, 343)
        Me.pnlSignin.Name = "pnlSignin"
        Me.pnlSignin.Size = New System.Drawing.Size(290, 179)
        Me.pnlSignin.TabIndex = 97
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Controls.Add(Me.picHelp)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStatus.Location = New System.Drawing.Point(0, 91)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(290, 69)
        Me.pnlStatus.TabIndex = 96
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.DimGray
        Me.lblStatus.Location = New System.Drawing.Point(10, 7)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 15)
        Me.lblStatus.TabIndex = 13
        '
        'picHelp
        '
        Me.picHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picHelp.Image = Global.PrivoRio.My.Resources.Resources.help_16_2
        Me.picHelp.Location = New System.Drawing.Point(13, 34)
        Me.picHelp.Name = "picHelp"
        Me.picHelp.Size = New System.Drawing.Size(16, 16)
        Me.picHelp.TabIndex = 94
        Me.picHelp.TabStop = False
        Me.picHelp.Tag = ""
        Me.picHelp.Visible = False
        '
        'pnlSigninButton
        '
        Me.pnlSigninButton.Controls.Add(Me.chkPassword)
        Me.pnlSigninButton.Controls.Add(Me.lnkForgotPassword)
        Me.pnlSigninButton.Controls.Add(Me.picServer)
        Me.pnlSigninButton.Controls.Add(Me.tlpSignin)
        Me.pnlSigninButton.Controls.Add(Me.tlpCancel)
        Me.pnlSigninButton.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSigninButton.Location = New System.Drawing.Point(0, 0)
        Me.pnlSigninButton.Name = "pnlSigninButton"
        Me.pnlSigninButton.Size = New System.Drawing.Size(290, 91)
        Me.pnlSigninButton.TabIndex = 97
        '
        'chkPassword
        '
        Me.chkPassword.AutoSize = True
        Me.chkPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPassword.Location = New System.Drawing.Point(13, 5)
        Me.chkPassword.Name = "chkPassword"
        Me.chkPassword.Size = New System.Drawing.Size(136, 21)
        Me.chkPassword.TabIndex = 5
        Me.chkPassword.Text = "Keep me signed in"
        Me.chkPassword.UseVisualStyleBackColor = True
        '
        'lnkForgotPassword
        '
        Me.lnkForgotPassword.AutoSize = True
        Me.lnkForgotPassword.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkForgotPassword.Location = New System.Drawing.Point(11, 42)
        Me.lnkForgotPassword.Name = "lnkForgotPassword"
        Me.lnkForgotPassword.Size = New System.Drawing.Size(94, 13)
        Me.lnkForgotPassword.TabIndex = 95
        Me.lnkForgotPassword.TabStop = True
        Me.lnkForgotPassword.Text = "Forgot Password"
        '
        'picServer
        '
        Me.picServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picServer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picServer.Image = Global.PrivoRio.My.Resources.Resources.ls_s
        Me.picServer.Location = New System.Drawing.Point(259, 8)
        Me.picServer.Name = "picServer"
        Me.picServer.Size = New System.Drawing.Size(18, 18)
        Me.picServer.TabIndex = 93
        Me.picServer.TabStop = False
        Me.picServer.Tag = ""
        '
        'lblLogin
        '
        Me.lblLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLogin.AutoSize = True
        Me.lblLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblLogin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogin.ForeColor = System.Drawing.Color.White
        Me.lblLogin.Location = New System.Drawing.Point(3, 0)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Padding = New System.Windows.Forms.Padding(7)
        Me.lblLogin.Size = New System.Drawing.Size(61, 31)
        Me.lblLogin.TabIndex = 6
        Me.lblLogin.Text = "Sign in"
        Me.lblLogin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancel
        '
        Me.lblCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancel.AutoSize = True
        Me.lblCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(108, Byte), Integer), CType(CType(117, Byte), Integer), CType(CType(125, Byte), Integer))
        Me.lblCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancel.ForeColor = System.Drawing.Color.White
        Me.lblCancel.Location = New System.Drawing.Point(3, 0)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Padding = New System.Windows.Forms.Padding(7)
        Me.lblCancel.Size = New System.Drawing.Size(60, 31)
        Me.lblCancel.TabIndex = 96
        Me.lblCancel.Text = "Cancel"
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlValidateCode
        '
        Me.pnlValidateCode.Controls.Add(Me.lblAuthenticateTitle)
        Me.pnlValidateCode.Controls.Add(Me.pnlStep2TBox)
        Me.pnlValidateCode.Controls.Add(Me.pnlAuthenticateCodeButtons)
        Me.pnlValidateCode.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlValidateCode.Location = New System.Drawing.Point(0, 156)
        Me.pnlValidateCode.Name = "pnlValidateCode"
        Me.pnlValidateCode.Padding = New System.Windows.Forms.Padding(11, 4, 13, 0)
        Me.pnlValidateCode.Size = New System.Drawing.Size(290, 187)
        Me.pnlValidateCode.TabIndex = 98
        Me.pnlValidateCode.Visible = False
        '
        'lblAuthenticateTitle
        '
        Me.lblAuthenticateTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblAuthenticateTitle.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblAuthenticateTitle.Location = New System.Drawing.Point(11, 4)
        Me.lblAuthenticateTitle.Name = "lblAuthenticateTitle"
        Me.lblAuthenticateTitle.Size = New System.Drawing.Size(266, 65)
        Me.lblAuthenticateTitle.TabIndex = 48
        Me.lblAuthenticateTitle.Text = "Please enter the authentication code that was sent to your email [[email address]" & _
    "]. This is not the same as your password."
        '
        'pnlAuthenticateCodeButtons
        '
        Me.pnlAuthenticateCodeButtons.Controls.Add(Me.tlpValidateCode)
        Me.pnlAuthenticateCodeButtons.Controls.Add(Me.chkAuthenticateCode)
        Me.pnlAuthenticateCodeButtons.Controls.Add(Me.lnkLoginAgain)
        Me.pnlAuthenticateCodeButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlAuthenticateCodeButtons.Location = New System.Drawing.Point(11, 100)
        Me.pnlAuthenticateCodeButtons.Name = "pnlAuthenticateCodeButtons"
        Me.pnlAuthenticateCodeButtons.Size = New System.Drawing.Size(266, 87)
        Me.pnlAuthenticateCodeButtons.TabIndex = 50
        '
        'chkAuthenticateCode
        '
        Me.chkAuthenticateCode.AutoSize = True
        Me.chkAuthenticateCode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAuthenticateCode.Location = New System.Drawing.Point(3, 14)
        Me.chkAuthenticateCode.Name = "chkAuthenticateCode"
        Me.chkAuthenticateCode.Size = New System.Drawing.Size(291, 21)
        Me.chkAuthenticateCode.TabIndex = 97
        Me.chkAuthenticateCode.Text = "Don't need authentication code for next login"
        Me.chkAuthenticateCode.UseVisualStyleBackColor = True
        '
        'lblValidateCode
        '
        Me.lblValidateCode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblValidateCode.AutoSize = True
        Me.lblValidateCode.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblValidateCode.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblValidateCode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValidateCode.ForeColor = System.Drawing.Color.White
        Me.lblValidateCode.Location = New System.Drawing.Point(3, 0)
        Me.lblValidateCode.Name = "lblValidateCode"
        Me.lblValidateCode.Padding = New System.Windows.Forms.Padding(8, 5, 8, 5)
        Me.lblValidateCode.Size = New System.Drawing.Size(105, 27)
        Me.lblValidateCode.TabIndex = 42
        Me.lblValidateCode.Text = "Validate Code"
        Me.lblValidateCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lnkLoginAgain
        '
        Me.lnkLoginAgain.AutoSize = True
        Me.lnkLoginAgain.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLoginAgain.Location = New System.Drawing.Point(0, 58)
        Me.lnkLoginAgain.Name = "lnkLoginAgain"
        Me.lnkLoginAgain.Size = New System.Drawing.Size(69, 13)
        Me.lnkLoginAgain.TabIndex = 96
        Me.lnkLoginAgain.TabStop = True
        Me.lnkLoginAgain.Text = "Login Again"
        '
        'pnlSigninTop
        '
        Me.pnlSigninTop.Controls.Add(Me.picClearUser)
        Me.pnlSigninTop.Controls.Add(Me.stxtServerIP2)
        Me.pnlSigninTop.Controls.Add(Me.stxtUsername)
        Me.pnlSigninTop.Controls.Add(Me.stxtShadowPassw)
        Me.pnlSigninTop.Controls.Add(Me.stxtPassw)
        Me.pnlSigninTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSigninTop.Location = New System.Drawing.Point(0, 41)
        Me.pnlSigninTop.Name = "pnlSigninTop"
        Me.pnlSigninTop.Size = New System.Drawing.Size(290, 115)
        Me.pnlSigninTop.TabIndex = 15
        '
        'picClearUser
        '
        Me.picClearUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picClearUser.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picClearUser.Image = Global.PrivoRio.My.Resources.Resources.closegc
        Me.picClearUser.Location = New System.Drawing.Point(251, 9)
        Me.picClearUser.Name = "picClearUser"
        Me.picClearUser.Size = New System.Drawing.Size(24, 29)
        Me.picClearUser.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picClearUser.TabIndex = 49
        Me.picClearUser.TabStop = False
        '
        'stxtServerIP2
        '
        Me.stxtServerIP2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtServerIP2.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtServerIP2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtServerIP2.Location = New System.Drawing.Point(14, 81)
        Me.stxtServerIP2.Name = "stxtServerIP2"
        Me.stxtServerIP2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtServerIP2.Size = New System.Drawing.Size(261, 29)
        Me.stxtServerIP2.TabIndex = 4
        Me.stxtServerIP2.Visible = False
        Me.stxtServerIP2.WaterMarkText = "Server IP Address/Host Name"
        '
        'stxtUsername
        '
        Me.stxtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtUsername.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtUsername.Location = New System.Drawing.Point(14, 9)
        Me.stxtUsername.Name = "stxtUsername"
        Me.stxtUsername.Padding = New System.Windows.Forms.Padding(0, 0, 25, 0)
        Me.stxtUsername.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtUsername.Size = New System.Drawing.Size(261, 29)
        Me.stxtUsername.TabIndex = 1
        Me.stxtUsername.WaterMarkText = "User Name"
        '
        'stxtShadowPassw
        '
        Me.stxtShadowPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtShadowPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtShadowPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtShadowPassw.Location = New System.Drawing.Point(14, 45)
        Me.stxtShadowPassw.Name = "stxtShadowPassw"
        Me.stxtShadowPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtShadowPassw.Size = New System.Drawing.Size(261, 29)
        Me.stxtShadowPassw.TabIndex = 2
        Me.stxtShadowPassw.WaterMarkText = "Password"
        '
        'stxtPassw
        '
        Me.stxtPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtPassw.Location = New System.Drawing.Point(14, 45)
        Me.stxtPassw.Name = "stxtPassw"
        Me.stxtPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.stxtPassw.Size = New System.Drawing.Size(261, 29)
        Me.stxtPassw.TabIndex = 3
        Me.stxtPassw.WaterMarkText = ""
        '
        'pnlHeaderTop
        '
        Me.pnlHeaderTop.Controls.Add(Me.lblTitle)
        Me.pnlHeaderTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeaderTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeaderTop.Name = "pnlHeaderTop"
        Me.pnlHeaderTop.Size = New System.Drawing.Size(290, 41)
        Me.pnlHeaderTop.TabIndex = 15
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTitle.Location = New System.Drawing.Point(10, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(70, 25)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "Sign In"
        '
        'pnlForgotPassword
        '
        Me.pnlForgotPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlForgotPassword.Location = New System.Drawing.Point(0, 0)
        Me.pnlForgotPassword.Name = "pnlForgotPassword"
        Me.pnlForgotPassword.Padding = New System.Windows.Forms.Padding(8, 7, 6, 7)
        Me.pnlForgotPassword.Size = New System.Drawing.Size(290, 480)
        Me.pnlForgotPassword.TabIndex = 98
        Me.pnlForgotPassword.Visible = False
        '
        'pnlServerIP
        '
        Me.pnlServerIP.Controls.Add(Me.picTestServerHelp)
        Me.pnlServerIP.Controls.Add(Me.picTestHelp)
        Me.pnlServerIP.Controls.Add(Me.lblContinue)
        Me.pnlServerIP.Controls.Add(Me.stxtServerIP)
        Me.pnlServerIP.Controls.Add(Me.PictureBox1)
        Me.pnlServerIP.Controls.Add(Me.lblIPDescription)
        Me.pnlServerIP.Controls.Add(Me.lblTestStatus)
        Me.pnlServerIP.Controls.Add(Me.lblLinkserver)
        Me.pnlServerIP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlServerIP.Location = New System.Drawing.Point(0, 0)
        Me.pnlServerIP.Name = "pnlServerIP"
        Me.pnlServerIP.Size = New System.Drawing.Size(290, 480)
        Me.pnlServerIP.TabIndex = 15
        Me.pnlServerIP.Visible = False
        '
        'picTestServerHelp
        '
        Me.picTestServerHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picTestServerHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTestServerHelp.Image = Global.PrivoRio.My.Resources.Resources.help_16_2
        Me.picTestServerHelp.Location = New System.Drawing.Point(239, 149)
        Me.picTestServerHelp.Name = "picTestServerHelp"
        Me.picTestServerHelp.Size = New System.Drawing.Size(16, 16)
        Me.picTestServerHelp.TabIndex = 93
        Me.picTestServerHelp.TabStop = False
        Me.picTestServerHelp.Tag = ""
        '
        'picTestHelp
        '
        Me.picTestHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTestHelp.Image = Global.PrivoRio.My.Resources.Resources.help_16_2
        Me.picTestHelp.Location = New System.Drawing.Point(17, 319)
        Me.picTestHelp.Name = "picTestHelp"
        Me.picTestHelp.Size = New System.Drawing.Size(16, 16)
        Me.picTestHelp.TabIndex = 92
        Me.picTestHelp.TabStop = False
        Me.picTestHelp.Tag = ""
        Me.picTestHelp.Visible = False
        '
        'lblContinue
        '
        Me.lblContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblContinue.AutoSize = True
        Me.lblContinue.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblContinue.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContinue.ForeColor = System.Drawing.Color.White
        Me.lblContinue.Location = New System.Drawing.Point(202, 237)
        Me.lblContinue.Name = "lblContinue"
        Me.lblContinue.Padding = New System.Windows.Forms.Padding(7)
        Me.lblContinue.Size = New System.Drawing.Size(73, 31)
        Me.lblContinue.TabIndex = 88
        Me.lblContinue.Text = "Continue"
        Me.lblContinue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'stxtServerIP
        '
        Me.stxtServerIP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtServerIP.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtServerIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtServerIP.Location = New System.Drawing.Point(14, 203)
        Me.stxtServerIP.Name = "stxtServerIP"
        Me.stxtServerIP.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtServerIP.Size = New System.Drawing.Size(261, 29)
        Me.stxtServerIP.TabIndex = 91
        Me.stxtServerIP.WaterMarkText = ""
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = Global.PrivoRio.My.Resources.Resources.ls_38
        Me.PictureBox1.Location = New System.Drawing.Point(119, 76)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(41, 38)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'lblIPDescription
        '
        Me.lblIPDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblIPDescription.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIPDescription.ForeColor = System.Drawing.Color.DimGray
        Me.lblIPDescription.Location = New System.Drawing.Point(15, 122)
        Me.lblIPDescription.Name = "lblIPDescription"
        Me.lblIPDescription.Size = New System.Drawing.Size(260, 46)
        Me.lblIPDescription.TabIndex = 15
        Me.lblIPDescription.Text = "Provide the IP Address where the Server Service is running. "
        Me.lblIPDescription.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTestStatus
        '
        Me.lblTestStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTestStatus.AutoSize = True
        Me.lblTestStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTestStatus.ForeColor = System.Drawing.Color.Red
        Me.lblTestStatus.Location = New System.Drawing.Point(14, 294)
        Me.lblTestStatus.Name = "lblTestStatus"
        Me.lblTestStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblTestStatus.TabIndex = 14
        '
        'lblLinkserver
        '
        Me.lblLinkserver.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkserver.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkserver.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLinkserver.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLinkserver.ForeColor = System.Drawing.Color.Black
        Me.lblLinkserver.Location = New System.Drawing.Point(34, 177)
        Me.lblLinkserver.Name = "lblLinkserver"
        Me.lblLinkserver.Size = New System.Drawing.Size(226, 18)
        Me.lblLinkserver.TabIndex = 11
        Me.lblLinkserver.Text = "Server IP Address/Host Name"
        Me.lblLinkserver.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlpSignin
        '
        Me.tlpSignin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpSignin.AutoSize = True
        Me.tlpSignin.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpSignin.ColumnCount = 1
        Me.tlpSignin.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignin.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignin.Controls.Add(Me.lblLogin, 0, 0)
        Me.tlpSignin.Location = New System.Drawing.Point(211, 42)
        Me.tlpSignin.Name = "tlpSignin"
        Me.tlpSignin.RowCount = 1
        Me.tlpSignin.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignin.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignin.Size = New System.Drawing.Size(67, 31)
        Me.tlpSignin.TabIndex = 97
        '
        'tlpCancel
        '
        Me.tlpCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpCancel.AutoSize = True
        Me.tlpCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpCancel.ColumnCount = 1
        Me.tlpCancel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCancel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCancel.Controls.Add(Me.lblCancel, 0, 0)
        Me.tlpCancel.Location = New System.Drawing.Point(211, 42)
        Me.tlpCancel.Name = "tlpCancel"
        Me.tlpCancel.RowCount = 1
        Me.tlpCancel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCancel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCancel.Size = New System.Drawing.Size(66, 31)
        Me.tlpCancel.TabIndex = 98
        Me.tlpCancel.Visible = False
        '
        'tlpValidateCode
        '
        Me.tlpValidateCode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpValidateCode.AutoSize = True
        Me.tlpValidateCode.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpValidateCode.ColumnCount = 1
        Me.tlpValidateCode.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.Controls.Add(Me.lblValidateCode, 0, 0)
        Me.tlpValidateCode.Location = New System.Drawing.Point(155, 54)
        Me.tlpValidateCode.Name = "tlpValidateCode"
        Me.tlpValidateCode.RowCount = 1
        Me.tlpValidateCode.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.Size = New System.Drawing.Size(111, 27)
        Me.tlpValidateCode.TabIndex = 98
        '
        'pnlStep2TBox
        '
        Me.pnlStep2TBox.Controls.Add(Me.stxtCode)
        Me.pnlStep2TBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStep2TBox.Location = New System.Drawing.Point(11, 69)
        Me.pnlStep2TBox.Name = "pnlStep2TBox"
        Me.pnlStep2TBox.Padding = New System.Windows.Forms.Padding(1, 0, 4, 0)
        Me.pnlStep2TBox.Size = New System.Drawing.Size(266, 31)
        Me.pnlStep2TBox.TabIndex = 49
        '
        'stxtCode
        '
        Me.stxtCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtCode.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtCode.Location = New System.Drawing.Point(3, 0)
        Me.stxtCode.Name = "stxtCode"
        Me.stxtCode.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtCode.Size = New System.Drawing.Size(261, 29)
        Me.stxtCode.TabIndex = 47
        Me.stxtCode.WaterMarkText = "Code"
        '
        'frmLogin
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(290, 480)
        Me.Controls.Add(Me.pnlLogin)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmLogin"
        Me.Text = "Login"
        Me.pnlLogin.ResumeLayout(False)
        Me.pnlUserDetail.ResumeLayout(False)
        Me.pnlSignin.ResumeLayout(False)
        Me.pnlStatus.ResumeLayout(False)
        Me.pnlStatus.PerformLayout()
        CType(Me.picHelp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSigninButton.ResumeLayout(False)
        Me.pnlSigninButton.PerformLayout()
        CType(Me.picServer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlValidateCode.ResumeLayout(False)
        Me.pnlAuthenticateCodeButtons.ResumeLayout(False)
        Me.pnlAuthenticateCodeButtons.PerformLayout()
        Me.pnlSigninTop.ResumeLayout(False)
        CType(Me.picClearUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeaderTop.ResumeLayout(False)
        Me.pnlHeaderTop.PerformLayout()
        Me.pnlServerIP.ResumeLayout(False)
        Me.pnlServerIP.PerformLayout()
        CType(Me.picTestServerHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTestHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpSignin.ResumeLayout(False)
        Me.tlpSignin.PerformLayout()
        Me.tlpCancel.ResumeLayout(False)
        Me.tlpCancel.PerformLayout()
        Me.tlpValidateCode.ResumeLayout(False)
        Me.tlpValidateCode.PerformLayout()
        Me.pnlStep2TBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlLogin As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents chkPassword As System.Windows.Forms.CheckBox
    Friend WithEvents pnlUserDetail As System.Windows.Forms.Panel
    Friend WithEvents pnlServerIP As System.Windows.Forms.Panel
    Friend WithEvents lblLinkserver As System.Windows.Forms.Label
    Friend WithEvents lblTestStatus As System.Windows.Forms.Label
    Friend WithEvents lblIPDescription As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblContinue As System.Windows.Forms.Label
    Friend WithEvents lblLogin As System.Windows.Forms.Label
    Friend WithEvents picServer As System.Windows.Forms.PictureBox
    Friend WithEvents stxtServerIP As OM.Common.StyleTextBox
    Friend WithEvents pnlSignin As System.Windows.Forms.Panel
    Friend WithEvents picTestHelp As System.Windows.Forms.PictureBox
    Friend WithEvents picHelp As System.Windows.Forms.PictureBox
    Friend WithEvents picTestServerHelp As System.Windows.Forms.PictureBox
    Friend WithEvents lnkForgotPassword As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlForgotPassword As System.Windows.Forms.Panel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents pnlSigninButton As System.Windows.Forms.Panel
    Friend WithEvents pnlHeaderTop As System.Windows.Forms.Panel
    Friend WithEvents pnlSigninTop As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents stxtServerIP2 As OM.Common.StyleTextBox
    Friend WithEvents stxtUsername As OM.Common.StyleTextBox
    Friend WithEvents stxtShadowPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtPassw As OM.Common.StyleTextBox
    Friend WithEvents pnlValidateCode As System.Windows.Forms.Panel
    Friend WithEvents lblAuthenticateTitle As System.Windows.Forms.Label
    Friend WithEvents pnlStep2TBox As PanelEx
    Friend WithEvents stxtCode As OM.Common.StyleTextBox
    Friend WithEvents lblValidateCode As System.Windows.Forms.Label
    Friend WithEvents lnkLoginAgain As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlAuthenticateCodeButtons As System.Windows.Forms.Panel
    Friend WithEvents chkAuthenticateCode As System.Windows.Forms.CheckBox
    Friend WithEvents picClearUser As System.Windows.Forms.PictureBox
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents tlpSignin As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpCancel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpValidateCode As System.Windows.Forms.TableLayoutPanel
End Class
