<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WorkflowMain
    Inherits OM.Plugin.frmBorder

    'Form boÅŸaltmak iÃ§in geÃ§ersiz kÄ±lÄ±nan metod
    'bileÅŸen listesini temizlemek iÃ§in kullanÄ±lÄ±yor.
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

    'Windows Form TasarÄ±mcÄ±sÄ± tarafÄ±ndan gerekli
    Private components As System.ComponentModel.IContainer

    'NOT: AÅŸaÄŸÄ±daki yordam Windows Form TasarÄ±mcÄ±sÄ± iÃ§in gerekli
    'Windows Form TasarÄ±mcÄ±sÄ± kullanÄ±larak deÄŸiÅŸtirilebilir.  
    'Kodu kod dÃ¼zenleyicisini kullanarak deÄŸiÅŸtirmeyin.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WorkflowMain))
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlChild = New System.Windows.Forms.Panel()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(759, 25)
        Me.lblTitle.Text = "Workflow - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(799, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(824, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(849, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(899, 25)
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.White
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(1, 26)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(899, 666)
        Me.pnlMain.TabIndex = 2
        '
        'pnlChild
        '
        Me.pnlChild.BackColor = System.Drawing.Color.White
        Me.pnlChild.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlChild.Location = New System.Drawing.Point(1, 26)
        Me.pnlChild.Name = "pnlChild"
        Me.pnlChild.Size = New System.Drawing.Size(899, 666)
        Me.pnlChild.TabIndex = 0
        '
        'WorkflowMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(901, 693)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlChild)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "WorkflowMain"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WorkflowMain"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlChild, 0)
        Me.Controls.SetChildIndex(Me.pnlMain, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents pnlChild As System.Windows.Forms.Panel
End Class
