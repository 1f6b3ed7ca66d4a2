<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PluginBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.pnlConfiguration = New System.Windows.Forms.Panel()
        Me.btnConfiguration = New System.Windows.Forms.Button()
        Me.pnlDisable = New System.Windows.Forms.Panel()
        Me.btnDisable = New System.Windows.Forms.Button()
        Me.pnlEnable = New System.Windows.Forms.Panel()
        Me.btnEnable = New System.Windows.Forms.Button()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lnkURL = New System.Windows.Forms.LinkLabel()
        Me.pnlButtons.SuspendLayout()
        Me.pnlConfiguration.SuspendLayout()
        Me.pnlDisable.SuspendLayout()
        Me.pnlEnable.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.White
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(48, 10)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(344, 22)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Output Desk"
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.White
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDescription.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(48, 32)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(344, 13)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Answer your customers in real-time and make them happyAnswer your customers in re" & _
    "al-time and make them happy"
        '
        'pnlButtons
        '
        Me.pnlButtons.BackColor = System.Drawing.Color.White
        Me.pnlButtons.Controls.Add(Me.pnlConfiguration)
        Me.pnlButtons.Controls.Add(Me.pnlDisable)
        Me.pnlButtons.Controls.Add(Me.pnlEnable)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlButtons.Location = New System.Drawing.Point(392, 10)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(260, 83)
        Me.pnlButtons.TabIndex = 3
        '
        'pnlConfiguration
        '
        Me.pnlConfiguration.Controls.Add(Me.btnConfiguration)
        Me.pnlConfiguration.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlConfiguration.Location = New System.Drawing.Point(5, 0)
        Me.pnlConfiguration.Name = "pnlConfiguration"
        Me.pnlConfiguration.Size = New System.Drawing.Size(85, 83)
        Me.pnlConfiguration.TabIndex = 5
        '
        'btnConfiguration
        '
        Me.btnConfiguration.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConfiguration.Location = New System.Drawing.Point(0, 12)
        Me.btnConfiguration.Name = "btnConfiguration"
        Me.btnConfiguration.Size = New System.Drawing.Size(75, 23)
        Me.btnConfiguration.TabIndex = 2
        Me.btnConfiguration.Text = "Config"
        Me.btnConfiguration.UseVisualStyleBackColor = True
        '
        'pnlDisable
        '
        Me.pnlDisable.Controls.Add(Me.btnDisable)
        Me.pnlDisable.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlDisable.Location = New System.Drawing.Point(90, 0)
        Me.pnlDisable.Name = "pnlDisable"
        Me.pnlDisable.Size = New System.Drawing.Size(85, 83)
        Me.pnlDisable.TabIndex = 4
        '
        'btnDisable
        '
        Me.btnDisable.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDisable.Location = New System.Drawing.Point(0, 12)
        Me.btnDisable.Name = "btnDisable"
        Me.btnDisable.Size = New System.Drawing.Size(75, 23)
        Me.btnDisable.TabIndex = 1
        Me.btnDisable.Text = "Disable"
        Me.btnDisable.UseVisualStyleBackColor = True
        '
        'pnlEnable
        '
        Me.pnlEnable.Controls.Add(Me.btnEnable)
        Me.pnlEnable.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlEnable.Location = New System.Drawing.Point(175, 0)
        Me.pnlEnable.Name = "pnlEnable"
        Me.pnlEnable.Size = New System.Drawing.Size(85, 83)
        Me.pnlEnable.TabIndex = 3
        '
        'btnEnable
        '
        Me.btnEnable.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEnable.Location = New System.Drawing.Point(0, 12)
        Me.btnEnable.Name = "btnEnable"
        Me.btnEnable.Size = New System.Drawing.Size(75, 23)
        Me.btnEnable.TabIndex = 0
        Me.btnEnable.Text = "Enable"
        Me.btnEnable.UseVisualStyleBackColor = True
        '
        'picLogo
        '
        Me.picLogo.BackColor = System.Drawing.Color.White
        Me.picLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picLogo.Dock = System.Windows.Forms.DockStyle.Left
        Me.picLogo.Image = Global.ServerManager.My.Resources.Resources.API_B
        Me.picLogo.ImageLocation = ""
        Me.picLogo.Location = New System.Drawing.Point(0, 10)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Padding = New System.Windows.Forms.Padding(7, 5, 0, 0)
        Me.picLogo.Size = New System.Drawing.Size(48, 83)
        Me.picLogo.TabIndex = 0
        Me.picLogo.TabStop = False
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.Gray
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 93)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(652, 1)
        Me.pnlBottom.TabIndex = 4
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(652, 10)
        Me.pnlTop.TabIndex = 5
        '
        'lnkURL
        '
        Me.lnkURL.Dock = System.Windows.Forms.DockStyle.Top
        Me.lnkURL.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lnkURL.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkURL.Location = New System.Drawing.Point(48, 45)
        Me.lnkURL.Name = "lnkURL"
        Me.lnkURL.Size = New System.Drawing.Size(344, 26)
        Me.lnkURL.TabIndex = 7
        Me.lnkURL.TabStop = True
        Me.lnkURL.Text = "LinkLabel1"
        '
        'PluginBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.lnkURL)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "PluginBox"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.Size = New System.Drawing.Size(652, 96)
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlConfiguration.ResumeLayout(False)
        Me.pnlDisable.ResumeLayout(False)
        Me.pnlEnable.ResumeLayout(False)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picLogo As PictureBox
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblDescription As Label
    Friend WithEvents pnlButtons As Panel
    Friend WithEvents btnConfiguration As Button
    Friend WithEvents btnDisable As Button
    Friend WithEvents btnEnable As Button
    Friend WithEvents pnlEnable As Panel
    Friend WithEvents pnlDisable As Panel
    Friend WithEvents pnlConfiguration As Panel
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents pnlTop As Panel
    Friend WithEvents lnkURL As LinkLabel
End Class
