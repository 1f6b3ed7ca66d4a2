' Picks users or groups by name: a rounded, watermarked text box with a drop-down grid of matches
' that fills as the user types, and the picks are kept in SelectedUsers. LoadUsers fills
' _searchUserList once on Load. Each edit flows from TBox_TextChanged into _typedText and then
' UserTextChanged, which filters that list, fills dgvUsers, places it under the box on the parent
' form and completes the first match inline. Enter, Tab, Space or a click goes through SelectUser
' to AddUserBox, which stores the pick and raises UserAdded or groupAdded. IsGroupSearch must be
' set before Load, because LoadUsers reads it to choose between users and groups.
Imports OM.Common
Imports OM.User
Imports System.ComponentModel

Public Class SearchRoundedTextBox

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' BackColor can only be set to Transparent on the next line because
        ' SupportsTransparentBackColor is enabled here; WinForms rejects a transparent back color
        ' otherwise.
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer,
                 True)
        BackColor = Color.Transparent
        ' Scales its size with its location, once, as Roundedcombobox does (see there why, under Mono).
        AutoScaleMode = AutoScaleMode.None
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        ' Size is ORed into the flags, so a scale that specifies only the location still resizes
        ' the control by the same factor.
        MyBase.ScaleControl(factor, specified Or BoundsSpecified.Size)
    End Sub

    Public Event UserAdded As EventHandler(Of UserEventArgs)
    ''' <summary>
    ''' The removal events pass only the display name, while the add events carry the full
    ''' UserEventArgs.
    ''' </summary>
    Public Event UserRemoved(sender As Object, displayName As String)

    Public Event groupAdded As EventHandler(Of UserEventArgs)
    Public Event groupRemoved(sender As Object, groupName As String)

    Public Class UserEventArgs
        Inherits EventArgs

        Public Property DisplayName As String

        Public Property UserKey As String

        Public Property IsGroup As Boolean
        Public Property IsCustomGroup As Boolean
        Public Property IsChatRoom As Boolean

        Public Property Role As String

        Public Property CanDelete As Boolean = True

        ''' <summary>
        ''' Every field, CanDelete included, is overwritten from the arguments, so the property
        ''' default only matters to code that sets properties directly.
        ''' </summary>
        Public Sub New(displayName As String, userKey As String, isGroup As Boolean, isCustomGroup As Boolean,
                       isChatRoom As Boolean, role As String, canDelete As Boolean)
            Me.DisplayName = displayName
            Me.UserKey = userKey
            Me.IsGroup = isGroup
            Me.IsCustomGroup = isCustomGroup
            Me.IsChatRoom = isChatRoom
            Me.Role = role
            Me.CanDelete = canDelete
        End Sub


    End Class

    ''' <summary>
    ''' Holds the translated text, not the raw value that was assigned; the focus handlers compare
    ''' TBox.Text against this translated form.
    ''' </summary>
    Private _waterMarkText As String

    ''' <summary>
    ''' User ids that LoadUsers leaves out. LoadUsers adds the current user's id on every call, so
    ''' the list can repeat an id; the Contains check is unaffected.
    ''' </summary>
    Private _filterUsers As New List(Of Long)
    ''' <summary>
    ''' Candidates that UserTextChanged searches; LoadUsers rebuilds this list each time it runs.
    ''' </summary>
    Private _searchUserList As New List(Of SearchUser)
    ''' <summary>
    ''' Picks in the order they were added and matched by Name. Backspace on empty text removes the
    ''' last entry.
    ''' </summary>
    Public SelectedUsers As New List(Of SearchUser)
    ''' <summary>
    ''' Group names that LoadUsers skips in group mode.
    ''' </summary>
    Private _filterGroups As New List(Of String)
    <Category("Appearance")>
    Public Property WaterMarkText As String
        Get
            Return _waterMarkText
        End Get
        Set(value As String)
            ' The translated text is shown as the box content, so the watermark is real text; it
            ' is grayed only when a non-empty value was given.
            _waterMarkText = ChangeLanguageForText(value)
            TBox.Text = _waterMarkText

            If Not String.IsNullOrEmpty(value) Then TBox.ForeColor = Color.Gray
        End Set
    End Property

    <Category("Appearance")>
    Public Property [ReadOnly] As Boolean
        Get
            Return TBox.ReadOnly
        End Get
        Set(value As Boolean)
            TBox.ReadOnly = value

            ' Only setting the property to True copies the box's color onto the panel; setting it
            ' back to False leaves the panel color unchanged.
            If value = True Then TPanel.BackColor = TBox.BackColor
        End Set
    End Property


    <Category("Appearance")>
    Public Property FlatPasswordChar As String
        Get
            Return TBox.PasswordChar
        End Get
        Set(value As String)
            ' The String is narrowed to the box's Char by Visual Basic's implicit conversion,
            ' which takes its first character.
            TBox.PasswordChar = value
        End Set
    End Property

    ''' <summary>
    ''' Read by LoadUsers in group mode to append the member count to each shown group name.
    ''' </summary>
    Public ShowUsersCountInGroup As Boolean = False
    ''' <summary>
    ''' Raised while UserTextChanged writes the completed text, so TBox_TextChanged and
    ''' UserTextChanged ignore that programmatic change.
    ''' </summary>
    Private _isAutoCompleting As Boolean = False
    ''' <summary>
    ''' The text as the user typed it, without the selected completion; both searching and
    ''' rebuilding the completed text start from it.
    ''' </summary>
    Private _typedText As String = ""
    ''' <summary>
    ''' Set by Backspace in TBox_KeyDown so that the search triggered by the deletion does not
    ''' complete the name again, which would undo the deletion; cleared by UserTextChanged and
    ''' TBox_KeyUp.
    ''' </summary>
    Private _isBackSpace As Boolean = False
    Private Shared ReadOnly RowFont As New Font("Segoe UI", 9, FontStyle.Regular)
    Private _IsGroupSearch As Boolean

    <Category("Appearance")>
    Public Property IsGroupSearch As Boolean
        Get
            Return _IsGroupSearch
        End Get
        Set(value As Boolean)
            _IsGroupSearch = value
        End Set
    End Property

    Private _showCloseIcon As Boolean

    <Category("Appearance")>
    Public Property ShowCloseIcon As Boolean
        Get
            Return _showCloseIcon
        End Get
        Set(value As Boolean)
            _showCloseIcon = value
        End Set
    End Property

    Private _showSearchIcon As Boolean

    <Category("Appearance")>
    Public Property ShowSearchIcon As Boolean
        Get
            Return _showSearchIcon
        End Get
        Set(value As Boolean)
            _showSearchIcon = value
        End Set
    End Property

    ''' <summary>
    ''' Drops the pick without raising UserRemoved or groupRemoved, unlike RemoveUserBox, so the
    ''' owner can sync a removal it made itself without getting an echo back.
    ''' </summary>
    Public Sub NotifyUserRemoved(displayName As String)
        RemoveSelectedUser(displayName)
    End Sub

    Public ReadOnly Property SearchUserList As List(Of SearchUser)
        Get
            Return _searchUserList
        End Get
    End Property

    Public Sub AddUserBox(displayName As String, Optional userKey As String = "", Optional isGroup As Boolean = False,
                          Optional isCustomGroup As Boolean = False, Optional role As String = "",
                          Optional canDelete As Boolean = True, Optional isChatRoom As Boolean = False)
        Try
            ' Duplicates are detected by display name only; a second add of the same name does
            ' nothing and raises no event.
            If CheckSelectedUserExists(displayName) Then Return

            ' canDelete is not stored with the pick; it only reaches the event arguments.
            AddSelectedUser(displayName, userKey, isGroup, isCustomGroup, role, isChatRoom)

            ' The event is chosen by the control's mode, not by the isGroup argument.
            If IsGroupSearch Then
                RaiseEvent groupAdded(Me, New UserEventArgs(displayName, userKey, isGroup, isCustomGroup, isChatRoom,
                                                            role, canDelete))
            Else
                RaiseEvent UserAdded(Me, New UserEventArgs(displayName, userKey, isGroup, isCustomGroup, isChatRoom,
                                                           role, canDelete))


            End If
            ' Focus returns to the box so typing can continue after a pick from the grid.
            TBox.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub LoadUsers()
        Try
            Dim currentUser As UserInfo = UserServices.GetCurrentUser

            ' Clearing first means that if a service call throws, the list is left empty or partly
            ' filled, and the exception is only logged.
            _searchUserList.Clear()
            ' Keeps the signed-in user out of their own search results.
            _filterUsers.Add(currentUser.UserId)

            If IsGroupSearch = False Then
                Dim listUsers As List(Of UserInfo) = UserServices.GetUserList
                ' User mode drops filtered ids and users flagged IsFilterUser, and it copies Rank,
                ' which UserTextChanged sorts on.
                _searchUserList.AddRange(listUsers.Where(Function(u) _filterUsers.Contains(u.UserId) = False AndAlso u.IsFilterUser = False).Select(Function(u) New SearchUser With {
                                                                                                      .UserId = u.UserId,
                                                                                                      .Name = u.Name,
                                                                                                      .UserKey = u.Key,
                                                                                                      .IsGroup = False,
                                                                                                      .Rank = u.Rank
                                                                                                      }).ToList)
            Else
                Dim listGroups As List(Of GroupInfo) = UserServices.GetGroupList
                ' Group mode drops names in _filterGroups and the six fixed names listed here.
                ' Each group gets UserId 0 and UserKey "G" and keeps its Rank default.
                _searchUserList.AddRange(listGroups.Where(Function(g) _filterGroups.Contains(g.Groupname) = False AndAlso
                                                                                          g.Groupname.Equals("Offline Users") = False AndAlso
                                                                                          g.Groupname.Equals("Offline UsersF") = False AndAlso
                                                                                          g.Groupname.Equals("Online UsersF") = False AndAlso
                                                                                          g.Groupname.Equals("Online Users") = False AndAlso
                                                                                          g.Groupname.Equals("Chat Rooms") = False AndAlso
                                                                                          g.Groupname.Equals("Chat RoomsF") = False).Select(Function(g) New SearchUser With {
                                                                                                     .UserId = 0,
                                                                                                     .Name = If(ShowUsersCountInGroup, (g.Groupname & " (" & g.UsersCount & ")"), g.Groupname),
                                                                                                     .OriginalName = g.Groupname,
                                                                                                     .UserKey = "G",
                                                                                                     .IsGroup = True
                                                                                                     }).ToList)


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUserBox(displayName As String)
        Try
            ' Removing a name that is not selected is a no-op and raises no event.
            If CheckSelectedUserExists(displayName) = False Then Return

            RemoveSelectedUser(displayName)

            If IsGroupSearch Then
                RaiseEvent groupRemoved(Me, displayName)

            Else
                RaiseEvent UserRemoved(Me, displayName)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function CheckSelectedUserExists(displayName As String) As Boolean
        ' Matches on display name alone, so two entries with the same name count as one pick.
        Return SelectedUsers.Any(Function(s) s.Name = displayName)
    End Function

    Private Sub SelectUser()
        Try

            ' Nothing is highlighted, for example when the grid was never filled, so there is
            ' nothing to pick.
            If dgvUsers.CurrentRow Is Nothing Then Return

            ' Column 0 holds the displayed name; in group mode with counts this is the "Name (n)"
            ' form, and that is what gets stored as the pick.
            Dim cellData As DataGridViewCell = dgvUsers(0, dgvUsers.CurrentRow.Index)

            ' Re-picking an existing entry just resets the box and hides the grid, without raising
            ' an event.
            If CheckSelectedUserExists(cellData.Value) Then
                TBox.Clear()
                dgvUsers.Visible = False

                TBox.Focus()
                Return
            End If

            If dgvUsers.RowCount = 0 Then Return
            Dim col As PlainTextAndImageCell = CType(cellData, PlainTextAndImageCell)
            ' Tag carries the UserKey that UserTextChanged stored on the cell. Every pick made
            ' here gets role "M" and the default canDelete.
            AddUserBox(cellData.Value, cellData.Tag?.ToString, col.IsGroup, col.IsCustomGroup, "M",,col.IsChatRoom)

            ' Rows are cleared before the text, so the search that follows TBox.Clear finds empty
            ' text and only hides the grid.
            dgvUsers.Rows.Clear()
            TBox.Clear()
            TBox.Focus()
            dgvUsers.Visible = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps typing working while the grid holds focus. Letters and Backspace edit the box
    ''' directly, which fires TextChanged and refreshes the list; every exception here is swallowed.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    dgvUsers.Visible = False
                    TBox.Text = String.Empty
                    TBox.Focus()
                Case Keys.Enter, Keys.Tab, Keys.Space
                    SelectUser()
                    e.SuppressKeyPress = True
                Case Keys.Up
                    ' With two rows or fewer the key is not suppressed, so the grid's own arrow
                    ' handling moves the highlight.
                    If dgvUsers.Rows.Count <= 2 Then
                        Return
                    Else
                        If dgvUsers.CurrentRow.Index - 1 > -1 Then
                            Dim uCell As PlainTextAndImageCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex - 1)
                            uCell.Selected = True
                            dgvUsers.Focus()
                        End If
                    End If
                    e.SuppressKeyPress = True
                Case Keys.A To Keys.Z
                    ' The key code is the uppercase letter, so pressing A gives ChrW(65) "A",
                    ' which is lowered to "a" and appended at the end of the text wherever the
                    ' caret was.
                    TBox.Text += Char.ToLower(ChrW(e.KeyCode))
                    TBox.Focus()
                    TBox.Select(TBox.Text.Length, 0)

                Case Keys.Back
                    If String.IsNullOrEmpty(TBox.Text) Then
                        ' On empty text, Backspace removes the most recent pick, the same as in
                        ' the box itself.
                        UserRemovedOnBackSpace()
                        e.SuppressKeyPress = True

                    Else
                        ' Removes the last character, for example "john" becomes "joh", and puts
                        ' the caret back at the end.
                        TBox.Text = TBox.Text.Substring(0, TBox.Text.Length - 1)
                        TBox.Select(TBox.Text.Length, 0)

                        e.SuppressKeyPress = True
                    End If

                Case Keys.Down
                    If dgvUsers.Rows.Count <= 2 Then
                        Return
                    Else
                        If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                            Dim uCell As PlainTextAndImageCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1)
                            uCell.Selected = True
                            dgvUsers.Focus()
                        End If
                    End If
                    e.SuppressKeyPress = True
            End Select



        Catch ex As Exception



        End Try
    End Sub

    Private Sub dgvUsers_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) _
        Handles dgvUsers.CellMouseClick
        ' A click picks the clicked row, since the click has already made it the current row.
        SelectUser()
    End Sub

    Private Sub UserRemovedOnBackSpace()
        If SelectedUsers.Count = 0 Then Return
        ' The last entry is the most recent pick. Going through RemoveUserBox raises the matching
        ' removal event.
        Dim u As SearchUser = SelectedUsers(SelectedUsers.Count - 1)
        RemoveUserBox(u.Name)
    End Sub

    Private Sub AddSelectedUser(displayName As String, userKey As String, isGroup As Boolean, isCustomGroup As Boolean,
                                role As String, Optional isChatRoom As Boolean = False)
        SelectedUsers.Add(New SearchUser With {
                              .UserKey = userKey,
                              .Name = displayName,
                              .IsGroup = isGroup,
                              .IsCustomGroup = isCustomGroup,
                              .Role = role,
                              .IsChatRoom = isChatRoom
                              })
    End Sub


    Private Sub RemoveSelectedUser(displayName As String)
        ' Removes only the first entry with that name; a missing name is ignored.
        Dim u As SearchUser = SelectedUsers.FirstOrDefault(Function(s) s.Name = displayName)
        If u IsNot Nothing Then SelectedUsers.Remove(u)
    End Sub

    Private Sub ToggleCloseIcon(val As Boolean)
        ' Does nothing unless ShowCloseIcon is on, so a hidden icon is never shown.
        If _showCloseIcon Then lblClose.Visible = val
    End Sub

    Private Sub FlatTextBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' TBox is put inside TPanel so that the rounded panel drawn in TPanel_Paint frames it.
        TBox.Parent = TPanel

        ' The grid column must exist before any search runs; UserTextChanged returns early while
        ' ColumnCount is 0.
        InitializeGrid()
        LoadUsers()


        Dim parentForm As Form = Me.FindForm()

        If parentForm IsNot Nothing Then
            ' The grid is moved onto the form so it can hang below this control and overlap its
            ' siblings instead of being clipped by this control's bounds. If there is no form yet,
            ' it stays where the designer put it.
            parentForm.Controls.Add(dgvUsers)
            dgvUsers.BringToFront()
        End If


        If _showSearchIcon Then
            lblSearch.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Places the grid under the control and sizes it to at most five rows; longer lists scroll.
    ''' </summary>
    Private Sub PositionDropDown(rowHeight As Integer)
        Dim parentForm As Form = Me.FindForm()
        If parentForm IsNot Nothing Then
            ' Converts the control's bottom-left corner from screen to form coordinates. For
            ' example, a control at screen (300, 400) with height 30, in a form whose client
            ' origin is at screen (100, 150), gives (200, 280), and the grid goes at (200, 282).
            Dim controlLocationInForm As Point = parentForm.PointToClient(Me.PointToScreen(New Point(0, Me.Height)))
            dgvUsers.Location = New Point(controlLocationInForm.X, controlLocationInForm.Y + 2)
            dgvUsers.Width = Me.Width
            ' For example, 12 rows of 25 pixels give 125 pixels, and 3 rows give 75.
            dgvUsers.Height = Math.Min(dgvUsers.RowCount, 5) * rowHeight
            dgvUsers.RowTemplate.Height = 10 'Rowheight
            dgvUsers.BringToFront()
        End If
    End Sub

    Private Sub TBox_GotFocus(sender As Object, e As EventArgs) Handles TBox.GotFocus

        If Not String.IsNullOrEmpty(WaterMarkText) Then
            ' The watermark is plain text in the box, so focus clears it only while the text still
            ' equals it in gray. Gray text turns black for typing.
            If TBox.ForeColor = Color.Gray AndAlso TBox.Text.Equals(WaterMarkText) Then
                TBox.Text = String.Empty
                TBox.ForeColor = Color.Black

                Return
            End If

            ' Text that differs from the watermark but is still gray is kept and only turned
            ' black.
            If TBox.ForeColor = Color.Gray Then TBox.ForeColor = Color.Black
        End If


    End Sub

    Private Sub TBox_LostFocus(sender As Object, e As EventArgs) Handles TBox.LostFocus
        ' The watermark comes back only when the box is left empty, and the close icon is hidden
        ' with it.
        If Not String.IsNullOrEmpty(WaterMarkText) AndAlso String.IsNullOrEmpty(TBox.Text) Then
            TBox.Text = WaterMarkText
            TBox.ForeColor = Color.Gray
            ToggleCloseIcon(False)
        End If
    End Sub

    ''' <summary>
    ''' The control itself is transparent, so the first non-transparent color up the parent chain is
    ''' used, falling back to SystemColors.Control when there is none.
    ''' </summary>
    Private Function ResolveParentBackColor() As Color
        Dim ctrl As Control = Parent
        Do While ctrl IsNot Nothing
            If ctrl.BackColor <> Color.Transparent Then
                Return ctrl.BackColor
            End If
            ctrl = ctrl.Parent
        Loop
        Return SystemColors.Control
    End Function

    Private Sub TPanel_Paint(sender As Object, e As PaintEventArgs) Handles TPanel.Paint
        Dim ctrl As Panel = CType(sender, Panel)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias


        ' Fills the whole panel with the surrounding color first, so the corners outside the
        ' rounded shape blend in.
        g.Clear(ResolveParentBackColor())


        Dim rect As Rectangle = ctrl.ClientRectangle
        ' One pixel is taken off so the right and bottom edges of the 1-pixel border fall inside
        ' the client area.
        rect.Width -= 1
        rect.Height -= 1

        'Curve size
        Dim curve As Integer = 5

        Using path As New Drawing2D.GraphicsPath()
            path.StartFigure()
            ' curve is the arc's diameter: each corner is a quarter of a 5 by 5 ellipse. Arcs
            ' starting at 180, 270, 0 and 90 degrees trace the top-left, top-right, bottom-right
            ' and bottom-left corners, and CloseFigure joins the edges between them.
            path.AddArc(rect.X, rect.Y, curve, curve, 180, 90)
            path.AddArc(rect.Right - curve, rect.Y, curve, curve, 270, 90)
            path.AddArc(rect.Right - curve, rect.Bottom - curve, curve, curve, 0, 90)
            path.AddArc(rect.X, rect.Bottom - curve, curve, curve, 90, 90)
            path.CloseFigure()

            Using brush As New SolidBrush(Color.White)
                g.FillPath(brush, path)
            End Using

            Using pen As New Pen(Color.LightGray, 1.0F)
                g.DrawPath(pen, path)
            End Using
        End Using
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        ' Clearing the text fires TextChanged, which empties and hides the grid.
        TBox.Text = String.Empty
        ToggleCloseIcon(False)
    End Sub

    ''' <summary>
    ''' Handles keys typed in the box itself. Any exception here is swallowed without logging.
    ''' </summary>
    Private Sub TBox_KeyDown(sender As Object, e As KeyEventArgs) Handles TBox.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    dgvUsers.Visible = False
                    TBox.Text = String.Empty
                    TBox.Focus()
                    e.SuppressKeyPress = True
                ' Each of these keys picks the highlighted row, and the key press is suppressed so
                ' no character is inserted.
                Case Keys.Tab, Keys.Enter, Keys.Space
                    SelectUser()
                    e.SuppressKeyPress = True
                Case Keys.Back
                    If TBox.SelectionLength > 0 Then
                        TBox.SelectionStart = TBox.SelectionStart
                        TBox.SelectionLength = 0
                    End If

                    ' Set before the box applies the deletion, so the TextChanged that follows
                    ' sees it and skips completion.
                    _isBackSpace = True
                Case Keys.Down
                    ' Down moves focus into the grid, onto the row below the current one, only
                    ' when the grid is visible with at least two rows.
                    If Not dgvUsers.Visible Then Return
                    If dgvUsers.Rows.Count < 2 Then Return

                    Dim uCell As PlainTextAndImageCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1)
                    uCell.Selected = True
                    dgvUsers.Focus()
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Arrow keys and Backspace leave the list as it is, so the highlighted row is kept. Any other
    ''' key rebuilds the list from the text last seen by TBox_TextChanged.
    ''' </summary>
    Private Sub TBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TBox.KeyUp
        Select Case e.KeyCode
            Case Keys.Left
            Case Keys.Up
            Case Keys.Right
            Case Keys.Down
            Case Keys.Back
                ' TextChanged has already refreshed the list for this Backspace.
                _isBackSpace = False
            Case Else

                UserTextChanged()
        End Select
    End Sub


    Private Sub InitializeGrid()
        Try
            ' A single read-only column at index 0; every dgvUsers(0, i) access in this class
            ' relies on it.
            Dim dataColumn1 As New TextAndImageColumn(TextAndImageType.TextOnly)
            dataColumn1.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dataColumn1.ReadOnly = True
            dataColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill


            dgvUsers.SuspendLayout()

            dgvUsers.Columns.Insert(0, dataColumn1)
            dgvUsers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

            dgvUsers.BorderStyle = BorderStyle.Fixed3D
            dgvUsers.GridColor = ColorTranslator.FromHtml("#D3D3D3")

            ' A starting size only; PositionDropDown resets the width and height on each search.
            dgvUsers.Size = New Size(200, 90)
            dgvUsers.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from _typedText and completes the first match inline. It is called on each
    ''' edit and on most key releases.
    ''' </summary>
    Private Sub UserTextChanged()
        Try
            If _isAutoCompleting Then Return
            Dim typedText As String = Trim(_typedText)
            ' Only the part after the last ";" is searched: "Ann; bo " trims to "Ann; bo" and then
            ' to "bo".
            If typedText.IndexOf(";") > -1 Then typedText = Trim(typedText.Substring(typedText.LastIndexOf(";") + 1))

            If String.IsNullOrEmpty(typedText) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Return
            End If

            If dgvUsers.ColumnCount = 0 Then Return

            'Allow for names in middle of string when pressing space in textbox
            Dim retypedText As String = " " & UCase(typedText)
            ' Already picked names are left out, ignoring case.
            Dim selectedUserNames = New HashSet(Of String)(SelectedUsers.Select(Function(u) u.Name),
                                                           StringComparer.OrdinalIgnoreCase)

            ' Matches are names starting with the typed text or containing it at a word start,
            ' ordered by Rank from highest and capped at 50.
            Dim listUsers As List(Of SearchUser) = _searchUserList.Where(Function(c) _
                                                                             (c.Name.StartsWith(typedText,
                                                                                                StringComparison.
                                                                                                    OrdinalIgnoreCase) OrElse
                                                                              UCase(c.Name).Contains(retypedText)) AndAlso
                                                                             Not selectedUserNames.Contains(c.Name)).
                                                                         OrderByDescending(Function(c) c.Rank).Select(
                                                                             Function(c) c).Take(50).ToList

            'populate the user list 
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            Dim i As Integer = 0
            Dim height As Integer = 25
            For Each user As SearchUser In listUsers
                dgvUsers.Rows.Add(user.Name)
                ' Rows are 25 pixels high; the same value is passed to PositionDropDown.
                dgvUsers.Rows(i).Height = height
                dgvUsers(0, i).ReadOnly = True
                dgvUsers(0, i).Style.Font = RowFont
                dgvUsers(0, i).Style.Padding = New Padding(2, 0, 0, 0)

                Dim col As PlainTextAndImageCell = CType(dgvUsers(0, i), PlainTextAndImageCell)
                ' The cell Tag holds the UserKey that SelectUser reads back.
                col.Tag = user.UserKey

                If IsGroupSearch = False Then
                    col.IsGroup = False

                    ' One user lookup per row, so the shown status is current at the time of the
                    ' search.
                    Dim dbUser As UserInfo = UserServices.GetUser(user.UserId)

                    ' A user counts as offline when Offline, or when MobileOnline while
                    ' IsMobileStatusOnline is False. Offline photos are faded to 0.7 opacity
                    ' before the circle crop, and Offline is stored as the status so
                    ' RenderCellText grays the name.
                    Dim offline As Boolean = (dbUser.UserStatus = UserStatus.Offline OrElse
                                     (dbUser.UserStatus = UserStatus.MobileOnline AndAlso
                                      UserServices.IsMobileStatusOnline = False))

                    Dim photoImage = UserServices.GetUserPhoto(dbUser, "")

                    col.Image = Modcommon.CropToCircle(If(offline, Modcommon.ChangeOpacity(photoImage, 0.7F), photoImage), 21)

                    col.Status = If(offline, UserStatus.Offline, dbUser.UserStatus)
                Else
                    CType(dgvUsers(0, i), PlainTextAndImageCell).Tag = user.UserKey
                    CType(dgvUsers(0, i), PlainTextAndImageCell).Image = My.Resources.gcc
                    CType(dgvUsers(0, i), PlainTextAndImageCell).IsGroup = user.IsGroup
                    CType(dgvUsers(0, i), PlainTextAndImageCell).IsCustomGroup = user.IsCustomGroup
                End If

                i += 1
            Next

            ' The grid is shown only with rows, and only positioned and given a highlighted first
            ' row while the box has focus.
            dgvUsers.Visible = dgvUsers.RowCount > 0

            If dgvUsers.RowCount > 0 AndAlso TBox.Focused Then
                dgvUsers(0, 0).Selected = True
                PositionDropDown(height)
            End If

            'Auto-complete first match while preserving the typed casing
            If _isBackSpace = False AndAlso listUsers.Count > 0 Then
                Dim firstName As String = listUsers(0).Name
                If firstName.StartsWith(typedText, StringComparison.OrdinalIgnoreCase) Then
                    Dim suggestion As String = firstName.Substring(typedText.Length)
                    If Not String.IsNullOrEmpty(suggestion) Then
                        ' Names typed before the last ";" are kept in front of the completed one.
                        Dim prefix As String = RTrim(_typedText).Substring(0, RTrim(_typedText).Length - typedText.Length)
                        _isAutoCompleting = True
                        ' The handler is detached and the flag raised so that writing the text
                        ' does not restart the search or overwrite _typedText.
                        RemoveHandler TBox.TextChanged, AddressOf TBox_TextChanged
                        TBox.Text = prefix & typedText & suggestion
                        TBox.SelectionStart = prefix.Length + typedText.Length
                        TBox.SelectionLength = suggestion.Length
                        AddHandler TBox.TextChanged, AddressOf TBox_TextChanged
                        _isAutoCompleting = False
                    End If
                End If
            End If
            ' Cleared here so the next typed character completes again.
            _isBackSpace = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) _
        Handles dgvUsers.CellPainting
        ' Paints everything except the content foreground; RenderCellText then draws the image and
        ' the name, and Handled stops the default painting.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or
                              DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or
                              DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvUsers)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws each row's 18 by 18 image at (2, 2) and its name at (30, 4) within the cell. The name
    ''' is white when selected, gray when the row's status is Offline, and black otherwise; errors
    ''' are logged.
    ''' </summary>
    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try
            Dim length = e.FormattedValue.ToString().Length
            Dim top = 4
            Dim point = New Point(e.CellBounds.X + 30, e.CellBounds.Y + top)

            Dim normalFont As Font = RowFont
            Dim fontSize = TextRenderer.MeasureText(dgv(e.ColumnIndex, e.RowIndex).Value, normalFont)

            'Display user image for every
            e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image,
                                 e.CellBounds.X + 2, e.CellBounds.Y + 2, 18, 18)
            'Display name
            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(),
                                      normalFont, point, Color.White)
            ElseIf CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Status = UserStatus.Offline Then
                'Name

                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(),
                                      normalFont, point, Color.Gray)
            Else
                'Name

                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(),
                                      normalFont, point, Color.Black)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TPanel_Resize(sender As Object, e As EventArgs) Handles TPanel.Resize
        ' Repaints so the rounded border follows the new size.
        TPanel.Invalidate()
    End Sub

    Private Sub TPanel_VisibleChanged(sender As Object, e As EventArgs) Handles TPanel.VisibleChanged
        ' Repaints when the panel is shown again, so the border is redrawn.
        TPanel.Invalidate()
    End Sub

    Private Sub TBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.TextChanged
        ' Changes made by completion are ignored, so _typedText keeps only what the user typed.
        If _isAutoCompleting Then Return
        _typedText = TBox.Text
        UserTextChanged()
    End Sub
End Class
