<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangePassword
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
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.lblOkPassword = New OM.Common.RoundedLabel()
        Me.lblCancelPassword = New OM.Common.RoundedLabel()
        Me.txtConfirmPassword = New OM.Common.FlatRoundedTextBox()
        Me.lblConfirmPassword = New System.Windows.Forms.Label()
        Me.txtNewPassword = New OM.Common.FlatRoundedTextBox()
        Me.lblNewPassword = New System.Windows.Forms.Label()
        Me.txtOldPassword = New OM.Common.FlatRoundedTextBox()
        Me.lblOldPassword = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlCenter.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(323, 38)
        Me.lblTitle.Text = "Change Password - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(383, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(421, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(459, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(3, 3)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnlTitlebar.Size = New System.Drawing.Size(534, 38)
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.White
        Me.PnlCenter.Controls.Add(Me.lblOkPassword)
        Me.PnlCenter.Controls.Add(Me.lblCancelPassword)
        Me.PnlCenter.Controls.Add(Me.txtConfirmPassword)
        Me.PnlCenter.Controls.Add(Me.lblConfirmPassword)
        Me.PnlCenter.Controls.Add(Me.txtNewPassword)
        Me.PnlCenter.Controls.Add(Me.lblNewPassword)
        Me.PnlCenter.Controls.Add(Me.txtOldPassword)
        Me.PnlCenter.Controls.Add(Me.lblOldPassword)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(3, 41)
        Me.PnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(534, 226)
        Me.PnlCenter.TabIndex = 2
        '
        'lblOkPassword
        '
        Me.lblOkPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOkPassword.BackColor = System.Drawing.Color.Transparent
        Me.lblOkPassword.BorderColor = System.Drawing.Color.Transparent
        Me.lblOkPassword.BorderWidth = 0!
        Me.lblOkPassword.CornerRadius = 5
        Me.lblOkPassword.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOkPassword.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOkPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkPassword.ForeColor = System.Drawing.Color.White
        Me.lblOkPassword.Image = Nothing
        Me.lblOkPassword.Location = New System.Drawing.Point(251, 174)
        Me.lblOkPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOkPassword.Name = "lblOkPassword"
        Me.lblOkPassword.Size = New System.Drawing.Size(120, 38)
        Me.lblOkPassword.TabIndex = 42
        Me.lblOkPassword.Text = "Ok"
        Me.lblOkPassword.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelPassword
        '
        Me.lblCancelPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelPassword.BackColor = System.Drawing.Color.Transparent
        Me.lblCancelPassword.BorderColor = System.Drawing.Color.Transparent
        Me.lblCancelPassword.BorderWidth = 0!
        Me.lblCancelPassword.CornerRadius = 5
        Me.lblCancelPassword.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelPassword.FillColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.lblCancelPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelPassword.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblCancelPassword.Image = Nothing
        Me.lblCancelPassword.Location = New System.Drawing.Point(390, 174)
        Me.lblCancelPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCancelPassword.Name = "lblCancelPassword"
        Me.lblCancelPassword.Size = New System.Drawing.Size(120, 38)
        Me.lblCancelPassword.TabIndex = 43
        Me.lblCancelPassword.Text = "Cancel"
        Me.lblCancelPassword.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtConfirmPassword
        '
        Me.txtConfirmPassword.BackColor = System.Drawing.Color.White
        Me.txtConfirmPassword.FlatPasswordChar = "*"
        Me.txtConfirmPassword.Location = New System.Drawing.Point(195, 126)
        Me.txtConfirmPassword.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtConfirmPassword.Name = "txtConfirmPassword"
        Me.txtConfirmPassword.Padding = New System.Windows.Forms.Padding(2)
        Me.txtConfirmPassword.ReadOnly = False
        Me.txtConfirmPassword.ShowCloseIcon = False
        Me.txtConfirmPassword.ShowSearchIcon = False
        Me.txtConfirmPassword.Size = New System.Drawing.Size(315, 38)
        Me.txtConfirmPassword.TabIndex = 5
        Me.txtConfirmPassword.WaterMarkText = ""
        '
        'lblConfirmPassword
        '
        Me.lblConfirmPassword.AutoSize = True
        Me.lblConfirmPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmPassword.Location = New System.Drawing.Point(22, 132)
        Me.lblConfirmPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblConfirmPassword.Name = "lblConfirmPassword"
        Me.lblConfirmPassword.Size = New System.Drawing.Size(156, 25)
        Me.lblConfirmPassword.TabIndex = 4
        Me.lblConfirmPassword.Text = "Confirm Password"
        '
        'txtNewPassword
        '
        Me.txtNewPassword.BackColor = System.Drawing.Color.White
        Me.txtNewPassword.FlatPasswordChar = "*"
        Me.txtNewPassword.Location = New System.Drawing.Point(195, 72)
        Me.txtNewPassword.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtNewPassword.Name = "txtNewPassword"
        Me.txtNewPassword.Padding = New System.Windows.Forms.Padding(2)
        Me.txtNewPassword.ReadOnly = False
        Me.txtNewPassword.ShowCloseIcon = False
        Me.txtNewPassword.ShowSearchIcon = False
        Me.txtNewPassword.Size = New System.Drawing.Size(315, 38)
        Me.txtNewPassword.TabIndex = 3
        Me.txtNewPassword.WaterMarkText = ""
        '
        'lblNewPassword
        '
        Me.lblNewPassword.AutoSize = True
        Me.lblNewPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPassword.Location = New System.Drawing.Point(22, 78)
        Me.lblNewPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNewPassword.Name = "lblNewPassword"
        Me.lblNewPassword.Size = New System.Drawing.Size(127, 25)
        Me.lblNewPassword.TabIndex = 2
        Me.lblNewPassword.Text = "New Password"
        '
        'txtOldPassword
        '
        Me.txtOldPassword.BackColor = System.Drawing.Color.White
        Me.txtOldPassword.FlatPasswordChar = "*"
        Me.txtOldPassword.Location = New System.Drawing.Point(195, 18)
        Me.txtOldPassword.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtOldPassword.Name = "txtOldPassword"
        Me.txtOldPassword.Padding = New System.Windows.Forms.Padding(2)
        Me.txtOldPassword.ReadOnly = False
        Me.txtOldPassword.ShowCloseIcon = False
        Me.txtOldPassword.ShowSearchIcon = False
        Me.txtOldPassword.Size = New System.Drawing.Size(315, 38)
        Me.txtOldPassword.TabIndex = 1
        Me.txtOldPassword.WaterMarkText = ""
        '
        'lblOldPassword
        '
        Me.lblOldPassword.AutoSize = True
        Me.lblOldPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOldPassword.Location = New System.Drawing.Point(22, 25)
        Me.lblOldPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOldPassword.Name = "lblOldPassword"
        Me.lblOldPassword.Size = New System.Drawing.Size(121, 25)
        Me.lblOldPassword.TabIndex = 0
        Me.lblOldPassword.Text = "Old Password"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(180, 165)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(0, 0)
        Me.TableLayoutPanel1.TabIndex = 44
        Me.TableLayoutPanel1.Visible = False
        '
        'ChangePassword
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(540, 270)
        Me.Controls.Add(Me.PnlCenter)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChangePassword"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ChangePassword"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlCenter.ResumeLayout(False)
        Me.PnlCenter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents txtConfirmPassword As OM.Common.FlatRoundedTextBox
    Friend WithEvents lblConfirmPassword As System.Windows.Forms.Label
    Friend WithEvents txtNewPassword As OM.Common.FlatRoundedTextBox
    Friend WithEvents lblNewPassword As System.Windows.Forms.Label
    Friend WithEvents txtOldPassword As OM.Common.FlatRoundedTextBox
    Friend WithEvents lblOldPassword As System.Windows.Forms.Label
    Friend WithEvents lblOkPassword As OM.Common.RoundedLabel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblCancelPassword As OM.Common.RoundedLabel
End Class
