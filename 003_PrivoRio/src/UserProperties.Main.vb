Imports System.Drawing.Drawing2D
Imports OM.Client
Imports OM.Common
Imports OM.Packet.protocol.client
Imports OM.User

''' <summary>
''' The profile window of a user (Actions.OpenUserProperties): details, photo, the status history
''' the server sends in answer to RequestStatusHistory (newest first, older days loaded as the
''' list is scrolled) and the devices.
''' </summary>
Partial Public Class UserProperties

    Private Const ALL_STATUS As String = "All"

    Public Sub New(xClient As XMPPClient, user As LUser)
        InitializeComponent()
        _xmppClient = xClient
        _user = user
        _havePermission = xClient IsNot Nothing AndAlso user IsNot Nothing AndAlso user.UserId = xClient.UserId
        _deviceScript = New ChatScriptHelper(Me)
        _userStatusHitoryList = New List(Of UserStatusHistoryMaster)
        _fullUserStatusHitoryList = New List(Of UserStatusHistoryMaster)
        _scrollDetails = New List(Of UserStatusScrollDetails)
        _customTabButtons = New List(Of Panel)
        _cellFont = New Font("Segoe UI", 9.0!)
        _cellFontBold = New Font("Segoe UI", 8.25!, FontStyle.Bold)
        _cellFmtNear = New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        _rowDividerPen = New Pen(Color.FromArgb(235, 237, 240))
        _headerLinePen = New Pen(Color.FromArgb(210, 214, 220))
        _scrollFillTimer = New Timer With {.Interval = 300}
        dgvStatusHistory.Tag = CStr(user.NetworkID)
        Util.PropertyForms(user.Key) = Me
    End Sub

    Private Sub UserProperties_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ChangeLanguage()
            SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
            FillUserDetails()
            cboStatus.CBox.Items.Add(ALL_STATUS)
            cboStatus.CBox.SelectedIndex = 0
            AddHandler cboStatus.CBox.SelectedIndexChanged, AddressOf cboStatus_SelectedIndexChanged
            AddHandler _xmppClient.OnMessage, AddressOf OnThreadMessage
            AddHandler _user.OnDeviceHistory, AddressOf OnDeviceHistory
            AddHandler _user.OnReadInfo, AddressOf OnReadInfo
            ' The contact list brings no phone, e-mail or title: the user's vCard does.
            If Not _user.IsReadInfo Then RequestFilterVCard(_user.Key, mobilephone:=True, email:=True, title:=True)
            ToggleLoadingStatus(True)
            RequestStatusHistory(_xmppClient, _user.JKey, #1/1/1900#, #1/1/1900#, CStr(_user.NetworkID))
            _isDeviceHistoryRequested = True
            RequestDeviceHistory(_user.UserId)
            _scrollFillTimer.Start()
            _isLoaded = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub UserProperties_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            _scrollFillTimer.Stop()
            RemoveHandler _xmppClient.OnMessage, AddressOf OnThreadMessage
            RemoveHandler _user.OnDeviceHistory, AddressOf OnDeviceHistory
            RemoveHandler _user.OnReadInfo, AddressOf OnReadInfo
            RemoveHandler cboStatus.CBox.SelectedIndexChanged, AddressOf cboStatus_SelectedIndexChanged
            If Util.PropertyForms(_user.Key) Is Me Then Util.PropertyForms.Remove(_user.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Name, department, phone, e-mail, personal message and photo of the user.</summary>
    Private Sub FillUserDetails()
        Text = _user.Name
        lblDisplayName.Text = _user.Name
        lblGroupname.Text = _user.Groupname
        lblPhone.Text = _user.Phone
        lnkEmail.Text = _user.Email
        txtPersonalmsg.Text = _user.PersonalMessage
        txtPersonalmsg.Tag = _user.PersonalMessage
        AssignPersonalMessageLabel()
        picEdit.Visible = _havePermission
        lblPhoto.Cursor = If(HasViewablePhoto(), Cursors.Hand, Cursors.Default)
        lblPhoto.Invalidate()
    End Sub

    ''' <summary>The vCard answer (Actions.ProcessIQ): the details again, and the title it carried.</summary>
    Private Sub OnReadInfo(title As String)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub()
                                              FillUserDetails()
                                              lblUserTitle.Text = title
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnDeviceHistory(m As Message)
        LoadDeviceHistory(_user, m)
    End Sub

