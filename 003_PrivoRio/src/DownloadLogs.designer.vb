<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DownloadLogs
    Inherits OM.Plugin.frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DownloadLogs))
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlProgress = New System.Windows.Forms.Panel()
        Me.pbarDownloadLogs = New System.Windows.Forms.ProgressBar()
        Me.lblProgressTitle = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancel = New OM.Common.RoundedLabel()
        Me.lblDownload = New OM.Common.RoundedLabel()
        Me.lblOk = New OM.Common.RoundedLabel()
        Me.pnlDaysSelection = New System.Windows.Forms.Panel()
        Me.cboMonth = New OM.Common.Roundedcombobox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.pnlProgress.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlDaysSelection.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(289, 38)
        Me.lblTitle.Text = "Download History From Server - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(349, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(387, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.download1
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(425, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(3, 3)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnlTitlebar.Size = New System.Drawing.Size(500, 38)
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.White
        Me.pnlMain.Controls.Add(Me.pnlProgress)
        Me.pnlMain.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlMain.Controls.Add(Me.pnlDaysSelection)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(3, 41)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(500, 121)
        Me.pnlMain.TabIndex = 3
        '
        'pnlProgress
        '
        Me.pnlProgress.BackColor = System.Drawing.Color.White
        Me.pnlProgress.Controls.Add(Me.pbarDownloadLogs)
        Me.pnlProgress.Controls.Add(Me.lblProgressTitle)
        Me.pnlProgress.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlProgress.Location = New System.Drawing.Point(0, 63)
        Me.pnlProgress.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(500, 60)
        Me.pnlProgress.TabIndex = 47
        Me.pnlProgress.Visible = False
        '
        'pbarDownloadLogs
        '
        Me.pbarDownloadLogs.BackColor = System.Drawing.Color.White
        Me.pbarDownloadLogs.Location = New System.Drawing.Point(20, 38)
        Me.pbarDownloadLogs.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pbarDownloadLogs.Name = "pbarDownloadLogs"
        Me.pbarDownloadLogs.Size = New System.Drawing.Size(458, 15)
        Me.pbarDownloadLogs.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarDownloadLogs.TabIndex = 29
        Me.pbarDownloadLogs.Visible = False
        '
        'lblProgressTitle
        '
        Me.lblProgressTitle.AutoSize = True
        Me.lblProgressTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressTitle.Location = New System.Drawing.Point(15, 10)
        Me.lblProgressTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblProgressTitle.Name = "lblProgressTitle"
        Me.lblProgressTitle.Size = New System.Drawing.Size(174, 25)
        Me.lblProgressTitle.TabIndex = 1
        Me.lblProgressTitle.Text = "Logs Downloading..."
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
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblDownload, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOk, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(81, 68)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(411, 49)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblCancel
        '
        Me.lblCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancel.BackColor = System.Drawing.Color.Transparent
        Me.lblCancel.BorderColor = System.Drawing.Color.Transparent
        Me.lblCancel.BorderWidth = 0!
        Me.lblCancel.CornerRadius = 5
        Me.lblCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancel.FillColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.lblCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblCancel.Image = Nothing
        Me.lblCancel.Location = New System.Drawing.Point(168, 10)
        Me.lblCancel.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Size = New System.Drawing.Size(120, 39)
        Me.lblCancel.TabIndex = 43
        Me.lblCancel.Text = "Cancel"
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCancel.Visible = False
        '
        'lblDownload
        '
        Me.lblDownload.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDownload.BackColor = System.Drawing.Color.Transparent
        Me.lblDownload.BorderColor = System.Drawing.Color.Transparent
        Me.lblDownload.BorderWidth = 0!
        Me.lblDownload.CornerRadius = 5
        Me.lblDownload.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDownload.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblDownload.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDownload.ForeColor = System.Drawing.Color.White
        Me.lblDownload.Image = Nothing
        Me.lblDownload.Location = New System.Drawing.Point(6, 10)
        Me.lblDownload.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDownload.Name = "lblDownload"
        Me.lblDownload.Size = New System.Drawing.Size(150, 39)
        Me.lblDownload.TabIndex = 42
        Me.lblDownload.Text = "Download"
        Me.lblDownload.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOk
        '
        Me.lblOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOk.BackColor = System.Drawing.Color.Transparent
        Me.lblOk.BorderColor = System.Drawing.Color.Transparent
        Me.lblOk.BorderWidth = 0!
        Me.lblOk.CornerRadius = 16
        Me.lblOk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOk.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOk.ForeColor = System.Drawing.Color.White
        Me.lblOk.Image = Nothing
        Me.lblOk.Location = New System.Drawing.Point(300, 0)
        Me.lblOk.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Size = New System.Drawing.Size(105, 49)
        Me.lblOk.TabIndex = 46
        Me.lblOk.Text = "Ok"
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblOk.Visible = False
        '
        'pnlDaysSelection
        '
        Me.pnlDaysSelection.BackColor = System.Drawing.Color.White
        Me.pnlDaysSelection.Controls.Add(Me.cboMonth)
        Me.pnlDaysSelection.Controls.Add(Me.lblDays)
        Me.pnlDaysSelection.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDaysSelection.Location = New System.Drawing.Point(0, 0)
        Me.pnlDaysSelection.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlDaysSelection.Name = "pnlDaysSelection"
        Me.pnlDaysSelection.Size = New System.Drawing.Size(500, 63)
        Me.pnlDaysSelection.TabIndex = 46
        '
        'cboMonth
        '
        Me.cboMonth.BackColor = System.Drawing.Color.Transparent
        Me.cboMonth.ComboBoxEnabled = True
        Me.cboMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMonth.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboMonth.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboMonth.Location = New System.Drawing.Point(72, 12)
        Me.cboMonth.Margin = New System.Windows.Forms.Padding(0)
        Me.cboMonth.Name = "cboMonth"
        Me.cboMonth.Size = New System.Drawing.Size(405, 39)
        Me.cboMonth.TabIndex = 45
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.Location = New System.Drawing.Point(15, 19)
        Me.lblDays.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(51, 25)
        Me.lblDays.TabIndex = 0
        Me.lblDays.Text = "Days"
        '
        'DownloadLogs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(506, 165)
        Me.Controls.Add(Me.pnlMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.Name = "DownloadLogs"
        Me.Padding = New System.Windows.Forms.Padding(3, 3, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Download Logs"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlMain, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlProgress.ResumeLayout(False)
        Me.pnlProgress.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.pnlDaysSelection.ResumeLayout(False)
        Me.pnlDaysSelection.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblDownload As OM.Common.RoundedLabel
    Friend WithEvents lblCancel As OM.Common.RoundedLabel
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents cboMonth As OM.Common.Roundedcombobox
    Friend WithEvents lblOk As OM.Common.RoundedLabel
    Friend WithEvents pnlDaysSelection As System.Windows.Forms.Panel
    Friend WithEvents pnlProgress As Panel
    Friend WithEvents lblProgressTitle As Label
    Friend WithEvents pbarDownloadLogs As ProgressBar
End Class
