' A type-ahead dropdown that lists matching users and chat rooms under a text box and writes the
' chosen name back into it. Init builds the grid column and hooks the text box's TextChanged and
' KeyDown events, then loads the searchable list once. Each text change filters that list and
' refills the grid, and keys in either the text box or the grid move the selection. Enter, Space
' or a click ends in SetSelectedValue, which hides the list, writes the name and raises
' DropDownSelectedValue. The _isEscaped flag is shared by these paths and stops a new search until
' the text is cleared.
Imports System.Text.RegularExpressions
Imports OM.Common

Public Class UserSearchListDropdown


    Public Event DropDownSelectedValue(ByVal name As String)

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The numeric values that SearchType is compared against when a search is filtered.
    ''' </summary>
    Public Enum SearchUserType
        All = 0
        ExcludeChatroom = 1
        SameDepartmentOnly = 2
    End Enum

    ''' <summary>What the designer sets SearchType to: a search of names (all users and rooms).</summary>
    Public Enum SearchTypeEnum
        ''' <summary>
        ''' Each value here and in UserSearchTypeFilter equals a SearchUserType value, so either
        ''' enum can be assigned to the Int16 SearchType and still match the Select Case in
        ''' TextBoxTextChanged.
        ''' </summary>
        Name = SearchUserType.All
    End Enum

    ''' <summary>The view log's choice: any user, or (a manager's central log) the own department only.</summary>
    Public Enum UserSearchTypeFilter
        All = SearchUserType.All
        PrivateLogOnly = SearchUserType.SameDepartmentOnly
    End Enum

    ''' <summary>The list's background for the current theme (the dark theme's list colour, else white).</summary>
    Public Sub ApplyTheme()
        Try
            Dim back As Color = If(Template.IS_DARK_THEME, Template.LEFT_BG_COLOR, Color.White)
            Me.BackColor = back
            dgvUsers.BackgroundColor = back
            ' Giving the grid lines the background colour makes the borders between rows
            ' invisible.
            dgvUsers.GridColor = back
            dgvUsers.DefaultCellStyle.BackColor = back
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filled only by LoadPersons, which Init calls, so searches run over a snapshot taken when
    ''' Init runs.
    ''' </summary>
    Dim _searchPersons As New List(Of SearchPerson)
    ''' <summary>
    ''' Set when a value is chosen or Escape is pressed in the text box, and it blocks searching
    ''' until the text becomes empty or equals the watermark.
    ''' </summary>
    Dim _isEscaped As Boolean
    ''' <summary>
    ''' Lets a caller change the text box text without starting a search.
    ''' </summary>
    Public IsPauseTextChange As Boolean

    ''' <summary>
    ''' Read through its backing field _searchType when a search is filtered; 0 or any unlisted
    ''' value searches everyone, rooms included.
    ''' </summary>
    Public Property SearchType As Int16


    <System.ComponentModel.Category("Appearance")>
    Public Property ParentControl As Control

    <System.ComponentModel.Category("Appearance")>
    Public Property CustomWidth As Int16

    <System.ComponentModel.Category("Appearance")>
    Public Property CustomTop As Int16

    <System.ComponentModel.Category("Appearance")>
    Public Property CustomLeft As Int16

    <System.ComponentModel.Category("Appearance")>
    Public Property AppendAt As Boolean


    ''' <summary>
    ''' Call this after ParentControl and the Custom* layout properties are set, because it reads
    ''' their backing fields.
    ''' </summary>
    Public Sub Init()
        Try

            Dim column As New TextAndImageColumn(TextAndImageType.Image)
            column.Image = My.Resources.Resources.user_online_new
            column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            column.ReadOnly = True
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            dgvUsers.SuspendLayout()

            ' The column goes in at index 0, and every later cell access uses column 0.
            dgvUsers.Columns.Insert(0, column)
            dgvUsers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            dgvUsers.BorderStyle = BorderStyle.Fixed3D
            dgvUsers.ResumeLayout()


            If _parentControl IsNot Nothing Then
                ' Sizes the dropdown to CustomWidth by a fixed height of 90 and places it at
                ' CustomLeft, CustomTop.
                Me.Size = New System.Drawing.Size(_customWidth, 90)
                Me.Location = New Point(_customLeft, _customTop)
                Me.BringToFront()

                ' Text box events are hooked only when a parent control is given, so without one
                ' the dropdown never searches by itself.
                AddHanderls(GetTextBox())
            End If

            LoadPersons()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the exact runtime type, so a subclass of either type falls through and the function
    ''' returns Nothing.
    ''' </summary>
    Private Function GetTextBox() As TextBox
        Try
            Dim controlType As Type = _parentControl.[GetType]()

            If controlType = GetType(TextBox) Then
                Return DirectCast(ParentControl, TextBox)
            ElseIf controlType = GetType(FlatTextBox) Then
                Return DirectCast(ParentControl, FlatTextBox).TBox
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Typing and key presses in the text box are routed to this control from now on.
    ''' </summary>
    Private Sub AddHanderls(ByVal tBox As TextBox)
        Try
            AddHandler tBox.TextChanged, AddressOf TextBoxTextChanged
            AddHandler tBox.KeyDown, AddressOf txtUsers_KeyDown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes handler
    ''' </summary>
    Public Sub RemoveHanderls(ByVal tBox As TextBox)
        Try
            RemoveHandler tBox.TextChanged, AddressOf TextBoxTextChanged
            RemoveHandler tBox.KeyDown, AddressOf txtUsers_KeyDown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the text box again through GetTextBox, so ParentControl must still be the control
    ''' that Init used.
    ''' </summary>
    Public Sub RemoveHanderls()
        Try
            If _parentControl Is Nothing Then Return
            RemoveHanderls(GetTextBox)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadPersons()
        Try
            Dim rooms As New List(Of OM.OMDB.DTO.ChatRoom)
            rooms = Modcommon.OMDB.GetChatRooms()

            For Each uInfo As OM.User.UserInfo In OM.User.UserServices.GetUserList()
                ' Users without a name or key are skipped, so every user entry can be shown and
                ' looked up.
                If uInfo IsNot Nothing AndAlso
                     Not String.IsNullOrEmpty(uInfo.Name) AndAlso
                     Not String.IsNullOrEmpty(uInfo.Key) Then
                    _searchPersons.Add(New SearchPerson With {.Name = uInfo.Name, .Key = uInfo.Key, .Rank = uInfo.Rank, .DepartmentName = uInfo.Groupname})
                End If
            Next

            For Each group In rooms
                ' Rooms keep the default Rank and have no DepartmentName, and IsChatRoom lets the
                ' filters drop them.
                _searchPersons.Add(New SearchPerson With {.Name = group.GetRoomName,
                                                        .Key = group.GetRoomKey,
                                                        .IsChatRoom = True})
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get the currently selected value
    ''' </summary>
    Public Function GetCurrentPerson() As SearchPerson
        Try
            Dim p As New SearchPerson

            If dgvUsers.CurrentRow IsNot Nothing Then
                p.Name = dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value.ToString
                ' The cell Tag holds the key stored when the row was filled in TextBoxTextChanged.
                p.Key = dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Tag.ToString
            End If

            Return p
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Compares names without regard to case and returns the first match, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function GetSearchPerson(ByVal searchValue As String) As SearchPerson
        Try
            Return (From sp As SearchPerson In _searchPersons Where sp.Name.ToLower.Equals(searchValue.ToLower, StringComparison.OrdinalIgnoreCase) _
                    Select sp).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub dgvUsers_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dgvUsers.KeyPress
        Try
            Dim tBox As TextBox

            'IGNORE CONTROL CHARACTERS
            If Not Char.IsControl(e.KeyChar) Then
                tBox = GetTextBox()
                tBox.Text = e.KeyChar
                FocusTextBox(tBox)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle arrows keys, Enter, space keys pressed in datagridview
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode

                Case Keys.Up
                    ' With two rows or fewer, Up does nothing and the key is not suppressed.
                    If dgvUsers.Rows.Count <= 2 Then Return

                    If dgvUsers.CurrentRow.Index - 1 > -1 Then
                        dgvUsers.CurrentCell = dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex - 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True

                Case Keys.Down
                    If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                        dgvUsers.CurrentCell = dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True

                Case Keys.Enter, Keys.Space
                    SetSelectedValue(dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value)
                    e.SuppressKeyPress = True

                ' Escape here hides the list but leaves _isEscaped unchanged, so the next edit
                ' searches again.
                Case Keys.Escape
                    HideMe()
                    e.SuppressKeyPress = True
                    FocusTextBox(GetTextBox)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_Click(sender As Object, e As EventArgs) Handles dgvUsers.Click
        Try
            SetSelectedValue(dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        Try
            ' Paints background, borders and selection but not content, and RenderCellText then
            ' draws the icon and text; Handled stops the default paint from drawing over them.
            e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
            RenderCellText(e, dgvUsers)
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try
            Dim textLength As Integer = e.FormattedValue.ToString.Length, position As New Point(e.CellBounds.X + 30, e.CellBounds.Y + 9)

            Using font As New Font("Segoe UI", 9, FontStyle.Regular)
                Dim size As System.Drawing.Size = TextRenderer.MeasureText(dgv.Item(e.ColumnIndex, e.RowIndex).Value, font)

                ' Rows whose key contains "conference" get a smaller 18×18 icon set 8 pixels down,
                ' and all others a 24×24 icon at 2 pixels.
                If dgv.Item(0, e.RowIndex).Tag.contains("conference") Then
                    e.Graphics.DrawImage(DirectCast(dgv.Item(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 8, 18, 18)
                Else
                    e.Graphics.DrawImage(DirectCast(dgv.Item(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 2, 24, 24)
                End If

                ' The text starts 30 pixels in, clear of the icon, and is white on a selected row
                ' for contrast.
                If dgv.Item(e.ColumnIndex, e.RowIndex).Selected Then
                    TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString, font, position, Color.White)
                Else
                    TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString, font, position, Color.Black)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set the select value
    ''' </summary>
    Private Sub SetSelectedValue(ByVal name As String)
        Try
            ' The flag goes up before the text is written, so the TextChanged raised by that write
            ' stops before searching and the list stays closed.
            _isEscaped = True
            HideMe()

            Dim tBox As TextBox = GetTextBox()
            tBox.Text = name

            If _appendAt Then
                ' Adds the @ prefix that TextBoxTextChanged strips again, so the selected text
                ' still works as a search.
                AppendAtToName()
            End If

            FocusTextBox(tBox)


            ' Listeners receive the plain name, without any @ prefix or parentheses.
            RaiseEvent DropDownSelectedValue(name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hide control
    ''' </summary>
    Public Sub HideMe()
        Try
            ' Clearing the rows leaves no current cell, so txtUsers_KeyDown ignores keys while the
            ' list is hidden.
            dgvUsers.Rows.Clear()
            Me.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TextBoxTextChanged(sender As Object, e As EventArgs)
        Try
            If IsPauseTextChange Then Exit Sub

            Dim tBox As TextBox = DirectCast(sender, TextBox), idx As Integer = 0, searchText As String, waterMarkText As String
            searchText = Trim(tBox.Text)

            If sender.GetType.Equals(GetType(FlatTextBox)) Then
                waterMarkText = DirectCast(sender, FlatTextBox).WaterMarkText
            End If

            If searchText.StartsWith("@") Then
                ' Strips the @ and an optional opening parenthesis. For "@(Sales Team)", ".*"
                ' backtracks so that "[^)]" takes the final "m", giving "Sales Team" with the ")"
                ' left out. At least one character must follow the @ for the match to succeed.
                Dim m1 As Match = Regex.Match(searchText, "^@[(]?(?<value>.*[^)])", RegexOptions.IgnoreCase)
                If m1.Success Then
                    searchText = m1.Groups("value").Value.Trim
                End If
            End If

            ' Empty text, or text equal to the watermark, closes the list and clears _isEscaped,
            ' the only place that flag is reset.
            If String.IsNullOrEmpty(searchText) OrElse searchText = waterMarkText Then
                _isEscaped = False
                HideMe()
                Exit Sub
            End If

            ' An empty column count means Init has not run yet.
            If _isEscaped OrElse dgvUsers.ColumnCount = 0 Then Exit Sub

            ' The leading space matches the start of a later word: "TEAM" becomes " TEAM", which
            ' is found inside "SALES TEAM".
            Dim SearchQuery As String = " " & UCase(searchText)
            Dim searchResult As IEnumerable(Of SearchPerson)

            Select Case _searchType
                Case SearchUserType.ExcludeChatroom
                    searchResult = From p In _searchPersons Where Not p.IsChatRoom Select p

                Case SearchUserType.SameDepartmentOnly
                    If Modcommon.CUSTOM_DEPARTMENTS.Length > 0 Then
                        ' A non-empty CUSTOM_DEPARTMENTS list replaces the client's own group as
                        ' the set of allowed departments.
                        searchResult = From p In _searchPersons Where Not p.IsChatRoom AndAlso Modcommon.CUSTOM_DEPARTMENTS.Contains(p.DepartmentName) Select p
                    Else
                        searchResult = From p In _searchPersons Where Not p.IsChatRoom AndAlso p.DepartmentName = ExClient.Client().Groupname Select p
                    End If

                Case Else
                    searchResult = From p In _searchPersons Select p
            End Select

            ' A name matches if it starts with the text or any later word does. At most 50 matches
            ' are kept, highest Rank first.
            searchResult = (From p In searchResult Where (p.Name.StartsWith(UCase(searchText), StringComparison.OrdinalIgnoreCase) OrElse
                                UCase(p.Name).Contains(SearchQuery)) Select p).OrderByDescending(Function(c) c.Rank).Take(50)


            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' idx starts at 0 after the clear and follows the index of each row as it is added.
            idx = dgvUsers.RowCount

            For Each person As SearchPerson In searchResult
                dgvUsers.Rows.Add(person.Name)
                Dim font As New Font("Segoe UI", 11, FontStyle.Regular)
                dgvUsers.Rows(idx).Height = 30
                dgvUsers.Item(0, idx).[ReadOnly] = True
                dgvUsers.Item(0, idx).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers.Item(0, idx).Style.Font = font
                ' The key is kept in the Tag so that GetCurrentPerson and RenderCellText can read
                ' it back.
                DirectCast(dgvUsers.Item(0, idx), PlainTextAndImageCell).Tag = person.Key

                If person.Key.Contains("conference") Then
                    DirectCast(dgvUsers.Item(0, idx), PlainTextAndImageCell).Image = My.Resources.hash
                Else
                    Dim user As LUser = UserCollection.GetUser(Modcommon.UserID(person.Key))

                    ' Other keys are resolved to a user, whose photo is cropped to a 21-pixel
                    ' circle.
                    DirectCast(dgvUsers.Item(0, idx), PlainTextAndImageCell).Image = OM.Common.Modcommon.CropToCircle(Modcommon.GetUserPhoto(user.UserId, user.UserStatus), 21)
                End If

                idx += 1
            Next

            If dgvUsers.RowCount > 0 Then
                Me.Visible = True
            Else
                Me.Visible = False
            End If

            'focus at first row to enable down arrow key to move down
            If dgvUsers.RowCount > 0 Then
                ' The first row is selected only when the text box takes focus, so a Down key can
                ' then move from it.
                If tBox.Focus Then
                    dgvUsers.Item(0, 0).Selected = True
                    Me.BringToFront()
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtUsers_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            ' No current cell means the list is hidden or empty, and keys then act on the text box
            ' as usual.
            If dgvUsers.CurrentCell Is Nothing Then Exit Sub

            Dim tBox As TextBox = DirectCast(sender, TextBox)

            Select Case e.KeyCode
                Case Keys.Enter, Keys.Space
                    SetSelectedValue(dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value)
                    HideMe()
                    e.SuppressKeyPress = True


                Case Keys.Up
                    If dgvUsers.Rows.Count <= 2 Then Return

                    ' Moving the selection also moves focus into the grid, and dgvUsers_KeyDown
                    ' handles keys from then on.
                    If dgvUsers.CurrentRow.Index - 1 > -1 Then
                        dgvUsers.CurrentCell = dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex - 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True


                Case Keys.Down
                    If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                        dgvUsers.CurrentCell = dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True

                Case Keys.Escape
                    ' Escape in the text box blocks further searching but leaves the list visible
                    ' until a value is chosen or the text is cleared.
                    _isEscaped = True


            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub FocusTextBox(tBox As TextBox)
        Try
            ' The caret goes to the end of the text with nothing selected, so typing continues
            ' after the name.
            tBox.SelectionStart = tBox.Text.Length
            tBox.SelectionLength = 0
            tBox.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' prepend at(@) to name in the textbox
    ''' </summary>
    Private Sub AppendAtToName()
        Try
            Dim tBox As TextBox = GetTextBox()
            Dim name As String = tBox.Text

            ' A name with spaces is wrapped, for example "Sales Team" becomes "@(Sales Team)"
            ' while "Sales" becomes "@Sales".
            If name.Split(" ").Count() > 1 Then
                name = String.Format("({0})", name)
            End If

            name = String.Format("@{0}", name)
            tBox.Text = name
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
