<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HideUsers
    Inherits OM.Plugin.frmBorder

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
        Me.pnlHideuser = New System.Windows.Forms.Panel
        Me.cboHideUser = New OM.Common.FlatDropDown
        Me.lblHideUser = New System.Windows.Forms.Label
        Me.pnlCenter = New System.Windows.Forms.Panel
        Me.PnlHideGroup = New System.Windows.Forms.Panel
        Me.cboHideGroups = New OM.Common.FlatDropDown
        Me.Label1 = New System.Windows.Forms.Label
        Me.Pnlbutton = New System.Windows.Forms.Panel
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.lblOkHideGroup = New System.Windows.Forms.Label
        Me.lblCancelHideGroup = New System.Windows.Forms.Label
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlHideuser.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.PnlHideGroup.SuspendLayout()
        Me.Pnlbutton.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(176, 25)
        Me.lblTitle.Text = "Filter Users - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(216, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(241, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        Me.lblOMicon.Visible = False
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(266, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(316, 25)
        '
        'pnlHideuser
        '
        Me.pnlHideuser.BackColor = System.Drawing.Color.White
        Me.pnlHideuser.Controls.Add(Me.cboHideUser)
        Me.pnlHideuser.Controls.Add(Me.lblHideUser)
        Me.pnlHideuser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHideuser.Location = New System.Drawing.Point(5, 5)
        Me.pnlHideuser.Name = "pnlHideuser"
        Me.pnlHideuser.Size = New System.Drawing.Size(306, 37)
        Me.pnlHideuser.TabIndex = 5
        '
        'cboHideUser
        '
        Me.cboHideUser.BackColor = System.Drawing.Color.LightGray
        Me.cboHideUser.ComboBoxEnabled = True
        Me.cboHideUser.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboHideUser.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboHideUser.Location = New System.Drawing.Point(155, 6)
        Me.cboHideUser.Name = "cboHideUser"
        Me.cboHideUser.Padding = New System.Windows.Forms.Padding(1)
        Me.cboHideUser.Size = New System.Drawing.Size(138, 25)
        Me.cboHideUser.TabIndex = 3
        '
        'lblHideUser
        '
        Me.lblHideUser.AutoEllipsis = True
        Me.lblHideUser.Location = New System.Drawing.Point(12, 11)
        Me.lblHideUser.Name = "lblHideUser"
        Me.lblHideUser.Size = New System.Drawing.Size(146, 18)
        Me.lblHideUser.TabIndex = 0
        Me.lblHideUser.Text = "Specify the User name:"
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.PnlHideGroup)
        Me.pnlCenter.Controls.Add(Me.pnlHideuser)
        Me.pnlCenter.Controls.Add(Me.Pnlbutton)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(2, 25)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Padding = New System.Windows.Forms.Padding(5)
        Me.pnlCenter.Size = New System.Drawing.Size(316, 73)
        Me.pnlCenter.TabIndex = 5
        '
        'PnlHideGroup
        '
        Me.PnlHideGroup.BackColor = System.Drawing.Color.White
        Me.PnlHideGroup.Controls.Add(Me.cboHideGroups)
        Me.PnlHideGroup.Controls.Add(Me.Label1)
        Me.PnlHideGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlHideGroup.Location = New System.Drawing.Point(5, 5)
        Me.PnlHideGroup.Name = "PnlHideGroup"
        Me.PnlHideGroup.Size = New System.Drawing.Size(306, 37)
        Me.PnlHideGroup.TabIndex = 7
        '
        'cboHideGroups
        '
        Me.cboHideGroups.BackColor = System.Drawing.Color.LightGray
        Me.cboHideGroups.ComboBoxEnabled = True
        Me.cboHideGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboHideGroups.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboHideGroups.Location = New System.Drawing.Point(155, 6)
        Me.cboHideGroups.Name = "cboHideGroups"
        Me.cboHideGroups.Padding = New System.Windows.Forms.Padding(1)
        Me.cboHideGroups.Size = New System.Drawing.Size(138, 25)
        Me.cboHideGroups.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoEllipsis = True
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(150, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Specify the Department name:"
        '
        'Pnlbutton
        '
        Me.Pnlbutton.BackColor = System.Drawing.Color.White
        Me.Pnlbutton.Controls.Add(Me.TableLayoutPanel1)
        Me.Pnlbutton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Pnlbutton.Location = New System.Drawing.Point(5, 42)
        Me.Pnlbutton.Name = "Pnlbutton"
        Me.Pnlbutton.Padding = New System.Windows.Forms.Padding(5)
        Me.Pnlbutton.Size = New System.Drawing.Size(306, 26)
        Me.Pnlbutton.TabIndex = 6
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOkHideGroup, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelHideGroup, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(195, 6)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(108, 21)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblOkHideGroup
        '
        Me.lblOkHideGroup.AutoSize = True
        Me.lblOkHideGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOkHideGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkHideGroup.ForeColor = System.Drawing.Color.White
        Me.lblOkHideGroup.Location = New System.Drawing.Point(3, 0)
        Me.lblOkHideGroup.Name = "lblOkHideGroup"
        Me.lblOkHideGroup.Padding = New System.Windows.Forms.Padding(8, 2, 8, 2)
        Me.lblOkHideGroup.Size = New System.Drawing.Size(40, 21)
        Me.lblOkHideGroup.TabIndex = 42
        Me.lblOkHideGroup.Text = "Ok"
        Me.lblOkHideGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelHideGroup
        '
        Me.lblCancelHideGroup.AutoSize = True
        Me.lblCancelHideGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelHideGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelHideGroup.Location = New System.Drawing.Point(49, 0)
        Me.lblCancelHideGroup.Name = "lblCancelHideGroup"
        Me.lblCancelHideGroup.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.lblCancelHideGroup.Size = New System.Drawing.Size(56, 21)
        Me.lblCancelHideGroup.TabIndex = 43
        Me.lblCancelHideGroup.Text = "Cancel"
        Me.lblCancelHideGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'HideUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(320, 100)
        Me.Controls.Add(Me.pnlCenter)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "HideUsers"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.ShowInTaskbar = False
        Me.Text = "FilterUsers"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlHideuser.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.PnlHideGroup.ResumeLayout(False)
        Me.PnlHideGroup.PerformLayout()
        Me.Pnlbutton.ResumeLayout(False)
        Me.Pnlbutton.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlHideuser As System.Windows.Forms.Panel
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents cboHideUser As OM.Common.FlatDropDown
    Friend WithEvents lblHideUser As System.Windows.Forms.Label
    Friend WithEvents Pnlbutton As System.Windows.Forms.Panel
    Friend WithEvents PnlHideGroup As System.Windows.Forms.Panel
    Friend WithEvents cboHideGroups As OM.Common.FlatDropDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblCancelHideGroup As System.Windows.Forms.Label
    Friend WithEvents lblOkHideGroup As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
End Class
