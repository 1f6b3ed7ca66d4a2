Imports OM.Common

Namespace Plugin
    ''' <summary>
    ''' Borderless base form with its own title bar: icon, draggable title, minimize, maximize and
    ''' close. The active and inactive colours fill the frame that Padding leaves around the body.
    ''' </summary>
    Public Class frmBorder
        Inherits Form

        Public WithEvents pnlTitlebar As Panel
        Public WithEvents lblOMicon As Label
        Public WithEvents lblTitle As DragLabel
        Public WithEvents lblMin As Label
        Public WithEvents lblMax As Label
        Public WithEvents lblClose As Label

        Private _activeColor As Color = Color.FromArgb(49, 140, 231)
        Private _inactiveColor As Color = Color.FromArgb(96, 158, 213)

        Public Sub New()
            pnlTitlebar = New Panel()
            lblOMicon = New Label()
            lblTitle = New DragLabel()
            lblMin = New Label()
            lblMax = New Label()
            lblClose = New Label()
            pnlTitlebar.SuspendLayout()
            SuspendLayout()

            lblOMicon.Dock = DockStyle.Left
            lblOMicon.Size = New Size(25, 25)
            lblOMicon.Name = "lblOMicon"
            lblTitle.Dock = DockStyle.Fill
            lblTitle.Name = "lblTitle"
            lblTitle.TextAlign = ContentAlignment.MiddleLeft
            lblTitle.ForeColor = Color.White
            lblTitle.AutoEllipsis = True
            lblTitle.ContainerForm = Me
            lblTitle.CopyTextOnDoubleClick = False
            SetButton(lblMin, "lblMin", "_")
            SetButton(lblMax, "lblMax", ChrW(&H25A1))
            SetButton(lblClose, "lblClose", "X")
            lblMax.Tag = "Normal"

            pnlTitlebar.Controls.Add(lblTitle)
            pnlTitlebar.Controls.Add(lblOMicon)
            pnlTitlebar.Controls.Add(lblMin)
            pnlTitlebar.Controls.Add(lblMax)
            pnlTitlebar.Controls.Add(lblClose)
            pnlTitlebar.Dock = DockStyle.Top
            pnlTitlebar.Height = 25
            pnlTitlebar.Name = "pnlTitlebar"
            pnlTitlebar.BackColor = _activeColor

            FormBorderStyle = FormBorderStyle.None
            Padding = New Padding(1)
            BackColor = _activeColor
            Controls.Add(pnlTitlebar)
            pnlTitlebar.ResumeLayout(False)
            ResumeLayout(False)
        End Sub

        Private Sub SetButton(lbl As Label, name As String, glyph As String)
            lbl.Name = name
            lbl.Text = glyph
            lbl.Dock = DockStyle.Right
            lbl.Size = New Size(25, 25)
            lbl.TextAlign = ContentAlignment.MiddleCenter
            lbl.ForeColor = Color.White
            lbl.Cursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Sets the frame colours for the active and inactive window. A non-empty titleColor (an
        ''' HTML colour) paints the title bar instead of the frame colour.
        ''' </summary>
        Public Sub SetBGColor(isDarkTheme As Boolean, activeColor As Color, inactiveColor As Color, titleColor As String)
            Try
                _activeColor = activeColor
                _inactiveColor = inactiveColor
                Dim foreColor As Color = If(isDarkTheme, Color.FromArgb(230, 230, 230), Color.White)
                For Each lbl As Label In New Label() {lblTitle, lblMin, lblMax, lblClose}
                    lbl.ForeColor = foreColor
                Next
                ApplyFrameColor(Form.ActiveForm Is Me OrElse Not TopLevel)
                If Not String.IsNullOrEmpty(titleColor) Then pnlTitlebar.BackColor = ColorTranslator.FromHtml(titleColor)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Shows an open window again: restores it when minimized and brings it to the front.</summary>
        Public Sub SetMeActive()
            Try
                If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
                Show()
                BringToFront()
                Activate()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>
        ''' In the default (tabbed) view the form sits in the host without title bar or frame; as a
        ''' window of its own it shows both, with the given title.
        ''' </summary>
        Public Sub ShowBorder(defaultView As Boolean, title As String)
            Try
                pnlTitlebar.Visible = Not defaultView
                Padding = If(defaultView, New Padding(0), New Padding(1))
                lblTitle.Text = title
                Text = title
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Sub HideMinMaxButton()
            lblMin.Visible = False
            lblMax.Visible = False
        End Sub

        Private Sub ApplyFrameColor(active As Boolean)
            Dim c As Color = If(active, _activeColor, _inactiveColor)
            BackColor = c
            pnlTitlebar.BackColor = c
        End Sub

        Private Sub frmBorder_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            ApplyFrameColor(True)
        End Sub

        Private Sub frmBorder_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
            ApplyFrameColor(False)
        End Sub

        Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
            Close()
        End Sub

        Private Sub lblMin_Click(sender As Object, e As EventArgs) Handles lblMin.Click
            WindowState = FormWindowState.Minimized
        End Sub

        Private Sub lblMax_Click(sender As Object, e As EventArgs) Handles lblMax.Click
            ToggleMaximize()
        End Sub

        Private Sub lblTitle_DoubleClick(sender As Object, e As EventArgs) Handles lblTitle.DoubleClick
            If lblMax.Visible Then ToggleMaximize()
        End Sub

        Private Sub ToggleMaximize()
            Try
                If WindowState = FormWindowState.Maximized Then
                    WindowState = FormWindowState.Normal
                    lblMax.Tag = "Normal"
                Else
                    ' The working area keeps the task bar visible.
                    MaximizedBounds = Screen.FromControl(Me).WorkingArea
                    WindowState = FormWindowState.Maximized
                    lblMax.Tag = "Max"
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
