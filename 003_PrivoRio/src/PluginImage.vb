' A toolbar button control for one plugin that picks which of up to six supplied images to show,
' and adds a tooltip, a numeric badge along the bottom and a coloured indicator at the top. The
' picture shown depends on two pieces of shared state: the _selected flag and whether
' picTopNotification is visible, which is what counts as the alert state. The Set*Image methods
' update _selected and display a picture, while GetImage rebuilds the same choice for the mouse
' handlers. Hovering shows the selected look, leaving restores it, and a press shows a faded copy
' that is disposed on release.
Option Explicit On

Public Class PluginImage
    Private _image As Image
    Private _darkImage As Image
    Private _selectedImage As Image
    Private _alertImage As Image
    Private _alertDarkImage As Image
    Private _selectedAlertImage As Image
    Private _selected As Boolean
    ''' <summary>
    ''' Running total for the top indicator, kept here because that indicator shows no text that
    ''' could be read back.
    ''' </summary>
    Private _totTopCount As Short
    Private _pluginName As String
    ''' <summary>
    ''' Faded copy shown while the mouse is held down; this control creates and disposes it.
    ''' </summary>
    Private _fadedImage As Image

    Private Tooltip1 As ToolTip
    Public Title As String
    Public ToolTipText As String
    Public PluginName As String

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Tooltip1 = New ToolTip()
    End Sub

    Public Sub New(pic As Image, darkPic As Image, selectedPic As Image, Optional alertPic As Image = Nothing, _
                   Optional alertDarkPic As Image = Nothing, Optional selectedAlertPic As Image = Nothing, _
                   Optional pName As String = "")
        MyBase.New()
        Me.InitializeComponent()
        Tooltip1 = New ToolTip()

        ' Double buffering is set only by this constructor, to reduce flicker when images are
        ' swapped.
        Me.DoubleBuffered = True

        _image = pic
        _darkImage = darkPic
        _selectedImage = selectedPic
        _alertImage = alertPic
        _alertDarkImage = alertDarkPic
        _selectedAlertImage = selectedAlertPic
        Me.PluginName = pName

        ' Set normal image
        SetImage(GetNormalImage())
        ' Places the badge using whatever text the label already holds, before any count has been
        ' set.
        AdjustBottomNotificationPosition()
    End Sub
    ''' <summary>
    ''' The Select reads the PluginName field, and the pname argument is returned only for unknown
    ''' names. Known names get a translated caption plus their shortcut, for example "Reminder"
    ''' gives the translated "Calendar" followed by " Ctrl+R". If an exception is logged, the result
    ''' is Nothing.
    ''' </summary>
    Public Function GetToolTipPlugin(pname As String) As String
        Try
            Select Case PluginName
                Case "OutputWall"
                    Return Modcommon.ChangeLanguageForText("Output Wall") + " Ctrl+W"
                Case "OutputDesk"
                    Return Modcommon.ChangeLanguageForText("Output Desk") + " Ctrl+D"
                Case "Task"
                    Return Modcommon.ChangeLanguageForText("Task") + " Ctrl+T"
                Case "OutputTime"
                    Return Modcommon.ChangeLanguageForText("Output Time") + " Ctrl+O"
                Case "Information"
                    Return Modcommon.ChangeLanguageForText("Information") + " Ctrl+I"
                Case "Settings"
                    Return Modcommon.ChangeLanguageForText("Settings") + " Ctrl+S"
                Case "Mail"
                    Return Modcommon.ChangeLanguageForText("Mail") + " Ctrl+M"
                Case "Notes"
                    Return Modcommon.ChangeLanguageForText("Notes") + " Ctrl+N"
                Case "User"
                    Return Modcommon.ChangeLanguageForText("User") + " Ctrl+U"
                Case "Reminder"
                    Return Modcommon.ChangeLanguageForText("Calendar") + " Ctrl+R"
                Case "Drive"
                    Return Modcommon.ChangeLanguageForText("Drive") + " Ctrl+E"
                Case "Report"
                    Return Modcommon.ChangeLanguageForText("Report") + " Ctrl+P"
                Case "Obo"
                    Return Modcommon.ChangeLanguageForText("Obo") + " Ctrl+B"
                Case Else
                    Return pname
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows pic and refreshes its tooltip, so pic must not be Nothing because its size is read.
    ''' The image is centred on x=22 and on the control's vertical middle: a 24x20 image in a
    ''' 50-high control lands at (10, 15).
    ''' </summary>
    Public Sub SetImage(pic As Image)
        picPlugin.Image = pic
        Tooltip1.SetToolTip(picplugin, GetToolTipPlugin(PluginName))
        picPlugin.Location = New Point(22 - (pic.Width / 2), CInt(Me.Height / 2) - (pic.Height / 2))
    End Sub

    ''' <summary>
    ''' The alert picture is used only while the top indicator is visible and an alert image exists,
    ''' and the call always clears the selected state.
    ''' </summary>
    Public Sub SetNormalImage()
        If IsAlertNotification() AndAlso Not _alertImage Is Nothing Then
            SetImage(GetAlertImage())
        Else
            SetImage(GetNormalImage())
        End If
        _selected = False
    End Sub

    ''' <summary>
    ''' In the dark theme this returns _darkImage even when it is Nothing, with no fall back to the
    ''' light image.
    ''' </summary>
    Private Function GetNormalImage() As Image
        If OM.Common.Template.IS_DARK_THEME Then
            Return _darkImage
        End If
        Return _image
    End Function

    ''' <summary>
    ''' Falls back to the light alert image when there is no dark alert image.
    ''' </summary>
    Private Function GetAlertImage() As Image
        If OM.Common.Template.IS_DARK_THEME AndAlso Not _alertDarkImage Is Nothing Then
            Return _alertDarkImage
        End If
        Return _alertImage
    End Function

    ''' <summary>
    ''' With no alert image this shows the normal (or current alert) state instead.
    ''' </summary>
    Public Sub SetAlertImage()
        If _alertImage Is Nothing Then
            SetNormalImage()
        Else
            SetImage(GetAlertImage())
        End If
        _selected = False
    End Sub

    ''' <summary>
    ''' _selected is set first, but when there is no selected image, SetNormalImage runs and leaves
    ''' _selected False.
    ''' </summary>
    Public Sub SetSelectedImage(Optional pic As Image = Nothing)
        _selected = True
        If _selectedImage Is Nothing Then
            SetNormalImage()
        Else
            If IsAlertNotification() AndAlso Not _selectedAlertImage Is Nothing Then
                SetImage(_selectedAlertImage)
            Else
                SetImage(_selectedImage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a selected-alert image, this defers to SetSelectedImage, which may still pick the
    ''' alert variant.
    ''' </summary>
    Public Sub SetSelectedAlertImage()
        _selected = True
        If _selectedAlertImage Is Nothing Then
            SetSelectedImage()
        Else
            SetImage(_selectedAlertImage)
        End If
    End Sub

    ''' <summary>
    ''' A count of zero hides the badge and stores 0, so HaveBottomNotification reads False. Any
    ''' other count, negative included, is shown and the badge is re-centred for the new text width.
    ''' </summary>
    Public Sub SetBottomCount(cnt As Short)
        Try
            If cnt = 0 Then
                lblBottomNotification.Text = 0
                lblBottomNotification.Visible = False
            Else
                If Not lblBottomNotification.Visible Then lblBottomNotification.Visible = True
                lblBottomNotification.Text = CStr(cnt)
                AdjustBottomNotificationPosition()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds to the number parsed from the badge text, for example "3" plus 2 gives 5. The CShort
    ''' conversion sits outside SetBottomCount's Try, so a total beyond the Short range throws to
    ''' the caller.
    ''' </summary>
    Public Function IncreaseBottomCount(cnt As Short) As Short
        Dim t As Short = CShort(Val(lblBottomNotification.Text) + cnt)
        SetBottomCount(t)
        Return t
    End Function

    ''' <summary>
    ''' Sizes the badge to its text plus 2 and centres it 3 pixels above the bottom edge. With a
    ''' width of 44 and a badge of 12, x = 22 - 6 = 16. A negative coordinate is replaced by 10.
    ''' </summary>
    Public Sub AdjustBottomNotificationPosition()
        Try
            Dim s As SizeF = OM.Common.Modcommon.GetTextSize(lblBottomNotification.Text, lblBottomNotification.Font)
            lblBottomNotification.Width = s.Width + 2
            Dim x As Short = CShort((Me.Width / 2) - (lblBottomNotification.Width / 2))
            Dim y As Short = CShort(Me.Height - lblBottomNotification.Height - 3)
            If x < 0 Then x = 10
            If y < 0 Then y = 10
            lblBottomNotification.Location = New Point(x, y)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function HaveBottomNotification() As Boolean
        Return Val(lblBottomNotification.Text) > 0
    End Function

    ''' <summary>
    ''' The alert state is simply the top indicator's visibility, so the Show*Notification methods
    ''' switch GetImage and SetNormalImage to alert images. They do not redraw picPlugin themselves.
    ''' </summary>
    Public Function IsAlertNotification() As Boolean
        Return picTopNotification.Visible
    End Function

    Public Sub ShowNotification()
        picTopNotification.Image = My.Resources.Resources.notification_8
        picTopNotification.Visible = True
    End Sub

    Public Sub ShowNotificationWithoutAttention()
        picTopNotification.Image = My.Resources.Resources.notification_withoutfill
        picTopNotification.Visible = True
    End Sub

    Public Sub ShowRedNotification()
        picTopNotification.Image = My.Resources.Resources.notification_red
        picTopNotification.Visible = True
    End Sub

    Public Sub ShowGreenNotification()
        picTopNotification.Image = My.Resources.Resources.notification_green
        picTopNotification.Visible = True
    End Sub

    Public Sub HideNotification()
        picTopNotification.Visible = False
    End Sub

    ''' <summary>
    ''' Any non-zero count, negative included, shows the filled indicator; only zero hides it.
    ''' </summary>
    Public Sub SetTopCount(cnt As Short)
        Try
            If cnt = 0 Then
                HideNotification()
            Else
                ShowNotification()
            End If
            _totTopCount = cnt
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds to the stored total, not to anything displayed, so the result follows SetTopCount calls
    ''' only.
    ''' </summary>
    Public Function IncreaseTopCount(cnt As Short) As Short
        Dim t As Short = CShort(_totTopCount + cnt)
        SetTopCount(t)
        Return t
    End Function

    Private Sub PluginImage_MouseMove(sender As Object, e As EventArgs) Handles Me.MouseMove, picPlugin.MouseMove, lblBottomNotification.MouseMove, picTopNotification.MouseMove
        ' Hovering shows the selected look when one exists, otherwise the current state image.
        picPlugin.Image = GetSelectedImage()
    End Sub

    Private Sub PluginImage_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave, picPlugin.MouseLeave, lblBottomNotification.MouseLeave, picTopNotification.MouseLeave
        SetImage()
    End Sub

    ''' <summary>
    ''' Restores the image for the current state without touching the tooltip or the position.
    ''' </summary>
    Public Sub SetImage()
        picPlugin.Image = GetImage()
    End Sub

    ''' <summary>
    ''' The faded copy is made from the current state image at 70% opacity. Any previous copy is
    ''' disposed only after the new one is displayed, so the picture box never holds a disposed
    ''' image.
    ''' </summary>
    Private Sub picPlugin_MouseDown(sender As Object, e As MouseEventArgs) Handles picPlugin.MouseDown
        Try
            Dim oldFaded As Image = _fadedImage
            _fadedImage = OM.Common.Modcommon.ChangeOpacity(GetImage(), 0.7F)
            picPlugin.Image = _fadedImage
            If Not oldFaded Is Nothing Then oldFaded.Dispose()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the real image back in before disposing the faded copy, for the same reason.
    ''' </summary>
    Private Sub picPlugin_MouseUp(sender As Object, e As MouseEventArgs) Handles picPlugin.MouseUp
        Try
            picPlugin.Image = GetImage()
            If Not _fadedImage Is Nothing Then
                _fadedImage.Dispose()
                _fadedImage = Nothing
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order of preference is: selected-alert, then selected (while _selected), then alert
    ''' (while the indicator shows), then normal.
    ''' </summary>
    Private Function GetImage() As Image
        If _selected Then
            If IsAlertNotification() AndAlso Not _selectedAlertImage Is Nothing Then
                Return _selectedAlertImage
            Else
                Return _selectedImage
            End If
        ElseIf IsAlertNotification() AndAlso Not _alertImage Is Nothing Then
            Return GetAlertImage()
        Else
            Return GetNormalImage()
        End If
    End Function

    ''' <summary>
    ''' Used for hover. It prefers the selected-alert image during an alert and otherwise the
    ''' selected image, or the current state image when there is no selected image.
    ''' </summary>
    Private Function GetSelectedImage() As Image
        If IsAlertNotification() AndAlso Not _selectedAlertImage Is Nothing Then
            Return _selectedAlertImage
        ElseIf _selectedImage Is Nothing Then
            Return GetImage()
        Else
            Return _selectedImage
        End If
    End Function
End Class
