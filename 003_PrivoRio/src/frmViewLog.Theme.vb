' Gives the log viewer its restyled header and its light or dark theme, and bridges calls into the
' log browser. StyleHeader runs once. It hides the old label controls and puts ToolIconButtons in
' their place, wired to the existing search, advanced-search, gallery menu, print and delete
' handlers. It also swaps the loading label for a LoadingPill. ApplyTheme recolours the header,
' the body and the bottom search bar from Template.IS_DARK_THEME, and treats its first call
' differently from later ones through _themeApplied. The CSS builders supply the text that
' RestyleDocuments pushes into the existing stylesheet objects. The public members call script
' functions in webViewLog or open and close an Emoji window.
Imports mshtml
Imports NAudio.Dmo
Imports OM.Common
Imports OM.Plugin
Imports OM.OMDB.DTO
Imports System.Web
Imports Newtonsoft.Json
Partial Public Class frmViewLog
    Inherits frmBorder

#Region "Declarations"
#End Region

#Region " Windows Form Designer generated code "
    ''############  Components   ####################################################
#End Region

    ''############################################################################

#Region " Header Restyling "

    'Header with icon buttons, a rounded search box and a loading pill.
    Private Sub StyleHeader()
        Try
            ' The flag is set before any work, so a second call returns at once and adds no
            ' duplicate handlers; if a step throws, the error is logged and the header is never
            ' styled again.
            If _headerStyled Then Return
            _headerStyled = True

            'Root panel
            pnlTop.Padding = New Padding(0)
            pnlTop.Height = HEADER_HEIGHT

            'First panel is the icon slot.
            pnlTop1.Padding = New Padding(10, 7, 8, 7)
            ' Hooked to Paint, so the rule line is drawn again on every repaint of the icon slot
            ' rather than once.
            AddHandler pnlTop1.Paint, AddressOf PaintHeaderRule

            'Rounded search box.
            pnlTop3.CornerRadius = 5
            ' The one-pixel padding keeps the docked buttons inside the rounded border that
            ' pnlTop3 draws around itself.
            pnlTop3.Padding = New Padding(1)

            'Search button on the left, advanced-search chevron on the right of the search box.
            _btnSearchMark = NewHeaderButton(OM.Common.ToolIconButton.IconKind.SearchMark, BOX_TOOL_SIZE, BOX_GLYPH)
            _btnSearchMark.Dock = DockStyle.Left
            AddHandler _btnSearchMark.Click, Sub()
                                                 SearchFilter()
                                             End Sub
            pnlTop3.Controls.Add(_btnSearchMark)

            _btnAdvanced = NewHeaderButton(OM.Common.ToolIconButton.IconKind.AdvancedOpen, BOX_TOOL_SIZE, BOX_GLYPH)
            _btnAdvanced.Dock = DockStyle.Right
            AddHandler _btnAdvanced.Click, Sub()
                                               VisibleAdvancedSearch()
                                           End Sub
            pnlTop3.Controls.Add(_btnAdvanced)

            'The old magnifier and arrow labels are replaced by the buttons.
            HideModelLabel(lblSearchIcon)
            HideModelLabel(lblarrow)

            'Focus state on the search box.
            AddHandler txtFilterSearch.TBox.GotFocus, Sub()
                                                          SetSearchBoxFocused(True)
                                                      End Sub
            AddHandler txtFilterSearch.TBox.LostFocus, Sub()
                                                           SetSearchBoxFocused(False)
                                                       End Sub

            'Keep the cue banner/text vertically centered.
            AddHandler txtFilterSearch.SizeChanged, Sub()
                                                        CenterSearchText()
                                                    End Sub
            CenterSearchText()

            'Actions: Filter, Print, Clear.
            _btnFilter = NewHeaderButton(OM.Common.ToolIconButton.IconKind.FilterGallery, TOOL_SIZE, TOOL_GLYPH)
            AddHandler _btnFilter.Click, Sub()
                                             ShowGalleryMenu()
                                         End Sub
            _btnPrint = NewHeaderButton(OM.Common.ToolIconButton.IconKind.Print, TOOL_SIZE, TOOL_GLYPH)
            AddHandler _btnPrint.Click, Sub()
                                            PrintLog()
                                        End Sub
            _btnClear = NewHeaderButton(OM.Common.ToolIconButton.IconKind.Delete, TOOL_SIZE, TOOL_GLYPH)
            AddHandler _btnClear.Click, Sub()
                                            DeleteLog()
                                        End Sub

            'lblGallery and lblPrintLog/lblDeleteLog are model-only; they
            'correspond to the filter menu, print and clear buttons.
            pnlTop2.Controls.Add(_btnFilter)
            pnlTop2.Controls.Add(_btnPrint)
            pnlTop2.Controls.Add(_btnClear)
            AddHandler pnlTop2.SizeChanged, Sub()
                                                LayoutHeaderTools()
                                            End Sub
            HideModelLabel(lblGallery)
            HideModelLabel(lblPrintLog)
            HideModelLabel(lblDeleteLog)

            ToolTipLog.SetToolTip(_btnClear, Modcommon.ChangeLanguageForText("Clear Local History"))
            ToolTipLog.SetToolTip(_btnPrint, Modcommon.ChangeLanguageForText("Print"))
            ToolTipLog.SetToolTip(_btnFilter, Modcommon.ChangeLanguageForText("Filter..."))

            ' The first layout runs only after all three buttons exist, because LayoutHeaderTools
            ' returns early while _btnClear is Nothing.
            LayoutHeaderTools()

            'Loading pill indicator replacing the plain label.
            _loadingPill = New OM.Common.LoadingPill()
            _loadingPill.Placement = OM.Common.LoadingPill.PillPlacement.BottomRight
            _loadingPill.EdgeGap = 12
            _loadingPill.Text = lblLoading.Text
            _loadingPill.Visible = False
            MoveLoadingPill(lblLoading.Parent)
            lblLoading.Visible = False

            ' Brings the filter and chevron buttons into line with the current filter text and
            ' advanced-search state before the user sees them.
            SyncFilterButton()
            SyncAdvancedChevron()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function NewHeaderButton(ByVal kind As OM.Common.ToolIconButton.IconKind, ByVal size As Integer, ByVal glyph As Integer) As OM.Common.ToolIconButton
        Return New OM.Common.ToolIconButton() With {
            .Kind = kind,
            .GlyphSize = glyph,
            .Size = New Size(size, size)
        }
    End Function

    'Hide a model label (old UI).
    Private Sub HideModelLabel(ByVal label As Label)
        If label IsNot Nothing Then
            label.Size = New Size(0, 0)
            label.Visible = False
        End If
    End Sub

    'Draw the faint bottom rule under the icon slot.
    Private Sub PaintHeaderRule(ByVal sender As Object, ByVal e As PaintEventArgs)
        Try
            ' The line is drawn at Height - 1 so it falls on the last visible pixel row of the
            ' panel.
            Using pen As New Pen(OM.Common.CommonCardStyle.HeadRuleColor)
                e.Graphics.DrawLine(pen, 0, pnlTop1.Height - 1, pnlTop1.Width, pnlTop1.Height - 1)
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Right-align the action buttons (Clear rightmost) within pnlTop2.
    Private Sub LayoutHeaderTools()
        Try
            If _btnClear Is Nothing Then Return
            ' For example, if TOOL_SIZE were 28 and pnlTop2 were 200 by 40, top is 6 and Clear,
            ' Print and Filter land at x 172, 142 and 112, with 2-pixel gaps between them.
            ' Math.Max pins top at 0 when the panel is shorter than a button.
            Dim top As Integer = Math.Max(0, (pnlTop2.ClientSize.Height - TOOL_SIZE) \ 2)
            Dim right As Integer = pnlTop2.ClientSize.Width
            For Each tb As OM.Common.ToolIconButton In {_btnClear, _btnPrint, _btnFilter}
                right -= TOOL_SIZE
                tb.Bounds = New Rectangle(right, top, TOOL_SIZE, TOOL_SIZE)
                right -= 2
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Vertically center the cue text in the FlatTextBox.
    Private Sub CenterSearchText()
        Try
            If txtFilterSearch Is Nothing OrElse txtFilterSearch.TPanel Is Nothing Then Return
            Dim panel As Panel = txtFilterSearch.TPanel
            ' The padding splits the spare height evenly; a 30-pixel panel with a 20-pixel
            ' PreferredHeight gets 5 pixels top and bottom, and never less than 0.
            Dim vpad As Integer = Math.Max(0, (panel.ClientSize.Height - txtFilterSearch.TBox.PreferredHeight) \ 2)
            ' Leaving Padding untouched when it already matches avoids a needless relayout on
            ' every size change.
            If panel.Padding.Top = vpad AndAlso panel.Padding.Bottom = vpad Then Return
            panel.Padding = New Padding(panel.Padding.Left, vpad, panel.Padding.Right, vpad)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Blue rounded border on focus.
    Private Sub SetSearchBoxFocused(ByVal focused As Boolean)
        Try
            ' The blue border appears only while focused; otherwise the border takes the shared
            ' card border colour, so calling this again after a theme change picks up the new
            ' colours.
            pnlTop3.BorderColor = If(focused, Template.SELECT_BLUE_COLOR, OM.Common.CommonCardStyle.CardBorderColor)
            pnlTop3.Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Friend Sub SyncAdvancedChevron()
        Try
            If _btnAdvanced Is Nothing Then Return
            ' lblarrow.Image is read as the advanced-search state: with no image the button shows
            ' AdvancedClose and is lit, and with an image it shows AdvancedOpen and is unlit.
            _btnAdvanced.Kind = If(lblarrow.Image Is Nothing,
                OM.Common.ToolIconButton.IconKind.AdvancedClose,
                OM.Common.ToolIconButton.IconKind.AdvancedOpen)
            _btnAdvanced.IsOn = lblarrow.Image Is Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SyncFilterButton()
        Try
            If _btnFilter Is Nothing Then Return
            ' The filter button is lit whenever GetGalleryFilterText returns anything other than
            ' Nothing or an empty string.
            _btnFilter.IsOn = Not String.IsNullOrEmpty(GetGalleryFilterText())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowGalleryMenu()
        Try
            ' Falls back to the hidden lblGallery when the button was never created; since that
            ' label is sized to zero, the menu then opens at offset (0, 2).
            Dim host As Control = _btnFilter
            If host Is Nothing Then host = lblGallery
            mnuGallery.Show(host, New Point(0, host.Height + 2))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'The LoadingPill is parented to its host
    'and brought to the front.
    Private Sub MoveLoadingPill(ByVal host As Control)
        Try
            If _loadingPill Is Nothing OrElse host Is Nothing Then Return
            ' The pill is re-parented only when its host changes, so repeated calls do not add it
            ' twice; BringToFront keeps it above the host's other children.
            If _loadingPill.Parent IsNot host Then host.Controls.Add(_loadingPill)
            _loadingPill.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Browser"
    Private Function GetViewLogSheetCss() As String
        ' Sheets are joined in a fixed order, so under normal CSS cascade the dark, empty-state
        ' and load-more rules override earlier rules of equal specificity.
        Return String.Concat(HtmlHelper.GetViewlogStyles,
                             vbCrLf,
                             Emojicss.GetEmojiMenuCSS(),
                             vbCrLf,
                             HtmlHelper.GetFontCSS(),
                             vbCrLf,
                             BrowserHelper.GetTooltipCSS(),
                             vbCrLf,
                             OM.Common.HtmlHelper.GetChatLogDarkCSS(),
                             vbCrLf,
                             HtmlHelper.GetEmptyStateCSS(),
                             vbCrLf,
                             HtmlHelper.GetLoadMoreCSS())
    End Function

    Private Function GetFilterListSheetCss() As String
        Return String.Concat(HtmlHelper.GetViewLogUserListCSS(),
                             vbCrLf,
                             HtmlHelper.GetViewLogUserListDarkCSS(),
                             vbCrLf,
                             Emojicss.GetEmojiMenuCSS(),
                             vbCrLf,
                             HtmlHelper.GetLightDocumentSlimScrollBarCSS(True),
                             vbCrLf,
                             HtmlHelper.GetEmptyStateCSS())
    End Function

    ''' <summary>
    ''' The meta tag asks the MSHTML browser for its newest document mode. In the dark theme, an
    ''' inline background makes the empty page match the canvas instead of showing white; the
    ''' doubled braces escape String.Format.
    ''' </summary>
    Private Function GetBlankDocumentHtml() As String
        Dim darkStyle As String = String.Empty
        If Template.IS_DARK_THEME Then
            darkStyle = String.Format("<style>html,body{{background-color:{0};}}</style>",
                                      Modcommon.FromColor(Template.BACKGROUND_COLOR))
        End If

        Return String.Format("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'>{0}</head><body></body></html>",
                             darkStyle)
    End Function

    ''' <summary>
    ''' Each cssText is replaced whole, so a theme switch restyles the loaded documents without
    ''' reloading them. Each target is null-checked, so the call is harmless before the documents
    ''' exist.
    ''' </summary>
    Private Sub RestyleDocuments()
        Try
            If _logStyleElement IsNot Nothing Then
                _logStyleElement.styleSheet.cssText = GetViewLogSheetCss()
            End If
            If _filterStyleSheet IsNot Nothing Then
                _filterStyleSheet.cssText = GetFilterListSheetCss()
            End If
            SetBubbleTheme()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region " Theme "

    Private Sub ApplyTheme()
        ' SuspendLayout and ResumeLayout sit outside the Try, so layout is resumed even when a
        ' step throws and the Catch only logs it.
        MyBase.SuspendLayout()
        Try
            Dim isDark As Boolean = Template.IS_DARK_THEME

            Dim mainCanvas As Color = If(isDark, Template.BACKGROUND_COLOR, Color.White)
            Dim railColor As Color = Template.LEFT_BG_COLOR
            Dim labelFore As Color = If(isDark, Template.FORE_COLOR, SystemColors.ControlText)

            ' In the light theme the titlebar colours are reset only when _themeApplied is already
            ' set, that is, on a later switch back from dark; the first light pass keeps the
            ' colours set at design time.
            If isDark Then
                MyBase.SetBGColor(True, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
            ElseIf _themeApplied Then
                MyBase.SetBGColor(False, Color.FromArgb(49, 140, 231), ColorTranslator.FromHtml("#609ED5"), "")
                pnlTitlebar.BackColor = Color.Transparent
            End If

            'Header rail and icon rail share the same background color; search box rounded.
            pnlTop.BackColor = railColor
            pnlTop1.BackColor = railColor
            pnlTop2.BackColor = railColor
            pnlTop3.FillColor = If(isDark, Template.SEARCH_BOX_COLOR, Color.White)
            ' Reapplies the border for the current focus state, so a theme switch made while the
            ' box has focus keeps it blue.
            SetSearchBoxFocused(txtFilterSearch.TBox.Focused)
            pnlTop3.Invalidate()
            pnlTop.Invalidate()

            ' The five buttons are themed only once StyleHeader has created them, and _btnFilter
            ' is the one checked.
            If _btnFilter IsNot Nothing Then
                For Each tb As OM.Common.ToolIconButton In {_btnFilter, _btnPrint, _btnClear, _btnSearchMark, _btnAdvanced}
                    tb.ApplyTheme()
                Next
            End If
            If _loadingPill IsNot Nothing Then _loadingPill.ApplyTheme()

            If isDark Then
                txtFilterSearch.SetThemeColors(Template.SEARCH_BOX_COLOR, Template.PLUGIN_SEARCH_BOX_FORE_COLOR, Template.PLUGIN_SEARCH_BOX_WARTERMARK_COLOR)
            Else
                txtFilterSearch.SetThemeColors(Color.White, Color.Black, Color.Gray)
            End If

            'To override the static colors.
            If _themeApplied Then cboSearchUser.ApplyTheme()

            'Main body content.
            pnlTab.BackColor = mainCanvas
            ' The tab labels take their colour from the selection flags, so this stays correct
            ' whichever tab is open when the theme changes.
            lblMyLog.ForeColor = If(_isMyLogTabSelected, CommonCardStyle.TabSelectedColor, CommonCardStyle.TabColor)
            lblCentralLog.ForeColor = If(_isCentralLogTabSelected, CommonCardStyle.TabSelectedColor, CommonCardStyle.TabColor)
            PnlView.BackColor = mainCanvas
            Panel1.BackColor = mainCanvas
            Panel2.BackColor = mainCanvas
            Panelw.BackColor = mainCanvas
            spl.BackColor = If(isDark, Template.PANEL_SPLIT_COLOR, Color.FromArgb(207, 228, 242))
            lblLoading.ForeColor = labelFore

            'Bottom Search.
            pnlBottom.BackColor = mainCanvas
            pnlSearch.BackColor = mainCanvas
            lblSearchCount.BackColor = mainCanvas
            lblSearchCount.ForeColor = labelFore
            lblCloseSearch.BackColor = mainCanvas
            txtSearchLog.BackColor = If(isDark, mainCanvas, SystemColors.Window)
            lblSearchUp.BackColor = If(isDark, Template.LEFT_MENU_COLOR, Color.FromArgb(232, 232, 233))
            lblSearchDown.BackColor = lblSearchUp.BackColor
            pnlSearch.Invalidate()
            'Search field itself.
            pnlEdge.BackColor = If(isDark, mainCanvas, Color.FromArgb(232, 241, 250))
            pnlEdge.Invalidate()

            'Bottom search bar receives themed glyphs.
            If isDark OrElse _themeApplied Then
                lblSearchUp.Image = GetGlyph("uparrow2")
                lblSearchDown.Image = GetGlyph("downarrow2")
                lblCloseSearch.Image = GetGlyph("closegc")
                If isDark Then
                    lblSearchLog.Image = GetGlyph("search_icon_3")
                Else
                    lblSearchLog.Image = CType(New System.ComponentModel.ComponentResourceManager(GetType(frmViewLog)).GetObject("lblSearchLog.Image"), System.Drawing.Image)
                End If
            End If

            ' Reached only when no step above throws, so after a failed pass the next call still
            ' behaves as the first one.
            _themeApplied = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        MyBase.ResumeLayout()
    End Sub

    ''' <summary>Theme glyph for a bottom-bar label, resolved against the active theme.</summary>
    Private Function GetGlyph(ByVal name As String) As Image
        ' Glyph lookup is delegated to ImageHandler, which resolves the name against the active
        ' theme.
        Return ImageHandler.GetThemeGlyph(name)
    End Function
#End Region

#Region "App Level Function"

    Public Sub UpdateReactMessage(ByVal messageID As String, ByVal reactedUsers As String)
        Try
            ' Calls the page's updatereactmessage script with the message id and freshly built
            ' reaction HTML; if no document is loaded, the resulting exception is logged.
            webViewLog.Document.InvokeScript("updatereactmessage", New String() {messageID, BrowserHelper.GetReactedEmojiHtml(messageID, False, reactedUsers, True)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Update a poll card in the open local-history pane.</summary>
    Public Sub UpdateVoteMessage(ByVal messageID As String, ByVal votedUsers As String)
        Try
            Dim votedUserNames As String = String.Empty
            Dim votedOptionsCount As String = String.Empty
            ' With no voters, the script receives an empty count and empty names, which clears the
            ' poll card's vote display.
            If Not String.IsNullOrEmpty(votedUsers) Then
                votedOptionsCount = BrowserHelper.GetVotedPollCount(votedUsers, votedUserNames)
            End If
            webViewLog.Document.InvokeScript("updatepollvote", New String() {messageID, votedOptionsCount, votedUserNames})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowSmiley(Optional ByVal isReact As Boolean = False, Optional ByVal messageID As String = "", Optional ByVal dt As String = "", Optional ByVal posX As Integer = 0, Optional ByVal posY As Integer = 0, Optional ByVal isMyMsg As Boolean = False)
        Try
            ' Every call creates a new Emoji and overwrites _emoji, so HideEmojiWindow reaches
            ' only the most recent window.
            _emoji = New Emoji(Nothing, isReact, messageID, dt, posX, posY, isMyMsg, Me, Nothing)
            _emoji.Show()
            _emoji.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing errors are swallowed without logging, and the function returns True in every case.
    ''' </summary>
    Public Function HideEmojiWindow() As Boolean
        Try
            If _emoji IsNot Nothing Then _emoji.CloseEmoji()
        Catch ex As Exception
        End Try
        Return True
    End Function
#End Region


End Class
