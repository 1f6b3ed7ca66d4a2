' Shows one month of chat history for a user or a chat room in an embedded browser, with a painted
' header, a find bar and a right-click menu. ShowLog resets the view, then either reads the cached
' CSV named after the filter's start month or asks for a download, whose reply arrives through
' OnReceivedReportLog. Before rendering, CheckNewUsersExists requests any user IDs in the file
' that are not yet known, and rendering waits until OnRaiseReceivedFilterUser has received them
' all. ShowMoreLog turns the ViewLog output into HTML: the first call fills the page, and later
' calls append further pages. Load must run first, because it builds the page, injects the styles
' and script, and stores the DOM document used for appending.
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports mshtml
Imports OM.Common
Imports OM.Packet
Imports OM.User
Imports System.Text.RegularExpressions

Public Class CentralLog

    ''' <summary>
    ''' True when the log belongs to a chat room keyed by _filterRoomKey; otherwise it belongs to
    ''' the user in _filterUserID. It selects the log path, the download JID, the ViewLog append
    ''' method and how reactions are matched to users.
    ''' </summary>
    Private _isChatRoom As Boolean
    ''' <summary>
    ''' DOM of webLog, stored by AddHandlers during Load; AppendHtmlToHtmlDocument writes through
    ''' it, so appending further pages only works after Load has run.
    ''' </summary>
    Private _htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' Handed to the page as ObjectForScripting in LoadStyleSheet, so injected script can call back
    ''' into it.
    ''' </summary>
    Private _chatScript As ChatScriptHelper = New ChatScriptHelper(Me)
    ''' <summary>
    ''' Element under the last right-click on a message; cleared on every mousedown and read by
    ''' CopyReceive when nothing is selected.
    ''' </summary>
    Private _activeElement As IHTMLElement
    Private _filterUserID As Long
    Private _filterRoomKey As String
    Private _filterUserName As String
    Private _filterName As String
    Private _searchUserID As Long
    ''' <summary>
    ''' Set only by the filter constructor and AssignFilterValues. It is what makes ShowMoreLog
    ''' append a user (non-room) log, enables the frame around the chat, and makes ChangeLanguage
    ''' rebuild the full title.
    ''' </summary>
    Private _isFilterSearch As Boolean
    Private _isFilterFilesOnly As Boolean
    ''' <summary>
    ''' The start date alone names the monthly CSV (yyyyMM) and decides whether refresh is offered;
    ''' start and end together feed the caption and the ViewLog query.
    ''' </summary>
    Private _filterStartDate As Date
    Private _filterEndDate As Date
    Private _filterChildUser As Long
    Private _logPath As String
    Private _vLog As ViewLog
    ''' <summary>
    ''' Counts failed downloads for the current filter: the first failure retries once, and any
    ''' later one shows the failure message. It is reset by a new filter or a successful reply.
    ''' </summary>
    Private _retryCount As Short
    ''' <summary>
    ''' User IDs still waiting for a filter-user reply; Nothing when none are pending.
    ''' </summary>
    Private _filterUsers As List(Of Long)
    Private _isMyLog As Boolean
    ''' <summary>
    ''' All users, fetched on first need and reused to map reactions to names.
    ''' </summary>
    Private _allUserList As List(Of UserInfo)

#Region "Layout"
    ''' <summary>
    ''' The header is 52 px high with a 1 px rule at its bottom. Tools are 34 px squares with 20 px
    ''' glyphs, laid out from the right edge with a 2 px gap.
    ''' </summary>
    Private Const HEADER_HEIGHT As Integer = 52
    Private Const HEADER_RULE As Integer = 1
    Private Const HEADER_PAD As Integer = 10
    Private Const HEADER_GAP As Integer = 10
    Private Const HEADER_AVATAR As Integer = 32
    Private Const HEADER_TOOL_SIZE As Integer = 34
    Private Const HEADER_GLYPH_SIZE As Integer = 20
    Private Const TOOL_GAP As Integer = 2
    Private _btnBack As ToolIconButton
    Private _btnFilesOnly As ToolIconButton
    Private _btnRefresh As ToolIconButton
    Private _btnClose As ToolIconButton
    Private _headerName As String = String.Empty
    Private _headerCaption As String = String.Empty
    Private _headerPhoto As Image
    ''' <summary>
    ''' X position just left of the leftmost visible right-hand tool, computed by LayoutHeader;
    ''' PaintHeader stops the title text HEADER_PAD short of it.
    ''' </summary>
    Private _toolsLeft As Integer
