Partial Class frmViewLog
    Inherits OM.Plugin.frmBorder

    Public ReadOnly Property IsCentralLogTabSelected As Object
        Get
            Return _isCentralLogTabSelected
        End Get
    End Property

    Public ReadOnly Property LogUserID As Object
        Get
            Dim result As Object = Nothing
            Try
                Dim userId As Long = ExClient.Client().UserId
                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    userId = Modcommon.UserID(UserKey)
                End If
                result = userId
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
            Return result
        End Get
    End Property

    Public ReadOnly Property LogUserName As Object
        Get
            Dim result As Object = Nothing
            Try
                Dim userName As String = ExClient.Client().Displayname
                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    Dim user As LUser = UserCollection.GetUser(CInt(Modcommon.UserID(UserKey)))
                    If user IsNot Nothing Then
                        userName = user.Name
                    End If
                End If
                result = userName
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
            Return result
        End Get
    End Property

    Public Sub New()
        ChatScript = New ChatScriptHelper(Me)
        IsTodayLog = True
        _nextfind = True
        stext = String.Empty
        _suid = 0
        IsFileSearch = False
        IsAnnouncementSearch = False
        IsImagesOnly = False
        IsWordExcelPDFOnly = False
        IsLinkOnly = False
        IsVideoOnly = False
        IsOthersOnly = False
        IsGroupChatSearch = False
        IsStarSearch = False
        _rowcount = 0
        _rowindex = 0
        UserKey = ""
        SearchMsg = ""
        LogDays = "1"
        MsgType = ""
        _isMyLogTabSelected = True
        _isCentralLogTabSelected = False
        customshow = False
        InitializeComponent()
        Me.DoubleBuffered = True
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

    Private Sub ChangeLanguage()
        Try
            If Modcommon.OM_LANGUAGE.Equals("English") Then
                Return
            End If
            lblMyLog.Text = Modcommon.ChangeLanguageForText("My Log")
            lblCentralLog.Text = Modcommon.ChangeLanguageForText("Central Log")
            lblTitle.Text = Modcommon.ChangeLanguageForText("View Log") & " - " & Modcommon.PRODUCT_NAME
            lblLoading.Text = Modcommon.ChangeLanguageForText("Searching...")
            txtSearchLog.Text = Modcommon.ChangeLanguageForText("Search")
            txtFilterSearch.WaterMarkText = Modcommon.ChangeLanguageForText("Keyword...")
            mnustarredmessage.Text = Modcommon.ChangeLanguageForText("Star this Message")
            mnuWordEXCELPDF.Text = Modcommon.ChangeLanguageForText("Docs")
            mnuAll.Text = Modcommon.ChangeLanguageForText("All Files")
            mnuImage.Text = Modcommon.ChangeLanguageForText("Media")
            mnuVideo.Text = Modcommon.ChangeLanguageForText("Audio/Videos")
            mnuStarred.Text = Modcommon.ChangeLanguageForText("Starred")
            mnuLinks.Text = Modcommon.ChangeLanguageForText("Links")
            mnuPolls.Text = Modcommon.ChangeLanguageForText("Polls")
            mnuSelectAllViewLog.Text = Modcommon.ChangeLanguageForText("Select All")
            mnuCopyViewLog.Text = Modcommon.ChangeLanguageForText("Copy")
            mnuReplyMessage.Text = Modcommon.ChangeLanguageForText("Reply") & "..."
            mnuReplyPrivately.Text = Modcommon.ChangeLanguageForText("Reply Private") & "..."
            mnuQuoteSelection.Text = Modcommon.ChangeLanguageForText("Quote Selection") & "..."
            mnuForward.Text = Modcommon.ChangeLanguageForText("Forward") & "..."
            mnuReactMessage.Text = Modcommon.ChangeLanguageForText("React Message")
            mnuOpenFileFolder.Text = Modcommon.ChangeLanguageForText("Open Folder")
            mnuMoveFile.Text = Modcommon.ChangeLanguageForText("Move File")
            mnuPrint.Text = Modcommon.ChangeLanguageForText("Print")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblMyLog_MouseHover(sender As Object, e As EventArgs) Handles lblMyLog.MouseHover
        If Not _isMyLogTabSelected Then
            lblMyLog.ForeColor = OM.Common.Template.ROW_GROUP_FORE_COLOR
        End If
    End Sub

    Private Sub lblMyLog_MouseLeave(sender As Object, e As EventArgs) Handles lblMyLog.MouseLeave
        If Not _isMyLogTabSelected Then
            lblMyLog.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub lblMyLog_Paint(sender As Object, e As PaintEventArgs) Handles lblMyLog.Paint
        Try
            If _isMyLogTabSelected Then
                lblMyLog.ForeColor = OM.Common.Template.ROW_GROUP_FORE_COLOR
                Using linePen As New Pen(Color.FromArgb(26, 136, 206), 2.0F)
                    e.Graphics.DrawLine(linePen, 17, lblMyLog.Height - 10, lblMyLog.Width - 17, lblMyLog.Height - 10)
                End Using
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblCentralLog_MouseHover(sender As Object, e As EventArgs) Handles lblCentralLog.MouseHover
        If Not _isCentralLogTabSelected Then
            lblCentralLog.ForeColor = OM.Common.Template.ROW_GROUP_FORE_COLOR
        End If
    End Sub

    Private Sub lblCentralLog_MouseLeave(sender As Object, e As EventArgs) Handles lblCentralLog.MouseLeave
        If Not _isCentralLogTabSelected Then
            lblCentralLog.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub lblCentralLog_Paint(sender As Object, e As PaintEventArgs) Handles lblCentralLog.Paint
        Try
            If _isCentralLogTabSelected Then
                lblCentralLog.ForeColor = OM.Common.Template.ROW_GROUP_FORE_COLOR
                Using linePen As New Pen(Color.FromArgb(26, 136, 206), 2.0F)
                    e.Graphics.DrawLine(linePen, 6, lblCentralLog.Height - 10, lblCentralLog.Width - 5, lblCentralLog.Height - 10)
                End Using
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                ProcessEscKey()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessEscKey()
        Try
            If cboSearchUser.Visible Then
                cboSearchUser.HideMe()
            Else
                CloseForm()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddRowcount()
        _rowcount = _rowcount + 1
    End Sub

    Private Sub CloseForm()
        MyBase.Close()
        Dispose(True)
    End Sub

    Public Sub ChangeIsTodayLogLoad(st As Boolean)
        IsTodayLog = st
    End Sub

    Private Sub HideFooter()
        Try
            webViewLog.ShowPrintDialog()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            _currentUser = OM.User.UserServices.GetCurrentUser()
            ToolTipLog.SetToolTip(lblDeleteLog, Modcommon.ChangeLanguageForText("Clear Local History"))
            ToolTipLog.SetToolTip(lblPrintLog, Modcommon.ChangeLanguageForText("Print"))
            ToolTipLog.SetToolTip(lblGallery, Modcommon.ChangeLanguageForText("Filter..."))
            Me.StartPosition = FormStartPosition.CenterScreen
            lblMax.Tag = "Restore"
            Try
                Dim blankHtml As String = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>"
                If webViewLog.Document Is Nothing Then
                    webViewLog.Navigate("about:blank")
                    webViewLog.Document.OpenNew(True)
                    webViewLog.Document.Write(blankHtml)
                    LoadStyleSheet(webViewLog)
                End If
                If WebFilterText.Document Is Nothing Then
                    WebFilterText.Navigate("about:blank")
                    WebFilterText.Document.OpenNew(True)
                    WebFilterText.Document.Write(blankHtml)
                    LoadUserListStyleSheet(WebFilterText)
                End If
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2)
            Catch ex As Exception
                OM.Common.Func.LogData("frmViewLog_Load1", ex)
            End Try
            If IsTodayLog Then
                ShowLog()
            End If
            MouseWheelRedirector.Attach("VLog", webViewLog)
            pnlTab.Visible = False
            If Modcommon.Is_Above_1_9_40_Server() Then
                Dim role As String = ExClient.Client().Role
                If role = "A" OrElse role = "M" Then
                    pnlTab.Visible = True
                End If
            End If
            Me.Controls.Add(cboSearchUser)
            cboSearchUser.ParentControl = txtFilterSearch
            cboSearchUser.CustomWidth = CShort(pnlTop3.Width)
            cboSearchUser.CustomTop = CShort(txtFilterSearch.Height + pnlTop1.Height - 1)
            cboSearchUser.CustomLeft = CShort(pnlTop1.Padding.Left + Me.Padding.Left)
            cboSearchUser.AppendAt = True
            cboSearchUser.Init()
            AddHandlers()
            SetBubbleTheme()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If
            AppendStyleSheet()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet()
        Try
            AppendFontStyle()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendFontStyle()
        Try
            Dim doc As mshtml.HTMLDocument = CType(webViewLog.Document.DomDocument, mshtml.HTMLDocument)
            Dim head As mshtml.IHTMLElement = CType(doc.getElementsByTagName("head").item(0), mshtml.IHTMLElement)
            Dim style As mshtml.IHTMLStyleElement = CType(doc.createElement("style"), mshtml.IHTMLStyleElement)
            style.type = "text/css"
            style.styleSheet.cssText = HtmlHelper.GetFontCSS()
            CObj(head).AppendChild(style)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnUserSearchDropDownSelectedValue(name As String)
        Try
            SearchFilter()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignSearchText(st As String)
        Try
            Dim attributes As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(st, CBool(IsCentralLogTabSelected))
            If attributes Is Nothing Then
                Return
            End If
            UserKey = attributes.UserKey
            IsFileSearch = attributes.IsFile
            IsAnnouncementSearch = attributes.IsAnnoucement
            IsGroupChatSearch = attributes.IsGroupChat
            LogDays = attributes.Days
            SearchMsg = attributes.Message
            MsgType = attributes.Type
            IsLinkOnly = attributes.IsLink
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignSearchKeyword(searchString As String, Optional assignTextOnly As Boolean = False)
        Try
            txtFilterSearch.TBox.Text = searchString
            If assignTextOnly Then
                Return
            End If
            Dim attributes As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(searchString, CBool(IsCentralLogTabSelected))
            lblarrow.Image = My.Resources.arrow2s
            FocusSearchBox()
            If _ads IsNot Nothing Then
                _ads.CloseAdvancedSearch()
            End If
            UnCheckGalleryMenu(False)
            If attributes.IsAllFile Then
                mnuAll.Checked = True
                attributes.IsFile = True
                attributes.IsLink = True
            ElseIf attributes.IsImage Then
                attributes.IsFile = True
                mnuImage.Checked = True
            ElseIf attributes.IsAudioVideo Then
                mnuVideo.Checked = True
            ElseIf attributes.IsWordexcelpdf Then
                mnuWordEXCELPDF.Checked = True
            ElseIf attributes.IsOthers Then
                mnuOthers.Checked = True
            ElseIf attributes.IsLink Then
                mnuLinks.Checked = True
            ElseIf attributes.IsStarredMsg Then
                mnuStarred.Checked = True
            ElseIf attributes.IsPoll Then
                mnuPolls.Checked = True
            End If
            If Not customshow Then
                ShowSearchLog(attributes.UserKey, attributes.Days, attributes.IsFile, attributes.IsAnnoucement, attributes.Message, attributes.IsGroupChat, attributes.Type, attributes.IsStarredMsg, attributes.IsWordexcelpdf, attributes.IsImage, attributes.IsLink, attributes.IsAudioVideo, attributes.IsPoll, attributes.IsOthers, attributes.DisplayName)
            Else
                customshow = False
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ClearwebFilterText()
        Try
            _rowcount = 0
            _rowindex = 0
            If WebFilterText.Document.Body.InnerHtml IsNot Nothing Then
                WebFilterText.Document.Body.InnerHtml = String.Empty
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
