<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateVersion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateVersion))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lnkWhatsNewClient = New System.Windows.Forms.LinkLabel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblYes = New System.Windows.Forms.Label()
        Me.lblOk = New System.Windows.Forms.Label()
        Me.lblNo = New System.Windows.Forms.Label()
        Me.lblUpdate = New System.Windows.Forms.Label()
        Me.pnlTitlebar.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = CType(Me, OM.Plugin.frmBorder)
        Me.lblTitle.Size = New System.Drawing.Size(223, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(263, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(288, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(313, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(363, 25)
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.lnkWhatsNewClient)
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Controls.Add(Me.lblUpdate)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(2, 25)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(363, 104)
        Me.Panel1.TabIndex = 2
        '
        'lnkWhatsNewClient
        '
        Me.lnkWhatsNewClient.AutoSize = True
        Me.lnkWhatsNewClient.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkWhatsNewClient.Location = New System.Drawing.Point(12, 81)
        Me.lnkWhatsNewClient.Name = "lnkWhatsNewClient"
        Me.lnkWhatsNewClient.Size = New System.Drawing.Size(63, 13)
        Me.lnkWhatsNewClient.TabIndex = 130
        Me.lnkWhatsNewClient.TabStop = True
        Me.lnkWhatsNewClient.Text = "What's new"
        Me.lnkWhatsNewClient.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblYes, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOk, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblNo, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(60, 78)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(303, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblYes
        '
        Me.lblYes.AutoSize = True
        Me.lblYes.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblYes.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblYes.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblYes.ForeColor = System.Drawing.Color.White
        Me.lblYes.Image = My.Resources.Resources.admin_shield_20
        Me.lblYes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblYes.Location = New System.Drawing.Point(3, 0)
        Me.lblYes.Name = "lblYes"
        Me.lblYes.Padding = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.lblYes.Size = New System.Drawing.Size(63, 23)
        Me.lblYes.TabIndex = 40
        Me.lblYes.Text = "      Yes"
        Me.lblYes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOk
        '
        Me.lblOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOk.AutoSize = True
        Me.lblOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblOk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOk.Location = New System.Drawing.Point(260, 0)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOk.Size = New System.Drawing.Size(40, 23)
        Me.lblOk.TabIndex = 42
        Me.lblOk.Text = "Ok"
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblOk.Visible = False
        '
        'lblNo
        '
        Me.lblNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNo.AutoSize = True
        Me.lblNo.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblNo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNo.Location = New System.Drawing.Point(72, 0)
        Me.lblNo.Name = "lblNo"
        Me.lblNo.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblNo.Size = New System.Drawing.Size(182, 23)
        Me.lblNo.TabIndex = 41
        Me.lblNo.Text = "Not Now, Update on restart"
        Me.lblNo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblUpdate
        '
        Me.lblUpdate.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpdate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblUpdate.Location = New System.Drawing.Point(12, 20)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(283, 41)
        Me.lblUpdate.TabIndex = 0
        Me.lblUpdate.Text = "New update 8.0.14 available. Do you want to upgrade now?"
        '
        'UpdateVersion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(367, 131)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "UpdateVersion"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "UpdateVersion"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.Panel1, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblUpdate As System.Windows.Forms.Label
    Friend WithEvents lblNo As System.Windows.Forms.Label
    Friend WithEvents lblYes As System.Windows.Forms.Label
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lnkWhatsNewClient As System.Windows.Forms.LinkLabel
End Class
