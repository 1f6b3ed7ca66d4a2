<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRDProOption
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
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblShareMyScreen = New OM.Common.RoundedLabel()
        Me.lblViewTheirScreen = New OM.Common.RoundedLabel()
        Me.chkAllowControl = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(16, 12)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(248, 22)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Remote Desktop"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblShareMyScreen
        '
        Me.lblShareMyScreen.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblShareMyScreen.BackColor = System.Drawing.Color.Transparent
        Me.lblShareMyScreen.BorderWidth = 1.0!
        Me.lblShareMyScreen.CornerRadius = 6
        Me.lblShareMyScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblShareMyScreen.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShareMyScreen.Image = Nothing
        Me.lblShareMyScreen.Location = New System.Drawing.Point(16, 42)
        Me.lblShareMyScreen.Margin = New System.Windows.Forms.Padding(0)
        Me.lblShareMyScreen.Name = "lblShareMyScreen"
        Me.lblShareMyScreen.Size = New System.Drawing.Size(248, 36)
        Me.lblShareMyScreen.TabIndex = 1
        Me.lblShareMyScreen.Text = "Share my screen"
        Me.lblShareMyScreen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblViewTheirScreen
        '
        Me.lblViewTheirScreen.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblViewTheirScreen.BackColor = System.Drawing.Color.Transparent
        Me.lblViewTheirScreen.BorderWidth = 1.0!
        Me.lblViewTheirScreen.CornerRadius = 6
        Me.lblViewTheirScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblViewTheirScreen.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblViewTheirScreen.Image = Nothing
        Me.lblViewTheirScreen.Location = New System.Drawing.Point(16, 84)
        Me.lblViewTheirScreen.Margin = New System.Windows.Forms.Padding(0)
        Me.lblViewTheirScreen.Name = "lblViewTheirScreen"
        Me.lblViewTheirScreen.Size = New System.Drawing.Size(248, 36)
        Me.lblViewTheirScreen.TabIndex = 2
        Me.lblViewTheirScreen.Text = "View their screen"
        Me.lblViewTheirScreen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkAllowControl
        '
        Me.chkAllowControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAllowControl.BackColor = System.Drawing.Color.Transparent
        Me.chkAllowControl.Checked = True
        Me.chkAllowControl.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllowControl.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAllowControl.Location = New System.Drawing.Point(16, 130)
        Me.chkAllowControl.Margin = New System.Windows.Forms.Padding(0)
        Me.chkAllowControl.Name = "chkAllowControl"
        Me.chkAllowControl.Size = New System.Drawing.Size(248, 22)
        Me.chkAllowControl.TabIndex = 3
        Me.chkAllowControl.Text = "Allow mouse and keyboard control"
        Me.chkAllowControl.UseVisualStyleBackColor = False
        '
        'frmRDProOption
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(280, 166)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblShareMyScreen)
        Me.Controls.Add(Me.lblViewTheirScreen)
        Me.Controls.Add(Me.chkAllowControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "frmRDProOption"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmRDProOption"
        Me.ResumeLayout(False)

End Sub

    Friend WithEvents lblTitle As Windows.Forms.Label
    Friend WithEvents lblShareMyScreen As OM.Common.RoundedLabel
    Friend WithEvents lblViewTheirScreen As OM.Common.RoundedLabel
    Friend WithEvents chkAllowControl As Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As Windows.Forms.ToolTip
End Class
