<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ForgotPassword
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
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pnlSuccess = New System.Windows.Forms.Panel()
        Me.lnkLogin = New System.Windows.Forms.LinkLabel()
        Me.lblSuccess = New System.Windows.Forms.Label()
        Me.pnlChangePassword = New System.Windows.Forms.Panel()
        Me.lblStep3Title = New System.Windows.Forms.Label()
        Me.tlpChangePassword = New System.Windows.Forms.TableLayoutPanel()
        Me.lblChangePassword = New System.Windows.Forms.Label()
        Me.stxtShadowNewPassw = New OM.Common.StyleTextBox()
        Me.stxtNewPassw = New OM.Common.StyleTextBox()
        Me.stxtShadowConfirmPassw = New OM.Common.StyleTextBox()
        Me.stxtConfirmPassw = New OM.Common.StyleTextBox()
        Me.pnlValidateCode = New System.Windows.Forms.Panel()
        Me.lblStep2Title = New System.Windows.Forms.Label()
        Me.tlpValidateCode = New System.Windows.Forms.TableLayoutPanel()
        Me.lblValidateCode = New System.Windows.Forms.Label()
        Me.pnlSendCode = New System.Windows.Forms.Panel()
        Me.lblStep1Title = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSendCode = New System.Windows.Forms.Label()
        Me.pnlStep2TBox = New PrivoRio.PanelEx()
        Me.stxtCode = New OM.Common.StyleTextBox()
        Me.pnlStep1TBox = New PrivoRio.PanelEx()
        Me.stxtEmail = New OM.Common.StyleTextBox()
        Me.pnlHeader = New PrivoRio.PanelEx()
        Me.lblForgotPassword = New System.Windows.Forms.Label()
        Me.picClose = New System.Windows.Forms.PictureBox()
        Me.pnlSteps = New PrivoRio.PanelEx()
        Me.lblStep3 = New System.Windows.Forms.Label()
        Me.lblStep2 = New System.Windows.Forms.Label()
        Me.lblStep1 = New System.Windows.Forms.Label()
        Me.PnlCenter.SuspendLayout()
        Me.pnlSuccess.SuspendLayout()
        Me.pnlChangePassword.SuspendLayout()
        Me.tlpChangePassword.SuspendLayout()
        Me.pnlValidateCode.SuspendLayout()
        Me.tlpValidateCode.SuspendLayout()
        Me.pnlSendCode.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlStep2TBox.SuspendLayout()
        Me.pnlStep1TBox.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSteps.SuspendLayout()
        Me.SuspendLayout()
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.White
        Me.PnlCenter.Controls.Add(Me.lblStatus)
        Me.PnlCenter.Controls.Add(Me.pnlSuccess)
        Me.PnlCenter.Controls.Add(Me.pnlChangePassword)
        Me.PnlCenter.Controls.Add(Me.pnlValidateCode)
        Me.PnlCenter.Controls.Add(Me.pnlSendCode)
        Me.PnlCenter.Controls.Add(Me.pnlHeader)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(2, 6)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(329, 498)
        Me.PnlCenter.TabIndex = 2
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Location = New System.Drawing.Point(0, 466)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Padding = New System.Windows.Forms.Padding(3, 3, 5, 0)
        Me.lblStatus.Size = New System.Drawing.Size(329, 32)
        Me.lblStatus.TabIndex = 50
        Me.lblStatus.Text = "Status"
        '
        'pnlSuccess
        '
        Me.pnlSuccess.Controls.Add(Me.lnkLogin)
        Me.pnlSuccess.Controls.Add(Me.lblSuccess)
        Me.pnlSuccess.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSuccess.Location = New System.Drawing.Point(0, 408)
        Me.pnlSuccess.Name = "pnlSuccess"
        Me.pnlSuccess.Size = New System.Drawing.Size(329, 58)
        Me.pnlSuccess.TabIndex = 52
        '
        'lnkLogin
        '
        Me.lnkLogin.AutoSize = True
        Me.lnkLogin.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLogin.Location = New System.Drawing.Point(3, 20)
        Me.lnkLogin.Name = "lnkLogin"
        Me.lnkLogin.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lnkLogin.Size = New System.Drawing.Size(225, 18)
        Me.lnkLogin.TabIndex = 96
        Me.lnkLogin.TabStop = True
        Me.lnkLogin.Text = "Click here to go back to the Login screen."
        '
        'lblSuccess
        '
        Me.lblSuccess.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSuccess.Location = New System.Drawing.Point(0, 0)
        Me.lblSuccess.Name = "lblSuccess"
        Me.lblSuccess.Padding = New System.Windows.Forms.Padding(3, 3, 0, 0)
        Me.lblSuccess.Size = New System.Drawing.Size(254, 20)
        Me.lblSuccess.TabIndex = 51
        Me.lblSuccess.Text = "Your password updated successfully."
        '
        'pnlChangePassword
        '
        Me.pnlChangePassword.Controls.Add(Me.lblStep3Title)
        Me.pnlChangePassword.Controls.Add(Me.tlpChangePassword)
        Me.pnlChangePassword.Controls.Add(Me.stxtShadowNewPassw)
        Me.pnlChangePassword.Controls.Add(Me.stxtNewPassw)
        Me.pnlChangePassword.Controls.Add(Me.stxtShadowConfirmPassw)
        Me.pnlChangePassword.Controls.Add(Me.stxtConfirmPassw)
        Me.pnlChangePassword.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlChangePassword.Location = New System.Drawing.Point(0, 288)
        Me.pnlChangePassword.Name = "pnlChangePassword"
        Me.pnlChangePassword.Size = New System.Drawing.Size(329, 120)
        Me.pnlChangePassword.TabIndex = 53
        '
        'lblStep3Title
        '
        Me.lblStep3Title.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep3Title.Location = New System.Drawing.Point(2, 0)
        Me.lblStep3Title.Name = "lblStep3Title"
        Me.lblStep3Title.Size = New System.Drawing.Size(299, 23)
        Me.lblStep3Title.TabIndex = 57
        Me.lblStep3Title.Text = "Please provide your new password"
        '
        'tlpChangePassword
        '
        Me.tlpChangePassword.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpChangePassword.ColumnCount = 1
        Me.tlpChangePassword.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpChangePassword.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpChangePassword.Controls.Add(Me.lblChangePassword, 1, 0)
        Me.tlpChangePassword.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tlpChangePassword.Location = New System.Drawing.Point(0, 92)
        Me.tlpChangePassword.Name = "tlpChangePassword"
        Me.tlpChangePassword.Padding = New System.Windows.Forms.Padding(0, 5, 5, 0)
        Me.tlpChangePassword.RowCount = 1
        Me.tlpChangePassword.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpChangePassword.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpChangePassword.Size = New System.Drawing.Size(329, 28)
        Me.tlpChangePassword.TabIndex = 43
        '
        'lblChangePassword
        '
        Me.lblChangePassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblChangePassword.AutoSize = True
        Me.lblChangePassword.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblChangePassword.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChangePassword.ForeColor = System.Drawing.Color.White
        Me.lblChangePassword.Location = New System.Drawing.Point(193, 5)
        Me.lblChangePassword.Name = "lblChangePassword"
        Me.lblChangePassword.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblChangePassword.Size = New System.Drawing.Size(128, 23)
        Me.lblChangePassword.TabIndex = 42
        Me.lblChangePassword.Text = "Change Password"
        Me.lblChangePassword.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'stxtShadowNewPassw
        '
        Me.stxtShadowNewPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtShadowNewPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtShadowNewPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtShadowNewPassw.Location = New System.Drawing.Point(5, 26)
        Me.stxtShadowNewPassw.Name = "stxtShadowNewPassw"
        Me.stxtShadowNewPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtShadowNewPassw.Size = New System.Drawing.Size(316, 29)
        Me.stxtShadowNewPassw.TabIndex = 48
        Me.stxtShadowNewPassw.WaterMarkText = "New Password"
        '
        'stxtNewPassw
        '
        Me.stxtNewPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtNewPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtNewPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtNewPassw.Location = New System.Drawing.Point(5, 26)
        Me.stxtNewPassw.Name = "stxtNewPassw"
        Me.stxtNewPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.stxtNewPassw.Size = New System.Drawing.Size(316, 29)
        Me.stxtNewPassw.TabIndex = 49
        Me.stxtNewPassw.WaterMarkText = ""
        '
        'stxtShadowConfirmPassw
        '
        Me.stxtShadowConfirmPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtShadowConfirmPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtShadowConfirmPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtShadowConfirmPassw.Location = New System.Drawing.Point(5, 61)
        Me.stxtShadowConfirmPassw.Name = "stxtShadowConfirmPassw"
        Me.stxtShadowConfirmPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtShadowConfirmPassw.Size = New System.Drawing.Size(316, 29)
        Me.stxtShadowConfirmPassw.TabIndex = 55
        Me.stxtShadowConfirmPassw.WaterMarkText = "Confirm Password"
        '
        'stxtConfirmPassw
        '
        Me.stxtConfirmPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtConfirmPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtConfirmPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtConfirmPassw.Location = New System.Drawing.Point(5, 61)
        Me.stxtConfirmPassw.Name = "stxtConfirmPassw"
        Me.stxtConfirmPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.stxtConfirmPassw.Size = New System.Drawing.Size(316, 29)
        Me.stxtConfirmPassw.TabIndex = 56
        Me.stxtConfirmPassw.WaterMarkText = ""
        '
        'pnlValidateCode
        '
        Me.pnlValidateCode.Controls.Add(Me.lblStep2Title)
        Me.pnlValidateCode.Controls.Add(Me.pnlStep2TBox)
        Me.pnlValidateCode.Controls.Add(Me.tlpValidateCode)
        Me.pnlValidateCode.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlValidateCode.Location = New System.Drawing.Point(0, 166)
        Me.pnlValidateCode.Name = "pnlValidateCode"
        Me.pnlValidateCode.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.pnlValidateCode.Size = New System.Drawing.Size(329, 122)
        Me.pnlValidateCode.TabIndex = 49
        '
        'lblStep2Title
        '
        Me.lblStep2Title.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStep2Title.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblStep2Title.Location = New System.Drawing.Point(2, 0)
        Me.lblStep2Title.Name = "lblStep2Title"
        Me.lblStep2Title.Size = New System.Drawing.Size(323, 63)
        Me.lblStep2Title.TabIndex = 48
        Me.lblStep2Title.Text = "Please enter the reset code that was sent to your email [[email address]]. This i" & _
            "s not the same as your password."
        '
        'tlpValidateCode
        '
        Me.tlpValidateCode.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpValidateCode.ColumnCount = 1
        Me.tlpValidateCode.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpValidateCode.Controls.Add(Me.lblValidateCode, 1, 0)
        Me.tlpValidateCode.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tlpValidateCode.Location = New System.Drawing.Point(2, 94)
        Me.tlpValidateCode.Name = "tlpValidateCode"
        Me.tlpValidateCode.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.tlpValidateCode.RowCount = 1
        Me.tlpValidateCode.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 65.21739!))
        Me.tlpValidateCode.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 34.78261!))
        Me.tlpValidateCode.Size = New System.Drawing.Size(323, 28)
        Me.tlpValidateCode.TabIndex = 43
        '
        'lblValidateCode
        '
        Me.lblValidateCode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblValidateCode.AutoSize = True
        Me.lblValidateCode.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblValidateCode.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblValidateCode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValidateCode.ForeColor = System.Drawing.Color.White
        Me.lblValidateCode.Location = New System.Drawing.Point(215, 5)
        Me.lblValidateCode.Name = "lblValidateCode"
        Me.lblValidateCode.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblValidateCode.Size = New System.Drawing.Size(105, 23)
        Me.lblValidateCode.TabIndex = 42
        Me.lblValidateCode.Text = "Validate Code"
        Me.lblValidateCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSendCode
        '
        Me.pnlSendCode.Controls.Add(Me.lblStep1Title)
        Me.pnlSendCode.Controls.Add(Me.pnlStep1TBox)
        Me.pnlSendCode.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlSendCode.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSendCode.Location = New System.Drawing.Point(0, 65)
        Me.pnlSendCode.Name = "pnlSendCode"
        Me.pnlSendCode.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.pnlSendCode.Size = New System.Drawing.Size(329, 101)
        Me.pnlSendCode.TabIndex = 48
        '
        'lblStep1Title
        '
        Me.lblStep1Title.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStep1Title.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep1Title.Location = New System.Drawing.Point(2, 0)
        Me.lblStep1Title.Name = "lblStep1Title"
        Me.lblStep1Title.Size = New System.Drawing.Size(323, 42)
        Me.lblStep1Title.TabIndex = 47
        Me.lblStep1Title.Text = "Enter your email address below and we'll send you password reset code."
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblSendCode, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(2, 73)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(323, 28)
        Me.TableLayoutPanel1.TabIndex = 45
        '
        'lblSendCode
        '
        Me.lblSendCode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSendCode.AutoSize = True
        Me.lblSendCode.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblSendCode.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSendCode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSendCode.ForeColor = System.Drawing.Color.White
        Me.lblSendCode.Location = New System.Drawing.Point(232, 5)
        Me.lblSendCode.Name = "lblSendCode"
        Me.lblSendCode.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblSendCode.Size = New System.Drawing.Size(88, 23)
        Me.lblSendCode.TabIndex = 42
        Me.lblSendCode.Text = "Send Code"
        Me.lblSendCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlStep2TBox
        '
        Me.pnlStep2TBox.Controls.Add(Me.stxtCode)
        Me.pnlStep2TBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStep2TBox.Location = New System.Drawing.Point(2, 63)
        Me.pnlStep2TBox.Name = "pnlStep2TBox"
        Me.pnlStep2TBox.Padding = New System.Windows.Forms.Padding(1, 0, 4, 0)
        Me.pnlStep2TBox.Size = New System.Drawing.Size(323, 31)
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
        Me.stxtCode.Size = New System.Drawing.Size(318, 29)
        Me.stxtCode.TabIndex = 47
        Me.stxtCode.WaterMarkText = "Code"
        '
        'pnlStep1TBox
        '
        Me.pnlStep1TBox.Controls.Add(Me.stxtEmail)
        Me.pnlStep1TBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStep1TBox.Location = New System.Drawing.Point(2, 42)
        Me.pnlStep1TBox.Name = "pnlStep1TBox"
        Me.pnlStep1TBox.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.pnlStep1TBox.Size = New System.Drawing.Size(323, 31)
        Me.pnlStep1TBox.TabIndex = 48
        '
        'stxtEmail
        '
        Me.stxtEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtEmail.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtEmail.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtEmail.Location = New System.Drawing.Point(3, 0)
        Me.stxtEmail.Name = "stxtEmail"
        Me.stxtEmail.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtEmail.Size = New System.Drawing.Size(318, 29)
        Me.stxtEmail.TabIndex = 46
        Me.stxtEmail.WaterMarkText = "Email"
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.lblForgotPassword)
        Me.pnlHeader.Controls.Add(Me.picClose)
        Me.pnlHeader.Controls.Add(Me.pnlSteps)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(329, 65)
        Me.pnlHeader.TabIndex = 54
        '
        'lblForgotPassword
        '
        Me.lblForgotPassword.AutoEllipsis = True
        Me.lblForgotPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblForgotPassword.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblForgotPassword.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblForgotPassword.Location = New System.Drawing.Point(0, 0)
        Me.lblForgotPassword.Name = "lblForgotPassword"
        Me.lblForgotPassword.Size = New System.Drawing.Size(301, 33)
        Me.lblForgotPassword.TabIndex = 46
        Me.lblForgotPassword.Text = "Forgot Password"
        '
        'picClose
        '
        Me.picClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.picClose.Image = My.Resources.Resources.closes
        Me.picClose.Location = New System.Drawing.Point(301, 0)
        Me.picClose.Name = "picClose"
        Me.picClose.Padding = New System.Windows.Forms.Padding(10, 10, 10, 0)
        Me.picClose.Size = New System.Drawing.Size(28, 33)
        Me.picClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picClose.TabIndex = 48
        Me.picClose.TabStop = False
        '
        'pnlSteps
        '
        Me.pnlSteps.Controls.Add(Me.lblStep3)
        Me.pnlSteps.Controls.Add(Me.lblStep2)
        Me.pnlSteps.Controls.Add(Me.lblStep1)
        Me.pnlSteps.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlSteps.Location = New System.Drawing.Point(0, 33)
        Me.pnlSteps.Name = "pnlSteps"
        Me.pnlSteps.Size = New System.Drawing.Size(329, 32)
        Me.pnlSteps.TabIndex = 47
        '
        'lblStep3
        '
        Me.lblStep3.AutoSize = True
        Me.lblStep3.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep3.Location = New System.Drawing.Point(156, 7)
        Me.lblStep3.Name = "lblStep3"
        Me.lblStep3.Size = New System.Drawing.Size(41, 17)
        Me.lblStep3.TabIndex = 48
        Me.lblStep3.Text = "Step3"
        '
        'lblStep2
        '
        Me.lblStep2.AutoSize = True
        Me.lblStep2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep2.Location = New System.Drawing.Point(79, 7)
        Me.lblStep2.Name = "lblStep2"
        Me.lblStep2.Size = New System.Drawing.Size(41, 17)
        Me.lblStep2.TabIndex = 48
        Me.lblStep2.Text = "Step2"
        '
        'lblStep1
        '
        Me.lblStep1.AutoSize = True
        Me.lblStep1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep1.Location = New System.Drawing.Point(2, 7)
        Me.lblStep1.Name = "lblStep1"
        Me.lblStep1.Size = New System.Drawing.Size(42, 17)
        Me.lblStep1.TabIndex = 44
        Me.lblStep1.Text = "Step1"
        '
        'ForgotPassword
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(333, 509)
        Me.Controls.Add(Me.PnlCenter)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ForgotPassword"
        Me.Padding = New System.Windows.Forms.Padding(2, 6, 2, 5)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Forgot Password"
        Me.PnlCenter.ResumeLayout(False)
        Me.pnlSuccess.ResumeLayout(False)
        Me.pnlSuccess.PerformLayout()
        Me.pnlChangePassword.ResumeLayout(False)
        Me.tlpChangePassword.ResumeLayout(False)
        Me.tlpChangePassword.PerformLayout()
        Me.pnlValidateCode.ResumeLayout(False)
        Me.tlpValidateCode.ResumeLayout(False)
        Me.tlpValidateCode.PerformLayout()
        Me.pnlSendCode.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnlStep2TBox.ResumeLayout(False)
        Me.pnlStep1TBox.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSteps.ResumeLayout(False)
        Me.pnlSteps.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents lblSendCode As System.Windows.Forms.Label
    Friend WithEvents lblValidateCode As System.Windows.Forms.Label
    Friend WithEvents pnlSendCode As System.Windows.Forms.Panel
    Friend WithEvents pnlValidateCode As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pnlSuccess As System.Windows.Forms.Panel
    Friend WithEvents tlpValidateCode As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblStep1 As System.Windows.Forms.Label
    Friend WithEvents lblStep2 As System.Windows.Forms.Label
    Friend WithEvents pnlChangePassword As System.Windows.Forms.Panel
    Friend WithEvents lblStep3 As System.Windows.Forms.Label
    Friend WithEvents tlpChangePassword As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblChangePassword As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlHeader As PanelEx
    Friend WithEvents lblForgotPassword As System.Windows.Forms.Label
    Friend WithEvents pnlSteps As PanelEx
    Friend WithEvents picClose As System.Windows.Forms.PictureBox
    Friend WithEvents stxtEmail As OM.Common.StyleTextBox
    Friend WithEvents stxtCode As OM.Common.StyleTextBox
    Friend WithEvents stxtShadowNewPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtNewPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtConfirmPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtShadowConfirmPassw As OM.Common.StyleTextBox
    Friend WithEvents lblSuccess As System.Windows.Forms.Label
    Friend WithEvents lnkLogin As System.Windows.Forms.LinkLabel
    Friend WithEvents lblStep1Title As System.Windows.Forms.Label
    Friend WithEvents lblStep2Title As System.Windows.Forms.Label
    Friend WithEvents lblStep3Title As System.Windows.Forms.Label
    Friend WithEvents pnlStep1TBox As PanelEx
    Friend WithEvents pnlStep2TBox As PanelEx
End Class
