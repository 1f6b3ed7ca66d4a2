' Paints the custom parts of a user-list grid cell: status, leave and terminal-client icons, the
' subtitle message text, and the row background. ShowNetworkIconWithPhoto and
' HideNetworkIconWithPhoto place icons at horizontal offsets that move right outside the recent
' tab and when a leave marker is drawn. One variant also draws a device image and the other does
' not. GetPersonalMessage chooses the subtitle text that ChangePersonalMessageColorInRecentTab
' then draws. DrawCellBackground uses IsChatKeyMatch and IsFirstRowOfChat to pick a highlight.
' Most methods log and swallow exceptions, so a failure leaves the cell partly painted.
Imports OM
Imports OM.Common
Imports OM.User
Imports OM.Plugin.ContactTree
Imports OM.Client
Imports System.Linq
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports PrivoRio.Common
Imports OM.ChatCommands
Imports OM.Plugin
Imports Newtonsoft.Json
Imports OM.File
Imports OM.Snip.Screenshot
Imports System.Web


#Region "Delegate"

Partial Public Class frmUsers
  Inherits Form

  ''' <summary>
  ''' Icon columns start at 75 (network), 60 (device) and 74 (terminal), and each moves 21 px right
  ''' outside the recent tab (96, 81, 95). With leave, network and device are reset to 86/73 (107/94
  ''' outside the recent tab), but the terminal column is not reset.
  ''' </summary>
  Private Sub ShowNetworkIconWithPhoto(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView, ByVal search As Boolean, ByVal topalign As Boolean, ByVal stringSize As SizeF, ByVal scrollwidth As Integer, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean, ByVal isrecenttabselected As Boolean)
    Try
      ' Message rows get no status icons.
      If textImageCell.IsMessage Then Return
      Dim networkiconincrement As Integer = 75
      Dim deviceimagencrement As Integer = 60
      Dim leaveiconincrement As Integer = 74
      Dim leaveincrement As Integer = 0
      If Not isrecenttabselected Then
        networkiconincrement += 21
        deviceimagencrement += 21
        leaveiconincrement += 21
      End If
      ' The leave marker sits at X+60 in the recent tab and at X+82 otherwise, ahead of the
      ' shifted status icons. When both leave flags are set, the today image wins.
      If isLeaveToday OrElse isLeaveTomorrow Then
        networkiconincrement = 86
        deviceimagencrement = 73
        If Not isrecenttabselected Then
          networkiconincrement += 21
          deviceimagencrement += 21
          leaveincrement = 22
        End If
        e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), (e.CellBounds.X + leaveincrement) + 60, e.CellBounds.Y + 30, 10, 10)

      End If
      ' The terminal icon is drawn for every status except Offline, and for Mobile only when
      ' mobile counts as online. It pushes the network icon 14 px right. For example, in the
      ' recent tab with leave, the terminal icon goes at X+86 and the network icon at X+100.
      If isTerminalClient Then
        If textImageCell.status <> UserStatus.Offline Then
          If textImageCell.status <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
            If isLeaveToday OrElse isLeaveTomorrow Then leaveiconincrement += 12
            networkiconincrement += 14
            e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + leaveiconincrement, e.CellBounds.Y + 30, 10, 10)
          End If
        End If
      End If
      ' For Online, the vertical offset depends on the measured text. Tall or crowded text (height
      ' over 28, or a grid under 220 px with text wider than 136) puts the icon at Y+32, or Y+30
      ' when top-aligned and not searching.
      If textImageCell.status = UserStatus.Online Then
        If textImageCell.DeviceImage IsNot Nothing Then
          e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 30, 10, 10)
        End If
        If stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 136) Then
          If search Then
            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
          ElseIf topalign Then
            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30)
          Else
            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
          End If
        ElseIf Convert.ToInt32(Decimal.Truncate(stringSize.Width)) = 134 AndAlso dgv.Width < 250 Then
          ' This branch is reached only when the truncated width is exactly 134 and the grid is
          ' under 250 px wide, and it lifts the icon to Y+23.
          e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 23)
        ElseIf topalign Then
          e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 26)
        Else
          e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        End If
      ElseIf textImageCell.status = UserStatus.Mobile Then
        ' With mobile shown as online, the mobile icon takes the network column next to the device
        ' image. Otherwise it takes the device column and no device image is drawn.
        If DISPLAY_MOBILE_STATUS_ONLINE Then
          If textImageCell.DeviceImage IsNot Nothing Then
            e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 30, 10, 10)
          End If
          If stringSize.Height > 28 Then
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 28, 10, 10)
          Else
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + networkiconincrement - 1, e.CellBounds.Y + 30, 10, 10)
          End If
        Else
          If stringSize.Height > 28 Then
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 28, 10, 10)
          Else
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 30, 10, 10)
          End If
        End If
      ElseIf textImageCell.status = UserStatus.Offline Then
        ' Offline icons use the device column, moved 4 px right only in the wrapped,
        ' non-top-aligned case.
        If (stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 133)) AndAlso Not topalign Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceimagencrement + 4, e.CellBounds.Y + 32)
        ElseIf (stringSize.Width + (e.CellBounds.Width - stringSize.Width + scrollwidth)) >= dgv.Width AndAlso stringSize.Width > 285 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 26)
        ElseIf topalign AndAlso search Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 26)
        ElseIf topalign AndAlso search = False Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 28)
        Else : e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 32)
        End If
      Else
        ' Any other status is drawn as idle, with the device image when there is one.
        If textImageCell.DeviceImage IsNot Nothing Then
          e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + deviceimagencrement, e.CellBounds.Y + 30, 10, 10)
        End If
        If stringSize.Height > 28 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        ElseIf Convert.ToInt32(Decimal.Truncate(stringSize.Width)) = 134 AndAlso dgv.Width < 250 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 27)
        Else
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        End If
      End If

    Catch ex As Exception
      ' The exception is only logged, so icons drawn before the failure stay on the cell.
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Same layout rules as the photo variant, but with a single icon column and no device image. The
  ''' column is 60 (81 outside the recent tab), or 75/96 with leave, and 14 more when the terminal
  ''' icon is drawn.
  ''' </summary>
  Private Sub HideNetworkIconWithPhoto(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView, ByVal search As Boolean, ByVal topalign As Boolean, ByVal stringSize As SizeF, ByVal scrollwidth As Integer, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean, ByVal isrecenttabselected As Boolean)
    Try
      If textImageCell.IsMessage Then Return
      Dim networkiconincrement As Integer = 60
      Dim leaveincrement As Integer = 0

      If Not isrecenttabselected Then
        networkiconincrement += 21
      End If
      If isLeaveToday OrElse isLeaveTomorrow Then
        networkiconincrement = 75
        If Not isrecenttabselected Then
          networkiconincrement += 21
          leaveincrement = 22
        End If
        e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), (e.CellBounds.X + leaveincrement) + 60, e.CellBounds.Y + 30, 10, 10)
      End If
      If isTerminalClient Then
        If textImageCell.status <> UserStatus.Offline Then
          If textImageCell.status <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
            ' For example, outside the recent tab without leave, the column goes 81 → 95, so the
            ' status icon follows the terminal icon.
            networkiconincrement += 14
            ' The terminal icon uses X+60 only when there is no device image and no leave.
            ' Otherwise it uses X+75, plus the leave shift outside the recent tab.
            If textImageCell.DeviceImage Is Nothing AndAlso Not isLeaveToday AndAlso Not isLeaveTomorrow Then
              e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + 60, e.CellBounds.Y + 30, 10, 10)
            Else : e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + 75 + leaveincrement, e.CellBounds.Y + 30, 10, 10)
            End If
          End If
        End If
      End If
      ' In the tall or crowded case, all three branches draw at the same Y+30.
      If textImageCell.status = UserStatus.Online Then
        If stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 136) Then
          If search Then
            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30)
          ElseIf topalign Then
            e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30)
          Else : e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30)
          End If
        ElseIf Convert.ToInt32(Decimal.Truncate(stringSize.Width)) = 134 AndAlso dgv.Width < 250 Then
          e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 23)
        ElseIf topalign Then
          e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 26)
        Else : e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        End If
      ElseIf textImageCell.status = UserStatus.Mobile Then
        If stringSize.Height > 28 Then
          e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 28, 10, 10)
        Else
          ' When searching with a leave marker, the mobile icon is pulled 2 px left.
          If search AndAlso (isLeaveToday OrElse isLeaveTomorrow) Then
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + networkiconincrement - 2, e.CellBounds.Y + 30, 10, 10)
          Else
            e.Graphics.DrawImage(GetMobileStatusImage, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30, 10, 10)
          End If
        End If
      ElseIf textImageCell.status = UserStatus.Offline Then
        ' Unlike the photo variant, offline uses the shared network column here, so leave and
        ' terminal shifts apply to it.
        If (stringSize.Height > 28 OrElse (dgv.Width < 220 AndAlso stringSize.Width > 133)) AndAlso Not topalign Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        ElseIf (stringSize.Width + (e.CellBounds.Width - stringSize.Width + scrollwidth)) >= dgv.Width AndAlso stringSize.Width > 285 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 26)
        ElseIf topalign AndAlso search Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 26)
        ElseIf topalign AndAlso search = False Then
          e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 28)
        Else : e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        End If
      Else
        If stringSize.Height > 28 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 30)
        ElseIf Convert.ToInt32(Decimal.Truncate(stringSize.Width)) = 134 AndAlso dgv.Width < 250 Then
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 27)
        Else
          e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + networkiconincrement, e.CellBounds.Y + 32)
        End If
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Cuts 16 characters from the end, then 6 more per pass, until the measured width is at most ww
  ''' − 100. For example, a 40-character name is tried at 24, 18, 12… characters. If the length
  ''' would go negative, Mid throws, and the catch returns Nothing.
  ''' </summary>
  Private Function AcknowledgeNameTrim(ByVal str As String, ByVal s As Size, ByVal f As Font, ByVal ww As Integer) As String
    Try
      Dim n As Integer = 16
      Dim newstr As String = Mid(str, 1, str.Length - n)
      Dim stringSize1 = TextRenderer.MeasureText(newstr, f)
      While stringSize1.Width > (ww - 100)
        n += 6
        newstr = Mid(str, 1, str.Length - n)
        stringSize1 = TextRenderer.MeasureText(newstr, f)
      End While
      Return newstr
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' rect2 is a structure passed ByVal, so every shift below changes only this call's copy.
  ''' </summary>
  Private Sub ChangePersonalMessageColorInRecentTab(ByVal istyping As Boolean, ByVal isdraft As Boolean, ByVal egraphics As Graphics, ByVal personalMessage As String, ByVal subtitleFont As Font,
                                                    ByVal rect2 As Rectangle, ByVal personalMessageColor As Color, ByVal flags As TextFormatFlags, ByVal IsTerminalClient As Boolean,
                                                    ByVal textImageCell As TextAndImageCell, ByVal chatbullet As Bitmap, ByVal IsLeave As Boolean)
    Try
      ' Terminal-client user rows (not tagged "CU") move the text 14 px right, past the terminal
      ' icon. They move 6 px more with a chat bullet and no device image, or 1 px more with
      ' neither.
      If IsTerminalClient Then
        If textImageCell.status <> UserStatus.Offline Then
          If textImageCell.status <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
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
      End If
      ' Typing text is drawn in the typing colour for every tag except "A", and takes priority
      ' over a draft.
      If istyping AndAlso textImageCell.Tag <> "A" Then
        TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, Template.TYPING_COLOR, flags)
      ElseIf isdraft AndAlso textImageCell.Tag <> "A" AndAlso Not String.IsNullOrEmpty(personalMessage.Trim) Then
        Dim stringsize As New SizeF
        ' The label is measured with MeasureString, wrapped to rect2's width, and that width sets
        ' where the draft text starts.
        stringsize = egraphics.MeasureString(ChangeLanguageForText("Draft:"), subtitleFont, rect2.Width)
        If textImageCell.DeviceImage Is Nothing AndAlso chatbullet Is Nothing Then
          ' With no device image and no bullet, the label area is cut by 70 and fixed at 28 px
          ' high before the label is drawn.
          rect2 = New Rectangle(rect2.X, rect2.Y, rect2.Width - 70, 28)
        End If
        TextRenderer.DrawText(egraphics, ChangeLanguageForText("Draft:"), subtitleFont, rect2, Color.Red, flags)
        ' The draft text starts 2 px after the measured "Draft:" label. Its width is cut by 70
        ' once: here, unless it was already cut above.
        rect2 = New Rectangle(CInt(rect2.X + stringsize.Width + 2), rect2.Y, If(textImageCell.DeviceImage Is Nothing AndAlso chatbullet Is Nothing, rect2.Width, rect2.Width - 70), 28)
        TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, personalMessageColor, flags)
      Else
        ' A new message on a "CU" or "AIU" row moves the text 6 px. Without one, it moves 10 px
        ' only when photos are hidden and X is between 100 and 120.
        If (textImageCell.Tag = "CU" OrElse textImageCell.Tag = "AIU") AndAlso textImageCell.NewMessage Then
          rect2 = New Rectangle(rect2.X + 6, rect2.Y, rect2.Width, rect2.Height)
        ElseIf (textImageCell.Tag = "CU" OrElse textImageCell.Tag = "AIU") AndAlso textImageCell.NewMessage = False AndAlso rect2.X > 100 AndAlso rect2.X < 120 AndAlso HIDE_PHOTO Then
          rect2 = New Rectangle(rect2.X + 10, rect2.Y, rect2.Width, rect2.Height)
        Else
          If HIDE_PHOTO = False Then
            If IsLeave Then
              ' The leave shift applies only to statuses that are neither Offline nor Online, and
              ' only when there is no bullet or device image.
              If textImageCell.status <> UserStatus.Offline AndAlso textImageCell.status <> UserStatus.Online AndAlso chatbullet Is Nothing AndAlso textImageCell.DeviceImage Is Nothing Then
                rect2 = New Rectangle(rect2.X + 6, rect2.Y, rect2.Width, rect2.Height)
              End If
            End If
          End If
        End If
        If HIDE_PHOTO Then
          Dim stringsize As New SizeF
          stringsize = TextRenderer.MeasureText(personalMessage, subtitleFont)
          ' For example, Width 200 and X 90 give 110. Text 150 px wide then sets Width to 100,
          ' leaving a 10 px margin.
          If (rect2.Width - rect2.X) < stringsize.Width Then
            rect2.Width = (rect2.Width - rect2.X) - 10
          Else
            If IsLeave Then
              If textImageCell.status <> UserStatus.Offline AndAlso textImageCell.status <> UserStatus.Online AndAlso chatbullet Is Nothing AndAlso textImageCell.DeviceImage IsNot Nothing Then
                rect2 = New Rectangle(rect2.X + 4, rect2.Y, rect2.Width, rect2.Height)
              End If
            End If
          End If
        End If
        ' The flags passed in are ignored here; the final text always ends with an ellipsis and
        ' shows '&' literally.
        TextRenderer.DrawText(egraphics, personalMessage, subtitleFont, rect2, personalMessageColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Compares this row with the row GetRowIndex gives for the chat key. On an exception, Nothing
  ''' converts to False.
  ''' </summary>
  Private Function IsFirstRowOfChat(ByVal rowindex As Integer, ByVal chatKey As String) As Boolean
    Try
      Dim fRow As Integer = GetRowIndex(chatKey)
      If fRow = rowindex Then
        Return True
      Else : Return False
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Starts from the percent-decoded text (for example, "%20" becomes a space). Tag "A" rows with
  ''' blank text use the cell's message instead.
  ''' </summary>
  Private Function GetPersonalMessage(ByVal str2 As String, ByVal textImageCell As TextAndImageCell, ByVal RECENT_TAB_SELECTED As Boolean, ByVal search As Boolean, ByVal status As String) As String
    Try
      Dim personalmessage = String.Empty
      personalmessage = Uri.UnescapeDataString(str2.Trim)

      If String.IsNullOrEmpty(str2.Trim) AndAlso textImageCell.Tag = "A" Then
        personalmessage = textImageCell.message
      End If

      ' Only in the recent tab outside search, later lines override earlier ones: the last
      ' message, then the draft, then the typing text.
      If RECENT_TAB_SELECTED AndAlso search = False Then
        If String.IsNullOrEmpty(textImageCell.LastMessage) = False Then personalmessage = textImageCell.LastMessage
        If textImageCell.IsDraft AndAlso String.IsNullOrEmpty(textImageCell.DraftMessage) = False Then personalmessage = textImageCell.DraftMessage
        If String.IsNullOrEmpty(textImageCell.TypingMessage) = False Then personalmessage = textImageCell.TypingMessage
        ' A blank last message replaces everything with the status text, even typing or draft
        ' text.
        If String.IsNullOrWhiteSpace(textImageCell.LastMessage) Then personalmessage = status

        ' The four replacements run from the inside out, starting with ReplaceLTamp, before HTML
        ' tags are removed.
        personalmessage = ReplaceVBTab(ReplaceApostrapheChar(ReplaceGTamp(ReplaceLTamp(personalmessage))))
        personalmessage = RemoveHTMLTag(personalmessage, True)
      End If
      Return personalmessage
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The HIDE_PHOTO parameter shadows any member of the same name, so the caller decides which
  ''' image set is used. The rectangle is inset by the border arguments and is 1 px shorter than the
  ''' cell.
  ''' </summary>
  Private Sub DrawCellBackground(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal CHAT_KEY As String, ByVal search As Boolean, ByVal selectedUser As Boolean, ByVal leftalignborder As Integer, ByVal rightalignborder As Integer, ByVal HIDE_PHOTO As Boolean)
    Try
      Dim rect As Rectangle = New Rectangle(e.CellBounds.X + leftalignborder, e.CellBounds.Y, e.CellBounds.Width - rightalignborder, e.CellBounds.Height - 1)
      ' The active-chat highlight needs a non-double-clicked row, no search, at least one open
      ' browser chat, and a key match. It is then drawn only on the chat's first row.
      If Not textImageCell.dblclickrow AndAlso Not search AndAlso BrowserChatCollection.GetChatsCount > 0 AndAlso IsChatKeyMatch(textImageCell, CHAT_KEY) Then
        ' Clipping to the cell bounds keeps the background image from spilling into neighbouring
        ' cells.
        e.Graphics.SetClip(e.CellBounds)
        If IsFirstRowOfChat(e.RowIndex, CHAT_KEY) Then
          Dim bgImage As Image = If(HIDE_PHOTO, If(Template.IS_DARK_THEME, My.Resources.bg_without_photo_D, My.Resources.bg_without_photo_w), If(Template.IS_DARK_THEME, My.Resources.bg_mouse_D, My.Resources.bg_mouse_w))
          DrawBackgroundImage(e.Graphics, rect, bgImage)
        End If
      ElseIf textImageCell.mouseoverrow OrElse textImageCell.mouserightclickrow OrElse textImageCell.mrow OrElse selectedUser Then
        ' Hover, right-click, mrow or selected rows get the lighter image, unless the row is
        ' double-clicked.
        If Not textImageCell.dblclickrow Then
          Dim bgImage As Image = If(HIDE_PHOTO, If(Template.IS_DARK_THEME, My.Resources.bg3_without_photo_D, My.Resources.bg3_without_photo_w), If(Template.IS_DARK_THEME, My.Resources.bg3_1_D, My.Resources.bg3_1_w))
          DrawBackgroundImage(e.Graphics, rect, bgImage)
        End If
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' An empty key never matches. The cell's bare Key is tried first. Otherwise ckey must match as
  ''' is, or with "/Announce" replaced by "@", or with an "A" in front of that. For example,
  ''' "team/Announce" matches "team@" or "Ateam@".
  ''' </summary>
  Private Function IsChatKeyMatch(ByVal textImageCell As TextAndImageCell, ByVal CHAT_KEY As String) As Boolean
    Try
      If String.IsNullOrEmpty(CHAT_KEY) Then
        Return False
      ElseIf textImageCell.Key IsNot Nothing AndAlso CHAT_KEY.Equals(textImageCell.Key.Bare) Then
        Return True
      ElseIf textImageCell.ckey IsNot Nothing Then
        Dim announceFormat As String = textImageCell.ckey.Replace("/Announce", "@")
        Return CHAT_KEY.Equals(textImageCell.ckey) OrElse
               CHAT_KEY.Trim.Equals(announceFormat) OrElse
               CHAT_KEY.Trim.Equals(String.Format("A{0}", announceFormat))
      Else
        Return False
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function
  ''' <summary>
  ''' Keeps a failing image draw from ending the cell's paint; the error is only logged.
  ''' </summary>
  Private Sub DrawBackgroundImage(ByVal g As Graphics, ByVal rect As Rectangle, ByVal img As Image)
    Try
      g.DrawImage(img, rect)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' The right edge stays 8 px inside the cell in the recent tab and 14 px inside otherwise. For
  ''' example, Right 300 in the recent tab gives a limit of 292, so a rect at X 100 gets width 192.
  ''' The width never goes below 0.
  ''' </summary>
  Private Function FitSearchMessageRect(ByVal e As DataGridViewCellPaintingEventArgs, ByVal r As Rectangle) As Rectangle
    Dim rightLimit As Integer = e.CellBounds.Right - If(RECENT_TAB_SELECTED, 2, 8) - 6
    If r.Right > rightLimit Then
      r.Width = Math.Max(0, rightLimit - r.X)
    End If
    Return r
  End Function

End Class
#End Region
