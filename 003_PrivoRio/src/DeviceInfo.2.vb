' Shows one device row with a network icon, host IP and user name, and can report the width it
' needs for that content. SetInformation fills the labels and decides whether a sign-out link may
' appear. That link appears while the mouse is over the row and hides when the mouse leaves.
' Clicking the link signs out this application or the other device, depending on the flag that
' SetInformation stored.
Imports OM.Common

Public Class DeviceInfo

    Private _isSameDevice As Boolean
    Private _userId As Long
    Private _showSignout As Boolean

    Public Sub SetInformation(userID As Long, networkID As Short, hostIP As String, username As String, deviceID As String, Optional isSameDevice As Boolean = False, Optional isTerminalClient As Boolean = False)
        Try

            ' A networkID of zero or less hides the icon completely instead of loading an image.
            If networkID > 0 Then
                lblNetwork.Image = CType(IPRangeHelper.GetDeviceImage(networkID), Image)

                If isTerminalClient Then
                    lblTerminalClient.Visible = True
                    ' For a terminal client, the icon label is narrowed to 12 pixels while the
                    ' terminal-client label is shown beside it.
                    lblNetwork.Width = 12
                End If

            Else
                lblNetwork.Visible = False
            End If

            lblHostIP.Text = hostIP
            lblUsername.Text = username
            ' The device ID is kept in the link's Tag so the click handler can read it later.
            lnkSignout.Tag = deviceID

            _userId = userID
            _isSameDevice = isSameDevice

            ' Sign-out is offered only for rows that belong to the signed-in user, have a device
            ' ID and are not this device.
            If userID = ExClient.Client().UserId AndAlso Not String.IsNullOrEmpty(deviceID) AndAlso Not isSameDevice Then _showSignout = True Else _showSignout = False

            ' The link always starts hidden. The mouse handlers show it only when _showSignout is
            ' set.
            lnkSignout.Visible = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetRequiredWidth() As Integer
        Try

            Dim hostIPWidth As Integer = 0
            Dim usernameWidth As Integer = 0

            ' A label with empty text counts as 0, even though it may still report a preferred
            ' width.
            If Not String.IsNullOrEmpty(lblHostIP.Text) Then hostIPWidth = lblHostIP.PreferredWidth
            If Not String.IsNullOrEmpty(lblUsername.Text) Then usernameWidth = lblUsername.PreferredWidth

            Dim labelsWidth As Integer = Math.Max(hostIPWidth, usernameWidth)
            Dim horizontalPadding As Integer = Me.Padding.Horizontal

            ' If the host IP label needs 90, the user name label needs 110 and the padding is 8,
            ' the result is 8 + 110 = 118. The method returns 0 if an error occurs.
            Return horizontalPadding + labelsWidth

        Catch ex As Exception
            LogData(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The row and all three labels are handled, so hovering over any of them shows the link.
    ''' </summary>
    Private Sub DeviceInfo_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove, lblUsername.MouseMove, lblNetwork.MouseMove, lblHostIP.MouseMove
        If _showSignout Then lnkSignout.Visible = True
    End Sub

    ''' <summary>
    ''' Moving onto a child label or the link fires MouseLeave too, so the link hides only once the
    ''' pointer is outside the row.
    ''' </summary>
    Private Sub DeviceInfo_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave, lnkSignout.MouseLeave
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Control.MousePosition)) Then lnkSignout.Visible = False
    End Sub

    Private Sub lnkSignout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSignout.LinkClicked
        Try

            ' The application signs itself out when the row is this device. Otherwise, the other
            ' device is signed out and the row is hidden.
            If _isSameDevice Then
                frmMain.ApplicationSignout()
                Return
            End If

            Actions.SignoutOtherDevice(CStr(lnkSignout.Tag))
            Me.Visible = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
