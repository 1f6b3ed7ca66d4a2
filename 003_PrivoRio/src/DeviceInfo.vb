''' <summary>
''' A user control that shows one signed-in device: a network icon, the host IP and the username,
''' plus a sign-out link that appears only while the pointer is over the control. SetInformation
''' must run first. It fills the labels, stores the device ID in the link's Tag, and sets
''' _showSignout to decide whether the link may appear at all. The link either signs out another
''' device or, for the current device, turns off the saved authentication-code setting. Mouse
''' handlers show and hide the link, the click handler carries out the stored choice, and
''' GetRequiredWidth lets a container size the control from its text labels.
''' </summary>
Public Class DeviceInfo
    Private _isSameDevice As Boolean
    Private _userId As Long
    ''' <summary>
    ''' Set by SetInformation, read on every mouse move, and cleared after a same-device click so
    ''' the link stops appearing.
    ''' </summary>
    Private _showSignout As Boolean
    ''' <summary>
    ''' Created only in the "Ask code" branch and released when the control is disposed.
    ''' </summary>
    Private _toolTip As ToolTip

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetInformation(ByVal userID As Long, ByVal networkID As Short, ByVal hostIP As String,
                              ByVal username As String, ByVal deviceID As String,
                              Optional ByVal isSameDevice As Boolean = False,
                              Optional ByVal isTerminalClient As Boolean = False)
        Try
            ' A network ID of zero or less hides the network icon instead of loading one.
            If networkID > 0 Then
                lblNetwork.Image = IPRangeHelper.GetDeviceImage(networkID)

                If isTerminalClient Then
                    lblTerminalClient.Visible = True
                    lblNetwork.Width = 12
                End If
            Else
                lblNetwork.Visible = False
            End If

            lblHostIP.Text = hostIP
            lblUsername.Text = username
            lnkSignout.Tag = deviceID
            _userId = userID
            _isSameDevice = isSameDevice

            ' The link is offered only for the current user's own devices: another device with a
            ' known ID gets the sign-out action, and this device gets it only while the stored
            ' auth-code flag is True.
            If userID = ExClient.Client().UserId AndAlso Not String.IsNullOrEmpty(deviceID) AndAlso Not isSameDevice Then
                _showSignout = True
            ElseIf userID = ExClient.Client().UserId AndAlso isSameDevice AndAlso RegistryHelper.GetAuthCodeFromReg(ExClient.Client().Username) = True Then
                _showSignout = True
                lnkSignout.Text = Modcommon.ChangeLanguageForText("Ask code")
                ' Widens the link to fit the translated text plus 6 pixels but never narrows it.
                lnkSignout.Width = Math.Max(
                    lnkSignout.Width, TextRenderer.MeasureText(lnkSignout.Text, lnkSignout.Font).Width + 6)
                _toolTip = New ToolTip()
                _toolTip.SetToolTip(lnkSignout, Modcommon.ChangeLanguageForText("Ask authentication code at next login"))
            Else
                _showSignout = False
            End If

            ' The link always starts hidden and is revealed only by hovering.
            lnkSignout.Visible = False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the wider of the IP and username labels plus horizontal padding, e.g. 80 and 95 with
    ''' padding 4+4 gives 103; empty labels count as 0, errors return 0, and the icon and link are
    ''' not counted.
    ''' </summary>
    Public Function GetRequiredWidth() As Integer
        Try
            Dim ipWidth As Integer = 0
            Dim usernameWidth As Integer = 0
            If Not String.IsNullOrEmpty(lblHostIP.Text) Then ipWidth = lblHostIP.PreferredWidth
            If Not String.IsNullOrEmpty(lblUsername.Text) Then usernameWidth = lblUsername.PreferredWidth
            Dim maxWidth As Integer = Math.Max(ipWidth, usernameWidth)

            Return Me.Padding.Horizontal + maxWidth
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return 0
        End Try
    End Function

    Private Sub DeviceInfo_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs
                                    ) Handles Me.MouseMove, lblNetwork.MouseMove, lblHostIP.MouseMove, lblUsername.MouseMove
        If _showSignout Then lnkSignout.Visible = True
    End Sub

    Private Sub DeviceInfo_MouseLeave(ByVal sender As Object, ByVal e As EventArgs
                                     ) Handles Me.MouseLeave, lnkSignout.MouseLeave
        ' Leave also fires when the pointer moves onto a child label or the link, so the link is
        ' hidden only once the cursor is really outside the control.
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then lnkSignout.Visible = False
    End Sub

    Private Sub lnkSignout_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs
                                      ) Handles lnkSignout.LinkClicked
        Try
            If _isSameDevice Then
                ' For the current device, writes False to the auth-code value under "Security" and
                ' then hides the link for good.
                RegistryHelper.SetValue("Security", RegistryHelper.GetAuthCodeRegKey(ExClient.Client().Username), False)
                _showSignout = False
                lnkSignout.Visible = False
            Else
                ' For another device, passes the stored device ID to the sign-out action and hides
                ' this whole entry.
                Actions.SignoutOtherDevice(CStr(lnkSignout.Tag))
                Me.Visible = False
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub DeviceInfo_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If _toolTip IsNot Nothing Then _toolTip.Dispose()
    End Sub
End Class
