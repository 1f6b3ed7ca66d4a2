' A small popup tool that edits the font name, size, bold, italic, underline and color of a chat
' form's send box. The constructor places it through the owning ChatMaster, and Load fills both
' combo boxes and applies the stored CHAT_FONT_* values while _def makes the change handlers
' ignore those assignments. Each later control change rebuilds the send box font, updates the
' matching CHAT_FONT_* value and asks the chat form to refresh its style view. When the window
' loses focus, settings are saved and a short timer closes and disposes it, unless the color
' dialog is what took focus.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports OM.Common
Imports OM.OMDB.DTO

Public Class frmFont
    ''' <summary>
    ''' Owning chat form whose send box is edited; cleared in Disposeform before the form closes.
    ''' </summary>
    Private _fchat As ChatMaster
    ''' <summary>
    ''' True only while Load sets the initial combo texts, so the SelectedValueChanged handlers exit
    ''' instead of rebuilding the font from half-assigned values.
    ''' </summary>
    Private _def As Boolean
    ''' <summary>
    ''' Showing the color dialog deactivates this form, so tsbColor_Click clears this flag for that
    ''' time and Deactivate skips the save-and-close path.
    ''' </summary>
    Private _closeform As Boolean = True
    Private _txtbox As TextBox
    Public Sub New(ByVal frm As ChatMaster)

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._fchat = frm
        ' The chat form chooses the position from this form's width and height, passed as Short.
        Me.Location = frm.GetChatToolLocation(CShort(Me.Width), CShort(Me.Height))

    End Sub

    Private Sub frmFont_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' These handlers are attached by hand in Load rather than by Handles, so they are detached
        ' here to match.
        RemoveHandler Me.cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        RemoveHandler Me.cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged

    End Sub

    Private Sub frmFont_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Attached before the lists and texts are filled, so the text assignments further down do
        ' raise these events; _def keeps them from acting.
        AddHandler Me.cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        AddHandler Me.cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged

        Dim oFontFamily As FontFamily

        For Each oFontFamily In FontFamily.Families
            Me.cboFont.CBox.Items.Add(oFontFamily.Name)
        Next

        Me.cboFontSize.CBox.Items.Add("8")
        Me.cboFontSize.CBox.Items.Add("9")
        Me.cboFontSize.CBox.Items.Add("10")
        Me.cboFontSize.CBox.Items.Add("11")
        Me.cboFontSize.CBox.Items.Add("12")
        Me.cboFontSize.CBox.Items.Add("14")
        Me.cboFontSize.CBox.Items.Add("16")
        Me.cboFontSize.CBox.Items.Add("18")
        Me.cboFontSize.CBox.Items.Add("20")
        Me.cboFontSize.CBox.Items.Add("22")
        Me.cboFontSize.CBox.Items.Add("24")
        Me.cboFontSize.CBox.Items.Add("26")
        Me.cboFontSize.CBox.Items.Add("28")
        Me.cboFontSize.CBox.Items.Add("36")
        Me.cboFontSize.CBox.Items.Add("48")
        Me.cboFontSize.CBox.Items.Add("72")

        ' Forces the popup to a 26-pixel strip whatever the designer height.
        Me.Height = 26
        Me._def = True

        Me._txtbox = Me._fchat.txtSend
        ' The style flags are stored words compared exactly, so any stored value other than
        ' "Bold", "Italic" or "Underline" leaves that button unchecked.
        Me.cboFontSize.CBox.Text = CHAT_FONT_SIZE
        Me.cboFont.CBox.Text = CHAT_FONT_NAME
        If CHAT_FONT_BOLD = "Bold" Then Me.tsbBold.CheckState = CheckState.Checked
        If CHAT_FONT_ITALIC = "Italic" Then Me.tsbItalic.CheckState = CheckState.Checked
        If CHAT_FONT_UNDERLINE = "Underline" Then Me.tsbUnderline.CheckState = CheckState.Checked

        Me._def = False

    End Sub

    Private Sub frmFont_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate

        If (Me._closeform) Then
            Me.SaveFontSettings()
            Me.StartTimer()
        End If

    End Sub

    ''' <summary>
    ''' Builds one Settings record per chat font value and writes them in a single SaveSettings call
    ''' before Actions.ResetFont runs. Color is added only when the send box color differs from the
    ''' stored CHAT_FONT_COLOR; a ForeColor made from RGB 0, 0, 255 converts to "#0000FF", and if
    ''' that is already stored no color record is written.
    ''' </summary>
    Private Sub SaveFontSettings()

        Dim settingsList = New List(Of Settings)

        Try

            ' With a drop-down list, a saved size that is not in the list leaves SelectedItem as
            ' Nothing, so the stored size is saved rather than the selected item.
            settingsList.Add(New Settings() With {.Type = "ChatFontSize", .Value = CHAT_FONT_SIZE})
            settingsList.Add(New Settings() With {.Type = "ChatFontName", .Value = Me.cboFont.CBox.Text})
            settingsList.Add(New Settings() With {.Type = "ChatFontBold", .Value = CHAT_FONT_BOLD})
            settingsList.Add(New Settings() With {.Type = "ChatFontItalic", .Value = CHAT_FONT_ITALIC})
            settingsList.Add(New Settings() With {.Type = "ChatFontUnderline", .Value = CHAT_FONT_UNDERLINE})

            If (CHAT_FONT_COLOR.Equals(ColorTranslator.ToHtml(Me._txtbox.ForeColor)) = False) Then
                CHAT_FONT_COLOR = ColorTranslator.ToHtml(Me._txtbox.ForeColor)
                settingsList.Add(New Settings() With {.Type = "ChatFontColor", .Value = CHAT_FONT_COLOR})
            End If

            If (settingsList.Count > 0) Then OMDB.SaveSettings(settingsList)

            Actions.ResetFont()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the font from both combo texts with the current style, sized in pixels rather than
    ''' points, so "14" gives a 14-pixel font. A typed size that CSng cannot convert throws, is
    ''' logged, and leaves the font unchanged.
    ''' </summary>
    Private Sub cboFontSize_SelectedValueChanged(sender As Object, e As EventArgs)

        Try

            If (Me._def = True) Then Exit Sub

            Me._txtbox.Font = New Font(Me.cboFont.CBox.Text, CSng(Me.cboFontSize.CBox.Text), Me._txtbox.Font.Style, GraphicsUnit.Pixel)

            CHAT_FONT_SIZE = Me.cboFontSize.CBox.Text

            ' The chat form is then told to redraw its style view and recheck the text length,
            ' since a larger font can change the fit.
            Me._fchat.AppendFontStyleCompactView()
            Me._fchat.CheckLength()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub cboFont_SelectedValueChanged(sender As Object, e As EventArgs)

        Try

            If (Me._def = True) Then Exit Sub

            Me._txtbox.Font = New Font(Me.cboFont.CBox.Text, CSng(Me.cboFontSize.CBox.Text), Me._txtbox.Font.Style, GraphicsUnit.Pixel)
            CHAT_FONT_NAME = Me.cboFont.CBox.Text
            Me._fchat.AppendFontStyleCompactView()
            Me._fchat.CheckLength()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The button's CheckState after the click decides the flag. The style starts at Regular (zero)
    ''' and each checked button adds its bit; with bold and italic on and underline off the result
    ''' is Bold + Italic = 1 + 2 = 3. The flags are separate bits, so adding them equals Or.
    ''' </summary>
    Private Sub tsbBold_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbBold.Click

        Dim oFontStyle As FontStyle

        Try
            If (Me.tsbBold.CheckState = CheckState.Checked) Then
                oFontStyle = FontStyle.Bold
                CHAT_FONT_BOLD = "Bold"
            Else
                ' Any word other than "Bold" leaves the button unchecked at the next Load.
                CHAT_FONT_BOLD = "Normal"
            End If


            If (Me.tsbUnderline.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Underline
            End If

            If (Me.tsbItalic.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Italic
            End If

            ' This Font constructor keeps the family and size and changes only the style.
            Me._txtbox.Font = New Font(Me._txtbox.Font, oFontStyle)
            Me._fchat.AppendFontStyleCompactView()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as tsbBold_Click, with Italic as the flag taken from this button.
    ''' </summary>
    Private Sub tsbItalic_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbItalic.Click

        Dim oFontStyle As FontStyle

        Try

            If (Me.tsbItalic.CheckState = CheckState.Checked) Then
                oFontStyle = FontStyle.Italic
                CHAT_FONT_ITALIC = "Italic"
            Else
                CHAT_FONT_ITALIC = "Normal"
            End If

            If (Me.tsbBold.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Bold
            End If

            If (Me.tsbUnderline.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Underline
            End If

            Me._txtbox.Font = New Font(Me._txtbox.Font, oFontStyle)
            Me._fchat.AppendFontStyleCompactView()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub tsbUnderline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbUnderline.Click

        Dim oFontStyle As FontStyle

        Try

            If (Me.tsbUnderline.CheckState = CheckState.Checked) Then
                oFontStyle = FontStyle.Underline
                CHAT_FONT_UNDERLINE = "Underline"
            Else
                ' Underline off is stored as "none", unlike the "Normal" used for bold and italic.
                CHAT_FONT_UNDERLINE = "none"
            End If

            If (Me.tsbBold.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Bold
            End If

            If (Me.tsbItalic.CheckState = CheckState.Checked) Then
                oFontStyle = oFontStyle + FontStyle.Italic
            End If

            Me._txtbox.Font = New Font(Me._txtbox.Font, oFontStyle)
            Me._fchat.AppendFontStyleCompactView()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Drops the chat form reference, then closes and disposes this form; called from the close
    ''' timer.
    ''' </summary>
    Private Sub Disposeform()
        Me._fchat = Nothing
        Me.Close()
        Me.Dispose(True)
    End Sub

    Private Sub tsbColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbColor.Click

        Try

            Me._closeform = False
            Using choose As New ColorDialog()
            choose.Color = Me._txtbox.ForeColor

            If choose.ShowDialog() = DialogResult.OK Then
                Dim cname As String = choose.Color.Name
                ' The chosen color is converted to its HTML form and back before being applied, so
                ' the box gets the color as FromHtml reads that text.
                Dim myColor As String = ColorTranslator.ToHtml(choose.Color)
                Me._txtbox.SelectAll()
                Me._txtbox.ForeColor = ColorTranslator.FromHtml(myColor)
                Me._fchat.AppendFontStyleCompactView()
                Me._closeform = True
            Else
                Me._closeform = True
            End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Nothing means no close is pending; StartTimer creates it and EndTimer clears it.
    ''' </summary>
    Private _closeTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' The close runs on a later timer tick rather than inside Deactivate. A call while a timer
    ''' already exists does nothing, so repeated deactivation schedules one close only.
    ''' </summary>
    Public Sub StartTimer()
        If (_closeTimer Is Nothing) Then
            _closeTimer = New System.Windows.Forms.Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 10
            AddHandler _closeTimer.Tick, Sub()
                                             TimerElapsed()
                                         End Sub

        End If
    End Sub


    ''' <summary>
    ''' Stops ticking and drops the reference so a later StartTimer builds a fresh timer.
    ''' </summary>
    Public Sub EndTimer()
        If Not (_closeTimer Is Nothing) Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Runs on the first tick: the timer is stopped before the form is closed and disposed, so it
    ''' cannot fire again.
    ''' </summary>
    Private Sub TimerElapsed()
        Me.EndTimer()
        Me.Disposeform()
    End Sub

    ''' <summary>
    ''' Draws a one-pixel border; width and height are reduced by one so the right and bottom edges
    ''' stay inside the client area.
    ''' </summary>
    Private Sub frmFont_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Using pn As New Pen(System.Drawing.ColorTranslator.FromHtml("#DEDBDE"))
            'define rectangle here..
            Dim rect As Rectangle = New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
            'pass it to draw method..
            e.Graphics.DrawRectangle(pn, rect)
        End Using

    End Sub

End Class
