' Backs a user-profile form: it pages older status history as the user scrolls, shows a lazily
' built loading bar, renders the user's signed-in devices as HTML in an embedded browser, lets the
' user edit a personal message in place, copies text with a brief tooltip and opens the profile
' photo. Status paging shares state across calls through _isScrollPending, _scrollRestoreY,
' _extraNetworks and the network index kept in the grid's Tag. The device view must be set up in
' order: create the browser, write a starter document, then inject CSS and script. Only after that
' can LoadDeviceHistory replace the body.
Imports OM.Common

Partial Public Class UserProperties
    Inherits OM.Plugin.frmBorder

#Region "Fields"

#End Region

#Region "Controls"
#End Region


#Region "Major Methods"
    ''' <summary>
    ''' Requests the next older slice of status history for the network whose index is in the grid's
    ''' Tag. While _isScrollPending is true it returns at once. This method only sets that flag, so
    ''' at most one scroll request is in flight.
    ''' </summary>
    Private Sub ScrollToLoadStatusHistory()
        Try
            Dim pIndx As Integer
            If Me._isScrollPending Then Return
            ' If the Tag is not numeric, TryParse leaves pIndx at 0.
            Integer.TryParse(Me.dgvStatusHistory.Tag, pIndx)
            Dim isCustomNet As Boolean
            ' A network listed in _extraNetworks gets one-time handling. Removing it from the
            ' array means later scrolls for that index skip this branch.
            If Me._extraNetworks IsNot Nothing AndAlso Me._extraNetworks.Count > 0 Then
                isCustomNet = Me._extraNetworks.Contains(pIndx)
                If isCustomNet Then
                    Me._extraNetworks = Me._extraNetworks.Where(Function(x) x <> pIndx).ToArray()
                    ' With an empty grid, the first load for that network asks with both bounds at
                    ' 1/1/1900 and returns without setting the pending flag.
                    If Me.dgvStatusHistory.RowCount = 0 Then
                        Me.ToggleLoadingStatus(True)
                        Actions.RequestStatusHistory(Me._xmppClient, Me._user.JKey, #1/1/1900#, #1/1/1900#, pIndx, True)
                        Return
                    End If
                End If
            End If
            ' Paging goes on only while the status filter, mapped to English, reads "all". A
            ' non-custom network must also already have rows to page back from.
            If Not Modcommon.ChangeEnglishText(CType(Me.cboStatus.CBox, ComboBox).Text).ToLower = "all" OrElse (Not isCustomNet AndAlso Me.dgvStatusHistory.RowCount = 0) Then
                Return
            End If
            Dim details As UserStatusScrollDetails = Me.GetUserStatusScrollDetails(pIndx)
            ' Each network's scroll details carry IsDone, which ends paging for it.
            If details Is Nothing OrElse details.IsDone Then Return
            Dim toDate As Date
            Dim fromDt As Date
            ' The day before the oldest loaded date becomes the end of the new window. That oldest
            ' date is taken first from details.LastFromDate, and if that is empty, from the first
            ' cell of the grid's last row.
            If Not String.IsNullOrEmpty(details.LastFromDate) Then
                fromDt = OM.Common.Modcommon.ConvertDateString(details.LastFromDate)
                toDate = fromDt.AddDays(-1)
            ElseIf Me.dgvStatusHistory.RowCount > 0 Then
                Dim lastDateText As String = Me.dgvStatusHistory.Rows(Me.dgvStatusHistory.RowCount - 1).Cells(0).Value?.ToString()
                If String.IsNullOrEmpty(lastDateText) Then Return
                ' The grid shows relative labels for recent rows, so "Today" and "Yesterday" are
                ' swapped for real dates before parsing.
                If lastDateText = "Today" Then
                    lastDateText = Now.Date
                ElseIf lastDateText = "Yesterday" Then
                    lastDateText = Now.Date.AddDays(-1)
                End If
                fromDt = OM.Common.Modcommon.ConvertDateString(lastDateText)
                toDate = fromDt.AddDays(-1)
            End If
            ' To save the current scroll position before triggering new rows data
            Me._scrollRestoreY = (-1 * Me.pnlStatusScroll.AutoScrollPosition.Y)
            Me._isScrollPending = True

            ' The window spans three days before toDate up to toDate. If the oldest row is day D,
            ' toDate is D-1 and fromDate is D-4.
            Dim fromDate As Date = toDate.AddDays(-3)
            ' Request status history for the target range
            Me.ToggleLoadingStatus(True)
            Actions.RequestStatusHistory(Me._xmppClient, Me._user.JKey, fromDate, toDate, pIndx, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the loading bar over the status card. The bar is built on first show and
    ''' reused after that. Hiding only makes it invisible.
    ''' </summary>
    Private Sub ToggleLoadingStatus(val As Boolean)
        Try
            If val Then
                If Me._pnlLoadingBar Is Nothing Then
                    'Creating simple Loading panel
                    Me._pnlLoadingBar = New Panel()
                    Me._pnlLoadingBar.BackColor = Color.FromArgb(238, 242, 255)
                    Me._pnlLoadingBar.Size = New Size(120, 28)

                    Me._picSpinner = New PictureBox()
                    Me._picSpinner.Image = My.Resources.load_20
                    Me._picSpinner.SizeMode = PictureBoxSizeMode.CenterImage
                    Me._picSpinner.Size = New Size(24, 28)
                    Me._picSpinner.BackColor = Color.Transparent
                    Me._picSpinner.Dock = DockStyle.Left

                    Me._lblLoadingText = New Label()
                    Me._lblLoadingText.Text = "Loading..."
                    Me._lblLoadingText.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular)
                    Me._lblLoadingText.ForeColor = Color.FromArgb(99, 102, 241)
                    Me._lblLoadingText.BackColor = Color.Transparent
                    Me._lblLoadingText.AutoSize = False
                    Me._lblLoadingText.Dock = DockStyle.Fill
                    Me._lblLoadingText.TextAlign = ContentAlignment.MiddleLeft

                    Me._pnlLoadingBar.Controls.Add(Me._lblLoadingText)
                    ' The spinner is added after the label, so it is docked first and takes the
                    ' left 24 px. The label then fills the rest.
                    Me._pnlLoadingBar.Controls.Add(Me._picSpinner)
                    Me.pnlStatusCard.Controls.Add(Me._pnlLoadingBar)
                End If
                ' The bar's position is set on every show, because the card's height may have
                ' changed. It sits 8 px from the left and 6 px above the bottom. For a 400 px
                ' card, Y = 400 - 28 - 6 = 366.
                Me._pnlLoadingBar.Location = New Point(8, Me.pnlStatusCard.Height - Me._pnlLoadingBar.Height - 6)
                Me._pnlLoadingBar.BringToFront()
                Me._pnlLoadingBar.Visible = True
            Else
                If Me._pnlLoadingBar IsNot Nothing Then
                    Me._pnlLoadingBar.Visible = False
                End If
            End If
            ' The older lblLoading is hidden whether the bar is being shown or hidden.
            Me.lblLoading.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' rowIndx is not used; the header is simply hidden.
    ''' </summary>
    Private Sub UpdateDateHeader(rowIndx As Short)
        Me.HideDateHeader()
    End Sub
    Private Sub HideDateHeader()
        Try
            Me.lblDateHeader.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Device Browser"
    ''' <summary>
    ''' The flag is set before any work, so if setup throws partway, it is not tried again.
    ''' </summary>
    Private Sub InitDeviceBrowser()
        Try
            If Me._isDeviceBrowserInitialized Then Return
            Me._isDeviceBrowserInitialized = True
            'Initializing the devices Webpage to view devices that signed in to my profile
            Me.webDevices = New WebBrowserEx()
            Me.webDevices.AllowWebBrowserDrop = False
            Me.webDevices.IsWebBrowserContextMenuEnabled = False
            Me.webDevices.ScriptErrorsSuppressed = True
            Me.webDevices.Dock = DockStyle.Fill
            Me.webDevices.Visible = False
            Me.pnlStatusCard.Controls.Add(Me.webDevices)
            ' The document must exist before AssignStyleSheet can reach its DOM, so this call
            ' comes first.
            Me.BrowserControlDocumentWrite()
            Me.AssignStyleSheet()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' When the browser has no document yet, it goes to about:blank and writes a page holding only
    ''' a loading image, so a placeholder shows until device data arrives. It then caches the mshtml
    ''' document and attaches the scripting object.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If Me.webDevices.Document Is Nothing Then
                Dim loadIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.GIF")
                Dim loder = String.Format("<div class='loading'><img src='{0}' /></div>", loadIcon)
                Dim html = String.Format("<html><body>{0}</body></html>", loder)
                Me.webDevices.Navigate("about:blank")
                Me.webDevices.Document.OpenNew(True)
                Me.webDevices.Document.Write(html)
            End If
            Me._htmlDocument = TryCast(Me.webDevices.Document.DomDocument, mshtml.IHTMLDocument2)
            ' The page's key icons call window.external.ClearPassword, which is resolved against
            ' ObjectForScripting. That object is set only if it is not already assigned.
            If Me.webDevices.ObjectForScripting Is Nothing Then Me.webDevices.ObjectForScripting = Me._deviceScript
            Me.AddDeviceHandlers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub AddDeviceHandlers()
        Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub RemoveDeviceHandlers()
        Try
        Catch ex As Exception
            Func.LogData("RemoveWebbrowserControlHandler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the device-history CSS as a new stylesheet and appends the device-history script to the
    ''' page head. Both go through mshtml interfaces, so the markup later written to the body is
    ''' styled and scripted.
    ''' </summary>
    Private Sub AssignStyleSheet()
        Try
            Dim threadSheet As Object = CType(CType(Me.webDevices.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            threadSheet.cssText = HtmlHelper.GetDeviceHistoryCSS()

            ' Index 0 of "head" is taken with no check. If it is missing, the error is caught and
            ' logged and the script is not added.
            Dim phead As HtmlElement = Me.webDevices.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = Me.webDevices.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = scriptEl.DomElement
            element.text = HtmlHelper.GetDeviceHistoryJS  'Script part of the html page (html body loaded on background)
            phead.AppendChild(scriptEl)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Renders the device list carried in the message body into the embedded browser.
    ''' </summary>
    Private Sub LoadDeviceHistory(user As LUser, m As OM.Packet.protocol.client.Message)
        Try
            ' Calls from other threads are re-posted to the UI thread with BeginInvoke and return
            ' at once, because the browser and its document must be used on the thread that owns
            ' them.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New d(Sub()
                                         Me.LoadDeviceHistory(user, m)
                                     End Sub))
                Return
            End If
            Me.InitDeviceBrowser()
            '1. Load device list to web page
            Dim info As DeviceInfoDetails
            Dim sb As New System.Text.StringBuilder
            Dim desktopIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.device_desktop, "device_desktop.png")
            Dim mobileIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.device_mobile, "device_mobile.png")
            Dim browserIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.device_browser, "device_browser.png")
            Dim keyIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.key_16, "key_16.png")
            If Not String.IsNullOrEmpty(m.Body) Then
                ' The body is deserialized into an array of DeviceInfoDetails, and one device-row
                ' div is built per entry.
                Dim infoes() As DeviceInfoDetails = Modcommon.ToClassObject(Of DeviceInfoDetails())(m.Body)
                Dim icon As String
                Dim count As Short
                Dim clrPwd As String
                With sb
                    For Each info In infoes
                        count = 0
                        clrPwd = String.Empty
                        ' "android" and "ios" get the mobile icon, "ombro" or an empty name gets
                        ' the browser icon, and everything else gets the desktop icon.
                        Select Case info.Device.ToLower
                            Case "android", "ios"
                                icon = mobileIcon
                            Case "ombro", ""
                                icon = browserIcon
                            Case Else
                                icon = desktopIcon
                        End Select
                        ' The row id holds DeviceInfoID only for keep-me-signed-in devices. The
                        ' right-click handler opens the clear-token menu only for rows whose id is
                        ' not empty.
                        .AppendFormat("<div id='{0}' class='device-row'>", IIf(info.IsKeepMeSignedIn, info.DeviceInfoID, ""))
                        .Append("<div class='photo-container'>")
                        .AppendFormat("<div class='device-img'><img src='{0}' /></div>", icon)
                        .Append("</div>")
                        .Append("<div class='device-container'>")
                        .AppendFormat("<span class='title'>{0}</span>", HtmlText(info.Device))
                        ' count tracks how many detail spans are already on the line, and it
                        ' drives the separators and line breaks below. User and host together
                        ' count as 2, written as "user@host". A host alone counts 1, and a
                        ' username after it makes 2, which adds a separator.
                        If Not String.IsNullOrEmpty(info.UserName) AndAlso Not String.IsNullOrEmpty(info.HostName) Then
                            count += 2
                            .AppendFormat("<span class='line-display'>{0}@{1}</span>", HtmlText(info.UserName), HtmlText(info.HostName))
                        Else
                            If Not String.IsNullOrEmpty(info.HostName) Then
                                count += 1
                                .AppendFormat("<span class='line-display'>{0}</span>", HtmlText(info.HostName))
                            End If
                            If Not String.IsNullOrEmpty(info.UserName) Then
                                count += 1
                                If count Mod 2 = 0 Then .Append("<span class='line-display sep'></span>")
                                .AppendFormat("<span class='line-display'>{0}</span>", HtmlText(info.UserName))
                            End If
                        End If
                        ' The IP is shown only when it differs from HostName. It gets a separator
                        ' if any name was written, and it does not add to count.
                        If Not String.IsNullOrEmpty(info.IP) AndAlso info.HostName <> info.IP Then
                            If Not String.IsNullOrEmpty(info.UserName) OrElse Not String.IsNullOrEmpty(info.HostName) Then .Append("<span class='line-display sep'></span>")
                            .AppendFormat("<span class='line-display'>{0}</span>", HtmlText(info.IP))
                        End If
                        If Not String.IsNullOrEmpty(info.OS) Then
                            count += 1
                            ' Example: with user@host (count 2), OS makes 3, so the OS starts a
                            ' new line with no separator, and Processor makes 4, which adds a
                            ' separator. With host only, OS makes 2 (separator) and Processor
                            ' makes 3 (line break).
                            If count Mod 3 = 0 Then .Append("<br />")
                            If count Mod 2 = 0 Then .Append("<span class='line-display sep'></span>")
                            .AppendFormat("<span class='line-display'>{0}</span>", HtmlText(info.OS))
                        End If
                        If Not String.IsNullOrEmpty(info.Processor) Then
                            count += 1
                            If count Mod 3 = 0 Then .Append("<br />")
                            If count Mod 2 = 0 Then .Append("<span class='line-display sep'></span>")
                            .AppendFormat("<span class='line-display'>{0}</span>", HtmlText(info.Processor))
                        End If
                        If info.IsKeepMeSignedIn Then
                            ' For keep-me-signed-in devices, a key icon is appended to the status
                            ' span. Its onclick calls back into the form through window.external
                            ' with the device id.
                            clrPwd = String.Format("<img class='key-img' src='{0}' title='{2}' onclick='window.external.ClearPassword({1})' />", keyIcon, info.DeviceInfoID, Modcommon.ChangeLanguageForText("Clear Password"))
                        End If
                        If info.IsActiveNow Then
                            .AppendFormat("<span class='login-active'>Active Now {0}</span>", clrPwd)
                        Else
                            ' LastLoggedIn is parsed, turned to local time and shown as relative
                            ' text such as "3 hrs ago".
                            .AppendFormat("<span class='logged-time'>{0} {1}</span>", ConvertDisplayTime(OM.Common.Modcommon.ToDateTime(info.LastLoggedIn).ToLocalTime), clrPwd)
                        End If
                        .Append("</div>")
                        .Append("</div>")
                    Next
                End With
            End If
            ' An empty body, or one that yields no rows, shows the "No Devices Found!" message
            ' instead. The whole body is replaced on each call.
            If sb.Length = 0 Then sb.Append("<div class='alert-msg'>No Devices Found!</div>")
            Me.webDevices.Document.Body.InnerHtml = sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' HTML-encodes device fields before they are inserted into the row markup.
    ''' </summary>
    Private Shared Function HtmlText(value As String) As String
        Return Global.System.Net.WebUtility.HtmlEncode(value)
    End Function
    ''' <summary>
    ''' Builds relative text from dt. On the same calendar day it shows whole hours if there is at
    ''' least one, else minutes, else "Just Now". On other days it uses the calendar-day difference.
    ''' Examples: 2 h 35 m earlier today gives "2 hrs ago" with the minutes dropped, 45 minutes
    ''' gives "45 mins ago", and 23:50 yesterday seen at 00:10 gives "1 day ago". If an exception is
    ''' caught, it logs and returns Nothing.
    ''' </summary>
    Public Shared Function ConvertDisplayTime(dt As Date) As String
        Try
            Dim boldText As String = String.Empty
            Dim days As Integer = DateDiff(DateInterval.Day, dt.Date, Now.Date)
            If days = 0 Then
                Dim df As TimeSpan = Now - dt
                Dim hr As Integer = df.Hours
                Dim min As Integer = df.Minutes
                If hr > 0 Then boldText = String.Format("{0} {1}", hr, IIf(hr > 1, "hrs", "hr"))
                If hr = 0 AndAlso min > 0 Then
                    If hr > 0 Then boldText = String.Format("{0} ", boldText)
                    boldText = String.Format("{2}{0} {1}", min, IIf(min > 1, "mins", "min"), boldText)
                End If
                If String.IsNullOrEmpty(boldText) Then Return Modcommon.ChangeLanguageForText("Just Now")
            Else
                boldText = String.Format("{0} {1}", days, IIf(days > 1, "days", "day"))
            End If
            Return String.Format("{0} ago", boldText)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' On a right click (mshtml button 2), walks up from the clicked element to its device-row. For
    ''' example, a click on the key image goes IMG to the login-active span, then up two levels to
    ''' the row. The row id is stored in the menu Tag, and the menu opens at the click point.
    ''' </summary>
    Private Sub WebChat_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If pEvtObj.button = 2 Then
                Dim el As mshtml.IHTMLElement = pEvtObj.srcElement
                Select Case el.tagName.ToUpper
                    Case "SPAN", "IMG"
                        el = el.parentElement
                End Select
                Select Case el.className
                    Case "device-container", "photo-container"
                        el = el.parentElement
                    Case "device-img", "logged-time", "login-active"
                        el = el.parentElement.parentElement
                End Select
                If el.className = "device-row" AndAlso Not String.IsNullOrEmpty(el.id) Then
                    Me.mnuClearToken.Tag = el.id
                    Me.mnuDevice.Show(Me.webDevices, New Point(pEvtObj.clientX, pEvtObj.clientY))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuClearToken_Click(sender As Object, e As EventArgs) Handles mnuClearToken.Click
        Try
            Dim dInfoID As Long
            ' A Tag that does not parse leaves dInfoID at 0, and ClearPassword then does nothing.
            Long.TryParse(Me.mnuClearToken.Tag, dInfoID)
            Me.ClearPassword(dInfoID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Public, so it can be reached both from the context menu and from outside the class. Ids of 0
    ''' or less are ignored. After the user confirms, the clear request is sent, then the page's
    ''' clearimgkey script is invoked with the id so the page can update.
    ''' </summary>
    Public Sub ClearPassword(dInfoID As Long)
        Try
            If dInfoID <= 0 Then Return
            If MsgBox(Modcommon.ChangeLanguageForText("Are you sure to clear password?"), MsgBoxStyle.YesNo, Modcommon.PRODUCT_NAME) = MsgBoxResult.Yes Then
                Actions.RequestClearDeviceToken(Me._user.UserId, dInfoID)
                Me.webDevices.Document.InvokeScript("clearimgkey", New String() {dInfoID})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Personal Message Control"
    ''' <summary>
    ''' Places the text box exactly over the label so editing looks in-place. Its left edge matches
    ''' the label's padding, and it is centred vertically. For a 30 px label and a 20 px preferred
    ''' height, it sits 5 px below the label top. The caret goes to the end of the text.
    ''' </summary>
    Private Sub ShowPersonalMsg()
        Try
            Me.txtPersonalmsg.Font = Me.lblPersonalMessage.Font
            Me.txtPersonalmsg.Dock = DockStyle.None
            Me.txtPersonalmsg.BorderStyle = BorderStyle.None
            Me.txtPersonalmsg.BackColor = Color.White
            Me.txtPersonalmsg.ForeColor = Color.Black
            Me.txtPersonalmsg.Location = New Point(Me.lblPersonalMessage.Left + Me.lblPersonalMessage.Padding.Left - 1, Me.lblPersonalMessage.Top + ((Me.lblPersonalMessage.Height - Me.txtPersonalmsg.PreferredHeight) \ 2))
            Me.txtPersonalmsg.Width = Me.lblPersonalMessage.Width - Me.lblPersonalMessage.Padding.Left + 1
            Me.txtPersonalmsg.Visible = True
            Me.txtPersonalmsg.BringToFront()
            Me.lblPersonalMessage.Visible = False
            Me.txtPersonalmsg.Focus()
            Me.txtPersonalmsg.SelectionStart = Me.txtPersonalmsg.Text.Length
            Me.ShowPersonalMessageBottomBorder(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves edit mode and stores the text on the client. A presence carrying the message, marked
    ''' with profile=1, is sent only when the text differs from the last sent value kept in Tag.
    ''' That check means repeat calls, such as Enter and then LostFocus, send at most once. The
    ''' first call always sends, because Tag starts as Nothing.
    ''' </summary>
    Private Sub HidePersonalMsg()
        Try
            Me.txtPersonalmsg.Visible = False
            Me.lblPersonalMessage.Visible = True
            Me.lblPersonalMessage.BringToFront()
            Me.picEdit.Visible = Me._havePermission
            Me.AssignPersonalMessageLabel()
            ExClient.Client().PersonalMessage = Me.txtPersonalmsg.Text
            If Me.txtPersonalmsg.Tag Is Nothing OrElse Not Me.txtPersonalmsg.Tag.Equals(Me.txtPersonalmsg.Text) Then
                Me.txtPersonalmsg.Tag = Me.txtPersonalmsg.Text
                Dim p As New OM.Packet.protocol.client.Presence()
                p.To = Me._user.JKey
                p.Status = ExClient.Client().PersonalMessage
                p.SetAttribute("profile", 1)
                ExClient.Client().Send(p)
            End If
            Me.ShowPersonalMessageBottomBorder(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub AssignPersonalMessageLabel()
        Try
            ' An empty message shows a placeholder prompt instead of blank space.
            If String.IsNullOrEmpty(Me.txtPersonalmsg.Text) Then
                Me.lblPersonalMessage.Text = "Enter Personal Message"
            Else
                Me.lblPersonalMessage.Text = Me.txtPersonalmsg.Text
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both the label and the edit icon start editing, but only when _havePermission is true.
    ''' </summary>
    Private Sub lblPersonalMessage_Click(sender As Object, e As EventArgs) Handles lblPersonalMessage.Click, picEdit.Click
        Try
            If Not Me._havePermission Then Return
            Me.ShowPersonalMsg()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub lblPersonalMessage_MouseLeave(sender As Object, e As EventArgs) Handles pnlPersonalMessage.MouseLeave, lblPersonalMessage.MouseLeave
        Try
            If Not Me._havePermission Then Return
            Me.ShowPersonalMessageBottomBorder(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub lblPersonalMessage_MouseMove(sender As Object, e As MouseEventArgs) Handles lblPersonalMessage.MouseMove
        Try
            If Not Me._havePermission Then Return
            Me.ShowPersonalMessageBottomBorder(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtPersonalmsg_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPersonalmsg.KeyDown
        Try
            ' Enter commits through HidePersonalMsg, and the key is suppressed so no newline or
            ' beep follows. Escape is only suppressed and does not undo the edit.
            If e.KeyCode = Keys.Enter Then
                Me.HidePersonalMsg()
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Escape Then
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtPersonalmsg_LostFocus(sender As Object, e As EventArgs) Handles txtPersonalmsg.LostFocus
        Try
            Me.HidePersonalMsg()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ShowPersonalMessageBottomBorder(val As Boolean)
        Try
            ' While the text box has focus, requests to hide the underline are ignored, so
            ' mouse-leave does not remove it during editing.
            If Me.txtPersonalmsg.Focused AndAlso Not val Then Return
            Me.lblPersonalMsgBottom.Visible = val
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies text to the clipboard, shows a "Copied" tooltip on the control at once, and starts a
    ''' timer that clears every tooltip on its first tick. Clipboard.SetText throws on empty or null
    ''' text, and that error is logged.
    ''' </summary>
    Private Sub CopyToTooltip(ctl As Control, txt As String)
        Try
            Clipboard.SetText(txt)
            Me.ToolTip1.InitialDelay = 0 'it's for instantly toolitp shown
            Me.ToolTip1.SetToolTip(ctl, Modcommon.ChangeLanguageForText("Copied"))
            Me.ToolTipTimer.Start()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ToolTipTimer_Tick(sender As Object, e As EventArgs) Handles ToolTipTimer.Tick
        Try
            Me.ToolTipTimer.Stop()
            Me.ToolTip1.RemoveAll()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Photo Control"
    Private Sub lblPhoto_Click(sender As Object, e As EventArgs) Handles lblPhoto.Click
        Try
            Dim showPath = Me.ResolveViewablePhotoPath()
            If String.IsNullOrEmpty(showPath) Then Return
            Me.OpenFileInBackground(showPath)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Process.Start runs on a thread-pool thread so a slow shell launch does not freeze the UI.
    ''' Its errors are logged there.
    ''' </summary>
    Private Sub OpenFileInBackground(path As String)
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       Process.Start(path)
                                                   Catch ex As Exception
                                                       Func.LogData(ex)
                                                   End Try
                                               End Sub)
    End Sub
    ''' <summary>
    ''' True when the user has a photo key and a file exists at the large-profile path, or, failing
    ''' that, under PROFILE_PATH.
    ''' </summary>
    Private Function HasViewablePhoto() As Boolean
        If Me._user Is Nothing OrElse String.IsNullOrEmpty(Me._user.PhotoKey) Then Return False
        If IO.File.Exists(Modcommon.GetProfileBigPath(Me._user.PhotoKey)) Then Return True
        Return IO.File.Exists(IO.Path.Combine(Modcommon.PROFILE_PATH, Me._user.PhotoKey))
    End Function
#End Region
End Class
