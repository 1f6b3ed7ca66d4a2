Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D
Imports OM.Common

Partial Public Class OboChat
    Inherits OM.Plugin.Details

#Region "Mention / Agent Suggest"

#Region "Mention - User List from Cache"

    ''' <summary>
    '''     Builds the list of mention candidates from <see cref="User.UserServices.GetUserList" />.
    '''     The `token` parameter contains the substring typed after `@` (empty means "show top N").
    '''     Users are filtered with a case-insensitive Contains, sorted by Rank descending then Name
    '''     ascending, and capped at <see cref="MENTION_MAX_USERS" /> entries.
    ''' </summary>
    Private Function BuildMentionItems(token As String) As List(Of SuggestItem)
        Dim items As New List(Of SuggestItem)()
        Try
            Dim allUsers As List(Of User.UserInfo) = User.UserServices.GetUserList()
            If allUsers Is Nothing Then Return items

            ' Null users and empty names are dropped before IndexOf is called on Name. An empty
            ' token matches everyone. Rank sorts descending and Name breaks ties in ascending
            ' order.
            Dim filtered As List(Of User.UserInfo) = allUsers _
                .Where(Function(u As User.UserInfo) u IsNot Nothing AndAlso _
                                               Not String.IsNullOrEmpty(u.Name) AndAlso _
                                               (token = "" OrElse u.Name.IndexOf( _
                                                   token, StringComparison.OrdinalIgnoreCase) >= 0)) _
                .OrderByDescending(Function(u As User.UserInfo) u.Rank) _
                .ThenBy(Function(u As User.UserInfo) u.Name) _
                .Take(MENTION_MAX_USERS) _
                .ToList()

            For Each u As User.UserInfo In filtered
                items.Add(New SuggestItem(u.Name, u.Name, GetUserPhotoCircle(u)))
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return items
    End Function

    ''' <summary>
    '''     Loads the user photo and crops it to a circle, then caches it. Returns
    '''     <c>Nothing</c>
    '''     when photo load fails or the user has no photo.
    ''' </summary>
    Private Function GetUserPhotoCircle(u As User.UserInfo) As Image
        Try
            Dim cached As Image = Nothing
            ' A cached Nothing also counts as a hit, so a user without a photo is not looked up
            ' again on each rebuild.
            If _userPhotoCache.TryGetValue(u.UserId, cached) Then Return cached
            Dim circular As Image = Nothing
            Dim raw As Image = User.UserServices.GetUserPhoto(u, "")
            If raw IsNot Nothing Then
                circular = OM.Common.Modcommon.CropToCircle(raw, 21)
            End If
            ' Nothing is stored too, which caches the no-photo case. Exceptions are not cached, so
            ' a failed load is retried next time.
            _userPhotoCache(u.UserId) = circular
            Return circular
        Catch ex As Exception
            Func.LogData(ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Show / hide"

    Private Sub EnsureAgentPopup()
        Try
            ' A live popup is reused. Only a new instance gets the click handler, so the handler
            ' is never attached twice.
            If _agentPopup IsNot Nothing AndAlso Not _agentPopup.IsDisposed Then Return
            _agentPopup = New AgentSuggestPopup()
            _agentPopup.List.BackColor = Template.CHAT_BG_COLOR
            _agentPopup.List.ForeColor = Template.FORE_COLOR
            AddHandler _agentPopup.List.MouseClick, AddressOf AgentSuggest_MouseClick
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Populates the popup list with <paramref name="items" />, resizes it to fit (max 6 visible rows), positions it just
    '''     above the input box,
    '''     and shows it without stealing focus.
    ''' </summary>
    Private Sub ShowSuggest(items As List(Of SuggestItem))
        Try
            EnsureAgentPopup()
            Dim lb As ListBox = _agentPopup.List
            lb.BeginUpdate()
            lb.Items.Clear()
            For Each it As SuggestItem In items
                lb.Items.Add(it)
            Next
            lb.EndUpdate()
            ' The first row is preselected, so a commit without any navigation takes the top
            ' entry.
            If lb.Items.Count > 0 Then lb.SelectedIndex = 0

            ' The fallback of 30 matches the ItemHeight set in the AgentSuggestPopup constructor.
            Dim itemH As Integer = If(lb.ItemHeight > 0, lb.ItemHeight, 30)
            Dim visibleRows As Integer = Math.Min(items.Count, 6)
            ' For example, 10 items at 30 px give 6 rows, so the height is 30*6+4 = 184.
            Dim popupH As Integer = (itemH * visibleRows) + 4
            ' At least 200 wide, otherwise half the box: a 600 px box gives 300.
            Dim popupW As Integer = Math.Max(200, txtSend.Width \ 2)
            ' Anchored to the text box's top-left corner, not to the caret position.
            Dim caretScreen As Point = txtSend.PointToScreen(New Point(0, 0))
            Dim popupLeft As Integer = caretScreen.X
            Dim popupTop As Integer = caretScreen.Y - popupH - 2

            _agentPopup.Bounds = New Rectangle(popupLeft, popupTop, popupW, popupH)
            ' Show(Me) makes the chat form the owner. An already visible popup is only moved and
            ' resized.
            If Not _agentPopup.Visible Then _agentPopup.Show(Me)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub HideAgentSuggest()
        Try
            ' Both are reset even when no popup exists, so CommitMention's -1 guard holds after
            ' any hide.
            _suggestMode = 0
            _mentionStart = -1
            If _agentPopup IsNot Nothing AndAlso Not _agentPopup.IsDisposed _
                    AndAlso _agentPopup.Visible Then _agentPopup.Hide()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Navigation / commit"

    Private Sub MoveAgentSelection(delta As Integer)
        Try
            If _agentPopup Is Nothing OrElse Not _agentPopup.Visible Then Return
            Dim lb As ListBox = _agentPopup.List
            Dim count As Integer = lb.Items.Count
            If count = 0 Then Return
            ' Wraps around. Moving up from row 0 goes to the last row, and moving down from the
            ' last row goes to 0. With nothing selected (-1), +1 gives 0.
            Dim newIdx As Integer = lb.SelectedIndex + delta
            If newIdx < 0 Then newIdx = count - 1
            If newIdx > count - 1 Then newIdx = 0
            lb.SelectedIndex = newIdx
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AgentSuggest_MouseClick(sender As Object, e As MouseEventArgs)
        Try
            Dim lb As ListBox = _agentPopup.List
            ' IndexFromPoint returns -1 for blank space below the last row, so such clicks commit
            ' nothing.
            Dim idx As Integer = lb.IndexFromPoint(e.Location)
            If idx >= 0 Then
                lb.SelectedIndex = idx
                CommitAgentSuggest()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CommitAgentSuggest()
        Try
            If _agentPopup Is Nothing OrElse Not _agentPopup.Visible Then Return
            Dim sel As SuggestItem = TryCast(_agentPopup.List.SelectedItem, SuggestItem)
            If sel Is Nothing Then Return

            ' Mode 2 is mention. Every other value is treated as an agent commit.
            If _suggestMode = 2 Then
                CommitMention(sel)
            Else
                CommitAgent(sel)
            End If
        Catch ex As Exception
            ' A throw in the middle of a commit would leave the flag set, which would keep
            ' suggestions suppressed afterwards.
            _suppressAgentSuggest = False
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     /agent command suggest commit: replaces the agent name (first word after `/`) with the selected
    '''     name inserted as `/Name `, keeps the rest of the text, and places the cursor after the space.
    ''' </summary>
    Private Sub CommitAgent(sel As SuggestItem)
        Dim txt As String = txtSend.Text
        ' The first whitespace ends the command word, and everything before it is replaced. "/ag
        ' hi" with Value "Agent" becomes "/Agent hi" with the caret at 7. With no whitespace, rest
        ' is empty.
        Dim spaceIdx As Integer = txt.IndexOfAny(New Char() {" "c, ChrW(9), ChrW(10), ChrW(13)})
        Dim rest As String = If(spaceIdx < 0, String.Empty, txt.Substring(spaceIdx + 1).TrimStart())
        Dim merged As String = "/" & sel.Value & " "
        ' Set only around the programmatic Text change, so the suggest logic can ignore this edit.
        _suppressAgentSuggest = True
        txtSend.Text = merged & rest
        txtSend.SelectionStart = merged.Length
        txtSend.SelectionLength = 0
        _suppressAgentSuggest = False
        HideAgentSuggest()
        txtSend.Focus()
    End Sub

    ''' <summary>
    '''     Mention commit: replaces the text from the recorded mention start to the current caret with the selected
    '''     name plus a trailing space, and lets the user continue typing.
    ''' </summary>
    Private Sub CommitMention(sel As SuggestItem)
        If _mentionStart < 0 Then Return
        Dim txt As String = txtSend.Text
        Dim cursor As Integer = txtSend.SelectionStart

        ' Guards the Substring calls in case the text became shorter after the start was recorded.
        If _mentionStart > txt.Length OrElse cursor > txt.Length Then Return
        ' For "hi @jo" with start 3, caret 6 and Value "John": before is "hi ", after is "", the
        ' result is "hi John ", and the caret ends at 8.
        Dim before As String = txt.Substring(0, _mentionStart)
        Dim after As String = txt.Substring(cursor)
        Dim merged As String = sel.Value & " "
        _suppressAgentSuggest = True
        txtSend.Text = before & merged & after
        txtSend.SelectionStart = (before & merged).Length
        txtSend.SelectionLength = 0
        _suppressAgentSuggest = False
        HideAgentSuggest()
        txtSend.Focus()
    End Sub

