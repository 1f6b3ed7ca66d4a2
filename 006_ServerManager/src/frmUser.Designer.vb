<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUser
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
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUser))
      Me.SmallIconImageList = New System.Windows.Forms.ImageList(Me.components)
      Me.errP = New System.Windows.Forms.ErrorProvider(Me.components)
      Me.TabPage1 = New System.Windows.Forms.TabPage()
      Me.chkActive = New System.Windows.Forms.CheckBox()
      Me.Label5 = New System.Windows.Forms.Label()
      Me.GroupBox1 = New System.Windows.Forms.GroupBox()
      Me.optFemale = New System.Windows.Forms.RadioButton()
      Me.optMale = New System.Windows.Forms.RadioButton()
      Me.txtMobilePhone = New System.Windows.Forms.TextBox()
      Me.picDeleteUPhoto = New System.Windows.Forms.PictureBox()
      Me.lblPhotoCaption = New System.Windows.Forms.Label()
      Me.picbUserPhoto = New System.Windows.Forms.PictureBox()
      Me.Label9 = New System.Windows.Forms.Label()
      Me.txtEmail = New System.Windows.Forms.TextBox()
      Me.txtDisplayName = New System.Windows.Forms.TextBox()
      Me.txtPassword = New System.Windows.Forms.TextBox()
      Me.txtLoginname = New System.Windows.Forms.TextBox()
      Me.txtCPassword = New System.Windows.Forms.TextBox()
      Me.Label8 = New System.Windows.Forms.Label()
      Me.Label7 = New System.Windows.Forms.Label()
      Me.cboGroup = New System.Windows.Forms.ComboBox()
      Me.Label6 = New System.Windows.Forms.Label()
      Me.GroupBox2 = New System.Windows.Forms.GroupBox()
      Me.picManagerStatus = New System.Windows.Forms.PictureBox()
      Me.chkManager = New System.Windows.Forms.CheckBox()
      Me.Label2 = New System.Windows.Forms.Label()
      Me.Label3 = New System.Windows.Forms.Label()
      Me.Label1 = New System.Windows.Forms.Label()
      Me.Label4 = New System.Windows.Forms.Label()
      Me.UserTabControl = New System.Windows.Forms.TabControl()
      Me.btnOK = New System.Windows.Forms.Button()
      Me.btnCancel = New System.Windows.Forms.Button()
      Me.lblUserID = New System.Windows.Forms.Label()
      CType(Me.errP, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.TabPage1.SuspendLayout()
      Me.GroupBox1.SuspendLayout()
      CType(Me.picDeleteUPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.picbUserPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.GroupBox2.SuspendLayout()
      CType(Me.picManagerStatus, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.UserTabControl.SuspendLayout()
      Me.SuspendLayout()
      '
      'SmallIconImageList
      '
      Me.SmallIconImageList.ImageStream = CType(resources.GetObject("SmallIconImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
      Me.SmallIconImageList.TransparentColor = System.Drawing.Color.Transparent
      Me.SmallIconImageList.Images.SetKeyName(0, "Group.gif")
      Me.SmallIconImageList.Images.SetKeyName(1, "Man.gif")
      '
      'errP
      '
      Me.errP.ContainerControl = Me
      '
      'TabPage1
      '
      Me.TabPage1.Controls.Add(Me.chkActive)
      Me.TabPage1.Controls.Add(Me.Label5)
      Me.TabPage1.Controls.Add(Me.GroupBox1)
      Me.TabPage1.Controls.Add(Me.txtMobilePhone)
      Me.TabPage1.Controls.Add(Me.picDeleteUPhoto)
      Me.TabPage1.Controls.Add(Me.lblPhotoCaption)
      Me.TabPage1.Controls.Add(Me.picbUserPhoto)
      Me.TabPage1.Controls.Add(Me.Label9)
      Me.TabPage1.Controls.Add(Me.txtEmail)
      Me.TabPage1.Controls.Add(Me.txtDisplayName)
      Me.TabPage1.Controls.Add(Me.txtPassword)
      Me.TabPage1.Controls.Add(Me.txtLoginname)
      Me.TabPage1.Controls.Add(Me.txtCPassword)
      Me.TabPage1.Controls.Add(Me.Label8)
      Me.TabPage1.Controls.Add(Me.Label7)
      Me.TabPage1.Controls.Add(Me.cboGroup)
      Me.TabPage1.Controls.Add(Me.Label6)
      Me.TabPage1.Controls.Add(Me.GroupBox2)
      Me.TabPage1.Controls.Add(Me.Label2)
      Me.TabPage1.Controls.Add(Me.Label3)
      Me.TabPage1.Controls.Add(Me.Label1)
      Me.TabPage1.Controls.Add(Me.Label4)
      Me.TabPage1.Location = New System.Drawing.Point(4, 24)
      Me.TabPage1.Name = "TabPage1"
      Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
      Me.TabPage1.Size = New System.Drawing.Size(461, 385)
      Me.TabPage1.TabIndex = 0
      Me.TabPage1.Text = "General"
      Me.TabPage1.UseVisualStyleBackColor = True
      '
      'chkActive
      '
      Me.chkActive.AutoSize = True
      Me.chkActive.Location = New System.Drawing.Point(380, 328)
      Me.chkActive.Name = "chkActive"
      Me.chkActive.Size = New System.Drawing.Size(59, 19)
      Me.chkActive.TabIndex = 9
      Me.chkActive.Text = "Active"
      Me.chkActive.UseVisualStyleBackColor = True
      '
      'Label5
      '
      Me.Label5.AutoSize = True
      Me.Label5.Location = New System.Drawing.Point(19, 133)
      Me.Label5.Name = "Label5"
      Me.Label5.Size = New System.Drawing.Size(44, 15)
      Me.Label5.TabIndex = 38
      Me.Label5.Text = "Phone:"
      '
      'GroupBox1
      '
      Me.GroupBox1.Controls.Add(Me.optFemale)
      Me.GroupBox1.Controls.Add(Me.optMale)
      Me.GroupBox1.Location = New System.Drawing.Point(189, 328)
      Me.GroupBox1.Name = "GroupBox1"
      Me.GroupBox1.Size = New System.Drawing.Size(160, 51)
      Me.GroupBox1.TabIndex = 26
      Me.GroupBox1.TabStop = False
      Me.GroupBox1.Text = "Gender"
      Me.GroupBox1.Visible = False
      '
      'optFemale
      '
      Me.optFemale.AutoSize = True
      Me.optFemale.Location = New System.Drawing.Point(84, 22)
      Me.optFemale.Name = "optFemale"
      Me.optFemale.Size = New System.Drawing.Size(63, 19)
      Me.optFemale.TabIndex = 8
      Me.optFemale.Text = "Female"
      Me.optFemale.UseVisualStyleBackColor = True
      '
      'optMale
      '
      Me.optMale.AutoSize = True
      Me.optMale.Checked = True
      Me.optMale.Location = New System.Drawing.Point(7, 22)
      Me.optMale.Name = "optMale"
      Me.optMale.Size = New System.Drawing.Size(51, 19)
      Me.optMale.TabIndex = 7
      Me.optMale.TabStop = True
      Me.optMale.Text = "Male"
      Me.optMale.UseVisualStyleBackColor = True
      '
      'txtMobilePhone
      '
      Me.txtMobilePhone.Location = New System.Drawing.Point(127, 130)
      Me.txtMobilePhone.MaxLength = 30
      Me.txtMobilePhone.Name = "txtMobilePhone"
      Me.txtMobilePhone.Size = New System.Drawing.Size(153, 23)
      Me.txtMobilePhone.TabIndex = 3
      '
      'picDeleteUPhoto
      '
      Me.picDeleteUPhoto.Cursor = System.Windows.Forms.Cursors.Hand
      Me.picDeleteUPhoto.Image = Global.ServerManager.My.Resources.Resources.tabdelete
      Me.picDeleteUPhoto.Location = New System.Drawing.Point(429, 24)
      Me.picDeleteUPhoto.Name = "picDeleteUPhoto"
      Me.picDeleteUPhoto.Size = New System.Drawing.Size(9, 9)
      Me.picDeleteUPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
      Me.picDeleteUPhoto.TabIndex = 36
      Me.picDeleteUPhoto.TabStop = False
      Me.picDeleteUPhoto.Visible = False
      '
      'lblPhotoCaption
      '
      Me.lblPhotoCaption.AutoSize = True
      Me.lblPhotoCaption.Cursor = System.Windows.Forms.Cursors.Hand
      Me.lblPhotoCaption.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblPhotoCaption.Location = New System.Drawing.Point(334, 83)
      Me.lblPhotoCaption.Name = "lblPhotoCaption"
      Me.lblPhotoCaption.Size = New System.Drawing.Size(64, 15)
      Me.lblPhotoCaption.TabIndex = 35
      Me.lblPhotoCaption.Text = "Add Photo"
      '
      'picbUserPhoto
      '
      Me.picbUserPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.picbUserPhoto.Cursor = System.Windows.Forms.Cursors.Hand
      Me.picbUserPhoto.Location = New System.Drawing.Point(297, 21)
      Me.picbUserPhoto.Name = "picbUserPhoto"
      Me.picbUserPhoto.Size = New System.Drawing.Size(144, 143)
      Me.picbUserPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
      Me.picbUserPhoto.TabIndex = 34
      Me.picbUserPhoto.TabStop = False
      '
      'Label9
      '
      Me.Label9.AutoSize = True
      Me.Label9.Location = New System.Drawing.Point(19, 97)
      Me.Label9.Name = "Label9"
      Me.Label9.Size = New System.Drawing.Size(39, 15)
      Me.Label9.TabIndex = 33
      Me.Label9.Text = "Email:"
      '
      'txtEmail
      '
      Me.txtEmail.Location = New System.Drawing.Point(127, 95)
      Me.txtEmail.MaxLength = 200
      Me.txtEmail.Name = "txtEmail"
      Me.txtEmail.Size = New System.Drawing.Size(153, 23)
      Me.txtEmail.TabIndex = 2
      '
      'txtDisplayName
      '
      Me.txtDisplayName.Location = New System.Drawing.Point(127, 21)
      Me.txtDisplayName.MaxLength = 50
      Me.txtDisplayName.Name = "txtDisplayName"
      Me.txtDisplayName.Size = New System.Drawing.Size(153, 23)
      Me.txtDisplayName.TabIndex = 0
      '
      'txtPassword
      '
      Me.txtPassword.Location = New System.Drawing.Point(127, 224)
      Me.txtPassword.MaxLength = 100
      Me.txtPassword.Name = "txtPassword"
      Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
      Me.txtPassword.Size = New System.Drawing.Size(314, 23)
      Me.txtPassword.TabIndex = 5
      '
      'txtLoginname
      '
      Me.txtLoginname.Location = New System.Drawing.Point(127, 193)
      Me.txtLoginname.MaxLength = 100
      Me.txtLoginname.Name = "txtLoginname"
      Me.txtLoginname.Size = New System.Drawing.Size(314, 23)
      Me.txtLoginname.TabIndex = 4
      '
      'txtCPassword
      '
      Me.txtCPassword.Location = New System.Drawing.Point(127, 258)
      Me.txtCPassword.MaxLength = 100
      Me.txtCPassword.Name = "txtCPassword"
      Me.txtCPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
      Me.txtCPassword.Size = New System.Drawing.Size(314, 23)
      Me.txtCPassword.TabIndex = 6
      '
      'Label8
      '
      Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.Label8.Location = New System.Drawing.Point(17, 300)
      Me.Label8.Name = "Label8"
      Me.Label8.Size = New System.Drawing.Size(422, 2)
      Me.Label8.TabIndex = 31
      '
      'Label7
      '
      Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.Label7.Location = New System.Drawing.Point(17, 170)
      Me.Label7.Name = "Label7"
      Me.Label7.Size = New System.Drawing.Size(424, 2)
      Me.Label7.TabIndex = 30
      '
      'cboGroup
      '
      Me.cboGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.cboGroup.FormattingEnabled = True
      Me.cboGroup.Location = New System.Drawing.Point(127, 54)
      Me.cboGroup.Name = "cboGroup"
      Me.cboGroup.Size = New System.Drawing.Size(153, 23)
      Me.cboGroup.TabIndex = 1
      '
      'Label6
      '
      Me.Label6.AutoSize = True
      Me.Label6.Location = New System.Drawing.Point(17, 55)
      Me.Label6.Name = "Label6"
      Me.Label6.Size = New System.Drawing.Size(43, 15)
      Me.Label6.TabIndex = 29
      Me.Label6.Text = "Group:"
      '
      'GroupBox2
      '
      Me.GroupBox2.Controls.Add(Me.picManagerStatus)
      Me.GroupBox2.Controls.Add(Me.chkManager)
      Me.GroupBox2.Location = New System.Drawing.Point(20, 306)
      Me.GroupBox2.Name = "GroupBox2"
      Me.GroupBox2.Size = New System.Drawing.Size(154, 51)
      Me.GroupBox2.TabIndex = 27
      Me.GroupBox2.TabStop = False
      Me.GroupBox2.Text = "Role"
      '
      'picManagerStatus
      '
      Me.picManagerStatus.ErrorImage = Global.ServerManager.My.Resources.Resources.user_blue
      Me.picManagerStatus.Image = Global.ServerManager.My.Resources.Resources.user_blue
      Me.picManagerStatus.InitialImage = Global.ServerManager.My.Resources.Resources.user_blue
      Me.picManagerStatus.Location = New System.Drawing.Point(8, 22)
      Me.picManagerStatus.Name = "picManagerStatus"
      Me.picManagerStatus.Size = New System.Drawing.Size(16, 17)
      Me.picManagerStatus.TabIndex = 10
      Me.picManagerStatus.TabStop = False
      '
      'chkManager
      '
      Me.chkManager.AutoSize = True
      Me.chkManager.Location = New System.Drawing.Point(31, 22)
      Me.chkManager.Name = "chkManager"
      Me.chkManager.Size = New System.Drawing.Size(73, 19)
      Me.chkManager.TabIndex = 9
      Me.chkManager.Text = "Manager"
      Me.chkManager.UseVisualStyleBackColor = True
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.Location = New System.Drawing.Point(17, 23)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(83, 15)
      Me.Label2.TabIndex = 19
      Me.Label2.Text = "Display Name:"
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.Location = New System.Drawing.Point(17, 232)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(60, 15)
      Me.Label3.TabIndex = 22
      Me.Label3.Text = "Password:"
      '
      'Label1
      '
      Me.Label1.AutoSize = True
      Me.Label1.Location = New System.Drawing.Point(17, 196)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(75, 15)
      Me.Label1.TabIndex = 18
      Me.Label1.Text = "Login Name:"
      '
      'Label4
      '
      Me.Label4.AutoSize = True
      Me.Label4.Location = New System.Drawing.Point(17, 262)
      Me.Label4.Name = "Label4"
      Me.Label4.Size = New System.Drawing.Size(107, 15)
      Me.Label4.TabIndex = 24
      Me.Label4.Text = "Confirm Password:"
      '
      'UserTabControl
      '
      Me.UserTabControl.Controls.Add(Me.TabPage1)
      Me.UserTabControl.Location = New System.Drawing.Point(2, 2)
      Me.UserTabControl.Name = "UserTabControl"
      Me.UserTabControl.SelectedIndex = 0
      Me.UserTabControl.Size = New System.Drawing.Size(469, 413)
      Me.UserTabControl.TabIndex = 18
      Me.UserTabControl.TabStop = False
      '
      'btnOK
      '
      Me.btnOK.Location = New System.Drawing.Point(293, 426)
      Me.btnOK.Name = "btnOK"
      Me.btnOK.Size = New System.Drawing.Size(75, 23)
      Me.btnOK.TabIndex = 86
      Me.btnOK.Text = "OK"
      Me.btnOK.UseVisualStyleBackColor = True
      '
      'btnCancel
      '
      Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.btnCancel.Location = New System.Drawing.Point(379, 426)
      Me.btnCancel.Name = "btnCancel"
      Me.btnCancel.Size = New System.Drawing.Size(75, 23)
      Me.btnCancel.TabIndex = 87
      Me.btnCancel.Text = "Cancel"
      Me.btnCancel.UseVisualStyleBackColor = True
      '
      'lblUserID
      '
      Me.lblUserID.AutoSize = True
      Me.lblUserID.ForeColor = System.Drawing.Color.DimGray
      Me.lblUserID.Location = New System.Drawing.Point(3, 430)
      Me.lblUserID.Name = "lblUserID"
      Me.lblUserID.Size = New System.Drawing.Size(18, 15)
      Me.lblUserID.TabIndex = 88
      Me.lblUserID.Text = "ID"
      Me.lblUserID.Visible = False
      '
      'frmUser
      '
      Me.AcceptButton = Me.btnOK
      Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.CancelButton = Me.btnCancel
      Me.ClientSize = New System.Drawing.Size(473, 459)
      Me.Controls.Add(Me.lblUserID)
      Me.Controls.Add(Me.btnCancel)
      Me.Controls.Add(Me.btnOK)
      Me.Controls.Add(Me.UserTabControl)
      Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "frmUser"
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "User"
      CType(Me.errP, System.ComponentModel.ISupportInitialize).EndInit()
      Me.TabPage1.ResumeLayout(False)
      Me.TabPage1.PerformLayout()
      Me.GroupBox1.ResumeLayout(False)
      Me.GroupBox1.PerformLayout()
      CType(Me.picDeleteUPhoto, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.picbUserPhoto, System.ComponentModel.ISupportInitialize).EndInit()
      Me.GroupBox2.ResumeLayout(False)
      Me.GroupBox2.PerformLayout()
      CType(Me.picManagerStatus, System.ComponentModel.ISupportInitialize).EndInit()
      Me.UserTabControl.ResumeLayout(False)
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents errP As System.Windows.Forms.ErrorProvider
   Friend WithEvents SmallIconImageList As System.Windows.Forms.ImageList
   Friend WithEvents UserTabControl As System.Windows.Forms.TabControl
   Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
   Friend WithEvents picbUserPhoto As System.Windows.Forms.PictureBox
   Friend WithEvents Label9 As System.Windows.Forms.Label
   Friend WithEvents txtEmail As System.Windows.Forms.TextBox
   Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
   Friend WithEvents txtPassword As System.Windows.Forms.TextBox
   Friend WithEvents txtLoginname As System.Windows.Forms.TextBox
   Friend WithEvents txtCPassword As System.Windows.Forms.TextBox
   Friend WithEvents Label8 As System.Windows.Forms.Label
   Friend WithEvents Label7 As System.Windows.Forms.Label
   Friend WithEvents cboGroup As System.Windows.Forms.ComboBox
   Friend WithEvents Label6 As System.Windows.Forms.Label
   Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
   Friend WithEvents chkManager As System.Windows.Forms.CheckBox
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents Label3 As System.Windows.Forms.Label
   Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
   Friend WithEvents optFemale As System.Windows.Forms.RadioButton
   Friend WithEvents optMale As System.Windows.Forms.RadioButton
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents Label4 As System.Windows.Forms.Label
   Friend WithEvents lblPhotoCaption As System.Windows.Forms.Label
   Friend WithEvents picDeleteUPhoto As System.Windows.Forms.PictureBox
   Friend WithEvents Label5 As System.Windows.Forms.Label
   Friend WithEvents txtMobilePhone As System.Windows.Forms.TextBox
   Friend WithEvents btnCancel As System.Windows.Forms.Button
   Friend WithEvents btnOK As System.Windows.Forms.Button
   Friend WithEvents picManagerStatus As System.Windows.Forms.PictureBox
   Friend WithEvents chkActive As System.Windows.Forms.CheckBox
   Friend WithEvents lblUserID As System.Windows.Forms.Label
End Class
