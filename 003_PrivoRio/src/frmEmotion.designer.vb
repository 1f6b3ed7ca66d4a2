<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmotion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEmotion))
        Me.picEmotion = New System.Windows.Forms.PictureBox()
        Me.imlEmotion = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.picEmotion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picEmotion
        '
        Me.picEmotion.BackColor = System.Drawing.Color.White
        Me.picEmotion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picEmotion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picEmotion.Image = My.Resources.Resources.emotions
        Me.picEmotion.Location = New System.Drawing.Point(0, 0)
        Me.picEmotion.Name = "picEmotion"
        Me.picEmotion.Padding = New System.Windows.Forms.Padding(5)
        Me.picEmotion.Size = New System.Drawing.Size(211, 166)
        Me.picEmotion.TabIndex = 0
        Me.picEmotion.TabStop = False
        '
        'imlEmotion
        '
        Me.imlEmotion.ImageStream = CType(resources.GetObject("imlEmotion.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlEmotion.TransparentColor = System.Drawing.Color.Transparent
        Me.imlEmotion.Images.SetKeyName(0, "smile.gif|:)")
        Me.imlEmotion.Images.SetKeyName(1, "very_happy.gif|(VH)")
        Me.imlEmotion.Images.SetKeyName(2, "Baring_teeth.gif|(BT)")
        Me.imlEmotion.Images.SetKeyName(3, "winking.gif|(WK)")
        Me.imlEmotion.Images.SetKeyName(4, "shocked.gif|(SH)")
        Me.imlEmotion.Images.SetKeyName(5, "omg.gif|-t)")
        Me.imlEmotion.Images.SetKeyName(6, "tonque_out.gif|:p")
        Me.imlEmotion.Images.SetKeyName(7, "nerd.gif|:w)")
        Me.imlEmotion.Images.SetKeyName(8, "Angry.gif|(AN)")
        Me.imlEmotion.Images.SetKeyName(9, "Ashamed.gif|(AH)")
        Me.imlEmotion.Images.SetKeyName(10, "I_dont_know.gif|:^)")
        Me.imlEmotion.Images.SetKeyName(11, "confused.gif|:-s")
        Me.imlEmotion.Images.SetKeyName(12, "Crying.gif|:')")
        Me.imlEmotion.Images.SetKeyName(13, "sad.gif|:(")
        Me.imlEmotion.Images.SetKeyName(14, "Dont_tell_anyone.gif|:-#")
        Me.imlEmotion.Images.SetKeyName(15, "Bye.gif|(B)")
        Me.imlEmotion.Images.SetKeyName(16, "Thinking.gif|*-)")
        Me.imlEmotion.Images.SetKeyName(17, "sorry.gif|:s)")
        Me.imlEmotion.Images.SetKeyName(18, "Sleepy.gif||-)")
        Me.imlEmotion.Images.SetKeyName(19, "sick.gif|+o(")
        Me.imlEmotion.Images.SetKeyName(20, "cool.gif|(C)")
        Me.imlEmotion.Images.SetKeyName(21, "Angel.gif|-c)")
        Me.imlEmotion.Images.SetKeyName(22, "Devil.gif|(D)")
        Me.imlEmotion.Images.SetKeyName(23, "party.gif|:o)")
        Me.imlEmotion.Images.SetKeyName(24, "whistle.gif|;w)")
        Me.imlEmotion.Images.SetKeyName(25, "brb.gif|(BRB)")
        Me.imlEmotion.Images.SetKeyName(26, "secret.gif|:-*")
        Me.imlEmotion.Images.SetKeyName(27, "headache.gif|-h)")
        Me.imlEmotion.Images.SetKeyName(28, "Gift.gif|(GF)")
        Me.imlEmotion.Images.SetKeyName(29, "Birthday_cake.gif|(^)")
        Me.imlEmotion.Images.SetKeyName(30, "Heart.gif|(L)")
        Me.imlEmotion.Images.SetKeyName(31, "Broken_heart.gif|(U)")
        Me.imlEmotion.Images.SetKeyName(32, "Star.gif|(*)")
        Me.imlEmotion.Images.SetKeyName(33, "clock.gif|(O)")
        Me.imlEmotion.Images.SetKeyName(34, "Coffee.gif|(CF)")
        Me.imlEmotion.Images.SetKeyName(35, "food.gif|PL)")
        Me.imlEmotion.Images.SetKeyName(36, "Money.gif|($)")
        Me.imlEmotion.Images.SetKeyName(37, "Clapping_hands.gif|(H5)")
        Me.imlEmotion.Images.SetKeyName(38, "Fingers_crossed.gif|(YN)")
        Me.imlEmotion.Images.SetKeyName(39, "Snail.gif|(SN)")
        Me.imlEmotion.Images.SetKeyName(40, "Rose.gif|(F)")
        Me.imlEmotion.Images.SetKeyName(41, "Wilted_rose.gif|(W)")
        Me.imlEmotion.Images.SetKeyName(42, "play.gif|(SO)")
        Me.imlEmotion.Images.SetKeyName(43, "Idea.gif|-i)")
        Me.imlEmotion.Images.SetKeyName(44, "Beer.gif|(BR)")
        Me.imlEmotion.Images.SetKeyName(45, "phone.gif|(P)")
        Me.imlEmotion.Images.SetKeyName(46, "Thumbs_up.gif|(Y)")
        Me.imlEmotion.Images.SetKeyName(47, "Thumbs_down.gif|(N)")
        '
        'ToolTip1
        '
        '
        'frmEmotion
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(211, 166)
        Me.Controls.Add(Me.picEmotion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmEmotion"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmEmotion"
        CType(Me.picEmotion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picEmotion As System.Windows.Forms.PictureBox
    Friend WithEvents imlEmotion As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
