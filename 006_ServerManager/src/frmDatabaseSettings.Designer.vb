<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDatabaseSettings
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.rdoMySQLServer = New System.Windows.Forms.RadioButton()
        Me.gbMySQLServer = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMySQLServer = New System.Windows.Forms.TextBox()
        Me.lblMySQLTestConnection = New System.Windows.Forms.LinkLabel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMySQLPassword = New System.Windows.Forms.TextBox()
        Me.txtMySQLDatabase = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtMySQLUsername = New System.Windows.Forms.TextBox()
        Me.rdoSQLServer = New System.Windows.Forms.RadioButton()
        Me.rdoDefaultServer = New System.Windows.Forms.RadioButton()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.gbSQLServer = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtSQLConn = New System.Windows.Forms.TextBox()
        Me.lblTestConnection = New System.Windows.Forms.LinkLabel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPassw = New System.Windows.Forms.TextBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnReset = New System.Windows.Forms.Button()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.gbMySQLServer.SuspendLayout()
        Me.gbSQLServer.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer1.Panel1.Controls.Add(Me.rdoMySQLServer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.gbMySQLServer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.rdoSQLServer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.rdoDefaultServer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label10)
        Me.SplitContainer1.Panel1.Controls.Add(Me.gbSQLServer)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnCancel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnSave)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnReset)
        Me.SplitContainer1.Size = New System.Drawing.Size(593, 577)
        Me.SplitContainer1.SplitterDistance = 522
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 0
        '
        'rdoMySQLServer
        '
        Me.rdoMySQLServer.AutoSize = True
        Me.rdoMySQLServer.Location = New System.Drawing.Point(36, 308)
        Me.rdoMySQLServer.Name = "rdoMySQLServer"
        Me.rdoMySQLServer.Size = New System.Drawing.Size(469, 21)
        Me.rdoMySQLServer.TabIndex = 54
        Me.rdoMySQLServer.TabStop = True
        Me.rdoMySQLServer.Text = "MySQL Server  (Requires MySQL Server to be already installed and running)"
        Me.rdoMySQLServer.UseVisualStyleBackColor = True
        '
        'gbMySQLServer
        '
        Me.gbMySQLServer.Controls.Add(Me.Label1)
        Me.gbMySQLServer.Controls.Add(Me.txtMySQLServer)
        Me.gbMySQLServer.Controls.Add(Me.lblMySQLTestConnection)
        Me.gbMySQLServer.Controls.Add(Me.Label2)
        Me.gbMySQLServer.Controls.Add(Me.txtMySQLPassword)
        Me.gbMySQLServer.Controls.Add(Me.txtMySQLDatabase)
        Me.gbMySQLServer.Controls.Add(Me.Label3)
        Me.gbMySQLServer.Controls.Add(Me.Label4)
        Me.gbMySQLServer.Controls.Add(Me.txtMySQLUsername)
        Me.gbMySQLServer.Enabled = False
        Me.gbMySQLServer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbMySQLServer.Location = New System.Drawing.Point(19, 313)
        Me.gbMySQLServer.Name = "gbMySQLServer"
        Me.gbMySQLServer.Size = New System.Drawing.Size(548, 193)
        Me.gbMySQLServer.TabIndex = 55
        Me.gbMySQLServer.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(36, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 17)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Sever"
        '
        'txtMySQLServer
        '
        Me.txtMySQLServer.Location = New System.Drawing.Point(173, 32)
        Me.txtMySQLServer.MaxLength = 100
        Me.txtMySQLServer.Name = "txtMySQLServer"
        Me.txtMySQLServer.Size = New System.Drawing.Size(217, 25)
        Me.txtMySQLServer.TabIndex = 37
        '
        'lblMySQLTestConnection
        '
        Me.lblMySQLTestConnection.AutoSize = True
        Me.lblMySQLTestConnection.Location = New System.Drawing.Point(398, 161)
        Me.lblMySQLTestConnection.Name = "lblMySQLTestConnection"
        Me.lblMySQLTestConnection.Size = New System.Drawing.Size(101, 17)
        Me.lblMySQLTestConnection.TabIndex = 46
        Me.lblMySQLTestConnection.TabStop = True
        Me.lblMySQLTestConnection.Text = "Test Connection"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(36, 70)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 17)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "Database: "
        '
        'txtMySQLPassword
        '
        Me.txtMySQLPassword.Location = New System.Drawing.Point(173, 153)
        Me.txtMySQLPassword.MaxLength = 100
        Me.txtMySQLPassword.Name = "txtMySQLPassword"
        Me.txtMySQLPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtMySQLPassword.Size = New System.Drawing.Size(217, 25)
        Me.txtMySQLPassword.TabIndex = 40
        '
        'txtMySQLDatabase
        '
        Me.txtMySQLDatabase.Location = New System.Drawing.Point(173, 70)
        Me.txtMySQLDatabase.MaxLength = 100
        Me.txtMySQLDatabase.Name = "txtMySQLDatabase"
        Me.txtMySQLDatabase.Size = New System.Drawing.Size(217, 25)
        Me.txtMySQLDatabase.TabIndex = 38
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(36, 153)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 17)
        Me.Label3.TabIndex = 45
        Me.Label3.Text = "Password: "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(36, 111)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(74, 17)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Username: "
        '
        'txtMySQLUsername
        '
        Me.txtMySQLUsername.Location = New System.Drawing.Point(173, 111)
        Me.txtMySQLUsername.MaxLength = 100
        Me.txtMySQLUsername.Name = "txtMySQLUsername"
        Me.txtMySQLUsername.Size = New System.Drawing.Size(217, 25)
        Me.txtMySQLUsername.TabIndex = 39
        '
        'rdoSQLServer
        '
        Me.rdoSQLServer.AutoSize = True
        Me.rdoSQLServer.Location = New System.Drawing.Point(36, 97)
        Me.rdoSQLServer.Name = "rdoSQLServer"
        Me.rdoSQLServer.Size = New System.Drawing.Size(479, 21)
        Me.rdoSQLServer.TabIndex = 52
        Me.rdoSQLServer.TabStop = True
        Me.rdoSQLServer.Text = "MS SQL Server  (Requires MS SQL Server to be already installed and running)"
        Me.rdoSQLServer.UseVisualStyleBackColor = True
        '
        'rdoDefaultServer
        '
        Me.rdoDefaultServer.AutoSize = True
        Me.rdoDefaultServer.Checked = True
        Me.rdoDefaultServer.Location = New System.Drawing.Point(36, 53)
        Me.rdoDefaultServer.Name = "rdoDefaultServer"
        Me.rdoDefaultServer.Size = New System.Drawing.Size(165, 21)
        Me.rdoDefaultServer.TabIndex = 51
        Me.rdoDefaultServer.TabStop = True
        Me.rdoDefaultServer.Text = "Built-in SQLite Database"
        Me.rdoDefaultServer.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(31, 9)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(162, 25)
        Me.Label10.TabIndex = 50
        Me.Label10.Text = "Database Settings"
        '
        'gbSQLServer
        '
        Me.gbSQLServer.Controls.Add(Me.Label8)
        Me.gbSQLServer.Controls.Add(Me.txtSQLConn)
        Me.gbSQLServer.Controls.Add(Me.lblTestConnection)
        Me.gbSQLServer.Controls.Add(Me.Label5)
        Me.gbSQLServer.Controls.Add(Me.txtPassw)
        Me.gbSQLServer.Controls.Add(Me.txtDatabase)
        Me.gbSQLServer.Controls.Add(Me.Label9)
        Me.gbSQLServer.Controls.Add(Me.Label6)
        Me.gbSQLServer.Controls.Add(Me.txtUsername)
        Me.gbSQLServer.Enabled = False
        Me.gbSQLServer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbSQLServer.Location = New System.Drawing.Point(19, 100)
        Me.gbSQLServer.Name = "gbSQLServer"
        Me.gbSQLServer.Size = New System.Drawing.Size(548, 189)
        Me.gbSQLServer.TabIndex = 53
        Me.gbSQLServer.TabStop = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(36, 32)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(74, 17)
        Me.Label8.TabIndex = 42
        Me.Label8.Text = "SQL Sever: "
        '
        'txtSQLConn
        '
        Me.txtSQLConn.Location = New System.Drawing.Point(173, 32)
        Me.txtSQLConn.MaxLength = 100
        Me.txtSQLConn.Name = "txtSQLConn"
        Me.txtSQLConn.Size = New System.Drawing.Size(217, 25)
        Me.txtSQLConn.TabIndex = 37
        '
        'lblTestConnection
        '
        Me.lblTestConnection.AutoSize = True
        Me.lblTestConnection.Location = New System.Drawing.Point(399, 162)
        Me.lblTestConnection.Name = "lblTestConnection"
        Me.lblTestConnection.Size = New System.Drawing.Size(101, 17)
        Me.lblTestConnection.TabIndex = 46
        Me.lblTestConnection.TabStop = True
        Me.lblTestConnection.Text = "Test Connection"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(36, 70)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 17)
        Me.Label5.TabIndex = 43
        Me.Label5.Text = "Database: "
        '
        'txtPassw
        '
        Me.txtPassw.Location = New System.Drawing.Point(173, 153)
        Me.txtPassw.MaxLength = 100
        Me.txtPassw.Name = "txtPassw"
        Me.txtPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassw.Size = New System.Drawing.Size(217, 25)
        Me.txtPassw.TabIndex = 40
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(173, 70)
        Me.txtDatabase.MaxLength = 100
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(217, 25)
        Me.txtDatabase.TabIndex = 38
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(36, 153)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(71, 17)
        Me.Label9.TabIndex = 45
        Me.Label9.Text = "Password: "
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(36, 111)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(74, 17)
        Me.Label6.TabIndex = 44
        Me.Label6.Text = "Username: "
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(173, 111)
        Me.txtUsername.MaxLength = 100
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(217, 25)
        Me.txtUsername.TabIndex = 39
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(493, 7)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 26)
        Me.btnCancel.TabIndex = 82
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(302, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 26)
        Me.btnSave.TabIndex = 80
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(397, 8)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(75, 26)
        Me.btnReset.TabIndex = 81
        Me.btnReset.Text = "Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'frmDatabaseSettings
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(593, 577)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDatabaseSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Database Settings"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.gbMySQLServer.ResumeLayout(False)
        Me.gbMySQLServer.PerformLayout()
        Me.gbSQLServer.ResumeLayout(False)
        Me.gbSQLServer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents rdoSQLServer As System.Windows.Forms.RadioButton
    Friend WithEvents rdoDefaultServer As System.Windows.Forms.RadioButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents gbSQLServer As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtSQLConn As System.Windows.Forms.TextBox
    Friend WithEvents lblTestConnection As System.Windows.Forms.LinkLabel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPassw As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents rdoMySQLServer As System.Windows.Forms.RadioButton
    Friend WithEvents gbMySQLServer As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLServer As System.Windows.Forms.TextBox
    Friend WithEvents lblMySQLTestConnection As System.Windows.Forms.LinkLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtMySQLDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLUsername As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
