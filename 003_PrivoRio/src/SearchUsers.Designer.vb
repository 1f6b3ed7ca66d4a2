<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SearchUsers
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
        Me.pnltop = New System.Windows.Forms.Panel()
        Me.lblusers = New System.Windows.Forms.Label()
        Me.lblclose = New System.Windows.Forms.Label()
        Me.lblback = New System.Windows.Forms.Label()
        Me.pnlcenter = New System.Windows.Forms.Panel()
        Me.pnlcenter1 = New System.Windows.Forms.Panel()
        Me.lblChatGroups = New System.Windows.Forms.Label()
        Me.lblgroups = New System.Windows.Forms.Label()
        Me.lbluserss = New System.Windows.Forms.Label()
        Me.dgvusers = New System.Windows.Forms.DataGridView()
        Me.pnltop2 = New System.Windows.Forms.Panel()
        Me.pnlsearch = New System.Windows.Forms.Panel()
        Me.txtSearchUsers = New PrivoRio.FlatTextBox()
        Me.pnltop.SuspendLayout()
        Me.pnlcenter.SuspendLayout()
        Me.pnlcenter1.SuspendLayout()
        CType(Me.dgvusers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnltop2.SuspendLayout()
        Me.pnlsearch.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnltop
        '
        Me.pnltop.Controls.Add(Me.lblusers)
        Me.pnltop.Controls.Add(Me.lblclose)
        Me.pnltop.Controls.Add(Me.lblback)
        Me.pnltop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnltop.Location = New System.Drawing.Point(2, 2)
        Me.pnltop.Name = "pnltop"
        Me.pnltop.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnltop.Size = New System.Drawing.Size(206, 33)
        Me.pnltop.TabIndex = 0
        '
        'lblusers
        '
        Me.lblusers.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblusers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblusers.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblusers.Location = New System.Drawing.Point(29, 0)
        Me.lblusers.Name = "lblusers"
        Me.lblusers.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.lblusers.Size = New System.Drawing.Size(148, 28)
        Me.lblusers.TabIndex = 2
        Me.lblusers.Text = "Options"
        Me.lblusers.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblclose
        '
        Me.lblclose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblclose.Image = My.Resources.closes
        Me.lblclose.Location = New System.Drawing.Point(177, 0)
        Me.lblclose.Name = "lblclose"
        Me.lblclose.Size = New System.Drawing.Size(29, 28)
        Me.lblclose.TabIndex = 1
        '
        'lblback
        '
        Me.lblback.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblback.Image = My.Resources.left_arrow11
        Me.lblback.Location = New System.Drawing.Point(0, 0)
        Me.lblback.Name = "lblback"
        Me.lblback.Size = New System.Drawing.Size(29, 28)
        Me.lblback.TabIndex = 0
        Me.lblback.Visible = False
        '
        'pnlcenter
        '
        Me.pnlcenter.Controls.Add(Me.pnlcenter1)
        Me.pnlcenter.Controls.Add(Me.dgvusers)
        Me.pnlcenter.Controls.Add(Me.pnltop2)
        Me.pnlcenter.Controls.Add(Me.pnltop)
        Me.pnlcenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcenter.Location = New System.Drawing.Point(0, 0)
        Me.pnlcenter.Name = "pnlcenter"
        Me.pnlcenter.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlcenter.Size = New System.Drawing.Size(210, 220)
        Me.pnlcenter.TabIndex = 1
        '
        'pnlcenter1
        '
        Me.pnlcenter1.Controls.Add(Me.lblChatGroups)
        Me.pnlcenter1.Controls.Add(Me.lblgroups)
        Me.pnlcenter1.Controls.Add(Me.lbluserss)
        Me.pnlcenter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcenter1.Location = New System.Drawing.Point(2, 69)
        Me.pnlcenter1.Name = "pnlcenter1"
        Me.pnlcenter1.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlcenter1.Size = New System.Drawing.Size(206, 149)
        Me.pnlcenter1.TabIndex = 1
        '
        'lblChatGroups
        '
        Me.lblChatGroups.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChatGroups.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblChatGroups.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatGroups.ForeColor = System.Drawing.Color.Black
        Me.lblChatGroups.Location = New System.Drawing.Point(2, 54)
        Me.lblChatGroups.Name = "lblChatGroups"
        Me.lblChatGroups.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.lblChatGroups.Size = New System.Drawing.Size(202, 26)
        Me.lblChatGroups.TabIndex = 5
        Me.lblChatGroups.Text = "Groups"
        '
        'lblgroups
        '
        Me.lblgroups.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblgroups.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblgroups.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblgroups.ForeColor = System.Drawing.Color.Black
        Me.lblgroups.Location = New System.Drawing.Point(2, 28)
        Me.lblgroups.Name = "lblgroups"
        Me.lblgroups.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.lblgroups.Size = New System.Drawing.Size(202, 26)
        Me.lblgroups.TabIndex = 4
        Me.lblgroups.Text = "Departments"
        '
        'lbluserss
        '
        Me.lbluserss.BackColor = System.Drawing.Color.White
        Me.lbluserss.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbluserss.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbluserss.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbluserss.ForeColor = System.Drawing.Color.Black
        Me.lbluserss.Location = New System.Drawing.Point(2, 2)
        Me.lbluserss.Name = "lbluserss"
        Me.lbluserss.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.lbluserss.Size = New System.Drawing.Size(202, 26)
        Me.lbluserss.TabIndex = 3
        Me.lbluserss.Text = "Users"
        '
        'dgvusers
        '
        Me.dgvusers.AllowUserToAddRows = False
        Me.dgvusers.AllowUserToDeleteRows = False
        Me.dgvusers.AllowUserToResizeColumns = False
        Me.dgvusers.AllowUserToResizeRows = False
        Me.dgvusers.BackgroundColor = System.Drawing.Color.White
        Me.dgvusers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvusers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvusers.ColumnHeadersVisible = False
        Me.dgvusers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvusers.GridColor = System.Drawing.Color.White
        Me.dgvusers.Location = New System.Drawing.Point(2, 69)
        Me.dgvusers.MultiSelect = False
        Me.dgvusers.Name = "dgvusers"
        Me.dgvusers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvusers.RowHeadersVisible = False
        Me.dgvusers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvusers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvusers.ShowCellErrors = False
        Me.dgvusers.ShowCellToolTips = False
        Me.dgvusers.ShowEditingIcon = False
        Me.dgvusers.ShowRowErrors = False
        Me.dgvusers.Size = New System.Drawing.Size(206, 149)
        Me.dgvusers.TabIndex = 31
        '
        'pnltop2
        '
        Me.pnltop2.Controls.Add(Me.pnlsearch)
        Me.pnltop2.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnltop2.Location = New System.Drawing.Point(2, 35)
        Me.pnltop2.Name = "pnltop2"
        Me.pnltop2.Padding = New System.Windows.Forms.Padding(2)
        Me.pnltop2.Size = New System.Drawing.Size(206, 34)
        Me.pnltop2.TabIndex = 1
        Me.pnltop2.Visible = False
        '
        'pnlsearch
        '
        Me.pnlsearch.Controls.Add(Me.txtSearchUsers)
        Me.pnlsearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlsearch.Location = New System.Drawing.Point(2, 2)
        Me.pnlsearch.Name = "pnlsearch"
        Me.pnlsearch.Size = New System.Drawing.Size(202, 30)
        Me.pnlsearch.TabIndex = 0
        '
        'txtSearchUsers
        '
        Me.txtSearchUsers.AutoSize = True
        Me.txtSearchUsers.BackColor = System.Drawing.Color.White
        Me.txtSearchUsers.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSearchUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchUsers.ForeColor = System.Drawing.Color.Black
        Me.txtSearchUsers.Location = New System.Drawing.Point(2, 3)
        Me.txtSearchUsers.Margin = New System.Windows.Forms.Padding(0)
        Me.txtSearchUsers.Name = "txtSearchUsers"
        Me.txtSearchUsers.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearchUsers.ReadOnly = False
        Me.txtSearchUsers.Size = New System.Drawing.Size(195, 22)
        Me.txtSearchUsers.TabIndex = 30
        Me.txtSearchUsers.WaterMarkText = "Search Members"
        '
        'SearchUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(210, 220)
        Me.Controls.Add(Me.pnlcenter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "SearchUsers"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "SearchUsers"
        Me.pnltop.ResumeLayout(False)
        Me.pnlcenter.ResumeLayout(False)
        Me.pnlcenter1.ResumeLayout(False)
        CType(Me.dgvusers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnltop2.ResumeLayout(False)
        Me.pnlsearch.ResumeLayout(False)
        Me.pnlsearch.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnltop As System.Windows.Forms.Panel
    Friend WithEvents lblback As System.Windows.Forms.Label
    Friend WithEvents lblusers As System.Windows.Forms.Label
    Friend WithEvents lblclose As System.Windows.Forms.Label
    Friend WithEvents pnlcenter As System.Windows.Forms.Panel
    Friend WithEvents pnlcenter1 As System.Windows.Forms.Panel
    Friend WithEvents pnltop2 As System.Windows.Forms.Panel
    Friend WithEvents pnlsearch As System.Windows.Forms.Panel
    Friend WithEvents txtSearchUsers As PrivoRio.FlatTextBox
    Friend WithEvents dgvusers As System.Windows.Forms.DataGridView
    Friend WithEvents lbluserss As System.Windows.Forms.Label
    Friend WithEvents lblgroups As System.Windows.Forms.Label
    Friend WithEvents lblChatGroups As System.Windows.Forms.Label
End Class