#End Region

    ''' <summary>
    ''' StyleHeader must run before ApplyTheme, because ApplyTheme invalidates the tool buttons only
    ''' once they exist.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        StyleHeader()
        ApplyTheme()
    End Sub

    ''' <summary>
    ''' Plain mode: the id is kept only in Tag and no filter is set, so ShowMoreLog appends nothing
    ''' for a user log until AssignFilterValues supplies a filter.
    ''' </summary>
    Public Sub New(id As Long, isChatRoom As Boolean)
        Me.New()
        _isChatRoom = isChatRoom
        Tag = id
    End Sub

    ''' <summary>
    ''' Filter mode: stores the query, shows the close and files-only tools and builds the title.
    ''' Loading itself waits for Load, which calls ShowLog.
    ''' </summary>
    Public Sub New(userID As Long, startDate As Date, endDate As Date, Optional roomKey As String = "", Optional isChatRoom As Boolean = False, Optional isFilesOnly As Boolean = False, Optional displayName As String = "", Optional filterName As String = "", Optional searchUserID As Long = 0, Optional childUser As Long = 0, Optional isMyLog As Boolean = False)
        Me.New()
        _isChatRoom = isChatRoom
        _filterUserID = userID
        _filterRoomKey = roomKey
        _filterUserName = displayName
        _filterName = filterName
        _searchUserID = searchUserID
        _isFilterFilesOnly = isFilesOnly
        _filterStartDate = startDate
        _filterEndDate = endDate
        _isFilterSearch = True
        _filterChildUser = childUser
        ShowHeaderTool(lblClose, _btnClose, True)
        ShowHeaderTool(lblFilesOnly, _btnFilesOnly, True)
        _retryCount = 0
        _isMyLog = isMyLog
        Padding = New Padding(0)
        ToggleDisplayBorderAroundChat(False)
        SetNameWithTitle()
    End Sub

    ''' <summary>
    ''' Reuses an open form for a new query. It sets the same fields as the filter constructor
    ''' except isMyLog, then resets the retry count, rebuilds the title and reloads at once.
    ''' </summary>
    Public Sub AssignFilterValues(userID As Long, startDate As Date, endDate As Date, Optional roomKey As String = "", Optional isChatRoom As Boolean = False, Optional isFilesOnly As Boolean = False, Optional displayName As String = "", Optional filterName As String = "", Optional searchUserID As Long = 0, Optional childUser As Long = 0)
        Try
            _isChatRoom = isChatRoom
            _filterUserID = userID
            _filterRoomKey = roomKey
            _filterUserName = displayName
            _filterName = filterName
            _searchUserID = searchUserID
            _isFilterFilesOnly = isFilesOnly
            _filterStartDate = startDate
            _filterEndDate = endDate
            _isFilterSearch = True
            _filterChildUser = childUser
            ToggleDisplayBorderAroundChat(False)
            _retryCount = 0
            SetNameWithTitle()
            ShowLog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header name comes from the room (HTML-decoded) when a room key is set, otherwise from
    ''' the user lookup; when nothing is found, _filterName stays. The photo is loaded only when its
    ''' file exists and is otherwise cleared.
    ''' </summary>
    Private Sub SetNameWithTitle()
        Try
            Dim headerName As String = _filterName
            Dim photoPath As String = String.Empty

            If Not String.IsNullOrEmpty(_filterRoomKey) Then
                Dim cRoom As ChatRoomInfo = UserServices.GetChatRoom(_filterRoomKey)

                If Not cRoom Is Nothing Then
                    headerName = CStr(HttpHtmlDecode(cRoom.ChatRoomName))

                    If Not String.IsNullOrEmpty(cRoom.PhotoPath) AndAlso File.Exists(cRoom.PhotoPath) Then
                        photoPath = cRoom.PhotoPath
                    End If
                End If
            Else
                ' IIf picks _searchUserID when it is positive and the filter user otherwise; CLng
                ' converts the boxed Object result back to Long.
                Dim user As UserInfo = UserServices.GetUser(CLng(IIf(_searchUserID > 0, _searchUserID, _filterUserID)))

                If Not user Is Nothing Then
                    headerName = user.Name
                    photoPath = UserServices.GetUserPhotoPath(user, "")
                End If
            End If

            _headerPhoto = Nothing

            ' Also reached with an empty path when neither lookup gave a photo; File.Exists
            ' returns False for that, so the header keeps no image.
            If File.Exists(photoPath) Then
                _headerPhoto = ImageHandler.ImageFromStream(photoPath)
            End If

            picImage.Image = _headerPhoto
            _headerName = headerName
            _headerCaption = HeaderCaption()
            ' lblTitle is hidden by StyleHeader; the visible header is painted by PaintHeader from
            ' _headerName and _headerCaption, which is why the panel is invalidated.
            lblTitle.Text = String.Format("{0} - {1}", headerName, _headerCaption)
            pnlTop.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A start and end on the same day give one dd/MMM/yyyy date; different days in the same month
    ''' give only MMM yyyy; anything else gives both full dates joined by a dash. An unset start
    ''' date (Nothing, i.e. Date.MinValue) leaves the date out and returns just the translated
    ''' caption. Otherwise the date and caption are joined by a middle dot.
    ''' </summary>
    Private Function HeaderCaption() As String
        Dim filterDate As String = String.Empty
        Dim result As String = String.Empty

        Try
            If _filterStartDate <> Nothing Then
                If _filterStartDate.Date = _filterEndDate.Date Then
                    filterDate = _filterStartDate.ToString("dd/MMM/yyyy")
                ElseIf _filterStartDate.Year = _filterEndDate.Year AndAlso _filterStartDate.Month = _filterEndDate.Month Then
                    filterDate = _filterStartDate.ToString("MMM yyyy")
                Else
                    filterDate = String.Format("{0} - {1}", _filterStartDate.ToString("dd/MMM/yyyy"), _filterEndDate.ToString("dd/MMM/yyyy"))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Dim caption As String = ChangeLanguageForText("Chat History Log")

        If String.IsNullOrEmpty(filterDate) Then
            result = caption
        Else
            result = String.Format("{0} {1} {2}", filterDate, "·"c, caption)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Replaces the designer labels with painted ToolIconButtons, hides the designer title and
    ''' picture, and hooks painting and resizing. The labels stay on the form because their Click
    ''' handlers are what the buttons trigger.
    ''' </summary>
    Private Sub StyleHeader()
        Try
            Moddoublebuffer.DoubleBuffered(pnlTop)
            pnlTop.Padding = New Padding(0)
            pnlTop.Height = HEADER_HEIGHT
            lblTitle.Visible = False
            picImage.Visible = False
            lblEmpty.Visible = False
            _btnBack = AddHeaderTool(lblBack, ToolIconButton.IconKind.Back)
            _btnFilesOnly = AddHeaderTool(lblFilesOnly, ToolIconButton.IconKind.Files)
            _btnRefresh = AddHeaderTool(lblRefresh, ToolIconButton.IconKind.Refresh)
            _btnClose = AddHeaderTool(lblClose, ToolIconButton.IconKind.Close)
            SetHeaderToolTips()
            AddHandler pnlTop.Paint, AddressOf PaintHeader
            AddHandler pnlTop.Resize, AddressOf OnHeaderResize
            AddHandler pnlContent.Resize, AddressOf OnContentResize
            LayoutHeader()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The button starts hidden until ShowHeaderTool reveals it. The source label is emptied and
    ''' shrunk to 0×0 rather than removed, and the button's click is forwarded through RaiseClick so
    ''' the label's existing Handles clauses still run.
    ''' </summary>
    Private Function AddHeaderTool(source As LabelEx, kind As ToolIconButton.IconKind) As ToolIconButton
        Dim button As New ToolIconButton With {
            .Kind = kind,
            .Size = New Size(HEADER_TOOL_SIZE, HEADER_TOOL_SIZE),
            .GlyphSize = HEADER_GLYPH_SIZE,
            .Visible = False
        }
        pnlTop.Controls.Add(button)
        button.BringToFront()
        source.Image = Nothing
        source.NormalImg = Nothing
        source.SelectedImg = Nothing
        source.Text = String.Empty
        source.Size = New Size(0, 0)
        AddHandler button.Click, Sub() source.RaiseClick()
        Return button
    End Function

    ''' <summary>
    ''' Keeps label and button visibility in step and lays out again, since hidden tools take no
    ''' space in the row.
    ''' </summary>
    Private Sub ShowHeaderTool(source As LabelEx, button As ToolIconButton, visible As Boolean)
        Try
            source.Visible = visible

            If Not button Is Nothing Then
                button.Visible = visible
            End If

            LayoutHeader()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetHeaderToolTips()
        Try
            ' Guard for calls made before StyleHeader has created the buttons.
            If _btnClose Is Nothing Then Return
            ToolTip1.SetToolTip(_btnBack, ChangeLanguageForText("Back"))
            ToolTip1.SetToolTip(_btnFilesOnly, ChangeLanguageForText("Files Only"))
            ToolTip1.SetToolTip(_btnRefresh, ChangeLanguageForText("Refresh"))
            ToolTip1.SetToolTip(_btnClose, ChangeLanguageForText("Close"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnHeaderResize(sender As Object, e As EventArgs)
        LayoutHeader()
    End Sub

    Private Sub OnContentResize(sender As Object, e As EventArgs)
        CenterFailureLabel()
    End Sub

    ''' <summary>
    ''' Places the visible right-hand tools from the right edge, with Close outermost. Example: a
    ''' 400×52 header gives headerHeight 51 and rightEdge 390. Close lands at x 356, y (51−34)\2 =
    ''' 8; after the 2 px gap, Refresh, if shown, lands at 320, and so on. _toolsLeft keeps the
    ''' final rightEdge. Back is pinned at x 4 and is not part of this run.
    ''' </summary>
    Private Sub LayoutHeader()
        Try
            If _btnClose Is Nothing Then
                Return
            End If

            Dim headerHeight As Integer = pnlTop.Height - HEADER_RULE
            Dim rightEdge As Integer = pnlTop.Width - HEADER_PAD
            Dim tools As ToolIconButton() = {_btnClose, _btnRefresh, _btnFilesOnly}

            For Each tool In tools
                If Not tool.Shown Then
                    Continue For
                End If

                rightEdge -= tool.Width
                tool.Location = New Point(rightEdge, (headerHeight - tool.Height) \ 2)
                rightEdge -= TOOL_GAP
            Next

            _toolsLeft = rightEdge
            _btnBack.Location = New Point(4, (headerHeight - _btnBack.Height) \ 2)
            pnlTop.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the bottom rule, then the avatar and text from left to right. With the 52 px header,
    ''' centerY is (52−1)\2 = 25. The 32 px avatar spans y 9–41, the name sits in y 6–25 and the
    ''' caption in y 26–42.
    ''' </summary>
    Private Sub PaintHeader(sender As Object, e As PaintEventArgs)
        Try
            Dim graphics As Graphics = e.Graphics
            Dim centerY As Integer = (pnlTop.Height - HEADER_RULE) \ 2

            Using rulePen As New Pen(ReportCardStyle.HeadRuleColor)
                graphics.DrawLine(rulePen, 0, pnlTop.Height - HEADER_RULE, pnlTop.Width, pnlTop.Height - HEADER_RULE)
            End Using

            ' Text starts at x 12, or just right of a shown Back button, and moves past the avatar
            ' when a name exists.
            Dim textLeft As Integer = 12

            If Not _btnBack Is Nothing AndAlso _btnBack.Shown Then
                textLeft = _btnBack.Right + HEADER_PAD - 4
            End If

            If Not String.IsNullOrEmpty(_headerName) Then
                Dim avatarRect As New Rectangle(textLeft, centerY - 16, HEADER_AVATAR, HEADER_AVATAR)
                ReportCardPainter.DrawAvatar(graphics, avatarRect, _headerPhoto, _headerName, Nothing)
                textLeft = avatarRect.Right + HEADER_PAD
            End If

            Dim textWidth As Integer = _toolsLeft - HEADER_PAD - textLeft

            ' Nothing is drawn when the tools leave no room for text.
            If textWidth <= 0 Then
                Return
            End If

            ' Without a name, only the caption is drawn, as a single line centred on the header.
            If String.IsNullOrEmpty(_headerName) Then
                TextRenderer.DrawText(
                    graphics,
                    _headerCaption,
                    ReportCardPainter.PageTitleFont,
                    New Rectangle(textLeft, centerY - 10, textWidth, HEADER_GLYPH_SIZE),
                    ReportCardStyle.TitleColor,
                    Color.Transparent,
                    TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                Return
            End If

            TextRenderer.DrawText(
                graphics,
                _headerName,
                ReportCardPainter.PageTitleFont,
                New Rectangle(textLeft, centerY - 19, textWidth, 19),
                ReportCardStyle.TitleColor,
                Color.Transparent,
                TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            TextRenderer.DrawText(
                graphics,
                _headerCaption,
                ReportCardPainter.SubFont,
                New Rectangle(textLeft, centerY + 1, textWidth, 16),
                ReportCardStyle.SubColor,
                Color.Transparent,
                TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes only the chat-room window; Ctrl+F without Alt opens the find bar.
    ''' </summary>
    Private Sub CentralLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso _isChatRoom Then
            e.Handled = True
            Close()
            Dispose()
        ElseIf e.Control AndAlso e.KeyCode = Keys.F AndAlso Not e.Alt Then
            ShowSearchLog()
        End If
    End Sub

    ''' <summary>
    ''' On first load the browser has no document, so a blank page is created with the theme
    ''' background, and the styles and script are injected before anything is shown. The order
    ''' matters: AddHandlers needs the DOM document, and ShowLog needs both the handlers (for
    ''' download replies) and the injected script.
    ''' </summary>
    Private Sub CentralLog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            If webLog.Document Is Nothing Then
                ' Doubled braces escape String.Format so the CSS rule keeps its literal braces.
                ' The meta tag asks the IE-based control for its newest document mode.
                Dim html As String = String.Format( _
                    "<html><head>" & _
                    "<meta http-equiv='X-UA-Compatible' content='IE=edge'>" & _
                    "<style>html,body{{background-color:{0};}}</style></head><body></body></html>",
                    PageBackColor())
                webLog.Navigate("about:blank")
                webLog.Document.OpenNew(True)
                webLog.Document.Write(html)
                LoadStyleSheet(CType(webLog.Document.DomDocument, IHTMLDocument2))
            End If

            ApplyTheme()
            ChangeLanguage()
            AddHandlers()
            ShowLog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Background for the page itself: the themed colour in dark mode, white otherwise.
    ''' </summary>
    Private Shared Function PageBackColor() As String
        If Template.IS_DARK_THEME Then
            Return OM.Common.Modcommon.FromColor(Template.BACKGROUND_COLOR)
        End If

        Return "#FFFFFF"
    End Function

    Private Sub ApplyTheme()
        Try
            BackColor = Template.LEFT_BG_COLOR
            pnlTop.BackColor = Template.LEFT_BG_COLOR
            pnlContent.BackColor = Template.LEFT_BG_COLOR
            pnlBottom.BackColor = Template.LEFT_BG_COLOR
            lblEmpty.BackColor = Template.LEFT_BG_COLOR
            lblTitle.ForeColor = Template.FORE_COLOR
            lblCLFailure.ForeColor = ReportCardStyle.CaptionColor
            lblCLFailure.Font = ReportCardPainter.RowFont
            lblCLLoading.ApplyTheme()
            CenterFailureLabel()
            pnlTop.Invalidate()

            If Not _btnClose Is Nothing Then
                Dim tools As ToolIconButton() = {_btnBack, _btnFilesOnly, _btnRefresh, _btnClose}

                For Each tool In tools
                    tool.Invalidate()
                Next
            End If

            Panel1.BackColor = ReportCardStyle.CardBackColor
            lblSearchCount.BackColor = ReportCardStyle.CardBackColor
            lblSearchCount.ForeColor = ReportCardStyle.CaptionColor
            lblSearchLog.BackColor = ReportCardStyle.CardBackColor
            lblCloseSearch.BackColor = ReportCardStyle.CardBackColor
            lblSearchUp.BackColor = ReportCardStyle.ChipBackColor
            lblSearchDown.BackColor = ReportCardStyle.ChipBackColor
            txtSearchLog.BackColor = ReportCardStyle.CardBackColor
            txtSearchLog.ForeColor = ReportCardStyle.CaptionColor
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no language is loaded, leaving the designer text in place. In filter mode
    ''' the whole title is rebuilt from the query; otherwise only the caption is replaced.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount() = 0 Then Return

            lblCLFailure.Text = ChangeLanguageForText("There is no history information to display.")
            lblCLLoading.Text = ChangeLanguageForText("Loading...")
            CenterFailureLabel()
            SetHeaderToolTips()

            If (_isFilterSearch) Then
                SetNameWithTitle()
            Else
                _headerCaption = ChangeLanguageForText("Chat History Log")
                lblTitle.Text = _headerCaption
                pnlTop.Invalidate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts all the CSS into one stylesheet and all the script into one script tag in the head. The
    ''' page written in Load has no script of its own, so this is where script reached by later
    ''' InvokeScript calls gets added to it.
    ''' </summary>
    Public Sub LoadStyleSheet(doc As IHTMLDocument2)
        Try
            Dim head As HtmlElement
            Dim script As HtmlElement

            CObj(DirectCast(doc.createStyleSheet("", 0), IHTMLStyleSheet2)).cssText = HtmlHelper.GetStyles() & vbNewLine _
                                                                                & HtmlHelper.GetVotePollCSS() & vbNewLine _
                                                                                & HtmlHelper.GetCustomCheckboxCSS() & vbNewLine _
                                                                                & HtmlHelper.GetReactMessageCSS() & vbNewLine _
                                                                                & HtmlHelper.GetTooltipCSS() & vbNewLine _
                                                                                & HtmlHelper.GetEmojiMenuCSS() & vbNewLine _
                                                                                & HtmlHelper.GetSlimScrollBarCSS() & vbNewLine _
                                                                                & OM.Common.HtmlHelper.GetChatLogDarkCSS()
            head = webLog.Document.GetElementsByTagName("head").Item(0)
            script = webLog.Document.CreateElement("script")
            CType(script.DomElement, IHTMLScriptElement).text = HtmlHelper.GetJavascript() & vbNewLine _
                                                                & HtmlHelper.GetReactMessageJS() & vbNewLine _
                                                                & HtmlHelper.GetSlimScrollBarJS()
            head.AppendChild(script)
            ' Exposes _chatScript to page script as window.external.
            webLog.ObjectForScripting = _chatScript
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping the ViewLog makes the next ShowMoreLog start over with a new reader and replace the
    ''' whole page instead of appending.
    ''' </summary>
    Private Sub ResetViewLog()
        Try
            If Not _vLog Is Nothing Then
                _vLog.ClearAll()
                _vLog = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Restarts loading for the current filter. DoEvents lets the loading pill paint before file
    ''' work blocks the UI thread. With a cached file the log renders now, unless unknown users must
    ''' be fetched first. Without one, a download is requested and OnReceivedReportLog continues
    ''' from there.
    ''' </summary>
    Private Sub ShowLog()
        Try
            Dim logPath As String = GetLogPath()
            ResetViewLog()
            DisplayLoadIcon()
            Application.DoEvents()

            If File.Exists(logPath) Then
                _logPath = logPath

                If Not CheckNewUsersExists() Then
                    ShowMoreLog()
                    ToggleRefreshIcon()
                End If
            Else
                RequestDownloadLogs()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetLogPath() As String
        Try
            Dim logPath As String

            ' Room logs are keyed by room key and user logs by the filter user ID; the download
            ' reply is matched against the same keys.
            If _isChatRoom Then
                logPath = GetCentralLogPath(_filterRoomKey)
            Else
                logPath = GetCentralLogPath(CStr(_filterUserID))
            End If

            Return logPath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The reply to this request arrives through EventHandlers.ReceivedReportLog and is handled by
    ''' OnReceivedReportLog.
    ''' </summary>
    Private Sub RequestDownloadLogs()
        Try
            Dim jid As Jid
            If _isChatRoom Then
                jid = CreateJID(_filterRoomKey)
            Else
                jid = CreateJID(CStr(_filterUserID), UserServices.GetCurrentUserServer(), "")
            End If

            Actions.RequestDownloadLogs(jid, _filterStartDate, _filterEndDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Example: key 42 with a start date in March gives &lt;root&gt;\42\&lt;year&gt;03.csv. Only
    ''' the start date's month names the file, so each file covers one month. InvariantCulture keeps
    ''' the digits independent of the user's culture.
    ''' </summary>
    Private Function GetCentralLogPath(key As String) As String
        Try
            Return Path.Combine(GetCentralLogRootPath(), key, String.Format("{0}.csv", _filterStartDate.ToString("yyyyMM", CultureInfo.InvariantCulture)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The first call, with no ViewLog yet, builds a reader, clears the page and then replaces the
    ''' body. Later calls treat the output as a further page: they show the loader beside the
    ''' current messages, append the new HTML, and scroll back to the message that was last before,
    ''' so the view does not jump. The files-only toggle state is passed to the append. A user log
    ''' outside filter mode appends nothing and so shows the empty message.
    ''' </summary>
    Public Sub ShowMoreLog()
        Try
            Dim isOutgoingChk As Boolean = lblFilesOnly.IsSelected
            Dim lastMessageID As String
            Dim isPrevMessages As Boolean
            If _vLog Is Nothing Then
                _vLog = New ViewLog(_logPath, _isMyLog)
                webLog.Document.Body.InnerHtml = String.Empty
                pnlBottom.Visible = False
                lblCLFailure.Visible = False
                Application.DoEvents()

                If _isFilterSearch Then
                    ToggleDisplayBorderAroundChat(False)
                End If
            Else
                isPrevMessages = True
                lastMessageID = _vLog.LastMessageID
                ShowPrevMessageLoader(lastMessageID)
            End If

            If _isChatRoom Then
                _vLog.AppendChatRoomLog(_filterStartDate, _filterEndDate, _filterRoomKey, String.Empty, _filterUserName, isOutgoingChk)
            Else
                If _isFilterSearch Then
                    _vLog.AppendLog(_filterStartDate, _filterEndDate, _filterUserID, isOutgoingChk, False, _searchUserID, _filterChildUser)
                End If
            End If

            HidePrevMessageLoader(lastMessageID)
            lblCLLoading.Visible = False
            ' GetLogList gives the HTML for what was appended; ClearLog is called once it has been
            ' rendered.
            Dim messageList As String = CType(_vLog.GetLogList(), String)

            If String.IsNullOrEmpty(messageList) Then
                ' An empty further page keeps what is already shown; the failure message appears
                ' only for an empty first page or a still-empty body.
                If Not isPrevMessages OrElse (isPrevMessages AndAlso String.IsNullOrEmpty(webLog.Document.Body.InnerHtml)) Then
                    ToggleLog(False)
                End If

                lastMessageID = String.Empty
            Else
                ToggleLog(True)

                If isPrevMessages Then
                    AppendHtmlToHtmlDocument(messageList)
                Else
                    webLog.Document.Body.InnerHtml = messageList
                    webLog.Document.Window.ScrollTo(0, 0)
                End If

                AppendReactMessages()
                _vLog.ClearLog()
                webLog.Document.Focus()
                ' Runs the page's ellipsizetext script over reply_message elements after each
                ' render.
                webLog.Document.InvokeScript("ellipsizetext", {"reply_message"})

                If _isFilterSearch Then
                    ToggleDisplayBorderAroundChat(True)
                End If
            End If

            ' When the ViewLog flags printing, the print dialog opens and the scroll back is
            ' skipped.
            If _vLog.IsPrintLog Then
                PrintLog()
                lastMessageID = String.Empty
            End If

            If Not String.IsNullOrEmpty(lastMessageID) Then
                ScrollMessage(lastMessageID)
            End If
        Catch ex As Exception
            LogData("ShowLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the browser and shows the loading pill. The body is cleared only when a document
    ''' exists, because ShowLog can run before Load has created the page.
    ''' </summary>
    Private Sub DisplayLoadIcon()
        Try
            ToggleDisplayBorderAroundChat(False)

            If Not webLog.Document Is Nothing AndAlso
                Not webLog.Document.Body Is Nothing Then

                webLog.Document.Body.InnerHtml = String.Empty
            End If

            webLog.Visible = False
            lblCLFailure.Visible = False
            lblCLLoading.Visible = True
            lblCLLoading.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Concatenating onto innerHTML makes the browser re-parse the whole body. This relies on
    ''' _htmlDocument having been set in AddHandlers.
    ''' </summary>
    Public Sub AppendHtmlToHtmlDocument(msg As String)
        Try
            With _htmlDocument.body
                .innerHTML &= msg
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The loader is placed by the ID that GetPreviousMessageID returns for the last message.
    ''' DoEvents lets it render before the blocking append.
    ''' </summary>
    Private Sub ShowPrevMessageLoader(lastMessageID As String)
        Try
            If String.IsNullOrEmpty(lastMessageID) Then
                Return
            End If

            Dim firstMessageID As String = _vLog.GetPreviousMessageID(lastMessageID)
            webLog.Document.InvokeScript("showprevmsgloader", New String() {firstMessageID})
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HidePrevMessageLoader(lastMessageID As String)
        Try
            If String.IsNullOrEmpty(lastMessageID) Then
                Return
            End If

            Dim firstMessageID As String = _vLog.GetPreviousMessageID(lastMessageID)
            webLog.Document.InvokeScript("hideprevmsgloader", New String() {firstMessageID})
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ScrollMessage(lastID As String)
        Try
            ' Message containers carry IDs of the form c_<messageID>.
            Dim h As HtmlElement = webLog.Document.GetElementById(String.Format("c_{0}", lastID))

            If Not h Is Nothing Then
                ScrollToElement(h)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToElement(elem As HtmlElement)
        Try
            If Not webLog.Document Is Nothing AndAlso
                Not webLog.Document.Body Is Nothing AndAlso
                webLog.Document.Body.All.Count > 0 Then

                elem.ScrollIntoView(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True shows the browser and hides the failure text; False does the opposite and centres the
    ''' text first.
    ''' </summary>
    Private Sub ToggleLog(bol As Boolean)
        Try
            If Not bol Then
                CenterFailureLabel()
            End If

            lblCLFailure.Visible = Not bol
            webLog.Visible = bol
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Centres the failure label in the content panel. Math.Max pins it to the left or top edge
    ''' when it is larger than the panel. Example: a panel 600 wide and a label 250 wide give x =
    ''' left + 175.
    ''' </summary>
    Private Sub CenterFailureLabel()
        Try
            Dim displayRect As Rectangle = pnlContent.DisplayRectangle
            lblCLFailure.Location = New Point(displayRect.Left + Math.Max(0, (displayRect.Width - lblCLFailure.Width) \ 2),
                                              displayRect.Top + Math.Max(0, (displayRect.Height - lblCLFailure.Height) \ 2))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With 1 px padding, the panel's border-coloured background shows as a one-pixel frame around
    ''' the browser; with no padding, the panel matches the form again.
    ''' </summary>
    Private Sub ToggleDisplayBorderAroundChat(val As Boolean)
        Try
            If val Then
                pnlContent.Padding = New Padding(1)
                pnlContent.BackColor = ReportCardStyle.CardBorderColor
            Else
                pnlContent.Padding = New Padding(0)
                pnlContent.BackColor = Template.LEFT_BG_COLOR
            End If

            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblFilesOnly_Click(sender As System.Object, e As System.EventArgs) Handles lblFilesOnly.Click
        Try
            ' The files-only flag is read when ShowMoreLog fills the ViewLog, so toggling it
            ' reloads from scratch.
            lblFilesOnly.IsSelected = Not lblFilesOnly.IsSelected

            If Not _btnFilesOnly Is Nothing Then
                _btnFilesOnly.IsOn = lblFilesOnly.IsSelected
            End If

            ShowLog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearchLog.GotFocus
        ' Clears the placeholder text "Search" when the box gets focus.
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
        End If
    End Sub

    Private Sub txtSearchLog_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                FindLog()
                e.SuppressKeyPress = True
            End If

            If e.KeyCode = Keys.Escape Then
                HideSearchLog()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' _nextFind remembers the search direction. The current direction is tried first, then the
    ''' opposite one; if the opposite succeeds, the direction flips, so repeated Enter presses
    ''' bounce back at the ends. Example: searching down past the last match fails, the upward
    ''' search finds one, and the next Enter searches up. If neither direction finds the text, it
    ''' turns OrangeRed.
    ''' </summary>
    Private Sub FindLog()
        Try
            If _nextFind Then
                If Not FindNext(txtSearchLog.Text) Then
                    If Not FindPrevious(txtSearchLog.Text) Then
                        txtSearchLog.ForeColor = System.Drawing.Color.OrangeRed
                    Else
                        _nextFind = False
                    End If
                End If
            ElseIf Not _nextFind Then
                If Not FindPrevious(txtSearchLog.Text) Then
                    If Not FindNext(txtSearchLog.Text) Then
                        txtSearchLog.ForeColor = System.Drawing.Color.OrangeRed
                    Else
                        _nextFind = True
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private _doc As mshtml.IHTMLDocument2
    Private _sel As mshtml.IHTMLSelectionObject
    Private _rng As mshtml.IHTMLTxtRange
    Private _nextFind As Boolean = True

    Private Function FindNext(ByVal text As String) As Boolean
        Try
            _doc = CType(webLog.Document.DomDocument, IHTMLDocument2)
            _sel = _doc.selection
            _rng = CType(_sel.createRange, IHTMLTxtRange)
            ' Collapsing to the end of the current selection starts the search after the previous
            ' match instead of finding it again.
            _rng.collapse(False) '---starts the selection from the end---
            ' A large positive count searches forward to the end of the document.
            If _rng.findText(text, 1000000000, 0) Then
                _rng.select()
                ' Replaces the OrangeRed not-found colour with the normal text colour.
                txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
                _rng.scrollIntoView(True)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function FindPrevious(ByVal text As String) As Boolean
        Try
            _doc = CType(webLog.Document.DomDocument, IHTMLDocument2)
            _sel = _doc.selection
            _rng = CType(_sel.createRange, IHTMLTxtRange)
            _rng.collapse(True)  '--starts the selection from the start-
            ' A negative count searches backward from the start of the current selection.
            If _rng.findText(text, -1, 0) Then
                _rng.select()
                txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
                _rng.scrollIntoView(True)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub lblSearchUp_Click(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.Click
        Try
            FindPrevious(txtSearchLog.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblSearchDown_Click(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.Click
        Try
            FindNext(txtSearchLog.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_Click(sender As System.Object, e As System.EventArgs) Handles lblCloseSearch.Click
        Try
            HideSearchLog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Browser shortcuts: Ctrl+F opens the find bar, Ctrl+C copies, Ctrl+A selects all and Ctrl+P
    ''' prints through the menu item. Combinations that include Alt are ignored.
    ''' </summary>
    Private Sub webLog_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webLog.PreviewKeyDown
        Try
            If e.Control AndAlso e.KeyCode = Keys.F AndAlso Not e.Alt Then
                ShowSearchLog()
            End If

            If e.Control AndAlso e.KeyCode = Keys.C AndAlso Not e.Alt Then
                webLog.Document.ExecCommand("copy", False, Nothing)
            End If

            If e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt Then
                webLog.Document.ExecCommand("SelectAll", False, Nothing)
            End If

            If e.Control AndAlso e.KeyCode = Keys.P AndAlso Not e.Alt Then
                mnuPrint.PerformClick()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Button 2 is the right mouse button. The menu appears only while the log is shown and has
    ''' text, and only over elements whose class contains msg_body or reply_message. Its position
    ''' uses the event's client coordinates.
    ''' </summary>
    Private Sub WebLog_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            _activeElement = Nothing

            If pEvtObj.button = 2 AndAlso Not lblCLFailure.Visible AndAlso Not webLog.Document.Body.InnerText = Nothing Then
                _activeElement = pEvtObj.srcElement
                Dim className As String = _activeElement.className

                If Not className.IndexOf("msg_body") = -1 OrElse Not className.IndexOf("reply_message") = -1 Then
                    mnuViewLog.Show(webLog, New System.Drawing.Point(pEvtObj.clientX, pEvtObj.clientY))

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With no selection text, copies the trimmed text of the right-clicked element and selects it
    ''' so the user sees what was copied. Otherwise copies the trimmed selection. Empty text leaves
    ''' the clipboard untouched.
    ''' </summary>
    Private Sub CopyReceive()
        Try
            Dim myText As IHTMLTxtRange
            Dim doc As IHTMLDocument2 = CType(webLog.Document.DomDocument, IHTMLDocument2)
            Dim sel As IHTMLSelectionObject = doc.selection
            myText = CType(sel.createRange, IHTMLTxtRange)
            If myText.text Is Nothing Then
                If _activeElement Is Nothing Then
                    Exit Sub
                Else
                    Dim txt As String = _activeElement.innerText().Trim()

                    If Not String.IsNullOrEmpty(txt) Then
                        Clipboard.Clear()
                        Clipboard.SetText(txt, TextDataFormat.UnicodeText)
                        SelectElemntText(_activeElement)
                    End If
                End If

            Else
                Dim txt As String = myText.text().Trim()

                If Not String.IsNullOrEmpty(txt) Then
                    Clipboard.Clear()
                    Clipboard.SetText(txt, TextDataFormat.UnicodeText)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SelectElemntText(element As IHTMLElement)
        Try
            Dim range As IHTMLTxtRange
            Dim doc As IHTMLDocument2 = CType(webLog.Document.DomDocument, IHTMLDocument2)
            Dim sel As IHTMLSelectionObject = doc.selection
            range = CType(sel.createRange, IHTMLTxtRange)
            range.moveToElementText(element)
            range.select()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the find bar with an empty, focused box, so the "Search" placeholder is not shown.
    ''' </summary>
    Private Sub ShowSearchLog()
        Try
            pnlBottom.Visible = True
            txtSearchLog.Text = String.Empty
            txtSearchLog.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HideSearchLog()
        pnlBottom.Visible = False
        txtSearchLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Clearing IsPrintLog stops later ShowMoreLog calls from opening the dialog again.
    ''' </summary>
    Private Sub PrintLog()
        Try
            webLog.Document.Title = OM.Common.Modcommon.PRODUCT_NAME
            webLog.ShowPrintDialog()

            If Not _vLog Is Nothing Then
                _vLog.IsPrintLog = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyViewLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyViewLog.Click
        Try
            CopyReceive()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPrint_Click(sender As System.Object, e As System.EventArgs) Handles mnuPrint.Click
        Try
            webLog.Document.Title = OM.Common.Modcommon.PRODUCT_NAME
            webLog.ShowPrintDialog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectAllViewLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectAllViewLog.Click
        Try
            webLog.Document.ExecCommand("SelectAll", False, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub FocusLog()
        Try
            If webLog.Visible AndAlso Not webLog.Document Is Nothing Then
                webLog.Document.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the caller show or hide Back; its click closes the form, just as Close does.
    ''' </summary>
    Public Sub ToggleBackArrow(val As Boolean)
        Try
            ShowHeaderTool(lblBack, _btnBack, val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblBack_Click(sender As System.Object, e As System.EventArgs) Handles lblBack.Click
        CloseMe()
    End Sub

    Private Sub CloseMe()
        Try
            Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblClose_Click(sender As System.Object, e As System.EventArgs) Handles lblClose.Click
        CloseMe()
    End Sub

    Private Sub lblRefresh_Click(sender As System.Object, e As System.EventArgs) Handles lblRefresh.Click
        Try
            lblRefresh.Enabled = False
            lblRefresh.Cursor = Cursors.No
            ' Refresh stays disabled until ToggleRefreshIcon re-enables it after the log loads.
            If Not _btnRefresh Is Nothing Then _btnRefresh.Enabled = False

            ' Deleting the cached month file makes ShowLog find nothing and request a fresh
            ' download.
            DeleteFile(GetLogPath())
            ShowLog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refresh is offered only when the start date falls in the current month and year; for any
    ''' other month the tool is hidden.
    ''' </summary>
    Private Sub ToggleRefreshIcon()
        Try
            If _filterStartDate.Month = Now.Month Then
                If _filterStartDate.Year = Now.Year Then
                    lblRefresh.Enabled = True
                    lblRefresh.Cursor = Cursors.Hand
                    If Not _btnRefresh Is Nothing Then _btnRefresh.Enabled = True
                    ShowHeaderTool(lblRefresh, _btnRefresh, True)
                    Exit Sub
                End If
            End If
            ShowHeaderTool(lblRefresh, _btnRefresh, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rows marked IsReactedMessage "1" are grouped by message ID. Each row is matched to a user,
    ''' by display name in rooms and by user ID otherwise, and rows with no matching user are
    ''' dropped. For each message with at least one match, the page's updatereactmessage script
    ''' receives the HTML built from those users.
    ''' </summary>
    Private Sub AppendReactMessages()
        Try
            If _vLog.ReactVoteLogs Is Nothing OrElse _vLog.ReactVoteLogs.Count = 0 Then Exit Sub
            If _allUserList Is Nothing Then _allUserList = UserServices.GetAllUsers()

            Dim logList As List(Of CsvLogDetails) = (From log As CsvLogDetails In _vLog.ReactVoteLogs Where log.IsReactedMessage = "1").ToList
            Dim messageIDList As String() = (From log As CsvLogDetails In logList Select log.MessageID).Distinct.ToArray()
            For Each msgID In messageIDList
                Dim reactedUserList As List(Of ReactedUserDetails)
                If _isChatRoom Then
                    reactedUserList = (From r In logList Join u In _allUserList On r.DisplayName Equals u.Name Where r.MessageID = msgID Select New ReactedUserDetails With {.Name = u.Name, .Emoji = r.Message, .PostedDate = r.CreatedTime}).ToList()
                Else
                    reactedUserList = (From r In logList Join u In _allUserList On r.UserID Equals u.UserId.ToString Where r.MessageID = msgID Select New ReactedUserDetails With {.Name = u.Name, .Emoji = r.Message, .PostedDate = r.CreatedTime}).ToList()
                End If
                If Not reactedUserList Is Nothing AndAlso reactedUserList.Count > 0 Then
                    webLog.Document.InvokeScript("updatereactmessage", {msgID, HtmlHelper.GetReactedEmojiHtml(msgID, reactedUserList, True)})
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Downloaded logs and filter-user replies come in through the shared events; right clicks
    ''' through the page's mousedown.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler EventHandlers.ReceivedReportLog, AddressOf OnReceivedReportLog
            AddHandler EventHandlers.ReceivedFilterUser, AddressOf OnRaiseReceivedFilterUser
            ' The DOM document is kept both for the mousedown hookup and for
            ' AppendHtmlToHtmlDocument.
            _htmlDocument = CType(webLog.Document.DomDocument, IHTMLDocument2)
            AddHandler CType(_htmlDocument, HTMLDocumentEvents2_Event).onmousedown, AddressOf WebLog_mousedown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors AddHandlers and is called on close, so the shared events stop reaching this form.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedReportLog, AddressOf OnReceivedReportLog
            RemoveHandler EventHandlers.ReceivedFilterUser, AddressOf OnRaiseReceivedFilterUser
            If _htmlDocument IsNot Nothing Then RemoveHandler CType(_htmlDocument, HTMLDocumentEvents2_Event).onmousedown, AddressOf WebLog_mousedown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CentralLog_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects user IDs from each run of digits between commas that is followed by a one-character
    ''' field, plus the filter user, and keeps those that are positive and not among the known
    ''' users. If any remain, they are stored in _filterUsers and requested from the host, and True
    ''' tells the caller to wait; rendering resumes in OnRaiseReceivedFilterUser. Example: IDs 7 and
    ''' 9 in the file, only 7 known, filter user 7 → request "9". Returns False when all users are
    ''' known or the read fails.
    ''' </summary>
    Private Function CheckNewUsersExists() As Boolean
        Try
            Dim fileData = File.ReadAllText(_logPath)
            Dim newFilterUsers As List(Of String) = (From m As Match In Regex.Matches(fileData, ",(?<uid>\d*),[R|S],") Select m.Groups("uid").Value Distinct).ToList()
            newFilterUsers.Add(CStr(_filterUserID))
            Dim allUserIDs As Long() = (From u In UserServices.GetAllUsers Select u.UserId).ToArray
            ' Empty captures, which the pattern allows, are skipped before CLng converts the rest.
            Dim filterUsers As List(Of Long) = (From u In newFilterUsers Where Not String.IsNullOrEmpty(u) AndAlso Not allUserIDs.Contains(CLng(u)) Select uid = CLng(u) Where uid > 0).ToList()

            If filterUsers.Count > 0 Then
                _filterUsers = filterUsers

                PLUGIN_HOST.RequestFilterUsers(PLUGIN_ID, String.Join(",", filterUsers))
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replies for other rooms or users are ignored. An empty rootPath means the download failed.
    ''' Only the first failure triggers a new request; later failures hide the loading pill and
    ''' show the failure message until _retryCount is reset by a new filter.
    ''' </summary>
    Private Sub OnReceivedReportLog(key As String, rootPath As String)
        Try
            ' Exits only when the key matches neither the room key nor the user ID.
            If _filterRoomKey <> key AndAlso _filterUserID.ToString() <> key Then Exit Sub

            If String.IsNullOrEmpty(rootPath) Then
                _retryCount += 1
                ' The first failure retries the download once; any later failure shows the failure
                ' message.
                If _retryCount = 1 Then
                    RequestDownloadLogs()
                Else
                    ' BeginInvoke queues the UI work onto the thread that owns the form.
                    Me.BeginInvoke(New MethodInvoker( _
                        Sub()
                            lblCLLoading.Visible = False
                            ToggleLog(False)
                        End Sub))
                End If
                Exit Sub
            End If

            _retryCount = 0
            ' The reply's root folder replaces the local path, keeping the same yyyyMM file name
            ' as GetCentralLogPath.
            _logPath = Path.Combine(rootPath, String.Format("{0}.csv", _filterStartDate.ToString("yyyyMM", CultureInfo.InvariantCulture)))

            ' When unknown users have been requested, rendering waits for
            ' OnRaiseReceivedFilterUser.
            If CheckNewUsersExists() Then Exit Sub

            Me.BeginInvoke(New MethodInvoker( _
                Sub()
                    ToggleRefreshIcon()
                    ShowMoreLog()
                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each reply's sender is removed from the pending list, and the log renders once the list is
    ''' empty. A reply carrying the lastuser attribute clears the list and renders whether or not
    ''' users are still pending.
    ''' </summary>
    Private Sub OnRaiseReceivedFilterUser(msg As protocol.client.Message)
        Try
            ' The sender's user part is taken as a numeric ID; CLng throws on anything else, and
            ' the exception is only logged.
            Dim uid As Long = CLng(msg.From.User)

            If Not _filterUsers Is Nothing AndAlso
                 (From u In _filterUsers Where u = uid).Count > 0 Then
                _filterUsers.Remove(uid)

                If _filterUsers.Count = 0 Then
                    _filterUsers = Nothing
                    ShowMoreLog()
                    Exit Sub
                End If
            End If

            If msg.HasAttribute("lastuser") Then
                _filterUsers = Nothing
                ShowMoreLog()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
