' Supports a user-properties form in several ways: it pages older status history into a grid as
' the user scrolls, and shows a loading bar while requests are out. It also renders the user's
' devices as HTML in an embedded browser, with a clear-password action, lets the personal message
' be edited in place, and copies text to the clipboard with a short tooltip. Status paging shares
' _isScrollPending, _extraNetworks and the per-network _scrollDetails with the code that receives
' answers. The device browser must be built and given its document before LoadDeviceHistory
' replaces the page body, and before the stylesheet and script are added. The personal message
' commits through HidePersonalMsg, which sends a presence only when the text changed since the
' last send.
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports mshtml
Imports NAudio.Wave
Imports OM
Imports OM.Common
Imports OM.Common.App
Imports OM.Packet
Imports OM.OMDB
Imports OM.OMDB.Connection
Imports OM.Plugin.About
Imports OM.File
Imports PrivoRio.Base
Imports OM.DragDrop
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.RDPro
Imports OM.RD
Imports OM.Snip
Imports PrivoRio.Config
Imports PrivoRio.Config.OptionItem
Imports PrivoRio.Common
Imports OM.User
Imports OM.ChatCommands
Imports OM.Plugin

Partial Public Class UserProperties
    Inherits frmBorder

#Region "New Status History Scroll"
    '----------- NEW STATUS HISTORY SCROLL -----------
    Private Sub ScrollToLoadStatusHistory()
        ' Requests the next older window of status history for the network whose id is held in
        ' dgvStatusHistory.Tag. The start point comes from the paging state for that network, or
        ' else from the date in the grid's last row.
        Try
            Dim extraNetworkLoadNeeded As Boolean
            Dim startDate As Date
            Dim currentStartDate As Date
            Dim networkID As Integer
            Dim scrollDetails As UserStatusScrollDetails

            ' While a request is marked pending, further scroll events do nothing, so one scroll
            ' burst sends a single request.
            If _isScrollPending Then Return
            ' A Tag that is not a number leaves networkID at 0.
            Integer.TryParse(dgvStatusHistory.Tag, networkID)

            ' ----- EXTRA NETWORKS -----
            If _extraNetworks IsNot Nothing AndAlso _extraNetworks.Count > 0 Then
                ' Each id in _extraNetworks gets one special first load. Removing the id at once
                ' means this branch runs only once per network.
                extraNetworkLoadNeeded = _extraNetworks.Contains(networkID)

                If extraNetworkLoadNeeded Then
                    _extraNetworks = _extraNetworks.Where(Function(t) t <> networkID).ToArray
                    ' With an empty grid, the first request uses the same placeholder date for
                    ' both bounds and returns before saving the scroll position or setting the
                    ' pending flag.
                    If dgvStatusHistory.RowCount = 0 Then
                        ToggleLoadingStatus(True)
                        RequestStatusHistory(_xmppClient, _user.JKey, #1/1/1900#, #1/1/1900#,
                                             networkID, True)
                        Return
                    End If
                End If
            End If
            ' ----- EXTRA NETWORKS -----

            If ChangeEnglishText(cboStatus.CBox.Text).ToLower <> "all" Then Return
            ' Paging only happens under the "all" filter checked above. Without the special load,
            ' an empty grid has no row to page back from.
            If Not extraNetworkLoadNeeded AndAlso dgvStatusHistory.RowCount = 0 Then Return

            ' No paging state yet (no answer for this network so far) or a finished history both
            ' stop here.
            scrollDetails = GetUserStatusScrollDetails(networkID)
            If scrollDetails Is Nothing OrElse scrollDetails.IsDone Then Return

            ' LastFromDate, when known, sets the window: for a LastFromDate of day D, startDate is
            ' D-1, and the request below covers D-4 to D-1.
            If Not String.IsNullOrEmpty(scrollDetails.LastFromDate) Then
                currentStartDate = ConvertDateString(scrollDetails.LastFromDate)
                startDate = currentStartDate.AddDays(-1)
            ElseIf dgvStatusHistory.RowCount > 0 Then
                ' The first cell of the last row holds either a date string or the words "Today"
                ' or "Yesterday", which are mapped to real dates before parsing.
                Dim lastDate As String = dgvStatusHistory.Rows(dgvStatusHistory.RowCount - 1).Cells.Item(
                    0).Value?.ToString()

                If String.IsNullOrEmpty(lastDate) Then
                    Return
                ElseIf lastDate = "Today" Then
                    ' lastDate is a String, so assigning a Date converts it to text, which
                    ' ConvertDateString then parses back.
                    currentStartDate = Now
                    lastDate = currentStartDate.Date
                ElseIf lastDate = "Yesterday" Then
                    currentStartDate = Now.Date
                    lastDate = currentStartDate.AddDays(-1)
                End If
                ' Both the plain-date case and the mapped "Today"/"Yesterday" cases go through the
                ' same parse. The next older window ends one day before that date.
                currentStartDate = ConvertDateString(lastDate)
                startDate = currentStartDate.AddDays(-1)
            End If

            ' AutoScrollPosition.Y is negative when scrolled down, so it is negated to store a
            ' positive offset for restoring the view once older rows arrive.
            _scrollRestoreY = -pnlStatusScroll.AutoScrollPosition.Y
            _isScrollPending = True

            ' Window of three days ending at startDate: for a startDate of day D the request spans
            ' D-3 to D.
            Dim time1 As Date = startDate.AddDays(-3)
            Dim time2 As Date = startDate
            ToggleLoadingStatus(True)

            RequestStatusHistory(_xmppClient, _user.JKey, time1, time2, networkID, True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


    ''' <summary>How far back the history of a network is loaded (Nothing before its first answer).</summary>
    Private Function GetUserStatusScrollDetails(networkID As Integer) As UserStatusScrollDetails
        ' Matches on NetworkID and returns the first hit, or Nothing when the list does not exist
        ' yet or has no entry for that network.
        If _scrollDetails Is Nothing Then Return Nothing
        Return _scrollDetails.FirstOrDefault(Function(s) s.NetworkID = networkID)
    End Function

#Region "Loading status"
    ' ----- LOADING STATUS -----
    Private _pnlLoadingBar As Panel
    ''' <summary>
    ''' These controls are built on first use and then reused. Only their visibility and position
    ''' change afterwards.
    ''' </summary>
    Private _picSpinner As PictureBox
    Private _lblLoadingText As Label
    ''' <summary>
    ''' True shows the loading bar, creating it the first time. False hides it if it exists. The bar
    ''' is placed again on every show because pnlStatusCard can change height.
    ''' </summary>
    Private Sub ToggleLoadingStatus(val As Boolean)
        Try
            ' ----- NEW LOADING UI -----
            If val Then
                If _pnlLoadingBar Is Nothing Then
                    _pnlLoadingBar = New Panel() With {
                    .BackColor = Color.FromArgb(238, 242, 255), '#EEF2FF
                    .Size = New Size(120, 28)
                }

                    _picSpinner = New PictureBox() With {
                    .Image = My.Resources.load_20,
                    .SizeMode = PictureBoxSizeMode.CenterImage,
                    .Size = New Size(24, 28),
                    .BackColor = Color.Transparent,
                    .Dock = DockStyle.Left
                }

                    _lblLoadingText = New Label() With {
                    .Text = "Loading...",
                    .Font = New Font("Segoe UI", 8.25, FontStyle.Regular),
                    .ForeColor = Color.FromArgb(99, 102, 241), '#6366F1
                    .BackColor = Color.Transparent,
                    .AutoSize = False,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft
                }

                    ' The Fill-docked label is added before the Left-docked spinner, so the
                    ' spinner keeps its 24 px strip and the label takes the remaining width.
                    _pnlLoadingBar.Controls.Add(_lblLoadingText)
                    _pnlLoadingBar.Controls.Add(_picSpinner)
                    pnlStatusCard.Controls.Add(_pnlLoadingBar)
                End If

                ' Bottom-left corner of the card, 8 px in and 6 px above the bottom: for a card
                ' 300 px high the bar's Y is 300 - 28 - 6 = 266.
                _pnlLoadingBar.Location = New Point(8, pnlStatusCard.Height - _pnlLoadingBar.Height - 6)
                _pnlLoadingBar.BringToFront()
                _pnlLoadingBar.Visible = True
            Else
                If _pnlLoadingBar IsNot Nothing Then _pnlLoadingBar.Visible = False
            End If

            ' The older lblLoading label is hidden in both cases, so only the new bar is ever
            ' seen.
            lblLoading.Visible = False
            ' ----- NEW LOADING UI -----
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ' ----- LOADING STATUS -----
#End Region

#Region "Status header"
    ' ----- STATUS HEADER -----
    Private Sub UpdateDateHeader(rowIndx As Short)
        ' The row index is not used. The header is simply hidden.
        HideDateHeader()    ' ----- NEW UI -----
    End Sub

    Private Sub HideDateHeader()
        Try
            lblDateHeader.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ' ----- STATUS HEADER -----
#End Region

#Region "DEVICES"
    ''' <summary>
    ''' Builds the device browser at most once per form, guarded by _isDeviceBrowserInitialized,
    ''' which is set before any work is done.
    ''' </summary>
    Private Sub InitDeviceBrowser()
        Try
            If _isDeviceBrowserInitialized Then Exit Sub
            _isDeviceBrowserInitialized = True

            ' The browser starts hidden, with drag-drop, context menu and script error dialogs
            ' disabled, and is added to the same card as the status history.
            webDevices = New WebBrowserEx With {
                .AllowWebBrowserDrop = False,
                .IsWebBrowserContextMenuEnabled = False,
                .ScriptErrorsSuppressed = True,
                .Dock = DockStyle.Fill,
                .Visible = False
            }
            pnlStatusCard.Controls.Add(webDevices)
            ' The document must exist before AssignStyleSheet runs, because that step needs the
            ' DOM document and its head element.
            BrowserControlDocumentWrite()
            AssignStyleSheet()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' Only when there is no document yet: navigates to about:blank, then writes a
            ' placeholder page showing the embedded loading image.
            If webDevices.Document Is Nothing Then
                Dim imgScr As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.GIF")
                Dim imgDiv As String = String.Format("<div class='loading'><img src='{0}' /></div>", imgScr)
                Dim body As String = String.Format("<html><body>{0}</body></html>", imgDiv)
                webDevices.Navigate("about:blank")
                webDevices.Document.OpenNew(True)
                webDevices.Document.Write(body)
            End If

            ' Keeps the COM view of the page in _htmlDocument for use elsewhere in the class.
            _htmlDocument = TryCast(webDevices.Document.DomDocument, IHTMLDocument2)

            ' Calls that page script makes through window.external, such as the key icon's
            ' ClearPassword click, go to _deviceScript.
            If webDevices.ObjectForScripting Is Nothing Then
                webDevices.ObjectForScripting = _deviceScript
            End If

            AddDeviceHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddDeviceHandlers()
        Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveDeviceHandlers()
        Try
        Catch ex As Exception
            LogData("RemoveWebbrowserControlHandler", ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet()
        Try
            ' Creates a stylesheet on the live document. ss2 is typed Object, so cssText is set
            ' through late binding.
            Dim ss2 As Object = DirectCast(DirectCast(
                webDevices.Document.DomDocument, IHTMLDocument2).createStyleSheet(),
                IHTMLStyleSheet2)
            ss2.cssText = HtmlHelper.GetDeviceHistoryCSS() & vbCrLf &
                HtmlHelper.GetLightDocumentSlimScrollBarCSS()

            ' Appends one script element to the first head element, holding the device-history
            ' script followed by the slim scrollbar script.
            Dim head As HtmlElement = webDevices.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = webDevices.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = DirectCast(scriptEl.DomElement, IHTMLScriptElement)
            element.text = HtmlHelper.GetDeviceHistoryJS() & vbCrLf & HtmlHelper.GetLightDocumentSlimScrollBarJS()
            head.AppendChild(scriptEl)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole device list and replaces the page body with it. Calls from other threads
    ''' are posted to the UI thread with BeginInvoke and return at once.
    ''' </summary>
    Private Sub LoadDeviceHistory(user As LUser, m As OM.Packet.protocol.client.Message)
        Try
            If InvokeRequired Then
                BeginInvoke(
                    New MethodInvoker(Sub()
                                          LoadDeviceHistory(user, m)
                                      End Sub))
                Exit Sub
            End If
            InitDeviceBrowser()

            Dim sb As New StringBuilder()
            Dim imgDeskptSrc As String = HtmlHelper.EmbedImageToSourcePath(
                My.Resources.device_desktop, "device_desktop.png")
            Dim imgMblSrc As String = HtmlHelper.EmbedImageToSourcePath(
                My.Resources.device_mobile, "device_mobile.png")
            Dim imgBrowserSrc As String = HtmlHelper.EmbedImageToSourcePath(
                My.Resources.device_browser, "device_browser.png")
            Dim imgKeySrc As String = HtmlHelper.EmbedImageToSourcePath(
                My.Resources.key_16, "key_16.png")

            If Not String.IsNullOrEmpty(m.Body) Then
                ' The message body is converted into an array of device records; an empty body
                ' skips straight to the "No Devices Found!" text.
                Dim dev() As DeviceInfoDetails = ToClassObject(Of DeviceInfoDetails())(m.Body)
                Dim itemCount As Short
                Dim clearImgKey As String
                Dim imgSrc As String
                For Each device As DeviceInfoDetails In dev
                    itemCount = 0
                    clearImgKey = String.Empty
                    ' The icon follows the device name: android or ios get the mobile image,
                    ' "ombro" or an empty name the browser image, and anything else the desktop
                    ' image.
                    Select Case device.Device.ToLower
                        Case "android", "ios"
                            imgSrc = imgMblSrc
                        Case "ombro", ""
                            imgSrc = imgBrowserSrc
                        Case Else
                            imgSrc = imgDeskptSrc
                    End Select

                    ' Only keep-me-signed-in devices get their DeviceInfoID as the row id.
                    ' WebChat_mousedown shows the clear-password menu only for rows with a
                    ' non-empty id.
                    sb.AppendFormat("<div id='{0}' class='device-row'>",
                                    IIf(device.IsKeepMeSignedIn, device.DeviceInfoID, ""))

                    sb.Append("<div class='photo-container'>")  ' STARTS: PHOTO CONTAINER
                    sb.AppendFormat("<div class='device-img'><img src='{0}' /></div>", imgSrc)
                    sb.Append("</div>")     ' ENDS: PHOTO CONTAINER

                    sb.Append("<div class='device-container'>")  ' STARTS: DEVICE CONTAINER
                    sb.AppendFormat("<span class='title'>{0}</span>", HtmlText(device.Device))

                    ' itemCount counts the items on the detail line and drives line breaks and
                    ' separators. User and host together count as 2 and are shown as "user@host".
                    ' Example: user and host present gives 2; an OS makes it 3, and 3 Mod 3 = 0
                    ' puts a line break before the OS; a processor makes it 4, and 4 Mod 2 = 0
                    ' puts a separator before it.
                    If Not String.IsNullOrEmpty(device.UserName) AndAlso
                        Not String.IsNullOrEmpty(device.HostName) Then itemCount += 2
                    If itemCount = 2 Then
                        sb.AppendFormat("<span class='line-display'>{0}@{1}</span>",
                                        HtmlText(device.UserName), HtmlText(device.HostName))
                    Else
                        ' With only the host name present itemCount becomes 1, so a following OS
                        ' becomes item 2 and gets a separator but no line break.
                        If Not String.IsNullOrEmpty(device.HostName) Then
                            itemCount += 1
                            sb.AppendFormat("<span class='line-display'>{0}</span>", HtmlText(device.HostName))
                        End If
                        If Not String.IsNullOrEmpty(device.UserName) Then
                            itemCount += 1
                            If itemCount Mod 2 = 0 Then sb.Append("<span class='line-display sep'></span>")
                            sb.AppendFormat("<span class='line-display'>{0}</span>",
                                            HtmlText(device.UserName))
                        End If
                    End If

                    ' The IP is shown only when it differs from the host name. It gets a separator
                    ' when a user or host name was shown, and does not change itemCount.
                    If Not String.IsNullOrEmpty(device.IP) AndAlso
                        device.HostName <> device.IP Then
                        If Not String.IsNullOrEmpty(device.UserName) OrElse
                            Not String.IsNullOrEmpty(device.HostName) Then
                            sb.Append("<span class='line-display sep'></span>")
                        End If
                        sb.AppendFormat("<span class='line-display'>{0}</span>",
                                        HtmlText(device.IP))
                    End If

                    If Not String.IsNullOrEmpty(device.OS) Then
                        itemCount += 1
                        If itemCount Mod 3 = 0 Then sb.Append("<br />")
                        If itemCount Mod 2 = 0 Then sb.Append("<span class='line-display sep'></span>")
                        sb.AppendFormat("<span class='line-display'>{0}</span>",
                                        HtmlText(device.OS))
                    End If

                    If Not String.IsNullOrEmpty(device.Processor) Then
                        itemCount += 1
                        If itemCount Mod 3 = 0 Then sb.Append("<br />")
                        If itemCount Mod 2 = 0 Then sb.Append("<span class='line-display sep'></span>")
                        sb.AppendFormat("<span class='line-display'>{0}</span>",
                                            HtmlText(device.Processor))
                    End If

                    ' Keep-me-signed-in devices get a key icon whose click calls
                    ' window.external.ClearPassword with the device id. Its tooltip text is
                    ' localized.
                    If device.IsKeepMeSignedIn Then _
                        clearImgKey = String.Format("<img class='key-img' src='{0}' title='{2}' onclick='window.external.ClearPassword({1})' />",
                                                    imgKeySrc, device.DeviceInfoID, ChangeLanguageForText("Clear Password"))
                    If device.IsActiveNow Then
                        sb.AppendFormat("<span class='login-active'>Active Now {0}</span>",
                                        clearImgKey)
                    Else
                        ' LastLoggedIn is converted to local time and shown as relative text such
                        ' as "5 mins ago", followed by the key icon if any.
                        sb.AppendFormat("<span class='logged-time'>{0} {1}</span>",
                                        ConvertDisplayTime(Modcommon.ToDateTime(device.LastLoggedIn).ToLocalTime),
                                        clearImgKey)
                    End If

                    sb.Append("</div>")     ' ENDS: DEVICE CONTAINER

                    sb.Append("</div>")     ' ENDS: DEVICE ROW
                Next
            End If

            ' Covers both an empty message body and an array with no devices.
            If sb.Length = 0 Then sb.Append("<div class='alert-msg'>No Devices Found!</div>")

            webDevices.Document.Body.InnerHtml = sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every device value goes through HTML encoding, so characters such as &lt; or &amp; show as
    ''' text and cannot change the markup.
    ''' </summary>
    Private Shared Function HtmlText(value As String) As String
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Convert to readable date.
    ''' </summary>
    Public Shared Function ConvertDisplayTime(dt As Date) As String
        Try
            Dim displayStr As String = String.Empty
            ' Counts calendar days, not 24-hour periods: a time shortly before midnight yesterday
            ' still gives 1.
            Dim displayDay As Integer = DateDiff(DateInterval.Day, dt.Date, Now.Date)

            If displayDay = 0 Then
                Dim span As TimeSpan = Now - dt
                Dim displayHours As Integer = span.Hours
                Dim displayMins As Integer = span.Minutes

                ' On the same day, whole hours alone are shown when at least one hour has passed:
                ' 2 h 15 m gives "2 hrs ago". Minutes are used only when hours is zero: 5 m gives
                ' "5 mins ago".
                If displayHours > 0 Then
                    displayStr = String.Format("{0} {1}",
                        displayHours, IIf(displayHours > 1, "hrs", "hr"))
                End If
                If displayHours = 0 AndAlso displayMins > 0 Then
                    If displayHours > 0 Then
                        displayStr = String.Format("{0} ", displayStr)
                    End If
                    displayStr = String.Format("{2}{0} {1}",
                      displayMins, IIf(displayMins > 1, "mins", "min"), displayStr)
                End If

                ' Under a minute returns the localized "Just Now" with no "ago" suffix. Earlier
                ' days give the day count followed by " day ago".
                If String.IsNullOrEmpty(displayStr) Then
                    Return Modcommon.ChangeLanguageForText("Just Now")
                End If
            Else
                displayStr = String.Format("{0} day", displayDay)
            End If

            Return String.Format("{0} ago", displayStr)

        Catch ex As Exception
            ' After logging, the function returns Nothing, the default for a String result.
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' On right-click, walks up from the clicked element to the device-row div. A span or img first
    ''' goes to its parent, then container classes go up once and inner classes twice. Example: the
    ''' icon img goes to the device-img div, then up two levels to device-row.
    ''' </summary>
    Private Sub WebChat_mousedown(pEvtObj As mshtml.IHTMLEventObj)
        Try
            If (pEvtObj.button = 2) Then 'for right click
                Dim el As IHTMLElement = pEvtObj.srcElement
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

                ' The row id is stored on the menu item so the click handler knows which device to
                ' clear, and the menu opens at the click's client coordinates.
                If el.className = "device-row" AndAlso
                    Not String.IsNullOrEmpty(el.id) Then
                    mnuClearToken.Tag = el.id
                    mnuDevice.Show(webDevices, New Point(pEvtObj.clientX, pEvtObj.clientY))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuClearToken_Click(sender As Object, e As EventArgs) _
    Handles mnuClearToken.Click
        Try
            Dim dInfoID As Long

            ' A Tag that does not parse leaves dInfoID at 0, which ClearPassword ignores.
            Long.TryParse(mnuClearToken.Tag, dInfoID)
            ClearPassword(dInfoID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reached from the context menu. Ids of zero or less are ignored. After a Yes confirmation it
    ''' sends the clear request and calls the page's clearimgkey function with the id.
    ''' </summary>
    Public Sub ClearPassword(dInfoID As Long)
        Try
            If dInfoID <= 0 Then Return
            If MsgBox(ChangeLanguageForText("Are you sure to clear password?"),
            MsgBoxStyle.YesNo, PRODUCT_NAME) <> MsgBoxResult.Yes Then _
            Exit Sub
            RequestClearDeviceToken(_user.UserId, dInfoID)
            webDevices.Document.InvokeScript("clearimgkey", New String() {dInfoID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "PERSONAL MESSAGE"
    ''' <summary>
    ''' Swaps the label for the text box in the same place: same font, no border, vertically centred
    ''' using PreferredHeight. It then fine-tunes the position so the text does not appear to jump,
    ''' and puts the caret at the end.
    ''' </summary>
    Private Sub ShowPersonalMsg()
        Try
            txtPersonalmsg.Font = lblPersonalMessage.Font
            txtPersonalmsg.Dock = DockStyle.None
            txtPersonalmsg.BorderStyle = BorderStyle.None
            txtPersonalmsg.BackColor = Color.White
            txtPersonalmsg.ForeColor = Color.Black

            txtPersonalmsg.Location = New Point(
              lblPersonalMessage.Left + lblPersonalMessage.Padding.Left,
              lblPersonalMessage.Top + (lblPersonalMessage.Height - txtPersonalmsg.PreferredHeight) \ 2
            )

            txtPersonalmsg.Width = lblPersonalMessage.Width - lblPersonalMessage.Padding.Left

            txtPersonalmsg.Visible = True
            txtPersonalmsg.BringToFront()

            AlignPersonalMsgTextToLabel()

            lblPersonalMessage.Visible = False
            txtPersonalmsg.Focus()
            txtPersonalmsg.SelectionStart = txtPersonalmsg.Text.Length
            ShowPersonalMessageBottomBorder(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AlignPersonalMsgTextToLabel()
        Try
            ' Needs a window handle, because the first character's position is asked of the native
            ' edit control.
            If Not txtPersonalmsg.IsHandleCreated Then Exit Sub

            Using g As Graphics = lblPersonalMessage.CreateGraphics()
                Dim inset As Integer = LabelLeftTextInset(lblPersonalMessage)

                ' The height of "Ag" serves as the label's line height, used to centre its text
                ' vertically like the label does.
                Dim labelTextHeight As Integer = TextRenderer.MeasureText(g, "Ag", lblPersonalMessage.Font).Height
                Dim labelTextX As Integer = lblPersonalMessage.Left + lblPersonalMessage.Padding.Left + inset
                Dim labelTextY As Integer = lblPersonalMessage.Top + (lblPersonalMessage.Height - labelTextHeight) \ 2

                ' EM_POSFROMCHAR for character 0 returns client coordinates packed as x in the low
                ' word and y in the high word. -1 means no position.
                Dim currentAtPos As Integer = Win32.SendMessage(txtPersonalmsg.Handle, Win32.EM_POSFROMCHAR, IntPtr.Zero, IntPtr.Zero)
                If currentAtPos = -1 Then Exit Sub

                ' Each word is a signed 16-bit value, so values above 32767 wrap negative: 0xFFFE
                ' gives 65534, which becomes -2.
                Dim cx As Integer = currentAtPos And &HFFFF
                If cx > 32767 Then cx -= 65536
                Dim cy As Integer = currentAtPos >> 16 And &HFFFF
                If cy > 32767 Then cy -= 65536

                Dim currentTextX As Integer = txtPersonalmsg.Left + cx
                Dim currentTextY As Integer = txtPersonalmsg.Top + cy

                ' Shifts the box by the gap between where the label draws its text and where the
                ' box draws its first character. If the label text starts at X 20 and the box's
                ' first character at 18, the box moves 2 px right.
                txtPersonalmsg.Location = New Point(
                  txtPersonalmsg.Left + (labelTextX - currentTextX),
                  txtPersonalmsg.Top + (labelTextY - currentTextY))
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Estimates the label's left text padding as half the width difference of "x" measured with
    ''' and without padding: 10 and 6 give 2. Never negative, and 0 on any failure.
    ''' </summary>
    Private Shared Function LabelLeftTextInset(lbl As Label) As Integer
        Try
            Using g As Graphics = lbl.CreateGraphics()
                Dim withPadding As Integer = TextRenderer.MeasureText(g, "x", lbl.Font).Width
                Dim noPadding As Integer =
                  TextRenderer.MeasureText(g, "x", lbl.Font, Size.Empty, TextFormatFlags.NoPadding).Width
                Return Math.Max(0, (withPadding - noPadding) \ 2)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Commits the edit: restores the label, shows the edit icon only with permission, and stores
    ''' the text on the client. Tag holds the last text sent, so Enter followed by the LostFocus
    ''' that hiding triggers sends one presence, not two.
    ''' </summary>
    Private Sub HidePersonalMsg()
        Try
            txtPersonalmsg.Visible = False
            lblPersonalMessage.Visible = True
            lblPersonalMessage.BringToFront()
            picEdit.Visible = _havePermission

            AssignPersonalMessageLabel()
            ExClient.Client.PersonalMessage = txtPersonalmsg.Text

            If txtPersonalmsg.Tag Is Nothing OrElse Not txtPersonalmsg.Tag.Equals(txtPersonalmsg.Text) Then
                txtPersonalmsg.Tag = txtPersonalmsg.Text
                Dim p As New Presence
                p.To = _user.JKey
                p.Status = ExClient.Client.PersonalMessage
                p.SetAttribute("profile", 1)
                ExClient.Client.Send(p)
            End If

            ShowPersonalMessageBottomBorder(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AssignPersonalMessageLabel()
        Try
            If String.IsNullOrEmpty(txtPersonalmsg.Text) Then
                ' An empty message shows a prompt text on the label instead of a blank.
                lblPersonalMessage.Text = "Enter Personal Message"
            Else
                lblPersonalMessage.Text = txtPersonalmsg.Text
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblPersonalMessage_Click(sender As Object, e As EventArgs) _
    Handles picEdit.Click,
        lblPersonalMessage.Click
        Try
            ' Without permission, clicking the label or the edit icon does nothing.
            If Not _havePermission Then Exit Sub
            ShowPersonalMsg()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblPersonalMessage_MouseLeave(sender As Object, e As EventArgs) _
    Handles pnlPersonalMessage.MouseLeave,
        lblPersonalMessage.MouseLeave
        Try
            If Not _havePermission Then Exit Sub
            ShowPersonalMessageBottomBorder(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblPersonalMessage_MouseMove(sender As Object, e As MouseEventArgs) _
    Handles lblPersonalMessage.MouseMove
        Try
            If Not _havePermission Then Exit Sub
            ShowPersonalMessageBottomBorder(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtPersonalmsg_KeyDown(sender As Object, e As KeyEventArgs) _
    Handles txtPersonalmsg.KeyDown
        Try
            ' Enter commits and suppresses the key. Escape is suppressed but neither hides the box
            ' nor restores the old text.
            If e.KeyCode = Keys.Enter Then
                HidePersonalMsg()
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Escape Then
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtPersonalmsg_LostFocus(sender As Object, e As EventArgs) _
    Handles txtPersonalmsg.LostFocus
        Try
            HidePersonalMsg()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowPersonalMessageBottomBorder(val As Boolean)
        Try
            ' While the text box has focus, the bottom border stays visible even when the mouse
            ' leaves.
            If txtPersonalmsg.Focused AndAlso Not val Then Exit Sub
            lblPersonalMsgBottom.Visible = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "OTHERS"
    ''' <summary>
    ''' Puts the text on the clipboard and shows a localized "Copied" tooltip on the control with no
    ''' delay, then starts ToolTipTimer.
    ''' </summary>
    Private Sub CopyToTooltip(ctl As Control, txt As String)
        Try
            System.Windows.Forms.Clipboard.SetText(txt)
            ToolTip1.InitialDelay = 0
            ToolTip1.SetToolTip(ctl, ChangeLanguageForText("Copied"))
            ToolTipTimer.Start()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
