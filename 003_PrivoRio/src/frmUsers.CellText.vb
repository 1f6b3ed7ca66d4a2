' Paints the text layer of one row in a contact-list DataGridView during cell painting. Row data
' comes from the TextAndImageCell in column 0. Rows whose cell reports User take the long path:
' look up live status and leave state, draw the background and a photo or small tag icon, draw the
' name, then the second-line text (status, message, member count, model name, unread bubble), then
' a date for search hits. Other rows are drawn as group headers. Offsets depend on form-wide flags
' and the search argument, and fonts are cached in fields shared across calls.
#Region "Imports"

Imports OM.Client.PacketFactory
Imports OM.Packet.PacketFactory
Imports OM.User
Imports OM.Client
Imports OM.Common.Template
Imports OM.Common
Imports OM.OMDB.DBUser
Imports DB = OM.OMDB
Imports System.Drawing.Drawing2D
Imports OM.Common.Modcommon
Imports OM.Packet.ChatHistory
Imports OM.Packet.ChatLogModule
Imports System.Runtime.InteropServices
Imports System.IO.Directory
Imports System.Security.Permissions
Imports OM.Packet
Imports InputMessenger

#End Region

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws everything except what the grid paints itself for one cell. The color1 and color2
    ''' parameters are not read in this body. The search argument switches to the search-results
    ''' layout, which mostly adds about 22 pixels of left indent on the contacts tab. Every drawing
    ''' call goes to e.Graphics at positions relative to e.CellBounds. Width-based rectangles use
    ''' dgv.Width, so the rows' layout follows the grid's width rather than the cell's width.
    ''' </summary>
    Private Sub RenderCellText(ByVal color1 As Color, ByVal color2 As Color, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal dgv As System.Windows.Forms.DataGridView, ByVal search As Boolean)
        Try
            ' If FormattedValue is Nothing, ToString throws a NullReferenceException. The outer
            ' Catch logs it and the cell keeps only what the grid already painted.
            Dim text As String = e.FormattedValue.ToString()

            ' Blank or whitespace-only text leaves the cell untouched. This happens before the
            ' fonts are built, so an early return never disposes or replaces the cached fonts.
            If text.Trim().Equals("") Then
                Return
            End If

            Dim splittedValues As String()
            Dim chatroom As String = ""
            Dim textSize As Size

            Dim loc As New Point(e.CellBounds.X + xaxis, CInt(e.CellBounds.Y + (e.CellBounds.Height / 4) - (yaxis / 2)))
            Dim startDrawShape As Boolean = False

            Dim loc2 As Point
            Dim tmpRect As Rectangle
            Dim smallRect As Rectangle

            Dim userStatus As String

            Dim flags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis

            If _cellFontSizeKey <> 1209 Then
                If _cellFontName IsNot Nothing Then _cellFontName.Dispose()
                If _cellFontNameBold IsNot Nothing Then _cellFontNameBold.Dispose()
                If _cellFontSubtitle IsNot Nothing Then _cellFontSubtitle.Dispose()

                _cellFontName = New Font("Calibri", 12.0F, FontStyle.Regular)
                _cellFontNameBold = New Font("Calibri", 12.0F, FontStyle.Bold)
                _cellFontSubtitle = New Font("Calibri", 9.0F, FontStyle.Regular)

                _cellFontSizeKey = 1209
            End If


            ' These locals only alias the cached field fonts. They must not be disposed here,
            ' because the fields own them.
            Dim fontName As Font = _cellFontName
            Dim fontNameBold As Font = _cellFontNameBold
            Dim fontSubTitle As Font = _cellFontSubtitle

            Dim statusText As String = ""
            Dim personalMessage As String = ""

            Dim widh As Integer = 0
            Dim drawRing As Boolean = False
            Dim userLeaveExists As Boolean
            Dim isLeaveTomorrow As Boolean
            ' Two oranges are in use. The hex one paints parenthesised status text and some
            ' offline second lines. color2TypingText paints the personal message of rows with a
            ' new unread message.
            Dim color As Color = ToColor("#f89406")
            Dim color2TypingText As Color = Color.FromArgb(255, 140, 0)

            ' The row data always comes from column 0, whatever column is being painted. If that
            ' cell is not a TextAndImageCell, the cast throws and the whole cell is skipped via
            ' the Catch.
            Dim tac As TextAndImageCell = CType(dgv.Item(0, e.RowIndex), TextAndImageCell)

            If HIDE_PHOTO AndAlso Not search Then
                xaxis = 35
                ' xaxis is not declared here, and this method overwrites it on every call. With
                ' hidden photos the text starts 35 pixels into the cell, otherwise 55. The Y value
                ' is a quarter of the cell height minus half of yaxis. For example, a cell at
                ' Y=100 with height 56 and yaxis 10 gives 100 + 14 - 5 = 109.
                loc = New Point(e.CellBounds.X + xaxis, CInt(e.CellBounds.Y + (e.CellBounds.Height / 4) - (yaxis / 2)))
            Else
                xaxis = 55
                loc = New Point(e.CellBounds.X + xaxis, CInt(e.CellBounds.Y + (e.CellBounds.Height / 4) - (yaxis / 2)))
            End If

            If tac.User Then
                splittedValues = Split(text, TEXT_SEPARATOR)

                If splittedValues.Length > 2 Then
                    chatroom = ReplaceAmpSymbol(splittedValues(2))
                End If

                drawRing = tac.Tag.Equals("OU")

                If tac.status = OM.User.UserStatus.OFFLINE_MODE Then
                    drawRing = True
                End If

                ' Only the "OU" and "U" tags are refreshed from UserCollection and the leave
                ' helpers. For other tags both leave flags stay False and statusText stays empty.
                ' If the user is not found, tac.status keeps its previous value and statusText
                ' stays empty.
                If tac.Tag = "OU" OrElse tac.Tag = "U" Then
                    Dim u As LUser = UserCollection.GetUser(tac.UserId)

                    userLeaveExists = UserLeavesHelper.CheckUserInTodayLeave(tac.UserId)
                    isLeaveTomorrow = UserLeavesHelper.CheckUserInTomorrowLeave(tac.UserId)

                    If u IsNot Nothing Then
                        tac.status = u.UserStatus
                        statusText = GetUserListStatus(u, True)
                    End If
                End If

                Dim isTerminalClient = tac.IsTerminalClient
                ' isLeaves is True when the user is on leave today or tomorrow. Nearly every
                ' offset below adds roughly 10 to 18 pixels when it is set, to make room for the
                ' leave marker drawn elsewhere.
                Dim isLeaves = If(userLeaveExists = True, True, isLeaveTomorrow)

                If tac.LastMessage Is Nothing Then
                    tac.LastMessage = String.Empty
                End If

                Dim bubbleImage As Bitmap

                ' The bubble image is fetched only for rows with a chat key that are not drafts.
                ' Otherwise bubbleImage stays Nothing, and the branches below that test
                ' bubbleImage Is Nothing pick their no-bubble offsets.
                If tac.ckey IsNot Nothing AndAlso Not tac.IsDraft Then
                    bubbleImage = GetChatBullet(tac.ckey, tac)
                End If

                personalMessage = GetPersonalMessage(chatroom, tac, RECENT_TAB_SELECTED, search, statusText)

                Dim chatroomSize As SizeF = e.Graphics.MeasureString(chatroom, fontSubTitle, dgv.Width - 75)

                ' When the visible rows are taller than the grid, so the list scrolls, widh
                ' becomes 75 instead of 85. It is passed to the photo-mode network icon helpers
                ' and reused later as a bubble X offset.
                If dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                    widh = 75
                Else
                    widh = 85
                End If

                If RECENT_TAB_SELECTED AndAlso Not search Then
                    startDrawShape = False
                    chatroomSize.Width = 0
                    chatroomSize.Height = 0
                End If

                ' With no personal message, the status text takes the place of the chatroom text.
                ' The second-line branches that draw chatroom then show the status.
                If String.IsNullOrEmpty(personalMessage) Then
                    chatroom = statusText
                End If

                ' Selection is read from the painted cell, not from column 0, while the row flags
                ' (dblclickrow, mrow) come from the column-0 cell.
                Dim cellSelected As Boolean = dgv.Item(e.ColumnIndex, e.RowIndex).Selected
                Dim selectionTextColor As Color = Template.ROW_SEL_FORE_COLOR2
                ' The container saves the Graphics state, so clips or transforms set by
                ' DrawCellBackground are undone at EndContainer. Without it, later text could be
                ' clipped to the background area.
                Dim state As GraphicsContainer = e.Graphics.BeginContainer()

                Dim draw_background As Long
                Dim draw_background_width As Long

                If RECENT_TAB_SELECTED Then
                    draw_background = 3
                    draw_background_width = 5
                Else
                    draw_background = 13
                    draw_background_width = 21
                End If

                DrawCellBackground(e, tac, CHAT_KEY, search, cellSelected, CInt(draw_background), CInt(draw_background_width), HIDE_PHOTO)

                e.Graphics.EndContainer(state)

                Dim userCounts As String = tac.chatroomUserscount

                ' In hidden-photo mode outside search, group-type tags get a small fixed icon at
                ' about 25 to 31 pixels in. All other tags go to the network icon helpers instead.
                ' ShowNetworkIcon returns a new loc, so the name can shift after the icon, while
                ' HideNetworkIcon leaves loc as it was.
                If HIDE_PHOTO AndAlso Not search Then
                    Select Case tac.Tag
                        Case "CU"
                            If RECENT_TAB_SELECTED Then
                                e.Graphics.DrawImageUnscaled(My.Resources.hash_10, e.CellBounds.X + 27, e.CellBounds.Y + 4)
                            Else
                                e.Graphics.DrawImageUnscaled(My.Resources.hash_10, e.CellBounds.X + 31, e.CellBounds.Y + 4)
                            End If
                        Case "GC"
                            e.Graphics.DrawImage(My.Resources.c_gc_10, e.CellBounds.X + 26, e.CellBounds.Y + 4, 10, 10)
                        Case "A"
                            e.Graphics.DrawImage(My.Resources.announcementrecent2, e.CellBounds.X + 25, e.CellBounds.Y + 4, 11, 12)
                        Case "AIU"
                            e.Graphics.DrawImage(My.Resources.ai_10, If(RECENT_TAB_SELECTED = True, e.CellBounds.X + 27, e.CellBounds.X + 31), e.CellBounds.Y + 4, 10, 10)
                        Case Else
                            If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing Then
                                loc = ShowNetworkIcon(e, tac, loc, userLeaveExists, isLeaveTomorrow, isTerminalClient, RECENT_TAB_SELECTED, search)
                            Else
                                HideNetworkIcon(e, tac, loc, userLeaveExists, isLeaveTomorrow, isTerminalClient, RECENT_TAB_SELECTED, search)
                            End If
                    End Select
                Else
                    ' In photo mode the picture sits 11 pixels in on the recent tab and 33 on the
                    ' contacts tab. Most tags are scaled to 38×38.
                    Dim cellImageXPos As Integer

                    If RECENT_TAB_SELECTED Then
                        cellImageXPos = 11
                    Else
                        cellImageXPos = 33
                    End If

                    If tac.Tag.Equals("CU") OrElse tac.Tag.Equals("CG") OrElse tac.Tag.Equals("AIU") Then
                        e.Graphics.DrawImage(tac.Image, e.CellBounds.X + cellImageXPos, e.CellBounds.Y + 8, 38, 38)
                    ElseIf tac.Tag.Equals("GC") Then
                        ' A "GC" image 26 pixels wide or less is drawn unscaled and nudged 4 right
                        ' and 5 down to centre it in the slot. For example, a 24-pixel icon on the
                        ' contacts tab lands at X+37, Y+13. Larger ones start at the plain slot
                        ' corner.
                        If tac.Image.Width <= 26 Then
                            e.Graphics.DrawImageUnscaled(tac.Image, e.CellBounds.X + cellImageXPos + 4, e.CellBounds.Y + 13)
                        Else
                            e.Graphics.DrawImageUnscaled(tac.Image, e.CellBounds.X + cellImageXPos, e.CellBounds.Y + 8)
                        End If
                    Else
                        e.Graphics.DrawImage(tac.Image, e.CellBounds.X + cellImageXPos, e.CellBounds.Y + 6, 38, 38)
                    End If

                    ' The empty Case lets the group-type tags skip the network icon entirely. User
                    ' rows get the device icon only when IP ranges are enabled, a device image
                    ' exists, and the row is not drawn with the ring.
                    Select Case tac.Tag
                        Case "CU", "CG", "GC", "A", "AIU"
                        Case Else
                            If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                ShowNetworkIconWithPhoto(e, tac, dgv, search, startDrawShape, chatroomSize, widh, userLeaveExists, isLeaveTomorrow, isTerminalClient, RECENT_TAB_SELECTED)
                            Else
                                HideNetworkIconWithPhoto(e, tac, dgv, search, startDrawShape, chatroomSize, widh, userLeaveExists, isLeaveTomorrow, isTerminalClient, RECENT_TAB_SELECTED)
                            End If
                    End Select
                End If

                If RECENT_TAB_SELECTED Then
                    splittedValues(0) = splittedValues(0).Replace(vbNewLine, " ").Replace(vbCr, " ").Replace(vbLf, " ")

                    If tac.ackGuid IsNot Nothing Then
                        ShowAcknowledgementIcon(e, tac, dgv)
                    End If
                End If

                ' On the recent tab with hidden photos, a row that has status text moves its text
                ' 7 pixels right.
                If RECENT_TAB_SELECTED AndAlso HIDE_PHOTO AndAlso Not search AndAlso Not String.IsNullOrEmpty(statusText) Then
                    loc.X = loc.X + 7
                End If

                If chatroomSize.Height < 28 AndAlso Convert.ToInt32(Decimal.Truncate(chatroomSize.Width)) = 134 AndAlso dgv.Width < 250 AndAlso Not HIDE_PHOTO Then
                    loc = New Point(loc.X, loc.Y - 4)
                End If

                If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso HIDE_PHOTO AndAlso tac.Tag <> "U" Then
                    loc.X = loc.X + 1
                End If

                ' In photo mode or search, AI, chatroom and group rows sit lower so their single
                ' line looks centred. An AI row with neither a model name nor a last message drops
                ' 10 pixels, the others 4.
                If Not HIDE_PHOTO OrElse search Then
                    If tac.Tag.Equals("AIU") Then
                        If String.IsNullOrEmpty(tac.ModelName) AndAlso String.IsNullOrEmpty(tac.LastMessage) Then
                            loc = New Point(loc.X, loc.Y + 10)
                        Else
                            loc = New Point(loc.X, loc.Y + 4)
                        End If
                    ElseIf tac.Tag.Equals("CU") OrElse tac.Tag.Equals("CG") Then
                        loc = New Point(loc.X, loc.Y + 4)
                    ElseIf RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso tac.Tag.Equals("GC") Then
                        loc = New Point(loc.X, loc.Y + 4)
                    End If
                End If

                Dim nameText As String = splittedValues(0)
                If tac.ckey IsNot Nothing AndAlso AckUnreadMessageCollection.CheckUserExists(tac.ckey) Then
                    textSize = TextRenderer.MeasureText(splittedValues(0), fontName)

                    If textSize.Width > (e.CellBounds.Width - 100) Then
                        nameText = AcknowledgeNameTrim(splittedValues(0), textSize, fontName, e.CellBounds.Width)
                    End If
                End If

                ' Every name rectangle is 28 pixels high and dgv.Width - 70 wide, and only X is
                ' adjusted below. On the contacts tab outside search the name moves 22 pixels
                ' right with photos or 8 without.
                tmpRect = New Rectangle(loc.X, loc.Y, dgv.Width - 70, 28)

                If Not RECENT_TAB_SELECTED AndAlso Not search AndAlso HIDE_PHOTO = False Then
                    tmpRect = New Rectangle(loc.X + 22, loc.Y, dgv.Width - 70, 28)
                ElseIf Not RECENT_TAB_SELECTED AndAlso Not search AndAlso HIDE_PHOTO = True Then
                    tmpRect = New Rectangle(loc.X + 8, loc.Y, dgv.Width - 70, 28)
                End If

                ' With leave, hidden photos and a bubble, the name moves 15 right when there is no
                ' device image. The ElseIf differs only by not testing the device image, so it
                ' catches the case where a device image is present and gives 12.
                If isLeaves AndAlso Not search AndAlso HIDE_PHOTO AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage IsNot Nothing Then
                    tmpRect = New Rectangle(loc.X + 15, loc.Y, dgv.Width - 70, 28)
                ElseIf isLeaves AndAlso Not search AndAlso HIDE_PHOTO AndAlso bubbleImage IsNot Nothing Then
                    tmpRect = New Rectangle(loc.X + 12, loc.Y, dgv.Width - 70, 28)
                End If

                ' Name colour priority: a selected, double-clicked row without Ctrl held, or any
                ' double-clicked row that is not ringed, gets ROW_SEL_FORE_COLOR at the default
                ' rectangle. Only rows failing both tests reach the status-specific offset tables
                ' below.
                If cellSelected AndAlso tac.dblclickrow AndAlso Not _ctrlkeyheld Then
                    TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                ElseIf tac.dblclickrow AndAlso Not drawRing Then
                    TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                Else
                    If drawRing OrElse statusText.Equals(ChangeLanguageForText("Offline")) Then
                        userStatus = tac.status.ToString

                        If userStatus.ToLower.Equals("mobile") AndAlso Not search Then

                            If RECENT_TAB_SELECTED Then
                                tmpRect = New Rectangle(loc.X + 2, loc.Y, dgv.Width - 70, 28)
                            Else
                                tmpRect = New Rectangle(loc.X + 22, loc.Y, dgv.Width - 70, 28)
                            End If

                            ' Hidden-photo offsets for offline mobile rows. Leave, device image,
                            ' bubble and tab each add their own shift, and the two GoTo draw jumps
                            ' exit early once a leave-plus-mobile case has its final rectangle.
                            ' Without hidden photos, the +2 or +22 set just above is used.
                            If HIDE_PHOTO Then
                                If isLeaves Then
                                    If tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                                        tmpRect = New Rectangle(loc.X + 16, loc.Y, dgv.Width - 70, 28)
                                    ElseIf tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso isLeaves = True Then
                                        tmpRect = New Rectangle(loc.X + 34, loc.Y, dgv.Width - 70, 28)
                                    Else
                                        If tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED Then
                                            If isLeaves Then

                                                userStatus = tac.status.ToString()

                                                If userStatus.ToLower.Equals("mobile") Then
                                                    tmpRect = New Rectangle(loc.X + 4, loc.Y, dgv.Width - 70, 28)
                                                    GoTo draw
                                                End If

                                            End If
                                        End If

                                        If tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso Not RECENT_TAB_SELECTED Then
                                            If isLeaves Then

                                                userStatus = tac.status.ToString()

                                                If userStatus.ToLower.Equals("mobile") Then
                                                    tmpRect = New Rectangle(loc.X + 16, loc.Y, dgv.Width - 70, 28)
                                                    GoTo draw
                                                End If

                                            End If
                                        End If

                                        ' Fallback for leave rows not settled above. For example,
                                        ' a leave row with a device image and a bubble skips both
                                        ' earlier branches and gets +25 here.
                                        If tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso isLeaves = True Then
                                            tmpRect = New Rectangle(loc.X + 16, loc.Y, dgv.Width - 70, 28)
                                        ElseIf tac.DeviceImage IsNot Nothing Then
                                            tmpRect = New Rectangle(loc.X + 25, loc.Y, dgv.Width - 70, 28)
                                        ElseIf tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing Then
                                            tmpRect = New Rectangle(loc.X + 8, loc.Y, dgv.Width - 70, 28)
                                        Else
                                            tmpRect = New Rectangle(loc.X + 12, loc.Y, dgv.Width - 70, 28)
                                        End If
                                    End If
                                Else
                                    If tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                                        tmpRect = New Rectangle(loc.X - 8, loc.Y, dgv.Width - 70, 28)
                                    ElseIf tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                                        tmpRect = New Rectangle(loc.X + 4, loc.Y, dgv.Width - 70, 28)
                                    ElseIf tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing Then
                                        tmpRect = New Rectangle(loc.X + 8, loc.Y, dgv.Width - 70, 28)
                                    ElseIf tac.DeviceImage IsNot Nothing Then
                                        tmpRect = New Rectangle(loc.X + 16, loc.Y, dgv.Width - 70, 28)
                                    End If
                                End If
                            End If
draw:
                            TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_DEACTIVE_COLOR, flags)
                            ' After drawing a deactivated name, control skips all the online-name
                            ' branches and joins the second-line step. The online colour is never
                            ' drawn over it.
                            GoTo drawPersonalAndChatroomMessages
                        End If
                    End If

                    If drawRing OrElse statusText.Equals(ChangeLanguageForText("Offline")) Then

                        If Not isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(loc.X - 8, loc.Y, dgv.Width - 70, 28)
                        ElseIf isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso Not RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(loc.X + 18, loc.Y, dgv.Width - 70, 28)
                        ElseIf isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(loc.X + 6, loc.Y, dgv.Width - 70, 28)
                        ElseIf Not isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(loc.X - 8, loc.Y, dgv.Width - 70, 28)
                        ElseIf isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso Not RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(loc.X + 12, loc.Y, dgv.Width - 70, 28)
                        ElseIf isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                            tmpRect = New Rectangle(tmpRect.X + 6, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                        End If

                        If Not RECENT_TAB_SELECTED AndAlso search Then
                            tmpRect = New Rectangle(tmpRect.X + 22, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                        End If

                        TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_DEACTIVE_COLOR, flags)
                    Else
                        ' From here on the row is online. Mobile rows with hidden photos are
                        ' placed by device image, bubble, tab and leave, and are drawn in the
                        ' normal selection colour. For example, a recent-tab row with a device
                        ' image, no bubble and leave ends at loc.X + 16.
                        userStatus = tac.status.ToString

                        If userStatus.ToLower.Equals("mobile") AndAlso HIDE_PHOTO Then
                            If tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                                tmpRect = New Rectangle(loc.X + 6, loc.Y, dgv.Width - 70, 28)

                                If isLeaves Then
                                    tmpRect = New Rectangle(loc.X + 16, loc.Y, dgv.Width - 70, 28)
                                End If

                            ElseIf tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso Not RECENT_TAB_SELECTED AndAlso search = False Then
                                tmpRect = New Rectangle(loc.X + 24, loc.Y, dgv.Width - 70, 28)
                            ElseIf tac.DeviceImage IsNot Nothing AndAlso Not search Then

                                tmpRect = New Rectangle(loc.X + 12, loc.Y, dgv.Width - 70, 28)

                                If isLeaves Then
                                    tmpRect = New Rectangle(loc.X + 24, loc.Y, dgv.Width - 70, 28)
                                End If

                            ElseIf isLeaves AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso Not search AndAlso Not RECENT_TAB_SELECTED Then
                                tmpRect = New Rectangle(loc.X + 9, loc.Y, dgv.Width - 70, 28)
                            ElseIf isLeaves AndAlso tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing AndAlso Not search AndAlso RECENT_TAB_SELECTED Then
                                tmpRect = New Rectangle(loc.X + 4, loc.Y, dgv.Width - 70, 28)
                            End If

                            TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                        Else

                            userStatus = tac.status.ToString

                            If userStatus.ToLower.Equals("mobile") AndAlso Not HIDE_PHOTO AndAlso DISPLAY_MOBILE_STATUS_ONLINE = False Then
                                tmpRect = New Rectangle(loc.X + 2, loc.Y, dgv.Width - 70, 28)

                                If Not RECENT_TAB_SELECTED Then
                                    If search Then
                                        tmpRect = New Rectangle(tmpRect.X + 22, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                    End If
                                End If

                                TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                            Else

                                userStatus = tac.status.ToString

                                If userStatus.ToLower.Equals("mobile") AndAlso Not HIDE_PHOTO AndAlso DISPLAY_MOBILE_STATUS_ONLINE AndAlso Not search AndAlso RECENT_TAB_SELECTED Then
                                    tmpRect = New Rectangle(loc.X + 2, loc.Y, dgv.Width - 70, 28)
                                    TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                                Else

                                    userStatus = tac.status.ToString

                                    If userStatus.ToLower.Equals("mobile") AndAlso Not HIDE_PHOTO AndAlso DISPLAY_MOBILE_STATUS_ONLINE AndAlso RECENT_TAB_SELECTED Then
                                        tmpRect = New Rectangle(loc.X + 2, loc.Y, dgv.Width - 70, 28)
                                        TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                                    Else

                                        userStatus = tac.status.ToString

                                        If userStatus.ToLower.Equals("mobile") AndAlso Not HIDE_PHOTO AndAlso DISPLAY_MOBILE_STATUS_ONLINE Then
                                            tmpRect = New Rectangle(loc.X + 22, loc.Y, dgv.Width - 70, 28)
                                            TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                                        Else
                                            ' Recent-tab user rows without a bubble in
                                            ' hidden-photo mode pull 7 pixels left, or 5 right
                                            ' when on leave. Terminal clients that are not offline
                                            ' and not a mobile status hidden as offline move
                                            ' another 10. The name is drawn and control jumps to
                                            ' the second line.
                                            If RECENT_TAB_SELECTED AndAlso bubbleImage Is Nothing AndAlso Not search AndAlso HIDE_PHOTO Then
                                                If tac.Tag.Equals("OU") OrElse tac.Tag.Equals("U") Then
                                                    tmpRect = New Rectangle(loc.X - 7, loc.Y, dgv.Width - 70, 28)

                                                    If isLeaves = True Then
                                                        tmpRect = New Rectangle(loc.X + 5, loc.Y, dgv.Width - 70, 28)
                                                    End If

                                                    If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                                        If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                            tmpRect = New Rectangle(tmpRect.X + 10, loc.Y, dgv.Width - 70, 28)

                                                            Dim deviceImage = tac.DeviceImage
                                                        End If
                                                    End If

                                                    TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                                                    GoTo drawPersonalAndChatroomMessages
                                                End If
                                            End If

                                            If RECENT_TAB_SELECTED = False Then
                                                draw_background = 10
                                            Else
                                                draw_background = 0
                                            End If

                                            If isLeaves AndAlso HIDE_PHOTO AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage IsNot Nothing AndAlso RECENT_TAB_SELECTED AndAlso Not search Then
                                                ' For example, a recent-tab leave row with a device
                                                ' image and a bubble in hidden-photo mode gets loc.X
                                                ' + 0 + 14. Other leave rows, except the chatroom,
                                                ' group and AI tags, get draw_background + 10.
                                                tmpRect = New Rectangle(loc.X + draw_background + 14, loc.Y, dgv.Width - 70, 28)
                                            ElseIf isLeaves AndAlso HIDE_PHOTO AndAlso Not search AndAlso
                                               Not tac.Tag.Equals("CU") AndAlso Not tac.Tag.Equals("GC") AndAlso Not tac.Tag.Equals("AIU") Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 10, loc.Y, dgv.Width - 70, 28)
                                            End If

                                            ' Terminal clients that are online in hidden-photo
                                            ' mode outside search shift 14 more, or 16 when they
                                            ' have no device image. This is the same
                                            ' online-terminal test used throughout, which treats
                                            ' MOBILE as online only when
                                            ' DISPLAY_MOBILE_STATUS_ONLINE is set.
                                            If isTerminalClient AndAlso HIDE_PHOTO AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                                If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                    If Not search Then
                                                        tmpRect = New Rectangle(tmpRect.X + 14, loc.Y, dgv.Width - 70, 28)

                                                        If tac.DeviceImage Is Nothing Then
                                                            tmpRect = New Rectangle(tmpRect.X + 2, loc.Y, dgv.Width - 70, 28)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' Contacts-tab search rows are set last and ignore the
                                            ' leave and terminal shifts above. They always end at
                                            ' loc.X + 10 + 12.
                                            If Not RECENT_TAB_SELECTED AndAlso search Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 12, loc.Y, dgv.Width - 70, 28)
                                            End If

                                            TextRenderer.DrawText(e.Graphics, nameText, fontName, tmpRect, Template.ROW_SEL_FORE_COLOR, flags)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

' All name branches and both GoTo jumps meet here. The name is remeasured from the untrimmed first
' field, so second-line positions follow the full name width even when an acknowledgement trim
' shortened the drawn text.
drawPersonalAndChatroomMessages:
                textSize = TextRenderer.MeasureText(splittedValues(0), fontName)

                ' In hidden-photo mode outside search, the second piece of text goes on the same
                ' line as the name, 4 pixels below its top. For example, with loc.X 35 and a
                ' 60-pixel name, loc2.X is 99, or 109 when on leave. Only a name width strictly
                ' between 75 and 80 on a CU or AIU row gets the +8 variant.
                If HIDE_PHOTO AndAlso Not search Then
                    loc2 = New Point(loc.X + textSize.Width + 4, loc.Y + 4)

                    If isLeaves Then
                        loc2 = New Point(loc.X + textSize.Width + 14, loc.Y + 4)
                    ElseIf textSize.Width > 75 AndAlso textSize.Width < 80 Then
                        If tac.Tag.Equals("CU") OrElse tac.Tag.Equals("AIU") Then
                            loc2 = New Point(loc.X + textSize.Width + 8, loc.Y + 4)
                        End If
                    End If

                    userStatus = tac.status.ToString

                    ' Mobile rows with a device image override the previous placement with +10, or
                    ' +22 on leave, after the name width.
                    If userStatus.ToLower.Equals("mobile") AndAlso tac.DeviceImage IsNot Nothing Then
                        loc2 = New Point(loc.X + textSize.Width + 10, loc.Y + 4)

                        If isLeaves = True Then
                            loc2 = New Point(loc.X + textSize.Width + 22, loc.Y + 4)
                        End If
                    End If

                    ' On the contacts tab, user rows whose status is not plain online or offline
                    ' show it in parentheses in orange. For example, "(Busy)". loc2 then advances
                    ' by the measured width of that text, so any member count or model name drawn
                    ' next starts right after the closing parenthesis.
                    If Not RECENT_TAB_SELECTED AndAlso Not statusText.Equals(ChangeLanguageForText("Online")) AndAlso
                       Not statusText.ToLower.Contains(ChangeLanguageForText("offline  |")) AndAlso Not statusText.Equals(ChangeLanguageForText("Offline")) AndAlso
                       Not tac.Tag.Equals("CU") AndAlso Not tac.Tag.Equals("AIU") AndAlso Not tac.Tag.Equals("GC") AndAlso Not tac.Tag.Equals("A") Then

                        ' For online terminal clients the status moves 20 right to clear the
                        ' terminal marker, or net 10 when there is no device image.
                        If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                            If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                loc2 = New Point(loc2.X + 20, loc2.Y)

                                If tac.DeviceImage Is Nothing Then
                                    loc2 = New Point(loc2.X - 10, loc2.Y)
                                End If
                            End If
                        End If

                        TextRenderer.DrawText(e.Graphics, "(" & statusText & ")", fontSubTitle, loc2, color)

                        Dim statusSize As Size = TextRenderer.MeasureText("(" & statusText & ")", fontSubTitle)
                        loc2 = New Point(loc2.X + statusSize.Width, loc2.Y)
                    End If

                    ' Member count wording depends on CInt(userCounts) > 1. For example, "3
                    ' Members", while 1 or 0 gives "1 Member" or "0 Member".
                    If tac.Tag.Equals("CU") AndAlso Not RECENT_TAB_SELECTED Then
                        If CInt(userCounts) > 1 Then
                            TextRenderer.DrawText(e.Graphics, userCounts & " " & ChangeLanguageForText("Members"), fontSubTitle, loc2, selectionTextColor)
                        Else
                            TextRenderer.DrawText(e.Graphics, userCounts & " " & ChangeLanguageForText("Member"), fontSubTitle, loc2, selectionTextColor)
                        End If
                    End If

                    If tac.Tag.Equals("AIU") AndAlso Not RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.ModelName) Then
                        TextRenderer.DrawText(e.Graphics, tac.ModelName, fontSubTitle, loc2, selectionTextColor)
                    End If

                    If Not personalMessage.Trim.Equals("") Then

                        If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then
                            If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then

                                If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                    loc2 = New Point(loc2.X - 5, loc2.Y)
                                Else
                                    loc2 = New Point(loc2.X - 5, loc2.Y)
                                End If

                                smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)

                                ' Not isLeaves = False parses as Not (isLeaves = False), so these
                                ' branches apply to rows on leave. They pull the message 4, 6 or
                                ' 12 pixels left depending on bubble and device image.
                                If HIDE_PHOTO AndAlso Not isLeaves = False AndAlso bubbleImage Is Nothing AndAlso tac.DeviceImage Is Nothing Then
                                    smallRect = New Rectangle(loc2.X - 4, loc2.Y, dgv.Width - 70, 28)
                                ElseIf HIDE_PHOTO AndAlso Not isLeaves = False AndAlso bubbleImage Is Nothing AndAlso tac.DeviceImage IsNot Nothing Then
                                    smallRect = New Rectangle(loc2.X - 6, loc2.Y, dgv.Width - 70, 28)
                                ElseIf HIDE_PHOTO AndAlso Not isLeaves = False Then
                                    smallRect = New Rectangle(loc2.X - 12, loc2.Y, dgv.Width - 70, 28)
                                ElseIf bubbleImage Is Nothing AndAlso HIDE_PHOTO AndAlso tac.DeviceImage IsNot Nothing Then
                                    smallRect = New Rectangle(loc2.X - 8, loc2.Y, dgv.Width - 70, 28)
                                End If

                                ' New unread messages use the typing orange and a rectangle as
                                ' wide as the name area. A leading space separates the message
                                ' from the name.
                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, " " & personalMessage, fontSubTitle, smallRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                            ElseIf bubbleImage IsNot Nothing Then
                                If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                    widh = 50
                                Else
                                    widh = 37
                                End If

                                If tac.Tag.Equals("A") = False Then

                                    'Message Pending Circle Drawing
                                    If bubbleImage.Height >= 9 Then
                                        If isLeaves AndAlso tac.DeviceImage IsNot Nothing Then
                                            widh = widh + 12
                                        End If

                                        If isLeaves AndAlso tac.DeviceImage Is Nothing Then
                                            widh = widh + 10
                                        End If

                                        'Strange behavior of mobile messages
                                        If isLeaves Then
                                            If tac.status.ToString.ToLower.Equals("mobile") Then
                                                If drawRing AndAlso tac.DeviceImage IsNot Nothing Then
                                                    widh = widh + 14
                                                    GoTo drawImage
                                                End If
                                            End If
                                        End If

                                        If tac.status.ToString.ToLower.Equals("mobile") AndAlso drawRing AndAlso tac.DeviceImage IsNot Nothing Then
                                            widh = widh + 12
                                        Else
                                            ' For a ringed non-mobile row on leave, the bubble
                                            ' moves 3 right and skips the remaining tests. For
                                            ' example, a row with no device image gets 37 + 10 + 3
                                            ' = 50.
                                            If isLeaves Then
                                                If drawRing Then
                                                    If Not tac.status.ToString.ToLower.Equals("mobile") Then
                                                        widh = widh + 3
                                                        GoTo drawImage
                                                    End If
                                                End If
                                            End If

                                            If isLeaves Then
                                                If tac.status.ToString.ToLower.Equals("mobile") Then
                                                    If drawRing AndAlso tac.DeviceImage Is Nothing Then
                                                        widh = widh - 1
                                                        GoTo drawImage
                                                    End If
                                                End If
                                            End If

                                            If tac.status.ToString.ToLower.Equals("mobile") Then
                                                If drawRing AndAlso tac.DeviceImage Is Nothing Then
                                                    widh = widh + 3
                                                End If
                                            End If
                                        End If
' All bubble-offset paths meet here. Only the online-terminal shift of 12 is applied after the
' label, so every path gets it.
drawImage:

                                        If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                            If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                widh = widh + 12
                                            End If
                                        End If

                                        ' Bubbles at least 9 pixels tall are drawn scaled to 6×8
                                        ' at Y+5, and smaller ones at 5×5 at Y+7. Both use the
                                        ' same widh.
                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 5, 6, 8)
                                    Else
                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 7, 5, 5)
                                    End If

                                End If

                                ' The message rectangle spans the whole cell width from 3 pixels
                                ' left of loc2. It relies on EndEllipsis and the graphics clip
                                ' rather than on a computed width.
                                smallRect = New Rectangle(loc2.X - 3, loc2.Y, e.CellBounds.Width, e.CellBounds.Height)
                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, " " & personalMessage, fontSubTitle, smallRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                            Else
                                ' With neither a new message nor a bubble, the message moves 5
                                ' left. OU and U rows on the recent tab in hidden-photo mode
                                ' outside search move a further 4.
                                loc2 = New Point(loc2.X - 5, loc2.Y)

                                'Wide shift due to online or offline status
                                If RECENT_TAB_SELECTED AndAlso bubbleImage Is Nothing AndAlso Not search AndAlso HIDE_PHOTO Then
                                    If Not tac.Tag.Equals("OU") AndAlso Not tac.Tag.Equals("U") Then
                                        'Pass
                                    ElseIf tac.DeviceImage Is Nothing Then
                                        loc2 = New Point(loc2.X - 4, loc2.Y)
                                    ElseIf bubbleImage Is Nothing Then
                                        loc2 = New Point(loc2.X - 4, loc2.Y)
                                    Else
                                        loc2 = New Point(loc2.X - 8, loc2.Y)
                                    End If
                                End If

                                smallRect = New Rectangle(loc2.X, loc2.Y, e.CellBounds.Width, e.CellBounds.Height)
                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, " " & personalMessage, fontSubTitle, smallRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                            End If
                        Else
                            If tac.status <> OM.User.UserStatus.MOBILE AndAlso Not statusText.Equals(ChangeLanguageForText("Online")) Then
                                If tac.DeviceImage IsNot Nothing AndAlso bubbleImage IsNot Nothing Then
                                    loc2 = New Point(loc2.X + 6, loc2.Y)
                                    If isLeaves Then
                                        loc2 = New Point(loc2.X + 12, loc2.Y)
                                    End If
                                End If
                            End If

                            '_onlinetext is not empty, so if context is not online means it will offline. so there is no device picture and bubbles
                            If Not statusText.Equals(ChangeLanguageForText("Online")) AndAlso tac.DeviceImage Is Nothing Then
                                If isLeaves Then
                                    loc2 = New Point(loc2.X + 18, loc2.Y)
                                End If
                            End If

                            smallRect = New Rectangle(loc2.X, loc2.Y, e.CellBounds.Width, e.CellBounds.Height)
                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, " " & chatroom, fontSubTitle, smallRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                        End If
                    End If
                Else

                    ' Right-to-left layout is switched on only for recent-tab rows while the
                    ' filter grid is hidden and IsRTL reports the personal message as RTL. flags
                    ' is local, so the change lasts only for the rest of this cell.
                    If RECENT_TAB_SELECTED AndAlso Not dgvFilterUsers.Visible AndAlso IsRTL(personalMessage, False) Then
                        flags = flags Or TextFormatFlags.RightToLeft
                    End If

                    If RECENT_TAB_SELECTED Then
                        draw_background = 0
                    Else
                        draw_background = 22
                    End If

                    ' In the two-line layout the second line sits 22 pixels below the name. It
                    ' starts at 12 in on the recent tab or 34 on the contacts tab, plus 16 more
                    ' with a device icon unless the row is ringed.
                    tmpRect = New Rectangle(loc.X + draw_background + 12, loc.Y + 22, dgv.Width - 70, 28)

                    If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing Then
                        tmpRect = New Rectangle(loc.X + draw_background + 28, loc.Y + 22, dgv.Width - 70, 28)

                        If drawRing Then
                            tmpRect = New Rectangle(loc.X + draw_background + 15, loc.Y + 22, dgv.Width - 70, 28)
                        End If
                    End If
                    loc2 = New Point(loc.X + 13, loc.Y + 20)

                    ' User rows that are ringed, online or offline use this block. The narrow-grid
                    ' case (wrapped width exactly 134 and grid under 216 pixels) moves the text to
                    ' loc.X + 13, three pixels higher.
                    If drawRing OrElse statusText.Equals(ChangeLanguageForText("Online")) OrElse statusText.Equals(ChangeLanguageForText("Offline")) Then
                        If Not tac.Tag.Equals("CU") AndAlso Not tac.Tag.Equals("AIU") AndAlso Not tac.Tag.Equals("CG") AndAlso
                           Not tac.Tag.Equals("GC") Then

                            If Convert.ToInt32(Decimal.Truncate(chatroomSize.Width)) = 134 AndAlso dgv.Width < 216 Then
                                tmpRect = New Rectangle(loc.X + 13, loc.Y + 17, dgv.Width - 70, 28)

                                If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then
                                    If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                            loc2 = New Point(loc2.X + 5, loc2.Y)
                                        Else
                                            loc2 = New Point(loc2.X - 5, loc2.Y)
                                        End If

                                        TextRenderer.DrawText(e.Graphics, personalMessage, fontSubTitle, tmpRect, color, flags)
                                    ElseIf bubbleImage IsNot Nothing Then
                                        e.Graphics.DrawImageUnscaled(bubbleImage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                        TextRenderer.DrawText(e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags)
                                    Else
                                        loc2 = New Point(loc2.X - 5, loc2.Y)
                                        TextRenderer.DrawText(e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags)
                                    End If
                                Else
                                    ' Only search-message rows in search get the extra 22 right
                                    ' and 4 down. Online terminal clients then add 13.
                                    If tac.IsMessage Then
                                        If search Then
                                            tmpRect = New Rectangle(tmpRect.X + 22, tmpRect.Y + 4, dgv.Width - 70, 28)
                                        End If
                                    End If

                                    If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                        If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                            tmpRect.X = tmpRect.X + 13
                                        End If
                                    End If

                                    TextRenderer.DrawText(e.Graphics, chatroom, fontSubTitle, tmpRect, selectionTextColor, flags)
                                End If
                            Else
                                If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then
                                    If startDrawShape Then
                                        tmpRect = New Rectangle(loc.X + 13, loc.Y + 24, dgv.Width - 70, 28)
                                    End If

                                    ' Recent-tab user rows with an unread message draw the message
                                    ' in typing orange at +28 with a device icon or +14 without.
                                    ' Leave rows without a bubble move to +28 (or +38 with a
                                    ' device icon) and one pixel up. When a bubble exists it is
                                    ' drawn 5 pixels into the rectangle and the text starts 16
                                    ' further right and 2 lower. For example, from loc.X+14 the
                                    ' bubble is at loc.X+19 and the text at loc.X+30.
                                    If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                            tmpRect = New Rectangle(loc.X + 28, loc.Y + 22, dgv.Width - 70, 28)
                                        Else
                                            tmpRect = New Rectangle(loc.X + 14, loc.Y + 22, dgv.Width - 70, 28)
                                        End If

                                        If isLeaves AndAlso bubbleImage Is Nothing Then
                                            tmpRect = New Rectangle(loc.X + 28, loc.Y + 21, dgv.Width - 70, 28)
                                        End If

                                        If isLeaves AndAlso bubbleImage Is Nothing AndAlso tac.DeviceImage IsNot Nothing Then
                                            tmpRect = New Rectangle(loc.X + 38, loc.Y + 21, dgv.Width - 70, 28)
                                        End If

                                        If bubbleImage IsNot Nothing Then
                                            e.Graphics.DrawImage(bubbleImage, tmpRect.X + 5, tmpRect.Y + 4, bubbleImage.Width, bubbleImage.Height)
                                            tmpRect = New Rectangle(tmpRect.X + 16, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)
                                        End If

                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)

                                    ElseIf bubbleImage IsNot Nothing Then
                                        tmpRect = New Rectangle(loc.X + 22, loc.Y + 21, dgv.Width - 70, 28)

                                        If startDrawShape Then
                                            tmpRect = New Rectangle(loc.X + 22, loc.Y + 23, dgv.Width - 70, 28)

                                            If bubbleImage.Height >= 9 Then
                                                e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 63, e.CellBounds.Y + 24, bubbleImage.Width, bubbleImage.Height)
                                                tmpRect = New Rectangle(loc.X + 25, loc.Y + 24, dgv.Width - 70, 28)
                                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                            Else
                                                If bubbleImage.Height >= 9 Then
                                                    e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 63, e.CellBounds.Y + 27, bubbleImage.Width, bubbleImage.Height)
                                                Else
                                                    e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 63, e.CellBounds.Y + 29, 5, 5)
                                                End If

                                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                            End If

                                            Return
                                        End If

                                        ' Bubbles at least 9 pixels tall are placed from the
                                        ' cell's left edge by status. For example, an offline
                                        ' leave row with photos shown and no device image gets 70
                                        ' + 12 = 82 and, with a 7-pixel-wide bubble, is drawn at
                                        ' X+84, Y+29. Other widths sit 2 pixels lower.
                                        If bubbleImage.Height >= 9 Then
                                            Select Case tac.status
                                                Case 6, 8  ' Status Offline, deny
                                                    If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                        widh = 85
                                                    Else
                                                        widh = 70
                                                    End If

                                                    If isLeaves Then
                                                        Select Case tac.status
                                                            Case OM.User.UserStatus.DENY
                                                                If HIDE_PHOTO Then
                                                                    widh += 8
                                                                Else
                                                                    widh += 12
                                                                End If
                                                            Case OM.User.UserStatus.OFFLINE_MODE
                                                                If HIDE_PHOTO Then
                                                                    widh += 7
                                                                Else
                                                                    If tac.DeviceImage Is Nothing Then
                                                                        widh += 12
                                                                    Else
                                                                        widh += 10
                                                                    End If
                                                                End If
                                                            Case Else
                                                                If HIDE_PHOTO Then
                                                                    widh += 7
                                                                End If
                                                        End Select
                                                    End If

                                                    If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                                        If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                            widh = widh + 11

                                                            If tac.DeviceImage Is Nothing Then
                                                                widh = widh + 6
                                                            End If
                                                        End If
                                                    End If

                                                    If bubbleImage.Width = 7 Then
                                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh + 2, e.CellBounds.Y + 29, bubbleImage.Width, bubbleImage.Height)
                                                    Else
                                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh + 2, e.CellBounds.Y + 31, bubbleImage.Width, bubbleImage.Height)
                                                    End If

                                                    tmpRect = New Rectangle(loc.X + 28, loc.Y + 21, dgv.Width - 70, 28)
                                                Case Else
                                                    If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                        widh = 87
                                                    Else
                                                        widh = 70
                                                    End If

                                                    If isLeaves AndAlso tac.DeviceImage IsNot Nothing Then
                                                        widh = widh + 16
                                                    End If

                                                    ' _bubbledash is a one-shot field. When set, the
                                                    ' next bubble drawn here goes one pixel lower and
                                                    ' the flag is cleared, so only the first painted
                                                    ' cell after it was set is affected.
                                                    If _bubbledash Then
                                                        _bubbledash = False
                                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 31, bubbleImage.Width, bubbleImage.Height)
                                                    Else
                                                        e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 30, bubbleImage.Width, bubbleImage.Height)
                                                    End If
                                            End Select

                                            ' widh is reset from a bubble position to a text
                                            ' offset, 43 with a visible device icon or 27
                                            ' otherwise. For example, a leave row that is not
                                            ' ringed and has no device image gets 27 + 6 = 33, and
                                            ' its text starts at loc.X + 39.
                                            If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                widh = 43
                                            Else
                                                widh = 27
                                            End If

                                            If isLeaves AndAlso drawRing Then
                                                widh = widh + 6
                                                tmpRect = New Rectangle(loc.X + widh + 8, loc.Y + 23, dgv.Width - 70, 28)
                                            ElseIf isLeaves AndAlso Not drawRing AndAlso tac.DeviceImage Is Nothing Then
                                                widh = widh + 6
                                                tmpRect = New Rectangle(loc.X + widh + 6, loc.Y + 23, dgv.Width - 70, 28)
                                            ElseIf isLeaves AndAlso Not drawRing AndAlso tac.DeviceImage IsNot Nothing Then
                                                widh = widh + 6
                                                tmpRect = New Rectangle(loc.X + widh + 4, loc.Y + 23, dgv.Width - 70, 28)
                                            Else
                                                tmpRect = New Rectangle(loc.X + widh, loc.Y + 23, dgv.Width - 70, 28)
                                            End If

                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        Else
                                            ' Bubbles shorter than 9 pixels are drawn at a fixed
                                            ' 5×5 at X+72, Y+31, with the text at loc.X + 25.
                                            tmpRect = New Rectangle(loc.X + 25, loc.Y + 19, dgv.Width - 70, 28)
                                            e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 72, e.CellBounds.Y + 31, 5, 5)
                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        End If
                                    Else
                                        ' Recent-tab rows without an unread message or bubble put
                                        ' the message 15 in, or 28 with a visible device icon.
                                        ' Leave rows override this with 28, 38 or 30 depending on
                                        ' tab, search, bubble and device icon.
                                        If Not startDrawShape Then
                                            tmpRect = New Rectangle(loc.X + 15, loc.Y + 22, dgv.Width - 70, 28)
                                        End If

                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                            tmpRect = New Rectangle(loc.X + 28, loc.Y + 22, dgv.Width - 70, 28)
                                        End If

                                        If isLeaves Then
                                            If RECENT_TAB_SELECTED AndAlso Not search AndAlso bubbleImage Is Nothing Then
                                                tmpRect = New Rectangle(loc.X + 28, loc.Y + 22, dgv.Width - 70, 28)

                                                If tac.DeviceImage IsNot Nothing AndAlso Not drawRing AndAlso IS_ENABLED_IP_RANGE Then
                                                    tmpRect = New Rectangle(loc.X + 38, loc.Y + 22, dgv.Width - 70, 28)
                                                End If
                                            ElseIf RECENT_TAB_SELECTED AndAlso Not search Then
                                                tmpRect = New Rectangle(loc.X + 38, loc.Y + 22, dgv.Width - 70, 28)
                                            Else
                                                tmpRect = New Rectangle(loc.X + 30, loc.Y + 22, dgv.Width - 70, 28)
                                            End If
                                        End If

                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    End If
                                Else
                                    ' Search-message rows show the matched message, indented 24 on
                                    ' the contacts tab and 2 in recent-tab search.
                                    ' FitSearchMessageRect adjusts the rectangle before drawing.
                                    If tac.IsMessage Then
                                        If Not search Then
                                            tmpRect = New Rectangle(loc.X, loc.Y + 22, dgv.Width - 70, 28)
                                        ElseIf RECENT_TAB_SELECTED Then
                                            tmpRect = New Rectangle(loc.X + 2, loc.Y + 22, dgv.Width - 70, 28)
                                        Else
                                            tmpRect = New Rectangle(loc.X + 24, loc.Y + 22, dgv.Width - 70, 28)
                                        End If

                                        TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, tmpRect), selectionTextColor, flags)
                                    Else
                                        'if (cells.Item(0).Tag = "O") objects from search falls under this block
                                        'condition. So we need check object status with cells item tag.

                                        userStatus = tac.status.ToString

                                        If tac.status = OM.User.UserStatus.DENY AndAlso search Then
                                            tmpRect = New Rectangle(loc.X + 30, loc.Y + 22, dgv.Width - 70, 28)

                                            If tac.DeviceImage Is Nothing AndAlso Not RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(loc.X + 34, loc.Y + 22, dgv.Width - 70, 28)
                                            End If

                                            If tac.DeviceImage Is Nothing AndAlso RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(loc.X + 18, loc.Y + 22, dgv.Width - 70, 28)
                                            End If

                                            If isLeaves AndAlso Not RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(loc.X + 40, loc.Y + 22, dgv.Width - 70, 28)
                                            End If

                                            If tac.DeviceImage Is Nothing Then
                                                If isLeaves Then
                                                    tmpRect = New Rectangle(loc.X + 50, loc.Y + 22, dgv.Width - 70, 28)
                                                End If
                                            End If

                                            If isLeaves AndAlso tac.DeviceImage Is Nothing AndAlso RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(loc.X + 30, loc.Y + 22, dgv.Width - 70, 28)
                                            End If
                                        Else
                                            If RECENT_TAB_SELECTED = False Then
                                                draw_background = 22
                                            Else
                                                draw_background = 0
                                            End If

                                            If isLeaves AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 38, loc.Y + 22, dgv.Width, 28)
                                            ElseIf isLeaves AndAlso (tac.DeviceImage Is Nothing OrElse drawRing) Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 28, loc.Y + 22, dgv.Width, 28)
                                            ElseIf tac.status.ToString.ToLower.Equals("mobile") AndAlso tac.DeviceImage Is Nothing AndAlso drawRing Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 13, loc.Y + 22, dgv.Width, 28)
                                            ElseIf tac.status.ToString.ToLower.Equals("mobile") AndAlso tac.DeviceImage Is Nothing AndAlso Not drawRing Then
                                                tmpRect = New Rectangle(loc.X + draw_background + 14, loc.Y + 22, dgv.Width, 28)
                                            End If

                                            If Not RECENT_TAB_SELECTED Then
                                                draw_background = 60
                                            Else
                                                draw_background = 10
                                            End If

                                            tmpRect.Width -= draw_background
                                        End If

                                        ' Online terminal clients get their usual 13-pixel shift
                                        ' before chatroom is drawn.
                                        If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                            If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                tmpRect.X = tmpRect.X + 13
                                            End If
                                        End If
                                        TextRenderer.DrawText(e.Graphics, chatroom, fontSubTitle, tmpRect, selectionTextColor, flags)
                                    End If
                                End If
                            End If
                        End If
                    Else
                            ' Rows whose status is neither ringed, online nor offline take this
                            ' path. Plain user rows with no personal message show chatroom in
                            ' orange at a point, 12 in plus 22 on the contacts tab, 15 more with a
                            ' device icon, and 12 or 15 more on leave. Search-message rows, except
                            ' tag "M", show the matched message at loc.X + 24 instead.
                            If String.IsNullOrEmpty(personalMessage) AndAlso Not tac.Tag.Equals("CU") AndAlso Not tac.Tag.Equals("AIU") AndAlso
                              Not tac.Tag.Equals("CG") AndAlso Not tac.Tag.Equals("GC") Then

                                If Not RECENT_TAB_SELECTED Then
                                    draw_background = 22
                                Else
                                    draw_background = 0
                                End If

                                If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing Then
                                    loc2 = New Point(loc.X + draw_background + 27, loc.Y + 22)
                                Else
                                    loc2 = New Point(loc.X + draw_background + 12, loc.Y + 22)
                                End If

                                If isLeaves Then
                                    If tac.DeviceImage IsNot Nothing Then
                                        loc2 = New Point(loc2.X + 12, loc2.Y)
                                    Else
                                        loc2 = New Point(loc2.X + 15, loc2.Y)
                                    End If
                                End If

                                If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                    If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                        loc2 = New Point(loc2.X + 14, loc2.Y)
                                    End If
                                End If

                                If Not tac.IsMessage Then
                                    TextRenderer.DrawText(e.Graphics, chatroom, fontSubTitle, loc2, color)
                                Else
                                    If Not (tac.Tag = "M") Then
                                        loc2 = New Point(loc.X + 24, loc.Y + 22)
                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, smallRect), selectionTextColor, flags)
                                    End If
                                End If
                            ElseIf tac.Tag.Equals("CU") OrElse tac.Tag.Equals("CG") Then
                                If Not RECENT_TAB_SELECTED Then
                                    draw_background = 22
                                Else
                                    draw_background = 0
                                End If

                                loc2 = New Point(loc.X + draw_background + 3, loc.Y + 20)

                                If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then

                                    If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                            loc2 = New Point(loc.X + 13, loc.Y + 20)

                                            If Not tac.chatroomid.Equals("") Then
                                                loc2 = New Point(loc.X + 3, loc.Y + 20)
                                            End If
                                        End If

                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, smallRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    Else
                                        Dim newRectangle As New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 27)

                                        If bubbleImage IsNot Nothing Then
                                            e.Graphics.DrawImageUnscaled(bubbleImage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, newRectangle, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        Else
                                            loc2 = New Point(loc.X, loc.Y + 20)
                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, newRectangle, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        End If
                                    End If
                                Else
                                    If tac.IsMessage Then
                                        If RECENT_TAB_SELECTED Then
                                            tmpRect = New Rectangle(loc.X + 2, loc.Y + 20, dgv.Width - 70, 28)
                                        ElseIf tac.Tag.Equals("GC") Then
                                            tmpRect = New Rectangle(loc.X + 36, loc.Y + 20, dgv.Width - 70, 28)
                                        Else
                                            tmpRect = New Rectangle(loc.X + 24, loc.Y + 20, dgv.Width - 70, 28)
                                        End If

                                        TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, tmpRect), selectionTextColor, flags)
                                    Else
                                        If CInt(userCounts) > 1 Then
                                            TextRenderer.DrawText(e.Graphics, userCounts & " " & ChangeLanguageForText("Members"), fontSubTitle, loc2, selectionTextColor)
                                        Else
                                            TextRenderer.DrawText(e.Graphics, userCounts & " " & ChangeLanguageForText("Member"), fontSubTitle, loc2, selectionTextColor)
                                        End If
                                    End If
                                End If
                            ElseIf tac.Tag.Equals("AIU") Then
                                ' AI rows follow the chatroom layout. Off the recent tab they show
                                ' the model name in a rectangle stopping 28 pixels short of the
                                ' grid's right edge. For example, a 300-pixel grid with loc2.X 80
                                ' gives a width of 192.
                                If Not RECENT_TAB_SELECTED Then
                                    draw_background = 22
                                Else
                                    draw_background = 0
                                End If

                                loc2 = New Point(loc.X + draw_background + 3, loc.Y + 20)

                                If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then
                                    If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then
                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, smallRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    Else
                                        Dim messageRect As New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 27)

                                        If bubbleImage IsNot Nothing Then
                                            e.Graphics.DrawImageUnscaled(bubbleImage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, messageRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        Else
                                            loc2 = New Point(loc.X, loc.Y + 20)
                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, messageRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        End If
                                    End If
                                Else
                                    If Not String.IsNullOrEmpty(tac.ModelName) Then
                                        Dim modelNameRect As New Rectangle(loc2.X, loc2.Y, dgv.Width - loc2.X - 28, 27)
                                        TextRenderer.DrawText(e.Graphics, tac.ModelName, fontSubTitle, modelNameRect, selectionTextColor, flags)
                                    End If
                                End If
                            ElseIf tac.Tag.Equals("A") Then
                                ' Announcement rows draw a second line only for search hits, at 2
                                ' or 24 pixels in.
                                If tac.IsMessage Then
                                    If RECENT_TAB_SELECTED Then
                                        loc2 = New Point(loc.X + 2, loc.Y + 20)
                                    Else
                                        loc2 = New Point(loc.X + 24, loc.Y + 20)
                                    End If

                                    Dim searchMessageRect As New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                    TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, searchMessageRect), selectionTextColor, flags)
                                End If
                            ElseIf tac.Tag.Equals("GC") Then
                                ' Group rows draw the message when USER_LOG_SELECTED is set. On
                                ' the recent tab outside search they draw personalMessage in the
                                ' same loc2 area, so both texts can share the line.
                                loc2 = New Point(loc.X + 3, loc.Y + 20)

                                If USER_LOG_SELECTED Then
                                    If RECENT_TAB_SELECTED Then
                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                    Else
                                        smallRect = New Rectangle(loc2.X + 22, loc2.Y, dgv.Width - 70, 28)
                                    End If

                                    TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, smallRect), selectionTextColor, flags)
                                End If

                                If RECENT_TAB_SELECTED AndAlso Not search Then
                                    If tac.NewMessage AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                            loc2 = New Point(loc.X + 13, loc.Y + 20)
                                        End If

                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, smallRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    ElseIf Not bubbleImage Is Nothing Then
                                        e.Graphics.DrawImageUnscaled(bubbleImage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28), selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    Else
                                        loc2 = New Point(loc.X, loc.Y + 20)
                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, smallRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                    End If
                                End If
                            Else
                                If tac.status <> OM.User.UserStatus.MOBILE Then
                                    Dim rect2 As String = ""

                                    statusText = String.Format("{0} ", statusText)

                                    'Do not use DrawString function to get string width with additional space at the end of the string and
                                    'use TextRenderer.MeasureText to get string width.
                                    Dim statusTextSize As SizeF

                                    statusTextSize = TextRenderer.MeasureText(statusText, fontSubTitle)

                                    'This code is to shift text in right direction due to line wrapping issue.
                                    If (Convert.ToInt32(Decimal.Truncate(chatroomSize.Width)) + Convert.ToInt32(Decimal.Truncate(statusTextSize.Width))) = 134 Then
                                        loc2 = New Point(loc2.X, loc2.Y + 4)
                                    End If

                                    tmpRect = New Rectangle(loc2.X, loc2.Y, e.CellBounds.Width, 40)
                                    rect2 = GetRect2(statusText, loc2, dgv, statusTextSize, fontSubTitle)

                                    ' Status text is drawn on the contacts tab, or in search for
                                    ' rows that are not message hits. It is shifted for device
                                    ' icon, leave, online terminal clients and rows without a
                                    ' device image.
                                    If Not RECENT_TAB_SELECTED OrElse (search AndAlso Not tac.IsMessage) Then
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing Then
                                            loc2 = New Point(loc2.X + 34, loc2.Y + 2)
                                        Else
                                            loc2 = New Point(loc2.X, loc2.Y + 3)
                                        End If

                                        If Not tac.IsMessage Then

                                            If isLeaves Then
                                                loc2 = New Point(loc2.X + 12, loc2.Y)
                                            End If

                                            If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso tac.DeviceImage IsNot Nothing AndAlso RECENT_TAB_SELECTED AndAlso search Then
                                                loc2 = New Point(loc2.X - 18, loc2.Y)
                                            End If

                                            If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                                If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                    loc2 = New Point(loc2.X + 16, loc2.Y)
                                                End If
                                            End If

                                            If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso tac.DeviceImage Is Nothing AndAlso Not RECENT_TAB_SELECTED Then
                                                loc2 = New Point(loc2.X + 22, loc2.Y)
                                            End If

                                            TextRenderer.DrawText(e.Graphics, statusText, fontSubTitle, loc2, color)
                                        End If

                                    End If

                                    Dim loc16 As New Point(CInt(loc2.X + statusTextSize.Width), loc2.Y)

                                    ' On the recent tab outside search, with a last message, the
                                    ' acknowledgement icon goes 25 pixels from the cell's right
                                    ' edge at the top. Unread messages other than announcements
                                    ' are then drawn in typing orange, 18 right with a visible
                                    ' device icon and another 8 on leave.
                                    If RECENT_TAB_SELECTED AndAlso Not String.IsNullOrEmpty(tac.LastMessage) AndAlso Not search Then
                                        If tac.IsAcknowledgement Then
                                            e.Graphics.DrawImageUnscaled(My.Resources.ack_icon1, e.CellBounds.Left + e.CellBounds.Width - 25, e.CellBounds.Top + 1, 16, 16)
                                        End If

                                        If tac.NewMessage AndAlso tac.Tag <> "A" AndAlso Not tac.IsTyping AndAlso Not tac.IsDraft Then

                                            tmpRect = New Rectangle(tmpRect.X, tmpRect.Y, tmpRect.Width, tmpRect.Height)

                                            If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                tmpRect = New Rectangle(tmpRect.X + 18, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)

                                                If isLeaves Then
                                                    tmpRect = New Rectangle(tmpRect.X + 8, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)
                                                End If
                                            End If

                                            ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, color2TypingText, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                        Else
                                            ' Read messages start 9 pixels left of the status
                                            ' rectangle. Announcement rows with a bubble draw it
                                            ' at 10×12 at X+60 and colour their text by
                                            ' NewMessage.
                                            tmpRect = New Rectangle(tmpRect.X - 9, tmpRect.Y, tmpRect.Width, tmpRect.Height)

                                            If bubbleImage IsNot Nothing Then
                                                If tac.Tag.Equals("A") Then
                                                    tmpRect = New Rectangle(tmpRect.X + 14, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                    e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 60, e.CellBounds.Y + 26, 10, 12)

                                                    TextRenderer.DrawText(e.Graphics, personalMessage, fontSubTitle, tmpRect, If(tac.NewMessage, color2TypingText, selectionTextColor), flags)
                                                Else
                                                    If startDrawShape Then
                                                        tmpRect = New Rectangle(tmpRect.X + 28, tmpRect.Y + 4, tmpRect.Width, tmpRect.Height)

                                                        If bubbleImage.Height >= 9 Then
                                                            e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 63, e.CellBounds.Y + 27, bubbleImage.Width, bubbleImage.Height)
                                                        Else
                                                            e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + 63, e.CellBounds.Y + 27, 5, 5)
                                                        End If

                                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                                    Else
                                                        tmpRect = New Rectangle(tmpRect.X + 20, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)

                                                        ' Tall bubbles are placed by widh: 86 with a visible
                                                        ' device icon or 72 otherwise, plus 4 on leave, 6
                                                        ' more when status is not 6, 2 more with no device
                                                        ' image, and 16 for online terminal clients. For
                                                        ' example, a leave row without a device image and
                                                        ' not a terminal client gets 72 + 4 + 6 + 2 = 84. An
                                                        ' exact 134-pixel status width lifts the text 4
                                                        ' pixels.
                                                        If bubbleImage.Height >= 9 Then
                                                            If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso Not drawRing Then
                                                                tmpRect = New Rectangle(tmpRect.X + 18, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                                If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso statusTextSize.Width = 134 Then
                                                                    tmpRect = New Rectangle(tmpRect.X, tmpRect.Y - 4, tmpRect.Width, tmpRect.Height)
                                                                End If
                                                                widh = 86
                                                            Else
                                                                If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso statusTextSize.Width = 134 Then
                                                                    tmpRect = New Rectangle(tmpRect.X + 5, tmpRect.Y - 4, tmpRect.Width, tmpRect.Height)
                                                                Else
                                                                    tmpRect = New Rectangle(tmpRect.X + 5, tmpRect.Y, tmpRect.Width,
                                                                                            tmpRect.Height)
                                                                    If tac.DeviceImage Is Nothing AndAlso bubbleImage Is Nothing Then
                                                                        tmpRect = New Rectangle(tmpRect.X + 7, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                                    End If
                                                                End If
                                                                widh = 72
                                                            End If

                                                            If isLeaves Then
                                                                widh = widh + 4
                                                                If Not tac.status = 6 Then
                                                                    widh = widh + 6
                                                                    If tac.DeviceImage Is Nothing AndAlso bubbleImage IsNot Nothing Then
                                                                        widh += 2
                                                                    End If
                                                                    tmpRect = New Rectangle(tmpRect.X + 10, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                                End If
                                                            End If

                                                            If isTerminalClient AndAlso tac.status <> OM.User.UserStatus.OFFLINE_MODE Then
                                                                If tac.status <> OM.User.UserStatus.MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                                                                    widh = widh + 16
                                                                End If
                                                            End If

                                                            e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 30, bubbleImage.Width, bubbleImage.Height)
                                                        Else
                                                            ' Short bubbles reuse whatever widh holds from
                                                            ' earlier in the method, scaled to 5×5.
                                                            e.Graphics.DrawImage(bubbleImage, e.CellBounds.X + widh, e.CellBounds.Y + 31, 5, 5)
                                                        End If

                                                        ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                                    End If
                                                End If
                                            Else
                                                ' Without a bubble, the message drops 1 pixel and
                                                ' then moves 23 or 24 right with a visible device
                                                ' icon, 11 right when IP ranges are off, or 9 right
                                                ' and 2 down otherwise. An exact 134-pixel status
                                                ' width raises it 3 pixels. Leave adds 10.
                                                tmpRect = New Rectangle(tmpRect.X, tmpRect.Y + 1, tmpRect.Width, tmpRect.Height)

                                                If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage IsNot Nothing AndAlso Not drawRing Then
                                                    tmpRect = New Rectangle(tmpRect.X + 23, tmpRect.Y + 1, tmpRect.Width, tmpRect.Height)
                                                ElseIf IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing AndAlso bubbleImage Is Nothing AndAlso Not drawRing Then
                                                    If statusTextSize.Width = 134 Then
                                                        tmpRect = New Rectangle(tmpRect.X + 24, tmpRect.Y - 3, tmpRect.Width, tmpRect.Height)
                                                    Else
                                                        tmpRect = New Rectangle(tmpRect.X + 24, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)
                                                    End If
                                                ElseIf Not IS_ENABLED_IP_RANGE AndAlso bubbleImage Is Nothing Then
                                                    If statusTextSize.Width = 134 Then
                                                        tmpRect = New Rectangle(tmpRect.X + 11, tmpRect.Y - 3, tmpRect.Width, tmpRect.Height)
                                                    Else
                                                        tmpRect = New Rectangle(tmpRect.X + 11, tmpRect.Y,
                                                                           tmpRect.Width, tmpRect.Height)
                                                    End If
                                                ElseIf IS_ENABLED_IP_RANGE AndAlso bubbleImage Is Nothing AndAlso tac.DeviceImage Is Nothing AndAlso Not drawRing Then
                                                    tmpRect = New Rectangle(tmpRect.X + 9, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)
                                                End If

                                                If isLeaves Then
                                                    tmpRect = New Rectangle(tmpRect.X + 10, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                End If

                                                ChangePersonalMessageColorInRecentTab(tac.IsTyping, tac.IsDraft, e.Graphics, personalMessage, fontSubTitle, tmpRect, selectionTextColor, flags, isTerminalClient, tac, bubbleImage, isLeaves)
                                            End If
                                        End If
                                    Else
                                        ' Off the recent tab, in search, or without a last
                                        ' message, the text moves 34 right and 2 down with a
                                        ' device icon, otherwise 3 down. Message hits then shift
                                        ' -10 or +12 and draw the matched message.
                                        If IS_ENABLED_IP_RANGE AndAlso tac.DeviceImage IsNot Nothing Then
                                            tmpRect = New Rectangle(tmpRect.X + 34, tmpRect.Y + 2, tmpRect.Width, tmpRect.Height)
                                        Else
                                            tmpRect = New Rectangle(tmpRect.X, tmpRect.Y + 3, tmpRect.Width, tmpRect.Height)
                                        End If

                                        If tac.IsMessage Then
                                            If RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(tmpRect.X - 10, tmpRect.Y + 1, tmpRect.Width, tmpRect.Height)
                                            Else
                                                tmpRect = New Rectangle(tmpRect.X + 12, tmpRect.Y + 1, tmpRect.Width, tmpRect.Height)
                                            End If

                                            TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, tmpRect), selectionTextColor, flags)
                                        Else
                                            ' Here the terminal-client shift of 18 applies
                                            ' whatever the status, unlike the online-only test
                                            ' used elsewhere. The width is fixed at dgv.Width -
                                            ' 115, for example 185 in a 300-pixel grid, before
                                            ' rect2 and chatroom are drawn together.
                                            If isLeaves Then
                                                tmpRect = New Rectangle(tmpRect.X + 12, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                            End If

                                            If isTerminalClient Then
                                                tmpRect = New Rectangle(tmpRect.X + 18, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                            End If

                                            If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso tac.DeviceImage IsNot Nothing AndAlso RECENT_TAB_SELECTED Then
                                                If search Then
                                                    tmpRect = New Rectangle(tmpRect.X - 16, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                                End If
                                            End If
                                            If tac.status <> OM.User.UserStatus.OFFLINE_MODE AndAlso tac.DeviceImage Is Nothing AndAlso Not RECENT_TAB_SELECTED Then
                                                tmpRect = New Rectangle(tmpRect.X + 26, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                                            End If

                                            tmpRect.Width = dgv.Width - 115

                                            TextRenderer.DrawText(e.Graphics, rect2 & chatroom, fontSubTitle, tmpRect, selectionTextColor, flags)
                                        End If
                                    End If
                                Else
                                    ' Mobile rows draw the chatroom text at loc2, or the personal
                                    ' message when the chatroom text is empty.
                                    If Not String.IsNullOrEmpty(personalMessage) Then
                                        If chatroom.Equals("") Then
                                            chatroom = personalMessage
                                        End If

                                        smallRect = New Rectangle(loc2.X, loc2.Y, dgv.Width - 70, 28)
                                        TextRenderer.DrawText(e.Graphics, chatroom, fontSubTitle, smallRect, selectionTextColor, flags)
                                    End If
                                End If
                            End If
                    End If
                End If

                ' Search hits get a date in the top-right corner in _cellFontDate, which is not
                ' created by this method. The starting X is 82 or 65 pixels from the grid's right
                ' edge, depending on whether the rows overflow the grid. Then 62 minus the date
                ' width is added, which right-aligns the date. For example, a 300-pixel grid and a
                ' 40-pixel date give 235 + 62 - 40 = 257, ending at 297.
                If tac.IsMessage Then
                    Dim strDate As String = tac.MsgDateOnly.ToString()

                    If dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                        loc2 = New Point(dgv.Width - 82, loc.Y + 2)
                    Else
                        loc2 = New Point(dgv.Width - 65, loc.Y + 2)
                    End If

                    strDate = FormatSearchDate(tac.MsgDate)
                    Dim dateSize As SizeF = GetTextSize(strDate)

                    loc2 = New Point(CInt(loc2.X + 62 - dateSize.Width), loc2.Y + 1)

                    TextRenderer.DrawText(e.Graphics, strDate, _cellFontDate, loc2, ColorTranslator.FromHtml("#b1b1ae"))

                    ' The matched message is drawn once more below the name for hits other than
                    ' tag "M". On the recent tab it starts back at loc.X.
                    If Not (tac.Tag = "M") Then
                        Dim newLocation As New Point(loc.X + 24, loc.Y + 23)

                        If RECENT_TAB_SELECTED Then
                            smallRect = New Rectangle(newLocation.X - 24, newLocation.Y, dgv.Width - 70, 28)
                        Else
                            smallRect = New Rectangle(newLocation.X, newLocation.Y, dgv.Width - 70, 28)
                        End If

                        TextRenderer.DrawText(e.Graphics, tac.message, fontSubTitle, FitSearchMessageRect(e, smallRect), selectionTextColor, flags)
                    End If
                End If

            Else
                Dim state As GraphicsContainer = e.Graphics.BeginContainer()
                Dim draw_background As Long
                Dim draw_background_width As Long

                If RECENT_TAB_SELECTED Then
                    draw_background = 3
                    draw_background_width = 5
                Else
                    draw_background = 13
                    draw_background_width = 22
                End If

                ' Header rows draw a background only when flagged by mrow or mouseoverrow, or when
                ' selected. It is clipped to the cell, and the dark or light image is picked by
                ' IS_DARK_THEME. The container restores the clip before the icon and text are
                ' drawn.
                If tac.mrow OrElse dgv.Item(e.ColumnIndex, e.RowIndex).Selected OrElse tac.mouseoverrow Then
                    e.Graphics.SetClip(e.CellBounds)
                    e.Graphics.DrawImage(IIf(IS_DARK_THEME, My.Resources.bg3_without_photo_D, My.Resources.bg3_without_photo_w), New Rectangle(e.CellBounds.X + draw_background, e.CellBounds.Y, e.CellBounds.Width - draw_background_width, e.CellBounds.Height - 1))
                End If

                e.Graphics.EndContainer(state)
                e.Graphics.DrawImage(tac.Image, e.CellBounds.X + 15, e.CellBounds.Y + 4, 12, 12)

                ' The add button appears on the "C" header when chatroom creation is enabled and
                ' on the "AI" header when AI assistants are allowed. The blue variant is used
                ' while tip is active. The faded copy from ChangeOpacity is disposed by the Using
                ' block right after drawing, so each paint allocates and frees one image.
                If (tac.Tag = "C" AndAlso ENABLED_CREATE_CHATROOM) OrElse (tac.Tag = "AI" AndAlso ALLOW_AI_ASSISTANTS) Then
                    Using faded As Image = OM.Common.Modcommon.ChangeOpacity(If(Me.tip.Active, My.Resources.add3_blue, My.Resources.add3), CDbl(opacityvalue))
                        e.Graphics.DrawImageUnscaled(faded, e.CellBounds.Left + e.CellBounds.Width - 30, e.CellBounds.Top, 19, 19)
                    End Using
                End If

                ' The two leading spaces keep the header label clear of the 12-pixel icon drawn at
                ' X+15.
                text = "  " & text.Trim()

                If HIDE_PHOTO AndAlso Not search Then
                    xaxis = 20
                Else
                    xaxis = 20
                End If

                ' Header text is 20 pixels in. It is raised by a quarter of yaxis rather than
                ' half. For example, a cell at Y=0 with height 20 and yaxis 8 gives 0 + 5 - 2 = 3.
                loc = New Point(e.CellBounds.X + xaxis, CInt(e.CellBounds.Y + (e.CellBounds.Height / 4) - (yaxis / 4)))

                ' The header colour is chosen from the painted cell's own Tag, not from column 0.
                ' "O" marks the offline group.
                If dgv.Item(e.ColumnIndex, e.RowIndex).Tag = "O" Then
                    TextRenderer.DrawText(e.Graphics, text, fontName, loc, Template.ROW_OFFINE_GROUP_FORE_COLOR, TextFormatFlags.NoPrefix)
                Else
                    TextRenderer.DrawText(e.Graphics, text, fontName, loc, Template.ROW_GROUP_FORE_COLOR, TextFormatFlags.NoPrefix)
                End If
            End If

        Catch ex As Exception
            ' Any exception is logged and swallowed, so one bad row cannot stop the grid from
            ' painting the others. That row is left half drawn.
            LogData(ex)
        End Try
    End Sub
End Class
