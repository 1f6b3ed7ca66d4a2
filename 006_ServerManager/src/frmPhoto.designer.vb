<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPhoto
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
        Me.pnlPhotoright = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblPreView = New System.Windows.Forms.Label
        Me.pctPhoto = New System.Windows.Forms.PictureBox
        Me.pnlPhotoleft = New System.Windows.Forms.Panel
        Me.pnlPhoto = New System.Windows.Forms.Panel
        Me.lblResize = New System.Windows.Forms.Label
        Me.lblSelector = New System.Windows.Forms.Label
        Me.picSelectPhoto = New System.Windows.Forms.PictureBox
        Me.pnlPhotocenter = New System.Windows.Forms.Panel
        Me.pnlPhotoright.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPhotoleft.SuspendLayout()
        Me.pnlPhoto.SuspendLayout()
        CType(Me.picSelectPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPhotocenter.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlPhotoright
        '
        Me.pnlPhotoright.BackColor = System.Drawing.SystemColors.Control
        Me.pnlPhotoright.Controls.Add(Me.btnCancel)
        Me.pnlPhotoright.Controls.Add(Me.btnOK)
        Me.pnlPhotoright.Controls.Add(Me.lblPreView)
        Me.pnlPhotoright.Controls.Add(Me.pctPhoto)
        Me.pnlPhotoright.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlPhotoright.Location = New System.Drawing.Point(269, 0)
        Me.pnlPhotoright.Name = "pnlPhotoright"
        Me.pnlPhotoright.Size = New System.Drawing.Size(183, 281)
        Me.pnlPhotoright.TabIndex = 3
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(103, 211)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 85
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(6, 211)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 84
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblPreView
        '
        Me.lblPreView.AutoSize = True
        Me.lblPreView.Location = New System.Drawing.Point(20, 28)
        Me.lblPreView.Name = "lblPreView"
        Me.lblPreView.Size = New System.Drawing.Size(48, 15)
        Me.lblPreView.TabIndex = 13
        Me.lblPreView.Text = "Preview"
        Me.lblPreView.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pctPhoto
        '
        Me.pctPhoto.BackColor = System.Drawing.Color.White
        Me.pctPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pctPhoto.Location = New System.Drawing.Point(23, 57)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(120, 120)
        Me.pctPhoto.TabIndex = 12
        Me.pctPhoto.TabStop = False
        '
        'pnlPhotoleft
        '
        Me.pnlPhotoleft.Controls.Add(Me.pnlPhoto)
        Me.pnlPhotoleft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhotoleft.Location = New System.Drawing.Point(0, 0)
        Me.pnlPhotoleft.Name = "pnlPhotoleft"
        Me.pnlPhotoleft.Size = New System.Drawing.Size(269, 281)
        Me.pnlPhotoleft.TabIndex = 4
        '
        'pnlPhoto
        '
        Me.pnlPhoto.BackColor = System.Drawing.Color.White
        Me.pnlPhoto.Controls.Add(Me.lblResize)
        Me.pnlPhoto.Controls.Add(Me.lblSelector)
        Me.pnlPhoto.Controls.Add(Me.picSelectPhoto)
        Me.pnlPhoto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhoto.Location = New System.Drawing.Point(0, 0)
        Me.pnlPhoto.Name = "pnlPhoto"
        Me.pnlPhoto.Size = New System.Drawing.Size(269, 281)
        Me.pnlPhoto.TabIndex = 3
        '
        'lblResize
        '
        Me.lblResize.AllowDrop = True
        Me.lblResize.BackColor = System.Drawing.Color.White
        Me.lblResize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblResize.Location = New System.Drawing.Point(186, 176)
        Me.lblResize.Name = "lblResize"
        Me.lblResize.Size = New System.Drawing.Size(10, 10)
        Me.lblResize.TabIndex = 7
        '
        'lblSelector
        '
        Me.lblSelector.AllowDrop = True
        Me.lblSelector.BackColor = System.Drawing.Color.Transparent
        Me.lblSelector.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSelector.Location = New System.Drawing.Point(76, 69)
        Me.lblSelector.MinimumSize = New System.Drawing.Size(44, 44)
        Me.lblSelector.Name = "lblSelector"
        Me.lblSelector.Size = New System.Drawing.Size(120, 120)
        Me.lblSelector.TabIndex = 5
        '
        'picSelectPhoto
        '
        Me.picSelectPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picSelectPhoto.Location = New System.Drawing.Point(0, 0)
        Me.picSelectPhoto.Name = "picSelectPhoto"
        Me.picSelectPhoto.Size = New System.Drawing.Size(18, 18)
        Me.picSelectPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSelectPhoto.TabIndex = 4
        Me.picSelectPhoto.TabStop = False
        '
        'pnlPhotocenter
        '
        Me.pnlPhotocenter.Controls.Add(Me.pnlPhotoleft)
        Me.pnlPhotocenter.Controls.Add(Me.pnlPhotoright)
        Me.pnlPhotocenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhotocenter.Location = New System.Drawing.Point(6, 6)
        Me.pnlPhotocenter.Name = "pnlPhotocenter"
        Me.pnlPhotocenter.Size = New System.Drawing.Size(452, 281)
        Me.pnlPhotocenter.TabIndex = 4
        '
        'frmPhoto
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(464, 293)
        Me.Controls.Add(Me.pnlPhotocenter)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPhoto"
        Me.Padding = New System.Windows.Forms.Padding(6)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "User Photo"
        Me.pnlPhotoright.ResumeLayout(False)
        Me.pnlPhotoright.PerformLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPhotoleft.ResumeLayout(False)
        Me.pnlPhoto.ResumeLayout(False)
        Me.pnlPhoto.PerformLayout()
        CType(Me.picSelectPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPhotocenter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlPhotocenter As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoright As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoleft As System.Windows.Forms.Panel
    Friend WithEvents pnlPhoto As System.Windows.Forms.Panel
    Friend WithEvents lblResize As System.Windows.Forms.Label
    Friend WithEvents lblSelector As System.Windows.Forms.Label
    Friend WithEvents picSelectPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents pctPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents lblPreView As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
