<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGroup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGroup))
        Me.txtGroupName = New System.Windows.Forms.TextBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.optNoneGroup = New System.Windows.Forms.RadioButton()
        Me.lstUsers = New System.Windows.Forms.ListView()
        Me.SmallIconImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.optGrandGroup = New System.Windows.Forms.RadioButton()
        Me.optDeniedGroup = New System.Windows.Forms.RadioButton()
        Me.errP = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.GroupTabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkBlockFiles = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupTabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtGroupName
        '
        Me.txtGroupName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGroupName.Location = New System.Drawing.Point(133, 17)
        Me.txtGroupName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGroupName.MaxLength = 100
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(356, 25)
        Me.txtGroupName.TabIndex = 3
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Location = New System.Drawing.Point(21, 21)
        Me.lblCaption.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(87, 17)
        Me.lblCaption.TabIndex = 4
        Me.lblCaption.Text = "Group Name:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.optNoneGroup)
        Me.GroupBox1.Controls.Add(Me.lstUsers)
        Me.GroupBox1.Controls.Add(Me.optGrandGroup)
        Me.GroupBox1.Controls.Add(Me.optDeniedGroup)
        Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(25, 51)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(455, 319)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Send Message Restrictions"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(24, 25)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 17)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "For selected groups:"
        '
        'optNoneGroup
        '
        Me.optNoneGroup.AutoSize = True
        Me.optNoneGroup.Checked = True
        Me.optNoneGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optNoneGroup.Location = New System.Drawing.Point(201, 50)
        Me.optNoneGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optNoneGroup.Name = "optNoneGroup"
        Me.optNoneGroup.Size = New System.Drawing.Size(109, 21)
        Me.optNoneGroup.TabIndex = 13
        Me.optNoneGroup.TabStop = True
        Me.optNoneGroup.Text = "No Restriction"
        Me.optNoneGroup.UseVisualStyleBackColor = True
        '
        'lstUsers
        '
        Me.lstUsers.CheckBoxes = True
        Me.lstUsers.FullRowSelect = True
        Me.lstUsers.Location = New System.Drawing.Point(28, 81)
        Me.lstUsers.Margin = New System.Windows.Forms.Padding(4)
        Me.lstUsers.Name = "lstUsers"
        Me.lstUsers.Size = New System.Drawing.Size(398, 223)
        Me.lstUsers.SmallImageList = Me.SmallIconImageList
        Me.lstUsers.TabIndex = 10
        Me.lstUsers.UseCompatibleStateImageBehavior = False
        Me.lstUsers.View = System.Windows.Forms.View.Details
        '
        'SmallIconImageList
        '
        Me.SmallIconImageList.ImageStream = CType(resources.GetObject("SmallIconImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.SmallIconImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.SmallIconImageList.Images.SetKeyName(0, "Man.gif")
        Me.SmallIconImageList.Images.SetKeyName(1, "Group.gif")
        '
        'optGrandGroup
        '
        Me.optGrandGroup.AutoSize = True
        Me.optGrandGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optGrandGroup.Location = New System.Drawing.Point(28, 50)
        Me.optGrandGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optGrandGroup.Name = "optGrandGroup"
        Me.optGrandGroup.Size = New System.Drawing.Size(57, 21)
        Me.optGrandGroup.TabIndex = 8
        Me.optGrandGroup.Text = "Allow"
        Me.optGrandGroup.UseVisualStyleBackColor = True
        '
        'optDeniedGroup
        '
        Me.optDeniedGroup.AutoSize = True
        Me.optDeniedGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optDeniedGroup.Location = New System.Drawing.Point(115, 50)
        Me.optDeniedGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optDeniedGroup.Name = "optDeniedGroup"
        Me.optDeniedGroup.Size = New System.Drawing.Size(55, 21)
        Me.optDeniedGroup.TabIndex = 9
        Me.optDeniedGroup.Text = "Deny"
        Me.optDeniedGroup.UseVisualStyleBackColor = True
        '
        'errP
        '
        Me.errP.ContainerControl = Me
        '
        'GroupTabControl
        '
        Me.GroupTabControl.Controls.Add(Me.TabPage1)
        Me.GroupTabControl.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.GroupTabControl.Location = New System.Drawing.Point(3, 2)
        Me.GroupTabControl.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupTabControl.Name = "GroupTabControl"
        Me.GroupTabControl.SelectedIndex = 0
        Me.GroupTabControl.Size = New System.Drawing.Size(599, 440)
        Me.GroupTabControl.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.chkBlockFiles)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.lblCaption)
        Me.TabPage1.Controls.Add(Me.txtGroupName)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Size = New System.Drawing.Size(591, 412)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Group"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(159, 381)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(421, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "(By enabling this option, Group members cannot send file to any other member.)"
        '
        'chkBlockFiles
        '
        Me.chkBlockFiles.AutoSize = True
        Me.chkBlockFiles.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBlockFiles.Location = New System.Drawing.Point(25, 378)
        Me.chkBlockFiles.Margin = New System.Windows.Forms.Padding(4)
        Me.chkBlockFiles.Name = "chkBlockFiles"
        Me.chkBlockFiles.Size = New System.Drawing.Size(137, 21)
        Me.chkBlockFiles.TabIndex = 8
        Me.chkBlockFiles.Text = "Block Sending Files"
        Me.chkBlockFiles.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(431, 450)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 80
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(524, 450)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 81
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmGroup
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(604, 482)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupTabControl)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGroup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Group"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupTabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtGroupName As System.Windows.Forms.TextBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lstUsers As System.Windows.Forms.ListView
    Friend WithEvents optDeniedGroup As System.Windows.Forms.RadioButton
    Friend WithEvents optGrandGroup As System.Windows.Forms.RadioButton
    Friend WithEvents errP As System.Windows.Forms.ErrorProvider
    Friend WithEvents SmallIconImageList As System.Windows.Forms.ImageList
    Friend WithEvents optNoneGroup As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupTabControl As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents chkBlockFiles As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
