' Shows a chat log in an embedded web browser, with My Log and Central Log tabs, a keyword filter
' box that has a user drop-down, and a gallery filter menu. On Load the form translates its
' captions, applies the theme, seeds both browser controls with a blank document and stylesheet,
' shows the initial log unless that was turned off, and wires up theme, bubble and search events.
' Search strings are parsed into AdvancedSearchAttributes. AssignSearchText only copies them into
' the search fields, while AssignSearchKeyword also syncs the menu checks and runs the search. The
' two tab flags drive both the tab painting and whose id and name the log belongs to.
Imports System.ComponentModel
Imports System.IO
Imports mshtml
Imports OM.Common

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    Public WithEvents lblnotifyRemind As Label

#Region "Properties"
    ''' <summary>
    ''' Built as a field initializer, so it is created during construction before
    ''' InitializeComponent runs and receives the form before its controls exist.
    ''' </summary>
    Dim ChatScript As ChatScriptHelper = New ChatScriptHelper(Me)
    ''' <summary>
    ''' Starts True, so Load shows the log unless ChangeIsTodayLogLoad runs first.
    ''' </summary>
    Private IsTodayLog As Boolean = True

    Public ReadOnly Property IsCentralLogTabSelected
        Get
            Return _isCentralLogTabSelected
        End Get
    End Property
    ''' <summary>
    ''' Starts from the signed-in client's id and switches to the id looked up from UserKey only
    ''' when the Central Log tab is selected and that id is positive. For example, Central tab with
    ''' a UserKey that maps to 57 gives 57, while the My Log tab always gives the client's own id.
    ''' On an exception it logs and returns Nothing.
    ''' </summary>
    Public ReadOnly Property LogUserID
        Get
            Try
                Dim logId As Long = ExClient.Client.UserId
                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    logId = Modcommon.UserID(UserKey)
                End If
                Return logId
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses the same tab and UserKey rule as LogUserID for the display name. It keeps the client's
    ''' own display name when UserCollection has no user for the looked-up id.
    ''' </summary>
    Public ReadOnly Property LogUserName
        Get
            Try
                Dim displayname = ExClient.Client.Displayname
                Dim currentUserId As Long = ExClient.Client.UserId
                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    Dim usr As LUser = UserCollection.GetUser(Modcommon.UserID(UserKey))
                    If usr IsNot Nothing Then
                        displayname = usr.Name
                    End If
                End If
                Return displayname
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Double buffering is set on the form and on every child control to cut flicker from the
    ''' custom tab painting and repaints.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub
    ''' <summary>
    ''' Returns early for English and leaves the designer captions as they are; for any other
    ''' language it replaces each caption with its translated form.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then
                Exit Sub
            End If

            lblMyLog.Text = ChangeLanguageForText("My Log")
            lblCentralLog.Text = ChangeLanguageForText("Central Log")
            lblTitle.Text = ChangeLanguageForText("View Log") & " - " & PRODUCT_NAME
            lblLoading.Text = ChangeLanguageForText("Searching...")
            txtSearchLog.Text = ChangeLanguageForText("Search")
            txtFilterSearch.WaterMarkText = ChangeLanguageForText("Keyword...")

            mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
            mnuWordEXCELPDF.Text = ChangeLanguageForText("Docs")
            mnuAll.Text = ChangeLanguageForText("All Files")
            mnuImage.Text = ChangeLanguageForText("Media")
            mnuVideo.Text = ChangeLanguageForText("Audio/Videos")
            mnuStarred.Text = ChangeLanguageForText("Starred")
            mnuLinks.Text = ChangeLanguageForText("Links")
            mnuPolls.Text = ChangeLanguageForText("Polls")
            mnuSelectAllViewLog.Text = ChangeLanguageForText("Select All")
            mnuCopyViewLog.Text = ChangeLanguageForText("Copy")
            ' The ellipsis is added after translation, so the lookup key stays the bare word.
            mnuReplyMessage.Text = ChangeLanguageForText("Reply") & "..."
            mnuReplyPrivately.Text = ChangeLanguageForText("Reply Private") & "..."
            mnuQuoteSelection.Text = ChangeLanguageForText("Quote Selection") & "..."
            mnuForward.Text = ChangeLanguageForText("Forward") & "..."
            mnuReactMessage.Text = ChangeLanguageForText("React Message")
            mnuOpenFileFolder.Text = ChangeLanguageForText("Open Folder")
            mnuMoveFile.Text = ChangeLanguageForText("Move File")
            mnuPrint.Text = ChangeLanguageForText("Print")

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hover only recolors the tab that is not selected, so the selected tab keeps its selected
    ''' color.
    ''' </summary>
    Private Sub lblMyLog_MouseHover(sender As Object, e As EventArgs) Handles lblMyLog.MouseHover

        If Not _isMyLogTabSelected Then

            lblMyLog.ForeColor = CommonCardStyle.TabHoverColor

        End If

    End Sub

    Private Sub lblMyLog_MouseLeave(sender As Object, e As EventArgs) Handles lblMyLog.MouseLeave
        If Not _isMyLogTabSelected Then
            lblMyLog.ForeColor = CommonCardStyle.TabColor
        End If
    End Sub

    ''' <summary>
    ''' The selected tab is given the selected color and a 2-pixel underline 10 pixels above its
    ''' bottom, inset 17 pixels on each side. For example, a 100×40 label gets a line from (17,30)
    ''' to (83,30).
    ''' </summary>
    Private Sub lblMyLog_Paint(sender As Object, e As PaintEventArgs) Handles lblMyLog.Paint

        Try

            If _isMyLogTabSelected Then
                lblMyLog.ForeColor = CommonCardStyle.TabSelectedColor

                Using CustomPen As New Pen(CommonCardStyle.TabSelectedColor, 2)

                    e.Graphics.DrawLine(CustomPen, 17, lblMyLog.Height - 10, lblMyLog.Width - 17, lblMyLog.Height - 10)

                End Using
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    Private Sub lblCentralLog_MouseHover(sender As Object, e As EventArgs) Handles lblCentralLog.MouseHover
        If Not _isCentralLogTabSelected Then
            lblCentralLog.ForeColor = CommonCardStyle.TabHoverColor
        End If

    End Sub

    Private Sub lblCentralLog_MouseLeave(sender As Object, e As EventArgs) Handles lblCentralLog.MouseLeave

        If Not _isCentralLogTabSelected Then
            lblCentralLog.ForeColor = CommonCardStyle.TabColor
        End If

    End Sub


    Private Sub lblCentralLog_Paint(sender As Object, e As PaintEventArgs) Handles lblCentralLog.Paint

        Try

            If _isCentralLogTabSelected Then
                lblCentralLog.ForeColor = CommonCardStyle.TabSelectedColor

                Using CustomPen As New Pen(CommonCardStyle.TabSelectedColor, 2)

                    ' The Central Log underline uses smaller insets: 6 pixels on the left and 5 on
                    ' the right.
                    e.Graphics.DrawLine(CustomPen, 6, lblCentralLog.Height - 10, lblCentralLog.Width - 5, lblCentralLog.Height - 10)

                End Using
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub frmViewLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                ProcessEscKey()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first Escape closes an open user drop-down; the form closes only when the drop-down is
    ''' already hidden.
    ''' </summary>
    Private Sub ProcessEscKey()
        Try
            If cboSearchUser.Visible Then
                cboSearchUser.HideMe()
            Else
                CloseForm()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Raises the row counter that ClearwebFilterText resets to 0.
    ''' </summary>
    Public Sub AddRowcount()
        _rowcount += 1
    End Sub
    ''' <summary>
    ''' Disposes right after Close. A later theme event then finds IsDisposed set and unhooks the
    ''' handlers in OnThemeChange.
    ''' </summary>
    Private Sub CloseForm()
        Close()
        Dispose(True)
    End Sub
    Public Sub ChangeIsTodayLogLoad(Optional st As Boolean = False)
        ' Sets whether frmViewLog_Load shows the initial log; a call without an argument turns it off.
        IsTodayLog = st
    End Sub
    ''' <summary>
    ''' Opens the print dialog of the log browser; any error is logged and not rethrown.
    ''' </summary>
    Private Sub HideFooter()
        Try
            webViewLog.ShowPrintDialog()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmViewLog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ChangeLanguage()
            StyleHeader()
            ApplyTheme()
            _currentUser = OM.User.UserServices.GetCurrentUser()
            ToolTipLog.SetToolTip(lblDeleteLog, ChangeLanguageForText("Clear Local History"))
            ToolTipLog.SetToolTip(lblPrintLog, ChangeLanguageForText("Print"))
            ToolTipLog.SetToolTip(lblGallery, ChangeLanguageForText("Filter..."))

            StartPosition = FormStartPosition.CenterScreen
            lblMax.Tag = "Restore"

            Try
                ' The same blank markup seeds both browsers.
                Dim docs = GetBlankDocumentHtml()

                ' Each browser is seeded only when it has no document yet: it opens a new
                ' document, writes the blank markup, then loads its stylesheet.
                If (webViewLog.Document Is Nothing) Then
                    webViewLog.Navigate("about:blank")
                    webViewLog.Document.OpenNew(True)
                    webViewLog.Document.Write(docs)

                    LoadStyleSheet(webViewLog)
                End If

                If (WebFilterText.Document Is Nothing) Then
                    WebFilterText.Navigate("about:blank")
                    WebFilterText.Document.OpenNew(True)
                    WebFilterText.Document.Write(docs)
                    LoadUserListStyleSheet(WebFilterText)
                End If

                ' Keeps the log browser's COM document for later DOM work. TryCast gives Nothing
                ' instead of throwing if the interface is not supported.
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2)
            Catch ex As Exception
                ' This inner handler lets a browser setup failure still allow the log, the tab
                ' strip, the drop-down and the handlers to be set up.
                Func.LogData("frmViewLog_Load1", ex)
            End Try

            ' The initial log is shown unless ChangeIsTodayLogLoad turned it off before Load.
            If IsTodayLog Then ShowLog()
            MouseWheelRedirector.Attach("VLog", webViewLog)

            ' The tab strip is hidden by default and is shown only when the server check passes
            ' and the role is "A" or "M".
            pnlTab.Visible = False
            If Is_Above_1_9_40_Server() Then
                Dim role As String = ExClient.Client.Role
                If role = "A" OrElse role = "M" Then
                    pnlTab.Visible = True
                End If
            End If

            ' The drop-down is added to the form itself so it can float over other controls just
            ' below the filter box.
            Me.Controls.Add(cboSearchUser)

            Me.cboSearchUser.ParentControl = txtFilterSearch
            Me.cboSearchUser.CustomWidth = pnlTop3.Width
            ' The drop-down top is the filter height plus the pnlTop1 height minus 1, so it
            ' overlaps by one pixel; for example, 30 + 40 − 1 = 69.
            Me.cboSearchUser.CustomTop = txtFilterSearch.Height + pnlTop1.Height - 1
            Me.cboSearchUser.CustomLeft = pnlTop1.Padding.Left + Me.Padding.Left
            Me.cboSearchUser.AppendAt = True
            ' Init runs after every placement property is set.
            Me.cboSearchUser.Init()

            AddHandlers()
            SetBubbleTheme()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Template events can fire after this form is disposed, so a disposed form only unsubscribes
    ''' itself. Otherwise it applies the theme, restyles the documents, then appends the font CSS in
    ''' that order.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Exit Sub
            End If


            ApplyTheme()
            RestyleDocuments()

            AppendStyleSheet()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>Theme and bubble changes and the user picked in the search box reach the form until it closes.</summary>
    Private Sub AddHandlers()
        Try
            ' Removing first means repeated calls never add a handler twice; RemoveHandler on a
            ' handler that is not attached does nothing.
            RemoveHandlers()
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler Template.OnChatBubbleChange, AddressOf OnChatBubbleChange
            AddHandler cboSearchUser.DropDownSelectedValue, AddressOf OnUserSearchDropDownSelectedValue
            AddHandler txtFilterSearch.TBox.KeyDown, AddressOf txtFilterSearch_KeyDown
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler Template.OnChatBubbleChange, AddressOf OnChatBubbleChange
            RemoveHandler cboSearchUser.DropDownSelectedValue, AddressOf OnUserSearchDropDownSelectedValue
            RemoveHandler txtFilterSearch.TBox.KeyDown, AddressOf txtFilterSearch_KeyDown
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet()
        Try
            AppendFontStyle()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each call adds one more style element to the head of the log document. Being last, its rules
    ''' win over earlier rules of equal specificity. It takes the first head element, which must
    ''' exist.
    ''' </summary>
    Private Sub AppendFontStyle()
        Try
            Dim doc As HTMLDocument = DirectCast(Me.webViewLog.Document.DomDocument, HTMLDocument)
            Dim head As IHTMLElement = CType(doc.getElementsByTagName("head").item(0), IHTMLElement)
            Dim script As IHTMLStyleElement = CType(doc.createElement("style"), IHTMLStyleElement)
            script.type = "text/css"
            script.styleSheet.cssText = HtmlHelper.GetFontCSS()
            head.AppendChild(script)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selected name is not used; any selection simply reruns SearchFilter.
    ''' </summary>
    Private Sub OnUserSearchDropDownSelectedValue(name As String)
        Try
            SearchFilter()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only parses the text into the search fields, with no UI change and no search. Parsing
    ''' depends on which tab is selected, and a parse that returns Nothing leaves every field
    ''' unchanged.
    ''' </summary>
    Public Sub AssignSearchText(st As String)
        Try
            Dim info As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(st, IsCentralLogTabSelected)
            If info Is Nothing Then
                Exit Sub
            End If
            UserKey = info.UserKey
            IsFileSearch = info.IsFile
            IsAnnouncementSearch = info.IsAnnoucement
            IsGroupChatSearch = info.IsGroupChat
            LogDays = info.Days
            SearchMsg = info.Message
            MsgType = info.Type
            IsLinkOnly = info.IsLink

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' With assignTextOnly set, it only fills the box. Otherwise it resets the chevron, closes any
    ''' open advanced search, clears the gallery checks, checks one menu item and then runs the
    ''' search.
    ''' </summary>
    Public Sub AssignSearchKeyword(searchString As String, Optional assignTextOnly As Boolean = False)
        Try
            txtFilterSearch.TBox.Text = searchString
            If assignTextOnly Then Exit Sub

            Dim info As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(searchString, IsCentralLogTabSelected)

            lblarrow.Image = My.Resources.arrow2s

            SyncAdvancedChevron()
            FocusSearchBox()

            If _ads IsNot Nothing Then
                _ads.CloseAdvancedSearch()
            End If

            UnCheckGalleryMenu(False)

            ' Only the first true flag in this chain checks a menu item. All Files also turns on
            ' IsFile and IsLink, and Media turns on IsFile, so the search includes those kinds.
            ' For example, with IsImage and IsLink both set, only Media is checked, but IsLink
            ' still reaches ShowSearchLog.
            If info.IsAllFile Then
                mnuAll.Checked = True
                info.IsFile = True
                info.IsLink = True
            ElseIf info.IsImage Then
                info.IsFile = True
                mnuImage.Checked = True
            ElseIf info.IsAudioVideo Then
                mnuVideo.Checked = True
            ElseIf info.IsWordexcelpdf Then
                mnuWordEXCELPDF.Checked = True
            ElseIf info.IsOthers Then
                mnuOthers.Checked = True
            ElseIf info.IsLink Then
                mnuLinks.Checked = True
            ElseIf info.IsStarredMsg Then
                mnuStarred.Checked = True
            ElseIf info.IsPoll Then
                mnuPolls.Checked = True
            End If
            SyncFilterButton()

            ' customshow suppresses exactly one search and is then cleared.
            If Not customshow Then
                ShowSearchLog(info.UserKey, info.Days, info.IsFile, info.IsAnnoucement, info.Message, info.IsGroupChat, info.Type, info.IsStarredMsg, info.IsWordexcelpdf, info.IsImage, info.IsLink, info.IsAudioVideo, info.IsPoll, info.IsOthers, info.DisplayName)
            Else
                customshow = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub ClearwebFilterText()
        Try
            ' The row counters are reset together with the filter browser contents.
            _rowcount = 0
            _rowindex = 0

            If WebFilterText.Document.Body.InnerHtml IsNot Nothing Then

                WebFilterText.Document.Body.InnerHtml = String.Empty

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private _nextfind As Boolean = True
    Private stext As String = String.Empty
    Private _suid As Integer = 0
    Private IsFileSearch As Boolean = False
    Private IsAnnouncementSearch As Boolean = False
    Private IsImagesOnly As Boolean = False
    Private IsWordExcelPDFOnly As Boolean = False
    Private IsLinkOnly As Boolean = False
    Private IsVideoOnly As Boolean = False
    Private IsOthersOnly As Boolean = False
    Private IsGroupChatSearch As Boolean = False
    Private IsStarSearch As Boolean = False
    Private _rowcount As Integer = 0
    Private _rowindex As Integer = 0
    Public UserKey As String = ""
    Public SearchMsg As String = ""
    ''' <summary>
    ''' Kept as a string and copied from the parsed Days value.
    ''' </summary>
    Public LogDays As String = "1"
    Public MsgType As String = ""
    ''' <summary>
    ''' The form opens on the My Log tab. These two flags decide both the painted tab and the id
    ''' that LogUserID returns.
    ''' </summary>
    Private _isMyLogTabSelected As Boolean = True
    Private _isCentralLogTabSelected As Boolean = False
    ''' <summary>
    ''' Set from elsewhere in the assembly to skip the next search in AssignSearchKeyword.
    ''' </summary>
    Friend customshow As Boolean = False
End Class