#Region "Status history"

    ''' <summary>The server's answer to RequestStatusHistory for this user (mt = statushistory).</summary>
    Private Sub OnThreadMessage(sender As Object, msg As Message)
        Try
            If msg.GetAttribute("mt") <> CStr(CInt(MessageSubTypeType.statushistory)) Then Exit Sub
            If msg.From Is Nothing OrElse Modcommon.UserID(msg.From) <> CStr(_user.UserId) Then Exit Sub
            If IsDisposed Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() ProcessStatusHistory(msg)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body is a JSON list of the status changes between the asked dates (fd, td), each with
    ''' its Status and StatusDate (UTC); nid is the user's network.
    ''' </summary>
    Private Sub ProcessStatusHistory(msg As Message)
        Try
            Dim networkID As Short
            Short.TryParse(msg.GetAttribute("nid"), networkID)
            Dim entries = If(ToClassObject(Of List(Of StatusHistoryEntry))(If(msg.Body, "[]")), New List(Of StatusHistoryEntry))
            Dim master = _fullUserStatusHitoryList.FirstOrDefault(Function(h) h.NetworkID = networkID)
            If master Is Nothing Then
                master = New UserStatusHistoryMaster With {.NetworkID = networkID}
                _fullUserStatusHitoryList.Add(master)
            End If
            For Each entry In entries
                Dim local As Date = Date.SpecifyKind(entry.StatusDate, DateTimeKind.Utc).ToLocalTime()
                If master.StatusHistoryDetails.Any(Function(d) d.FullTime = local AndAlso d.Status = entry.Status) Then Continue For
                master.StatusHistoryDetails.Add(New UserStatusHitoryDetails With {.FullTime = local, .Status = entry.Status,
                                                .SDate = ToShortDate(local), .STime = local.ToString("HH:mm")})
            Next
            master.StatusHistoryDetails = master.StatusHistoryDetails.OrderByDescending(Function(d) d.FullTime).ToList()
            _userStatusHitoryList = _fullUserStatusHitoryList

            ' How far back this network is loaded; an older request that brought nothing ends the paging.
            Dim scroll = GetUserStatusScrollDetails(networkID)
            If scroll Is Nothing Then
                scroll = New UserStatusScrollDetails With {.NetworkID = networkID}
                _scrollDetails.Add(scroll)
            End If
            scroll.LastFromDate = msg.GetAttribute("fd")
            scroll.IsDone = msg.HasAttribute("scroll") AndAlso entries.Count = 0 AndAlso
                            (master.StatusHistoryDetails.Count = 0 OrElse ToDateTime(scroll.LastFromDate) < master.StatusHistoryDetails.Last().FullTime.AddYears(-1))

            For Each s In master.StatusHistoryDetails.Select(Function(d) d.Status).Distinct()
                If Not cboStatus.CBox.Items.Contains(s) Then cboStatus.CBox.Items.Add(s)
            Next
            FillStatusGrid()
            If _isScrollPending Then
                pnlStatusScroll.AutoScrollPosition = New Point(0, _scrollRestoreY)
                _isScrollPending = False
            End If
        Catch ex As Exception
            LogData(ex)
        Finally
            ToggleLoadingStatus(False)
        End Try
    End Sub

    ''' <summary>One row per status change of the network shown, newest first, with the time it lasted (until the next change or now).</summary>
    Private Sub FillStatusGrid()
        Dim networkID As Integer
        Integer.TryParse(dgvStatusHistory.Tag, networkID)
        Dim master = _userStatusHitoryList.FirstOrDefault(Function(h) h.NetworkID = networkID)
        dgvStatusHistory.Rows.Clear()
        If master Is Nothing Then Exit Sub
        Dim filter As String = ChangeEnglishText(cboStatus.CBox.Text)
        Dim until As Date = Now
        For Each d In master.StatusHistoryDetails
            If String.IsNullOrEmpty(filter) OrElse filter = ALL_STATUS OrElse d.Status = filter Then
                dgvStatusHistory.Rows.Add(GetDateText(d.FullTime), String.Format("{0} - {1}", d.STime, until.ToString("HH:mm")),
                                          ChangeLanguageForText(d.Status), GetDurationText(until - d.FullTime))
            End If
            until = d.FullTime
        Next
    End Sub

    Private Shared Function GetDateText(dt As Date) As String
        If dt.Date = Now.Date Then Return "Today"
        If dt.Date = Now.Date.AddDays(-1) Then Return "Yesterday"
        Return ToShortDate(dt)
    End Function

    Private Shared Function GetDurationText(span As TimeSpan) As String
        If span.TotalHours >= 1 Then Return String.Format("{0}h {1:00}m", Math.Floor(span.TotalHours), span.Minutes)
        Return String.Format("{0}m", Math.Max(0, span.Minutes))
    End Function

    Private Sub cboStatus_SelectedIndexChanged(sender As Object, e As EventArgs)
        FillStatusGrid()
    End Sub

    ''' <summary>
    ''' Pages the history: when the list is scrolled to its end, or (for the first batches) does not
    ''' yet fill the card, the next older days are asked for.
    ''' </summary>
    Private Sub _scrollFillTimer_Tick(sender As Object, e As EventArgs) Handles _scrollFillTimer.Tick
        Try
            If _isScrollPending OrElse Not _isLoaded OrElse dgvStatusHistory.RowCount = 0 Then Exit Sub
            Dim shown As Integer = pnlStatusScroll.ClientSize.Height
            Dim bottom As Integer = -pnlStatusScroll.AutoScrollPosition.Y + shown
            Dim total As Integer = pnlStatusScroll.DisplayRectangle.Height
            If total <= shown Then
                If _scrollFillCount >= FAST_FILL_BATCHES Then Exit Sub
                _scrollFillCount += 1
            ElseIf bottom < total - 4 Then
                Exit Sub
            End If
            ScrollToLoadStatusHistory()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvStatusHistory_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvStatusHistory.CellPainting
        Try
            If e.ColumnIndex < 0 Then Exit Sub
            Dim isHeader As Boolean = e.RowIndex < 0
            e.PaintBackground(e.ClipBounds, Not isHeader AndAlso dgvStatusHistory.Rows(e.RowIndex).Selected)
            Dim textRect As New Rectangle(e.CellBounds.X + 6, e.CellBounds.Y, e.CellBounds.Width - 8, e.CellBounds.Height)
            Using brush As New SolidBrush(If(isHeader, Color.FromArgb(120, 128, 140), e.CellStyle.ForeColor))
                e.Graphics.DrawString(CStr(If(e.FormattedValue, "")), If(isHeader, _cellFontBold, _cellFont), brush, textRect, _cellFmtNear)
            End Using
            Dim y As Integer = e.CellBounds.Bottom - 1
            e.Graphics.DrawLine(If(isHeader, _headerLinePen, _rowDividerPen), e.CellBounds.Left, y, e.CellBounds.Right, y)
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The list is for reading: it takes no focus selection.</summary>
    Private Sub dgvStatusHistory_Enter(sender As Object, e As EventArgs) Handles dgvStatusHistory.Enter
        dgvStatusHistory.ClearSelection()
    End Sub

    ''' <summary>Ctrl+C copies the selected rows as text (tab between the columns).</summary>
    Private Sub dgvStatusHistory_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvStatusHistory.KeyDown
        Try
            If e.Control AndAlso e.KeyCode = Keys.C AndAlso dgvStatusHistory.SelectedRows.Count > 0 Then
                Dim lines = dgvStatusHistory.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).
                    Select(Function(r) String.Join(vbTab, r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(If(c.Value, "")))))
                Clipboard.SetText(String.Join(vbCrLf, lines))
                e.Handled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Private Sub lblPhone_Click(sender As Object, e As EventArgs) Handles lblPhone.Click
        If Not String.IsNullOrEmpty(lblPhone.Text) Then CopyToTooltip(lblPhone, lblPhone.Text)
    End Sub

    Private Sub lnkEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkEmail.LinkClicked
        Try
            If Not String.IsNullOrEmpty(_user.Email) Then Process.Start("mailto:" & _user.Email)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The user's photo (or initials) as a circle filling the label.</summary>
    Private Sub lblPhoto_Paint(sender As Object, e As PaintEventArgs) Handles lblPhoto.Paint
        Try
            If _user Is Nothing Then Exit Sub
            Dim size As Integer = Math.Min(lblPhoto.Width, lblPhoto.Height)
            Using photo As Image = Modcommon.GetUserPhoto(CInt(_user.UserId), _user.UserStatus, True, True, False, True)
                If photo Is Nothing Then Exit Sub
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                Using round As Image = CropToCircle(photo, size)
                    e.Graphics.DrawImage(round, (lblPhoto.Width - size) \ 2, (lblPhoto.Height - size) \ 2, size, size)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>One status change as the server's status-history answer lists it.</summary>
    Private Class StatusHistoryEntry
        Public Property Status As String
        Public Property StatusDate As Date
    End Class

End Class