#End Region

#End Region

End Class

''' <summary>
''' Borderless owner-drawn popup ListBox for @mention / /agent suggest.
''' </summary>
Friend Class AgentSuggestPopup
    Inherits Form

    ''' <summary>
    ''' WithEvents is required for the Handles clause on List_DrawItem.
    ''' </summary>
    Public WithEvents List As ListBox

    ''' <summary>
    ''' Showing the popup leaves focus in txtSend, so typing continues while the list is open.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' The tool window style also keeps the popup out of Alt+Tab. No-activate means a click
            ' on the list does not take activation from the chat window.
            Dim cp As CreateParams = MyBase.CreateParams

            ' WS_EX_NOACTIVATE: the window is not activated when shown
            cp.ExStyle = cp.ExStyle Or &H8000000 Or &H80 ' WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

    ''' <summary>
    '''     Initializes the borderless popup Form: a single owner-drawn `ListBox` docked to fill the form,
    '''     kept out of the taskbar. Painted via <see cref="List_DrawItem" />.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        ' Manual placement lets the Bounds set in ShowSuggest take effect.
        Me.StartPosition = FormStartPosition.Manual

        List = New ListBox() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .IntegralHeight = False,
            .Font = New Font("Segoe UI", 9.75!),
            .DrawMode = DrawMode.OwnerDrawFixed,
            .ItemHeight = 30
        }
        Me.Controls.Add(List)
    End Sub

    ''' <summary>
    '''     Paints a single list row inside <see cref="AgentSuggestPopup" /> for both agent suggest and mention: the
    '''     background follows the selection state, and when the item is a <see cref="SuggestItem" /> carrying a
    '''     circle-cropped avatar it draws at most a 24×24 photo on the left (with spacing) followed by the text;
    '''     items without a photo draw text only. Errors are logged via <see cref="Func.LogData(Exception)" />.
    ''' </summary>
    Private Sub List_DrawItem(sender As Object, e As DrawItemEventArgs) Handles List.DrawItem
        Try
            ' DrawItem can be raised with index -1 when the list has no items.
            If e.Index < 0 Then Return
            Dim selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
            Dim bg As Color = If(selected, SystemColors.Highlight, List.BackColor)
            Dim fg As Color = If(selected, SystemColors.HighlightText, List.ForeColor)
            Using bgBrush As New SolidBrush(bg)
                e.Graphics.FillRectangle(bgBrush, e.Bounds)
            End Using
            Dim itemObj As Object = List.Items(e.Index)
            Dim si As SuggestItem = TryCast(itemObj, SuggestItem)
            Dim photo As Image = If(si IsNot Nothing, si.Photo, Nothing)
            Dim textLeft As Integer = e.Bounds.Left + 8
            If photo IsNot Nothing Then
                ' With a 30 px row: Min(24, 26) = 24, so the photo sits 3 px below the row top.
                Dim pSize As Integer = Math.Min(24, e.Bounds.Height - 4)
                Dim pTop As Integer = e.Bounds.Top + (e.Bounds.Height - pSize) \ 2
                e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                e.Graphics.DrawImage(photo,
                               New Rectangle(e.Bounds.Left + 6, pTop, pSize, pSize))
                ' Text then starts 6+24+8 = 38 px in, or 8 px in without a photo.
                textLeft = e.Bounds.Left + 6 + pSize + 8
            End If
            Dim textRect As New Rectangle(textLeft, e.Bounds.Top,
                                    e.Bounds.Right - textLeft, e.Bounds.Height)
            Using sf As New StringFormat() With {
                .LineAlignment = StringAlignment.Center,
                .Alignment = StringAlignment.Near,
                .FormatFlags = StringFormatFlags.NoWrap
            }
                Using brush As New SolidBrush(fg)
                    ' ToString is used so that items which are not SuggestItem still draw their
                    ' text.
                    e.Graphics.DrawString(itemObj.ToString(), List.Font, brush, textRect, sf)
                End Using
            End Using

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Item in agent suggest / mention popup list: display <c>Text</c>, value inserted on commit,
''' <c>Photo</c> for mention.
''' </summary>
Friend Class SuggestItem
    Public ReadOnly Text As String
    Public ReadOnly Value As String
    Public ReadOnly Photo As Image

    ''' <summary>
    ''' Photo may be Nothing, in which case the row draws text only. ToString supplies the displayed
    ''' text.
    ''' </summary>
    Public Sub New(displayText As String, value As String, photo As Image)
        Me.Text = displayText
        Me.Value = value
        Me.Photo = photo
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
