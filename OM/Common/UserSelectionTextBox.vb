Imports OM.User

Namespace Common
    ''' <summary>
    ''' A "To" box: the chosen users, groups and rooms show as chips (CurveUser) followed by a text
    ''' box (txtUser). Typing lists matching names from UserServices under the box; picking one adds
    ''' a chip. SelectedUsers holds the choice; RemovedUsers the names taken out again (when
    ''' WantRemovedUsers).
    ''' </summary>
    Public Class UserSelectionTextBox
        Inherits UserControl

        ''' <summary>Raised with the number of chosen entries whenever it changes.</summary>
        Public Event UsersCount(count As Short)

        Public WithEvents txtUser As TextBox
        Private ReadOnly _flow As FlowLayoutPanel
        Private ReadOnly _lblWaterMark As Label
        Private WithEvents _lstSuggest As ListBox
        Private ReadOnly _filterUsers As New List(Of Long)

        Public SelectedUsers As New List(Of SearchUser)
        Public RemovedUsers As New List(Of String)

        ''' <summary>Offer the user's custom groups.</summary>
        Public Property CustomGroup As Boolean
        ''' <summary>Offer the chat rooms.</summary>
        Public Property IsIncludeChatRoom As Boolean
        ''' <summary>Offer the departments.</summary>
        Public Property ShowGroupInSearch As Boolean
        ''' <summary>Show a department's member count after its name.</summary>
        Public Property ShowUsersCountInGroup As Boolean
        ''' <summary>Show each chip's room role (admin) in its text.</summary>
        Public Property IsShowRole As Boolean
        Public Property WantRemovedUsers As Boolean
        ''' <summary>The form the suggestion list opens in.</summary>
        Public Property ParentControl As Control
        ''' <summary>The panel that grows with the chips.</summary>
        Public Property ParentHeightIncreaseControl As Control
        ''' <summary>The box's distance from the top of ParentControl, as the callers set it; the list is placed under the box without it.</summary>
        Public Property ParentXLocation As Short

        Public Sub New()
            _flow = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .AutoScroll = True}
            txtUser = New TextBox() With {.BorderStyle = BorderStyle.None, .Width = 120, .Margin = New Padding(2, 6, 2, 2)}
            _lblWaterMark = New Label() With {.AutoSize = True, .ForeColor = Color.Gray, .Margin = New Padding(0, 6, 0, 0), .Cursor = Cursors.IBeam}
            ' Its own BindingContext: the list gets its DataSource before it has a parent.
            _lstSuggest = New ListBox() With {.Visible = False, .IntegralHeight = True, .Height = 120, .DisplayMember = "Name", .BindingContext = New BindingContext()}
            _flow.Controls.Add(txtUser)
            _flow.Controls.Add(_lblWaterMark)
            Controls.Add(_flow)
            AddHandler _flow.Click, Sub() SetFocus()
            AddHandler _lblWaterMark.Click, Sub() SetFocus()
        End Sub

        Public Property WaterMarkText As String
            Get
                Return _lblWaterMark.Text
            End Get
            Set(value As String)
                _lblWaterMark.Text = value
            End Set
        End Property

        Public Sub SetFocus()
            txtUser.Focus()
        End Sub

        Public Sub SetThemeColor()
            BackColor = Template.BACKGROUND_COLOR
            _flow.BackColor = Template.BACKGROUND_COLOR
            txtUser.BackColor = Template.BACKGROUND_COLOR
            txtUser.ForeColor = Template.FORE_COLOR
            _lstSuggest.BackColor = Template.BACKGROUND_COLOR
            _lstSuggest.ForeColor = Template.FORE_COLOR
        End Sub

        ''' <summary>Leaves this user out of the suggestions (for example the chat partner).</summary>
        Public Sub AddFilterUser(userID As Long)
            If Not _filterUsers.Contains(userID) Then _filterUsers.Add(userID)
        End Sub

        ''' <summary>Takes filtered users out of the choice as well.</summary>
        Public Sub RefilterUser()
            For Each u As SearchUser In SelectedUsers.Where(Function(s) _filterUsers.Contains(s.UserId)).ToList()
                RemoveUserBox(u.Name)
            Next
        End Sub

        Public Function CheckSelectedUserExists(displayName As String) As Boolean
            Return SelectedUsers.Any(Function(u) String.Equals(u.Name, displayName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The chosen names, ";"-separated.</summary>
        Public Function GetSelectedDisplaynames() As String
            Return String.Join(";", SelectedUsers.Select(Function(u) u.Name))
        End Function

        ''' <summary>Forgets the choice (the chips stay until RemoveAllUserBoxes).</summary>
        Public Sub ClearUsers()
            SelectedUsers.Clear()
            RaiseEvent UsersCount(0)
        End Sub

        Public Sub RemoveAllUserBoxes()
            For Each chip As CurveUser In _flow.Controls.OfType(Of CurveUser)().ToList()
                _flow.Controls.Remove(chip)
                chip.Dispose()
            Next
            AdjustHeight()
        End Sub

        ''' <summary>Adds a chosen entry and its chip; a name already chosen is not added twice.</summary>
        Public Sub AddUserBox(displayName As String, Optional userKey As String = "", Optional isGroup As Boolean = False, Optional isCustomGroup As Boolean = False,
                              Optional role As String = "", Optional canDelete As Boolean = True, Optional isChatRoom As Boolean = False)
            Try
                If String.IsNullOrEmpty(displayName) OrElse CheckSelectedUserExists(displayName) Then Return
                Dim u As UserInfo = If(isGroup OrElse isCustomGroup OrElse isChatRoom, Nothing, UserServices.GetUserList().FirstOrDefault(Function(x) x.Name = displayName))
                SelectedUsers.Add(New SearchUser With {.Name = displayName, .UserKey = userKey, .IsGroup = isGroup, .IsCustomGroup = isCustomGroup,
                                                       .Role = role, .IsChatRoom = isChatRoom, .UserId = If(u Is Nothing, 0, u.UserId)})
                RemovedUsers.Remove(displayName)
                Dim chip As New CurveUser(displayName) With {.UserKey = userKey, .CanDelete = canDelete}
                If IsShowRole AndAlso role = "A" Then chip.Text = displayName & " (Admin)"
                chip.lblDisplayname.Tag = displayName
                AddHandler chip.RemoveUser, Sub(name As String) RemoveUserBox(CStr(chip.lblDisplayname.Tag))
                _flow.Controls.Add(chip)
                _flow.Controls.SetChildIndex(txtUser, _flow.Controls.Count - 1)
                _flow.Controls.SetChildIndex(_lblWaterMark, _flow.Controls.Count - 1)
                _lblWaterMark.Visible = False
                AdjustHeight()
                RaiseEvent UsersCount(CShort(SelectedUsers.Count))
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Public Sub RemoveUserBox(displayName As String)
            Try
                Dim u As SearchUser = SelectedUsers.FirstOrDefault(Function(s) s.Name = displayName)
                If u Is Nothing Then Return
                SelectedUsers.Remove(u)
                If WantRemovedUsers AndAlso Not RemovedUsers.Contains(displayName) Then RemovedUsers.Add(displayName)
                Dim chip As CurveUser = _flow.Controls.OfType(Of CurveUser)().FirstOrDefault(Function(c) CStr(c.lblDisplayname.Tag) = displayName)
                If chip IsNot Nothing Then
                    _flow.Controls.Remove(chip)
                    chip.Dispose()
                End If
                _lblWaterMark.Visible = SelectedUsers.Count = 0
                AdjustHeight()
                RaiseEvent UsersCount(CShort(SelectedUsers.Count))
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>Everything that may be offered for the typed text, best matches first.</summary>
        Private Function GetSuggestions(text As String) As List(Of SearchUser)
            Dim list As New List(Of SearchUser)
            Dim own As Long = UserServices.GetCurrentUserID()
            list.AddRange(UserServices.GetUserList().Where(Function(u) u.UserId <> own AndAlso Not _filterUsers.Contains(u.UserId) AndAlso Not u.IsFilterUser) _
                          .Select(Function(u) New SearchUser With {.UserId = u.UserId, .Name = u.Name, .UserKey = u.Key, .Rank = u.Rank}))
            If ShowGroupInSearch Then
                list.AddRange(UserServices.GetUserGroupsOnly().Select(Function(g) New SearchUser With {
                    .Name = If(ShowUsersCountInGroup, g.Groupname & " (" & g.UsersCount & ")", g.Groupname), .OriginalName = g.Groupname, .UserKey = "G", .IsGroup = True}))
            End If
            If CustomGroup Then
                ' Named as Forward's To menu names the group, which its send finds by that name.
                list.AddRange(UserServices.GetCustomGroups().Select(Function(g) New SearchUser With {.Name = g.Groupname & " (" & g.UsersCount & ")", .UserKey = "", .IsCustomGroup = True}))
            End If
            If IsIncludeChatRoom Then
                list.AddRange(UserServices.GetChatRooms().Select(Function(c) New SearchUser With {.Name = c.ChatRoomName, .UserKey = c.ChatRoomKey, .IsChatRoom = True}))
            End If
            Return list.Where(Function(s) s.Name IsNot Nothing AndAlso s.Name.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not CheckSelectedUserExists(If(s.OriginalName, s.Name))) _
                       .OrderBy(Function(s) If(s.Name.StartsWith(text, StringComparison.OrdinalIgnoreCase), 0, 1)).ThenBy(Function(s) s.Name).ToList()
        End Function

        Private Sub TxtUser_TextChanged(sender As Object, e As EventArgs) Handles txtUser.TextChanged
            Try
                _lblWaterMark.Visible = txtUser.TextLength = 0 AndAlso SelectedUsers.Count = 0
                Dim text As String = txtUser.Text.Trim()
                If text.Length = 0 Then
                    _lstSuggest.Visible = False
                    Return
                End If
                _lstSuggest.DataSource = GetSuggestions(text)
                ShowSuggestions()
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Private Sub ShowSuggestions()
            Dim host As Control = If(ParentControl, Parent)
            If host Is Nothing OrElse _lstSuggest.Items.Count = 0 Then
                _lstSuggest.Visible = False
                Return
            End If
            If _lstSuggest.Parent IsNot host Then host.Controls.Add(_lstSuggest)
            Dim p As Point = host.PointToClient(PointToScreen(New Point(0, Height)))
            _lstSuggest.Bounds = New Rectangle(p.X, p.Y, Width, _lstSuggest.Height)
            _lstSuggest.Visible = True
            _lstSuggest.BringToFront()
        End Sub

        Private Sub PickSuggestion()
            Dim s As SearchUser = TryCast(_lstSuggest.SelectedItem, SearchUser)
            If s Is Nothing Then Return
            AddUserBox(If(s.OriginalName, s.Name), s.UserKey, s.IsGroup, s.IsCustomGroup, s.Role, True, s.IsChatRoom)
            txtUser.Clear()
            _lstSuggest.Visible = False
            txtUser.Focus()
        End Sub

        Private Sub TxtUser_KeyDown(sender As Object, e As KeyEventArgs) Handles txtUser.KeyDown
            If Not _lstSuggest.Visible Then
                ' Backspace in an empty box takes the last chip out again.
                If e.KeyCode = Keys.Back AndAlso txtUser.TextLength = 0 AndAlso SelectedUsers.Count > 0 Then RemoveUserBox(SelectedUsers.Last().Name)
                Return
            End If
            Select Case e.KeyCode
                Case Keys.Down
                    _lstSuggest.SelectedIndex = Math.Min(_lstSuggest.Items.Count - 1, _lstSuggest.SelectedIndex + 1)
                    e.Handled = True
                Case Keys.Up
                    _lstSuggest.SelectedIndex = Math.Max(0, _lstSuggest.SelectedIndex - 1)
                    e.Handled = True
                Case Keys.Enter
                    PickSuggestion()
                    e.SuppressKeyPress = True
                Case Keys.Escape
                    _lstSuggest.Visible = False
            End Select
        End Sub

        Private Sub LstSuggest_Click(sender As Object, e As EventArgs) Handles _lstSuggest.Click
            PickSuggestion()
        End Sub

        Private Sub TxtUser_Leave(sender As Object, e As EventArgs) Handles txtUser.Leave
            If Not _lstSuggest.Focused Then _lstSuggest.Visible = False
        End Sub

        ''' <summary>Grows the box (and ParentHeightIncreaseControl) to show every row of chips.</summary>
        Private Sub AdjustHeight()
            Dim bottom As Integer = _flow.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) c.Bottom + c.Margin.Bottom).DefaultIfEmpty(0).Max()
            Dim newHeight As Integer = Math.Max(MinimumSize.Height, bottom + 4)
            If newHeight <= 0 OrElse newHeight = Height Then Return
            Dim delta As Integer = newHeight - Height
            Height = newHeight
            If ParentHeightIncreaseControl IsNot Nothing Then ParentHeightIncreaseControl.Height += delta
        End Sub
    End Class
End Namespace
