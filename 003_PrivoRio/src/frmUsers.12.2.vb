' Paints the extra parts of a user-list DataGridView cell during CellPainting: leave,
' terminal-client, device and status icons, the personal-message line, and the row background
' highlight. Two icon painters share one layout scheme. Each places icons at fixed pixel offsets
' from e.CellBounds, moves them 21 px right outside the recent tab, and picks a vertical offset
' from the measured name size and the grid's size. GetPersonalMessage chooses the text that
' ChangePersonalMessageColorInRecentTab then draws. DrawCellBackground relies on IsChatKeyMatch
' and IsFirstRowOfChat to choose a highlight image. Every method logs and swallows its exceptions,
' so a function that fails returns its type's default value.
Imports OM.Common
Imports OM.User

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The device icon and the status icon get separate slots, deviceIconStartingPoint and
    ''' iconStartingPoint. Icons drawn with DrawImage are scaled to 10x10. Status icons drawn with
    ''' DrawImageUnscaled keep their resource size. A stringSize.Height above 28 is treated as a
    ''' taller, wrapped name and moves most status icons to a different row offset.
    ''' </summary>
    Private Sub ShowNetworkIconWithPhoto(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell _
                                         , ByVal dgv As DataGridView, ByVal search As Boolean, ByVal topalign As Boolean, ByVal stringSize As SizeF _
                                         , ByVal scrollwidth As Integer, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean _
                                         , ByVal isrecenttabselected As Boolean)

        Try
            ' Message cells get no icons at all, so the method returns before anything is drawn.
            If textImageCell.IsMessage Then
                Exit Sub
            End If
            ' These are the base x offsets for the recent tab. The leave badge is placed at 60
            ' plus leaveIconStartingPoint.
            Dim iconStartingPoint As Integer = 75
            Dim deviceIconStartingPoint As Integer = 60
            Dim terminalClientIconStartingPoint As Integer = 74
            Dim leaveIconStartingPoint As Integer = 0
            ' Outside the recent tab every slot moves 21 px right. For example, the status icon
            ' moves from 75 to 96 and the device icon from 60 to 81.
            If isrecenttabselected = False Then
                iconStartingPoint = iconStartingPoint + 21
                deviceIconStartingPoint = deviceIconStartingPoint + 21
                terminalClientIconStartingPoint = terminalClientIconStartingPoint + 21
            End If
            ' A leave badge replaces the base offsets, so the status and device icons sit after
            ' it. Traced outside the recent tab: status 86+21=107, device 73+21=94, and the badge
            ' at X+22+60=X+82. The terminal offset is not reset here.
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconStartingPoint = 86
                deviceIconStartingPoint = 73
                If isrecenttabselected = False Then
                    iconStartingPoint = iconStartingPoint + 21
                    deviceIconStartingPoint = deviceIconStartingPoint + 21
                    leaveIconStartingPoint = 22
                End If
                ' IIf evaluates both resource properties before the chosen image is passed to
                ' DrawImage.
                e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), e.CellBounds.X + leaveIconStartingPoint + 60, e.CellBounds.Y + 30, 10, 10)

            End If
            ' The terminal badge is shown only for users who are not invisible. For offline users
            ' it also needs DISPLAY_MOBILE_STATUS_ONLINE. In the recent tab with no leave, the
            ' badge lands at X+74 and the status icon moves from 75 to 89. With a leave badge, the
            ' terminal icon moves 12 px further.
            If isTerminalClient AndAlso textImageCell.status <> UserStatus.Invisible Then
                If textImageCell.status <> UserStatus.Offline OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    If isLeaveToday OrElse isLeaveTomorrow Then
                        terminalClientIconStartingPoint = terminalClientIconStartingPoint + 12
                    End If
                    ' Only the status slot makes room for the terminal badge; the device slot
                    ' keeps its position.
                    iconStartingPoint = iconStartingPoint + 14
                    e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + terminalClientIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                End If
            End If
            ' The branch is chosen by status. OnThePhone draws user_online_new, Offline draws the
            ' mobile status image and Invisible draws useroffline1. Any other status falls to the
            ' last branch and draws useridle4.
            If textImageCell.status = UserStatus.OnThePhone Then

                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                End If

                ' Tall or narrow-grid names put the icon at y+30 when top-aligned and at y+32
                ' otherwise. Search draws at y+32 as well. A measured width that truncates to
                ' exactly 134 in a grid narrower than 250 uses y+23.
                If stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 136) Then  'condition is about maximum width of dgv and available name width, multiline name

                    If search Then
                        e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                    Else
                        If topalign Then
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30)
                        Else
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                        End If
                    End If
                ElseIf Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 134 AndAlso dgv.Width < 250 Then 'condition is about maximum width of dgv and available name width
                    ' Truncation means a width such as 134.9 also takes this branch, while 135.0
                    ' does not.
                    e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 23)

                Else
                    If topalign Then
                        e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 26)
                    Else
                        'condition for name with 1 line without photo (occupies 2 lines space)
                        If Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 145 AndAlso topalign = False AndAlso dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                            ' The 2 px lower position applies only when the visible rows are
                            ' taller in total than the grid itself.
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 34)
                        Else
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                        End If

                    End If
                End If
            ElseIf textImageCell.status = UserStatus.Offline Then
                ' With the mobile flag set, the device image and the mobile icon each use their
                ' own slot, and names that are not tall move the icon 1 px left. Without the flag,
                ' the mobile icon takes the device slot and no device image is drawn.
                If Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    If textImageCell.DeviceImage IsNot Nothing Then
                        e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                    End If
                    If stringSize.Height > 28 Then
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 28, 10, 10)
                    Else
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + iconStartingPoint - 1, e.CellBounds.Y + 30, 10, 10)
                    End If

                Else
                    If stringSize.Height > 28 Then
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 28, 10, 10)
                    Else
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                    End If
                End If
            ElseIf textImageCell.status = UserStatus.Invisible Then

                ' Invisible users are always drawn in the device slot. Tall or narrow names that
                ' are not top-aligned move 4 px right. In the second test the name width cancels
                ' out, leaving CellBounds.Width + scrollwidth >= dgv.Width. For example, a cell of
                ' 300, a scroll width of 17 and a grid of 310 give 317 >= 310.
                If (stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 133)) AndAlso Not topalign Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceIconStartingPoint + 4, e.CellBounds.Y + 32)

                ElseIf (stringSize.Width + ((e.CellBounds.Width - stringSize.Width + scrollwidth)) >= dgv.Width) AndAlso stringSize.Width > 285 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 26)
                Else
                    If topalign AndAlso search Then
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 26)
                    ElseIf topalign AndAlso search = False Then
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 28)

                    Else
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 32)
                    End If

                End If

            Else

                ' Remaining statuses draw the device image, if present, and then the idle icon. A
                ' truncated width of 134 in a grid narrower than 250 rises to y+27; every other
                ' case uses y+32.
                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                End If
                If stringSize.Height > 28 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                ElseIf Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 134 AndAlso dgv.Width < 250 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 27)
                Else

                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                End If

            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so icons drawn before the failure stay on the
            ' cell.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The device image and the status icon share one slot at iconStartingPoint, and this method
    ''' never draws the device image. The base offset is 60, or 81 outside the recent tab.
    ''' </summary>
    Private Sub HideNetworkIconWithPhoto(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell _
                                         , ByVal dgv As DataGridView, ByVal search As Boolean, ByVal topalign As Boolean, ByVal stringSize As SizeF _
                                         , ByVal scrollwidth As Integer, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean, ByVal isrecenttabselected As Boolean)

        Try
            If textImageCell.IsMessage Then
                Exit Sub
            End If
            Dim iconStartingPoint As Integer = 60
            Dim leaveIconStartingPoint As Integer = 0
            If isrecenttabselected = False Then
                iconStartingPoint = iconStartingPoint + 21
            End If
            ' A leave badge moves the shared slot to 75, or 96 outside the recent tab. The badge
            ' itself sits at X+60, or X+82 outside the recent tab.
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconStartingPoint = 75
                If isrecenttabselected = False Then
                    iconStartingPoint = iconStartingPoint + 21
                    leaveIconStartingPoint = 22
                End If
                e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), e.CellBounds.X + leaveIconStartingPoint + 60, e.CellBounds.Y + 30, 10, 10)
            End If
            ' The gating matches the other painter. The status icon moves 14 px right, so in the
            ' recent tab with no leave it goes from 60 to 74 while the terminal badge takes X+60.
            If isTerminalClient AndAlso textImageCell.status <> UserStatus.Invisible Then
                If textImageCell.status <> UserStatus.Offline OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    iconStartingPoint = iconStartingPoint + 14
                    ' The terminal icon takes X+60 only when that slot is free; a device image or
                    ' leave icon pushes it to X+75, plus the leave shift outside the recent tab.
                    If textImageCell.DeviceImage Is Nothing AndAlso isLeaveToday = False AndAlso isLeaveTomorrow = False Then
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + 60, e.CellBounds.Y + 30, 10, 10)
                    Else
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + 75 + leaveIconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                    End If
                End If
            End If
            ' In the tall or narrow-name case all three inner branches draw at y+30. The remaining
            ' offsets match the other painter.
            If textImageCell.status = UserStatus.OnThePhone Then

                If stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 136) Then  'condition is about maximum width of dgv and available name width, multiline name
                    If search Then
                        e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30)
                    Else
                        If topalign Then
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30)
                        Else
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30)
                        End If
                    End If
                ElseIf Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 134 AndAlso dgv.Width < 250 Then 'condition is about maximum width of dgv and available name width
                    e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 23)

                Else
                    If topalign Then
                        e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 26)
                    Else
                        'condition for name with 1 line without photo (occupies 2 lines space)
                        If Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 145 AndAlso topalign = False AndAlso dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 34)
                        Else
                            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                        End If
                    End If
                End If
            ElseIf textImageCell.status = UserStatus.Offline Then
                ' Offline users always get the mobile status image here, whatever
                ' DISPLAY_MOBILE_STATUS_ONLINE is. It moves 2 px left only for short names shown
                ' in search with a leave badge.
                If stringSize.Height > 28 Then
                    e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 28, 10, 10)
                Else
                    If search AndAlso (isLeaveToday OrElse isLeaveTomorrow) Then
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + iconStartingPoint - 2, e.CellBounds.Y + 30, 10, 10)
                    Else
                        e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30, 10, 10)
                    End If

                End If
            ElseIf textImageCell.status = UserStatus.Invisible Then

                ' The rules match the other painter's invisible branch, but the icon uses the
                ' shared slot and has no 4 px extra shift.
                If (stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 133)) AndAlso Not topalign Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                ElseIf (stringSize.Width + ((e.CellBounds.Width - stringSize.Width + scrollwidth)) >= dgv.Width) AndAlso stringSize.Width > 285 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 26)
                Else
                    If topalign AndAlso search Then
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 26)
                    ElseIf topalign AndAlso search = False Then
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 28)

                    Else
                        e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                    End If
                End If

            Else
                ' Tall names put the idle icon at y+30 here, against y+32 in the other painter.
                If stringSize.Height > 28 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 30)
                ElseIf Convert.ToInt32(Decimal.Truncate(CDec(stringSize.Width))) = 134 AndAlso dgv.Width < 250 Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 27)
                Else
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconStartingPoint, e.CellBounds.Y + 32)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the leading part of str whose TextRenderer width with font f is at most ww-100 px.
    ''' No ellipsis is added. Traced for a 40-character name: 24 characters are tried first, then
    ''' 18, 12 and so on until the text fits. Every pass needs str to be at least trimCount long. A
    ''' shorter string makes Mid raise an exception, which is logged, and the function then returns
    ''' Nothing.
    ''' </summary>
    Private Function AcknowledgeNameTrim(str As String, s As Size, f As Font, ww As Integer) As String
        ' Two-pass method.
        Try
            Dim result As String = ""
            Dim trimCount As Integer = 16

            ' Pass 0.
            ' ... Start by dropping the last 16 characters.
            result = Mid(str, 1, str.Length - trimCount)

            ' Pass 1.
            ' ... Measure the string, and drop 6 more characters each time.
            ' ... Stop when string is small enough.
            Dim sizef1 As Size = TextRenderer.MeasureText(result, f)
            ' Each pass re-measures the shorter prefix from the start of str; characters are
            ' removed from the end only.
            Do While sizef1.Width > ww - 100
                trimCount = trimCount + 6
                result = Mid(str, 1, str.Length - trimCount)
                sizef1 = TextRenderer.MeasureText(result, f)
            Loop

            ' Return result.

            Return result
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Draws the personal-message line into rect2. Because Rectangle is a structure passed ByVal,
    ''' the shifts made here never reach the caller. Typing text is drawn in TYPING_COLOR, a draft
    ''' gets a red localized "Draft:" prefix, and any other text uses personalMessageColor with an
    ''' end ellipsis.
    ''' </summary>
    Private Sub ChangePersonalMessageColorInRecentTab(ByVal istyping As Boolean, ByVal isdraft As Boolean, ByVal egraphics As Graphics _
                                                      , ByVal personalMessage As String, ByVal subtitleFont As Font _
                                                      , ByVal rect2 As Rectangle, ByVal personalMessageColor As Color, ByVal flags As TextFormatFlags, ByVal IsTerminalClient As Boolean, ByVal textImageCell As TextAndImageCell, ByVal chatbullet As Bitmap, ByVal IsLeave As Boolean)
        Try
            ' Terminal-client users whose tag is not "CU" move 14 px right to clear the badge.
            ' They move 6 px more when there is a chat bullet but no device image, and 1 px more
            ' when there is neither. For example, X=100 with neither becomes 115.
            If IsTerminalClient AndAlso textImageCell.status <> UserStatus.Invisible Then
                If textImageCell.status <> UserStatus.Offline OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    If textImageCell.User AndAlso textImageCell.Tag <> "CU" Then
                        rect2 = New Rectangle(rect2.X + 14, rect2.Y, rect2.Width, rect2.Height)

                        If textImageCell.DeviceImage Is Nothing AndAlso chatbullet IsNot Nothing Then
                            rect2 = New Rectangle(rect2.X + 6, rect2.Y, rect2.Width, rect2.Height)
                        End If

                        If textImageCell.DeviceImage Is Nothing AndAlso chatbullet Is Nothing Then
                            rect2 = New Rectangle(rect2.X + 1, rect2.Y, rect2.Width, rect2.Height)
                        End If
                    End If
                End If
            End If

            ' Typing takes priority over draft. Both are skipped for the "A" tag, and a draft
            ' whose text is only blanks falls to the plain path.
            If istyping AndAlso textImageCell.Tag <> "A" Then
                TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, OM.Common.Template.TYPING_COLOR, flags)
            ElseIf isdraft AndAlso textImageCell.Tag <> "A" AndAlso Not String.IsNullOrEmpty(personalMessage.Trim()) Then
                Dim sizef2 As New SizeF()
                sizef2 = CType(egraphics.MeasureString(Modcommon.ChangeLanguageForText("Draft:"), subtitleFont, rect2.Width), SizeF)
                If textImageCell.DeviceImage Is Nothing AndAlso chatbullet Is Nothing Then
                    rect2 = New Rectangle(rect2.X, rect2.Y, rect2.Width - 70, 28)
                End If
                TextRenderer.DrawText(egraphics, Modcommon.ChangeLanguageForText("Draft:"), subtitleFont, rect2, Color.Red, flags)
                rect2 = New Rectangle(CInt(rect2.X + sizef2.Width + 2), rect2.Y, If(textImageCell.DeviceImage Is Nothing AndAlso chatbullet Is Nothing, rect2.Width, rect2.Width - 70), 28)
                TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, personalMessageColor, flags)
            Else

                ' Tags "CU" and "AIU" with a new message shift 6 px. Without a new message they
                ' shift 10 px, but only in hide-photo mode and when X is strictly between 100 and
                ' 120. When photos are shown, leave users who are neither invisible nor on the
                ' phone, and have no bullet or device image, shift 6 px instead.
                If (textImageCell.Tag = "CU" OrElse textImageCell.Tag = "AIU") AndAlso textImageCell.NewMessage Then
                    'personalmessage alignment for new message with photo
                    rect2 = New Rectangle(rect2.X + 6, rect2.Y, rect2.Width, rect2.Height)
                ElseIf (textImageCell.Tag = "CU" OrElse textImageCell.Tag = "AIU") AndAlso textImageCell.NewMessage = False AndAlso rect2.X > 100 AndAlso rect2.X < 120 AndAlso Modcommon.HIDE_PHOTO Then
                    rect2 = New Rectangle(rect2.X + 10, rect2.Y, rect2.Width, rect2.Height)
                ElseIf Modcommon.HIDE_PHOTO = False Then

                    If IsLeave AndAlso textImageCell.status <> UserStatus.Invisible AndAlso textImageCell.status <> UserStatus.OnThePhone AndAlso chatbullet Is Nothing AndAlso textImageCell.DeviceImage Is Nothing Then
                        'personalmessage alignment for "leave today or leave tomorrow" images with photo
                        rect2 = New Rectangle(rect2.X + 6, rect2.Y, rect2.Width, rect2.Height)
                    End If
                End If
                ' Width here is compared against Width minus X. For example, Width 300, X 110 and
                ' text 250 give 190 < 250, so the width becomes 180. Otherwise, leave users with a
                ' device image but no bullet shift 4 px.
                If Modcommon.HIDE_PHOTO Then
                    Dim sizef2 As SizeF = CType(TextRenderer.MeasureText(personalMessage, subtitleFont), SizeF)
                    If rect2.Width - rect2.X < sizef2.Width Then
                        'Calculate the remaining width of the label and reduce it by 10 pixels
                        rect2.Width = rect2.Width - rect2.X - 10
                    ElseIf IsLeave AndAlso textImageCell.status <> UserStatus.Invisible AndAlso textImageCell.status <> UserStatus.OnThePhone AndAlso chatbullet Is Nothing AndAlso textImageCell.DeviceImage IsNot Nothing Then
                        rect2 = New Rectangle(rect2.X + 4, rect2.Y, rect2.Width, rect2.Height)
                    End If
                End If
                ' This path uses fixed NoPrefix and EndEllipsis flags instead of the flags
                ' parameter used by the typing and draft paths.
                TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, personalMessageColor, TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Compares rowindex with the row GetRowIndex returns for chatKey. Only that one row of a chat
    ''' gets the open-chat background; a caught exception yields False.
    ''' </summary>
    Private Function IsFirstRowOfChat(ByVal rowindex As Integer, ByVal chatKey As String) As Boolean
        Try
            If GetRowIndex(chatKey) = rowindex Then
                Return True
            End If
            Return False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Starts from the trimmed, unescaped str2. A blank str2 on an "A" tag falls back to
    ''' textImageCell.message. In the recent tab outside search, later assignments win: the last
    ''' message, then the draft, then typing text. A blank last message then replaces all of them
    ''' with status. A Nothing str2 raises an exception that is logged, and the function returns
    ''' Nothing.
    ''' </summary>
    Private Function GetPersonalMessage(ByVal str2 As String _
                                        , ByVal textImageCell As TextAndImageCell _
                                        , ByVal RECENT_TAB_SELECTED As Boolean _
                                        , ByVal search As Boolean, ByVal status As String) As String
        Try
            Dim personalmessage As String = String.Empty
            ' Percent escapes are decoded, so "Hi%20there" becomes "Hi there".
            personalmessage = Uri.UnescapeDataString(str2.Trim)

            If String.IsNullOrEmpty(str2.Trim) AndAlso textImageCell.Tag = "A" Then

                personalmessage = textImageCell.message
            End If

            If RECENT_TAB_SELECTED AndAlso Not search Then

                If String.IsNullOrEmpty(textImageCell.LastMessage) = False Then

                    personalmessage = textImageCell.LastMessage
                End If
                If textImageCell.IsDraft AndAlso String.IsNullOrEmpty(textImageCell.DraftMessage) = False Then

                    personalmessage = textImageCell.DraftMessage
                End If

                If String.IsNullOrEmpty(textImageCell.TypingMessage) = False Then

                    personalmessage = textImageCell.TypingMessage
                End If

                ' Because this test comes last, a user with no last message shows status even
                ' while a draft or typing text exists.
                If String.IsNullOrWhiteSpace(textImageCell.LastMessage) Then
                    personalmessage = status
                End If
                ' The helpers run innermost first: ReplaceLTamp, ReplaceGTamp,
                ' ReplaceApostrapheChar, ReplaceVBTab, then RemoveHTMLTag. Text outside the recent
                ' tab, or in search, skips this cleanup.
                personalmessage = RegexHelper.RemoveHTMLTag(StringHelper.ReplaceVBTab(StringHelper.ReplaceApostrapheChar(StringHelper.ReplaceGTamp(StringHelper.ReplaceLTamp(personalmessage)))), True)
            End If
            Return personalmessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The background rectangle is inset by leftalignborder, narrowed by rightalignborder and made
    ''' one pixel shorter than the cell. The open-chat test comes first. While any chat is open, a
    ''' cell matching CHAT_KEY gets the bg image only on the chat's first row, so other matching
    ''' rows show no highlight even when hovered. Otherwise hovered, right-clicked, mrow or selected
    ''' rows get the bg3 image. Double-clicked rows get neither. IS_DARK_THEME picks the _D or _w
    ''' resource, and HIDE_PHOTO picks the without_photo set.
    ''' </summary>
    Private Sub DrawCellBackground(ByVal e As DataGridViewCellPaintingEventArgs _
                                       , ByVal textImageCell As TextAndImageCell _
                                       , ByVal CHAT_KEY As String _
                                       , ByVal search As Boolean _
                                       , ByVal selectedUser As Boolean _
                                       , ByVal leftalignborder As Integer _
                                       , ByVal rightalignborder As Integer _
                                       , ByVal HIDE_PHOTO As Boolean)
        Try

            Dim backgroundRec As New Rectangle(CInt(e.CellBounds.X) + (leftalignborder), CInt(e.CellBounds.Y), CInt(e.CellBounds.Width) - (rightalignborder), CInt(e.CellBounds.Height) - 1)
            'dblclickrow because dont want to show background image on dblclickrow


            If textImageCell.dblclickrow = False AndAlso search = False AndAlso BrowserChatCollection.GetChatsCount() > 0 AndAlso IsChatKeyMatch(textImageCell, CHAT_KEY) Then
                ' The clip stays set on e.Graphics after this method returns, so later drawing on
                ' the same Graphics is limited to this cell.
                e.Graphics.SetClip(e.CellBounds)
                If IsFirstRowOfChat(e.RowIndex, CHAT_KEY) Then
                    DrawBackgroundImage(e.Graphics, backgroundRec, If(HIDE_PHOTO, If(OM.Common.Template.IS_DARK_THEME, My.Resources.bg_without_photo_D, My.Resources.bg_without_photo_w), If(OM.Common.Template.IS_DARK_THEME, My.Resources.bg_mouse_D, My.Resources.bg_mouse_w)))
                End If
            ElseIf textImageCell.mouseoverrow OrElse textImageCell.mouserightclickrow OrElse (textImageCell.mrow OrElse selectedUser) Then

                If textImageCell.dblclickrow = False Then
                    DrawBackgroundImage(e.Graphics, backgroundRec, If(HIDE_PHOTO, If(OM.Common.Template.IS_DARK_THEME, My.Resources.bg3_without_photo_D, My.Resources.bg3_without_photo_w), If(OM.Common.Template.IS_DARK_THEME, My.Resources.bg3_1_D, My.Resources.bg3_1_w)))
                End If

            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'Currently draw background image for online and chat key match condition

    Private Function IsChatKeyMatch(ByVal textImageCell As TextAndImageCell, ByVal CHAT_KEY As String) As Boolean
        ' An empty key never matches. The Key.Bare comparison is an exact, case-sensitive match
        ' against the untrimmed CHAT_KEY. For ckey, "/Announce" becomes "@", and a trimmed key
        ' matches that form or the same form prefixed with "A". For example, a ckey of
        ' "x/Announce" gives "x@", which matches "x@" or "Ax@".
        Try
            If String.IsNullOrEmpty(CHAT_KEY) Then
                Return False
            ElseIf textImageCell.Key IsNot Nothing AndAlso CHAT_KEY.Equals(textImageCell.Key.Bare) Then
                Return True
            ElseIf textImageCell.ckey IsNot Nothing Then
                Dim asdckey As String = textImageCell.ckey.Replace("/Announce", "@")
                Return CHAT_KEY.Equals(textImageCell.ckey) OrElse CHAT_KEY.Trim.Equals(asdckey) OrElse CHAT_KEY.Trim.Equals(String.Format("A{0}", asdckey))
            End If

            Return False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Draws the background image on specified row .
    ''' </summary>
    ''' <param name="g">Graphics class object</param>
    ''' <param name="rect">rect.</param>
    ''' <param name="img">Background image.</param>
    Private Sub DrawBackgroundImage(ByVal g As Graphics, ByVal rect As Rectangle, ByVal img As Image)
        Try
            ' DrawImage with a destination rectangle stretches img to fill rect, so the image's
            ' size does not need to match the row.
            g.DrawImage(img, rect)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
