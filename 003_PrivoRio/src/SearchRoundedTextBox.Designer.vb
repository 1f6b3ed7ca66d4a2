<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SearchRoundedTextBox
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
        TBox = New System.Windows.Forms.TextBox()
        TPanel = New System.Windows.Forms.Panel()
        lblSearch = New System.Windows.Forms.Label()
        lblClose = New System.Windows.Forms.Label()
        dgvUsers = New System.Windows.Forms.DataGridView()
        TPanel.SuspendLayout()
        CType(dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' TBox
        ' 
        TBox.BorderStyle = Windows.Forms.BorderStyle.None
        TBox.Dock = Windows.Forms.DockStyle.Fill
        TBox.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        TBox.Location = New System.Drawing.Point(33, 5)
        TBox.Margin = New Padding(4, 5, 4, 5)
        TBox.Name = "TBox"
        TBox.Size = New System.Drawing.Size(283, 24)
        TBox.TabIndex = 0
        TBox.Text = "test"
        ' 
        ' TPanel
        ' 
        TPanel.BackColor = System.Drawing.Color.White
        TPanel.Controls.Add(TBox)
        TPanel.Controls.Add(lblSearch)
        TPanel.Controls.Add(lblClose)
        TPanel.Dock = Windows.Forms.DockStyle.Fill
        TPanel.Location = New System.Drawing.Point(0, 0)
        TPanel.Margin = New Padding(4, 5, 4, 5)
        TPanel.Name = "TPanel"
        TPanel.Padding = New Padding(8, 5, 8, 5)
        TPanel.Size = New System.Drawing.Size(344, 38)
        TPanel.TabIndex = 1
        ' 
        ' lblSearch
        ' 
        lblSearch.Cursor = Windows.Forms.Cursors.Hand
        lblSearch.Dock = Windows.Forms.DockStyle.Left
        lblSearch.Image = My.Resources.Resources.search_icon_3
        lblSearch.Location = New System.Drawing.Point(8, 5)
        lblSearch.Margin = New Padding(4, 0, 4, 0)
        lblSearch.Name = "lblSearch"
        lblSearch.Padding = New Padding(0, 0, 4, 0)
        lblSearch.Size = New System.Drawing.Size(25, 28)
        lblSearch.TabIndex = 2
        lblSearch.Visible = False
        ' 
        ' lblClose
        ' 
        lblClose.Cursor = Windows.Forms.Cursors.Hand
        lblClose.Dock = Windows.Forms.DockStyle.Right
        lblClose.Image = My.Resources.Resources.closegc
        lblClose.Location = New System.Drawing.Point(316, 5)
        lblClose.Margin = New Padding(4, 0, 4, 0)
        lblClose.Name = "lblClose"
        lblClose.Size = New System.Drawing.Size(20, 28)
        lblClose.TabIndex = 1
        lblClose.Visible = False
        ' 
        ' dgvUsers
        ' 
        dgvUsers.AllowUserToAddRows = False
        dgvUsers.AllowUserToDeleteRows = False
        dgvUsers.AllowUserToResizeColumns = False
        dgvUsers.AllowUserToResizeRows = False
        dgvUsers.BackgroundColor = System.Drawing.Color.White
        dgvUsers.CellBorderStyle = Windows.Forms.DataGridViewCellBorderStyle.None
        dgvUsers.ColumnHeadersVisible = False
        dgvUsers.GridColor = System.Drawing.Color.White
        dgvUsers.Location = New System.Drawing.Point(56, -28)
        dgvUsers.MultiSelect = False
        dgvUsers.Name = "dgvUsers"
        dgvUsers.RowHeadersBorderStyle = Windows.Forms.DataGridViewHeaderBorderStyle.None
        dgvUsers.RowHeadersVisible = False
        dgvUsers.RowHeadersWidthSizeMode = Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        dgvUsers.ScrollBars = Windows.Forms.ScrollBars.Vertical
        dgvUsers.ShowCellErrors = False
        dgvUsers.ShowCellToolTips = False
        dgvUsers.ShowEditingIcon = False
        dgvUsers.ShowRowErrors = False
        dgvUsers.Size = New System.Drawing.Size(233, 95)
        dgvUsers.TabIndex = 20
        dgvUsers.Visible = False
        ' 
        ' SearchRoundedTextBox
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(9F, 20F)
        AutoScaleMode = Windows.Forms.AutoScaleMode.Font
        BackColor = System.Drawing.Color.White
        Controls.Add(TPanel)
        Controls.Add(dgvUsers)
        Margin = New Padding(4, 5, 4, 5)
        Name = "SearchRoundedTextBox"
        Size = New System.Drawing.Size(344, 38)
        TPanel.ResumeLayout(False)
        TPanel.PerformLayout()
        CType(dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Protected Friend WithEvents TBox As Windows.Forms.TextBox
    Friend WithEvents TPanel As Windows.Forms.Panel
    Friend WithEvents lblClose As Windows.Forms.Label
    Friend WithEvents lblSearch As Windows.Forms.Label
    Friend WithEvents dgvUsers As Windows.Forms.DataGridView
End Class
