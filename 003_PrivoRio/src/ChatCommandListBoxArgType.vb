Imports System.Text.RegularExpressions
Imports OM.Common

''' <summary>
''' Represents a specified data type
''' </summary>
''' <remarks></remarks>
Public Class ChatCommandListBoxArgType
    Implements IChatCommandArgType

    ''' <summary>
    ''' Represents the control to be used as ChatCommand Type
    ''' </summary>
    ''' <remarks></remarks>
    Public dgvAutoComplete As DataGridView

    ''' <summary>
    ''' Represent the search callback function 
    ''' The callback function has the parameter searchText 
    ''' </summary>
    ''' <remarks></remarks>
    Public SearchCallback As Action(Of String)

    ''' <summary>
    ''' Represent the textbox control for which the Argument datatype is coded
    ''' </summary>
    ''' <remarks></remarks>
    Private _tBox As TextBox

    ''' <summary>
    ''' Represent the last typed value
    ''' </summary>
    ''' <remarks></remarks>
    Private _typed As String = String.Empty

    ''' <summary>
    ''' Represent the current character
    ''' </summary>
    ''' <remarks></remarks>
    Private _currentCharacter As String = String.Empty

    ''' <summary>
    ''' Represent the last character
    ''' </summary>
    ''' <remarks></remarks>
    Private _lastCharacter As String

    ''' <summary>
    ''' Represent the current position in the textbox
    ''' </summary>
    ''' <remarks></remarks>
    Private _currentPosition As Int16

    ''' <summary>
    ''' Represent the selected text
    ''' </summary>
    ''' <remarks></remarks>
    Private _selectedText As String

    ''' <summary>
    ''' Represent the display color of the auto suggestion display
    ''' </summary>
    ''' <remarks></remarks>
    Private _displayColor As Boolean

    ''' <summary>
    ''' Represent if the height need to be fixed
    ''' </summary>
    ''' <remarks></remarks>
    Private _fixedHeight As Boolean

    ''' <summary>
    ''' Represents the limit after which the DGVAutoComplete should show scrollbar
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MaxHeight As Int16 = 200

    ''' <summary>
    ''' Igrnores the color parameter
    ''' </summary>
    ''' <param name="tBox">Represents the tbox for chatcommand</param>
    ''' <param name="userListBox">Reprsents the listbox control</param>
    ''' <param name="curPosition">Represents the textbox current position</param>
    ''' <param name="displayColor"></param>
    ''' <param name="fixedHeight"></param>
    ''' <remarks></remarks>
    Sub New(tBox As TextBox, userListBox As DataGridView, curPosition As Int16, displayColor As Boolean, fixedHeight As Boolean)
        ' userListBox may be Nothing; a default grid is then built the first time the list is
        ' shown. curPosition is the index of the word the argument follows, so the argument is
        ' word curPosition + 1.
        _tBox = tBox
        dgvAutoComplete = userListBox
        _currentPosition = curPosition
        _displayColor = displayColor
        _fixedHeight = fixedHeight
    End Sub

    ''' <summary>
    ''' Displays the user list box
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowListBoxAutoComplete()
        Try
            ' Only a grid built here gets the DoubleClick handler; a grid passed to the
            ' constructor does not.
            If dgvAutoComplete Is Nothing Then
                dgvAutoComplete = New DataGridView
                dgvAutoComplete.AllowUserToAddRows = False
                dgvAutoComplete.AllowUserToDeleteRows = False
                dgvAutoComplete.AllowUserToResizeColumns = False
                dgvAutoComplete.AllowUserToResizeRows = False
                dgvAutoComplete.BackgroundColor = System.Drawing.Color.White
                dgvAutoComplete.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
                dgvAutoComplete.ColumnHeadersVisible = False
                dgvAutoComplete.GridColor = System.Drawing.Color.White
                dgvAutoComplete.Location = New System.Drawing.Point(0, 0)
                dgvAutoComplete.MultiSelect = False
                dgvAutoComplete.Name = "dgvAutoComplete"
                dgvAutoComplete.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
                dgvAutoComplete.RowHeadersVisible = False
                dgvAutoComplete.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
                dgvAutoComplete.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
                dgvAutoComplete.ShowCellErrors = False
                dgvAutoComplete.ShowCellToolTips = False
                dgvAutoComplete.ShowEditingIcon = False
                dgvAutoComplete.ShowRowErrors = False
                dgvAutoComplete.TabIndex = 15
                AddHandler dgvAutoComplete.DoubleClick, AddressOf ListBoxAutoComplete_DoubleClick
            End If

            ' The size is reset on every show. SetHeight later replaces the height unless
            ' _fixedHeight is set.
            dgvAutoComplete.Size = New Size(250, 60)
            dgvAutoComplete.BorderStyle = BorderStyle.Fixed3D
            dgvAutoComplete.GridColor = Modcommon.ToColor("#D3D3D3")

            ' With a callback, an empty search text lets it refill the rows. Without one, every
            ' existing row is made visible.
            If Not SearchCallback Is Nothing Then
                SearchCallback.Invoke("")
            Else
                ResetVisibleRows(True)
            End If

            ' After @, the cursor is re-placed at the selection start before positioning. After
            ' Space, only the height and location are updated.
            If _lastCharacter = "@" Then
                ChangeLocation(_lastCharacter)
            Else
                ChangeLocation()
            End If

            dgvAutoComplete.BringToFront()
            ' Selecting the first row gives Space, Enter and Tab a current row to insert.
            If dgvAutoComplete.RowCount > 0 Then
                dgvAutoComplete(0, 0).Selected = True
            End If
            dgvAutoComplete.Show()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Changes the location of the control
    ''' </summary>
    ''' <param name="startText">When set, the postion is set after comparing the stat position of the text after curposition</param>
    ''' <remarks></remarks>
    Private Sub ChangeLocation(Optional startText As String = "")
        Try
            Dim isAtTyped As Boolean = _lastCharacter.Equals("@")

            ' Only whether startText is empty matters; its content is not used.
            If Not String.IsNullOrEmpty(startText) Then
                'sets the cursor position before 
                If isAtTyped Then
                    ChatCommandStringHelper.SetCurPosition(_tBox, CType(_tBox.SelectionStart, Int16), 0)
                Else
                    ChatCommandStringHelper.SetCurPosition(_tBox, CType(_tBox.TextLength, Int16), 0)
                End If
            End If

            SetHeight()
            SetLocation()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Private Sub SetLocation()
        Dim loc As Point = CurrentCharacterPosition()
        If loc.Equals(dgvAutoComplete.Location) Then Exit Sub
        dgvAutoComplete.Location = loc
    End Sub

    ''' <summary>
    ''' Represents the current chracter location
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CurrentCharacterPosition() As Point
        ' The grid's bottom edge sits 5 px above the top of _tBox.Parent, aligned to its left
        ' edge. For example, a parent at (10, 400) and a grid height of 85 give (10, 310). This
        ' only lines up when the grid is in the same container as the parent.
        Return New Point(_tBox.Parent.Location.X, _tBox.Parent.Location.Y - dgvAutoComplete.Height - 5)
    End Function
    ''' <summary>
    ''' Checks if the text box has /c or /l or /task or /remind command
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckAutoCompleteCommands() As Boolean
        ' This is a prefix test after trimming and lower-casing, so any text starting with "/c" or
        ' "/l", such as "/close", also returns True. Any exception gives False.
        Dim result As Boolean = False
        Try
            Dim val As String = String.Empty
            If Not _tBox.Text Is Nothing Then
                val = Convert.ToString(_tBox.Text).Trim.ToLower
            End If

            If val.StartsWith("/c") OrElse val.StartsWith("/l") OrElse val.StartsWith("/remind") OrElse val.StartsWith("/task") Then
                result = True
            End If

        Catch

        End Try
        Return result
    End Function
    ''' <summary>
    ''' this function returns the word array length 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWordArrayLength() As Int16
        Try
            ' Blank text makes ConvertToArray return Nothing; the exception is logged and 0 is
            ' returned.
            Dim val As String = _tBox.Text.Trim
            Dim words() As String = ConvertToArray(val)
            Return words.Length
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function returns last word 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLastWord() As String
        Try
            Dim val As String = _tBox.Text.Trim
            Dim words() As String = ConvertToArray(val)

            ' The argument is the word after index _currentPosition; with _currentPosition 0, "/c
            ' bob" gives "bob". Blank text returns Nothing, not "".
            If words.Length > _currentPosition + 1 Then
                Return words(_currentPosition + 1)
            Else
                Return ""
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function
    ''' <summary>
    ''' This function checks if the last character is double quote
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsDoubleQuote() As Boolean
        Try
            ' _currentCharacter holds a double quote only while the last inserted entry was
            ' wrapped in quotes.
            Return _currentCharacter.Equals(ChatCommandConstants.DOUBLE_QUOTES)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This fucntion replaces double quote with empty string in message
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReplaceDoubleQuote(msg As String) As String
        Try
            Return Convert.ToString(msg).Replace(ChatCommandConstants.DOUBLE_QUOTES, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function replaces <p>, </p>, <P>, </P> with empty string
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReplaceParagraphTag(msg As String) As String
        Try
            Return msg.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' This function returns last character 
    ''' </summary>
    ''' <returns>last typed character </returns>
    ''' <remarks></remarks>
    Private Function GetLastCharacter() As String
        Try
            Return GetLastCharacter(_typed)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function returns last character from text 
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLastCharacter(text As String) As String
        Try
            If String.IsNullOrEmpty(text) Then Return ""
            Return text.Substring(text.Length - 1, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function convert the message to array 
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertToArray(message As String) As String()
        Try
            message = ReplaceParagraphTag(message)
            ' Callers must handle Nothing for empty text.
            If String.IsNullOrEmpty(message) Then Return Nothing
            Dim result() As String = Nothing
            Dim sathi As Char = ChatCommandConstants.AT
            Dim validAt As Boolean

            ' A leading @ is stripped here and re-added later as its own element 0, so "@bob x"
            ' becomes {"@", "bob", "x"}.
            If message(0) = sathi Then
                message = message.Substring(1)
                validAt = True
            End If

            'modified below regex to convert below sample messsages to below working format.
            ' "This is my chatroom" => "This is my chatroom" 
            ' "This is my chatroom"@User1 => "This is my chatroom" @User1 
            ' @User1"This is my chatroom" => @ User1 "This is my chatroom"
            ' @"This is my chatroom" @User1 custom invitation => @ "This is my chatroom" @User1 custom invitation
            ' @ "This is my chatroom" @User1"This is my chatroom" ||=> @ "This is my chatroom" @User1 "This is my chatroom"
            ' @ "This is my chatroom"User1 => @ "This is my chatroom" User1 
            ' @"This is my chatroom"User1 => @ "This is my chatroom" User1 
            ' "This is my chatroom" "This is my chatroom" => "This is my chatroom" "This is my chatroom"
            ' "This is my chatroom""This is my chatroom" => "This is my chatroom" "This is my chatroom"
            ' @ User1 "This is my chatroom"=>@ User1 "This is my chatroom"
            ' "This is my chatroom" User1=>"This is my chatroom" User1 
            ' "This is my chatroom"User1=>"This is my chatroom"User1

            ' The alternatives are tried in order: a whole anchor element, a double-quoted run,
            ' then a non-space run, which ends where a double-quoted run follows it directly.
            ' Inside the bracket class, | and ^ are literal, so a quoted run cannot contain a
            ' double quote, |, ^ or <. IgnorePatternWhitespace drops literal spaces added to this
            ' pattern, so use \s instead.
            Dim pattern As String = "(<a[^>]*>([^<]+)</a>)|(""[^""|^<]*"")|([^\s""]+(?=""[^""|^<]*"")|[^\s]+)"
            Dim rg As New Regex(pattern, RegexOptions.IgnorePatternWhitespace Or RegexOptions.Multiline Or _
                                              RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Dim match As MatchCollection = rg.Matches(message)
            Dim tmpString As String = String.Empty

            If match.Count > 0 Then
                Dim diff As Int16 = 0
                ' There is one slot per match, plus slot 0 for a stripped @. For example, @bob "a
                ' b" gives 2 matches and a 3-element array.
                ReDim result(match.Count - 1)

                If validAt Then
                    diff = 1
                    ReDim result(match.Count)
                    result(0) = sathi
                End If

                For itr As Int16 = 0 To CType(match.Count - 1, Int16)
                    result(CType(itr + diff, Int16)) = match(itr).Value
                Next
            Else
                ' A lone "@" yields {"@"}. Whitespace-only text yields Nothing.
                If validAt Then
                    ReDim result(0)
                    result(0) = sathi
                End If
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This funtion gest the word excpet last character 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWordExceptLast() As String
        Try
            Dim val As String = _tBox.Text
            Dim arr() As String = ConvertToArray(val)
            ' Joins all but the last word with single spaces. One word gives "", and blank text
            ' throws, which is logged and gives Nothing.
            Return String.Join(" ", arr, 0, arr.Length - 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This functon handles when an item is selected 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SelectItem() As Boolean
        Try
            ' Returns False when no row is current or the text is empty; otherwise returns True,
            ' even after a logged exception.
            If dgvAutoComplete.CurrentRow Is Nothing Then Exit Function
            ' Tags are stripped here and msg is written back to the box, so inserting an entry
            ' removes any <p> tags from the text.
            Dim val As String = ReplaceParagraphTag(_tBox.Text)
            If String.IsNullOrEmpty(val) Then Exit Function

            Dim words() As String = ConvertToArray(val)
            Dim msg As String = String.Empty
            Dim selectedItem As String = dgvAutoComplete.CurrentCell.Value
            Dim isValidAt As Boolean = IsValidAtCommand()

            ' Multi-word entries are quoted so ConvertToArray keeps them as one token.
            If selectedItem.Contains(" ") Then
                selectedItem = String.Format("""{0}""", selectedItem)
                _currentCharacter = ChatCommandConstants.DOUBLE_QUOTES
            Else
                _currentCharacter = String.Empty
            End If

            ' When the text ends with @, the entry follows it directly with a trailing space, so
            ' "/c @" becomes "/c @bob ".
            If isValidAt Then
                selectedItem = String.Format("{0} ", selectedItem)
            End If

            ' _selectedText is compared on the next Backspace. Clearing _lastCharacter stops that
            ' Backspace from taking the space branch.
            _selectedText = selectedItem
            _lastCharacter = String.Empty

            Dim pos As Int16

            ' Appends when no word exists yet at index _currentPosition + 1.
            If words.Length - 2 < _currentPosition OrElse isValidAt Then
                msg = val & selectedItem
                pos = msg.Length
            ElseIf StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) Then
                selectedItem = String.Format("{0} ", selectedItem)
                Dim curPosition As Int16 = CType(GetArrayPositionOfCurrectCharacter() - 1, Int16)

                ' Every @ in the text, including ones inside quoted names, counts as a separator
                ' here and in the segment index.
                Dim words2() As String = val.Split(CChar(ChatCommandConstants.AT))
                Dim arrLength As Int16 = GetSkipCharactersCount()

                words2(curPosition) = selectedItem & words2(curPosition).Substring(arrLength)

                msg = String.Join(ChatCommandConstants.AT, words2, 0, words2.Length)
                pos = CType(String.Join(ChatCommandConstants.AT, words2, 0, curPosition).Length + selectedItem.Length + 1, Int16)

            Else
                ' Replaces the argument word and rejoins with single spaces, so other spacing
                ' collapses. A leading "@" element is joined without a space. The cursor goes to
                ' the end of the whole message.
                words(_currentPosition + 1) = selectedItem

                Dim isAtCommand As Boolean = words(0).Equals(ChatCommandConstants.AT)

                If isAtCommand Then
                    msg = words(0) & String.Join(" ", words, 1, words.Length - 1)
                Else
                    msg = String.Join(" ", words, 0, words.Length)
                End If

                pos = CType(msg.Length, Int16)

            End If


            'Selecting Item


            _tBox.Text = msg
            ChatCommandStringHelper.SetCurPosition(_tBox, pos, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' This function returns skip characters count 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSkipCharactersCount() As Int16
        Dim text As String = _tBox.Text
        Dim result As Int16
        ' Counts characters from the cursor back to the nearest @, or to the start when there is
        ' none. "hi @bo" with the cursor at 6 gives 2.
        For itr As Integer = _tBox.SelectionStart - 1 To 0 Step -1
            If text(itr) = ChatCommandConstants.AT Then
                Exit For
            End If
            result += 1
        Next
        Return result
    End Function
    ''' <summary>
    ''' This function returns current character array position 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetArrayPositionOfCurrectCharacter() As Int16
        ' This is the number of @-segments before the cursor; "hi @bo" gives 2, so the segment
        ' index is this value minus 1.
        Return CType(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox).Split(CChar(ChatCommandConstants.AT)).Length, Int16)
    End Function
    ''' <summary>
    ''' This function returns last text after @ command 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTextAfterAtCmd() As String
        Try
            ' Returns the text after the last @ before the cursor; "hi @bo" gives "bo".
            Dim words() As String = ChatCommandStringHelper.GetTextUntilCurPosition(_tBox).Split(CChar(ChatCommandConstants.AT))
            Return words(words.Length - 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function checks if is it valid @ command is selected 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsValidAtCommand() As Boolean
        ' True when the trimmed text ends with @, as in "/c @ ".
        If _tBox.Text.Trim.Equals("") Then Return False
        Return _tBox.Text.Trim.EndsWith(ChatCommandConstants.AT)
    End Function
    ''' <summary>
    ''' This function selects the item from the list 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SelectList()
        Try
            ' Matching is a case-insensitive prefix test, with double quotes removed from the
            ' typed text.
            Dim typedText As String = ReplaceDoubleQuote(_typed).ToString.ToLower

            If Not SearchCallback Is Nothing Then
                SearchCallback.Invoke(typedText)

                ' With a callback the rows are refilled, so visibility follows the row count.
                Dim visible As Boolean = dgvAutoComplete.Rows.Count > 0
                If visible Then
                    dgvAutoComplete.Tag = String.Empty
                    dgvAutoComplete(0, 0).Selected = True
                Else
                    ' Tag "1" marks a list hidden for lack of matches. While it is set,
                    ' TextBoxKeyDown keeps feeding typed keys to the filter, so the list can
                    ' reappear.
                    dgvAutoComplete.Tag = "1"
                End If
                dgvAutoComplete.Visible = visible
                SetHeight()
                Exit Sub
            End If

            Dim isSet As Boolean

            ' All rows are hidden, then the matches are shown, and the first match is selected so
            ' Enter picks it.
            ResetVisibleRows(False)

            For itr As Int32 = 0 To dgvAutoComplete.Rows.Count - 1
                If dgvAutoComplete(0, itr).Value.ToString.ToLower.StartsWith(typedText) Then
                    dgvAutoComplete.Rows(itr).Visible = True
                    If Not isSet Then
                        dgvAutoComplete(0, itr).Selected = True
                        isSet = True
                    End If
                End If
            Next


            If isSet Then
                dgvAutoComplete.Tag = String.Empty
            Else
                dgvAutoComplete.Tag = "1"
            End If

            dgvAutoComplete.Visible = isSet
            SetHeight()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetVisibleRows(val As Boolean)
        Try
            For itr As Int32 = 0 To dgvAutoComplete.Rows.Count - 1
                dgvAutoComplete.Rows(itr).Visible = val
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This function returns visible rows count 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetVisibleRowsCount() As Int16
        Try
            For itr As Int32 = 0 To dgvAutoComplete.Rows.Count - 1
                If dgvAutoComplete.Rows(itr).Visible Then
                    GetVisibleRowsCount += 1
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This function sets the dgvAutoComplete  
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetHeight()
        Try
            If _fixedHeight Then Exit Sub

            ' At most 5 rows are shown. Exactly 2 rows get a fixed 70 px with no scrollbar. More
            ' than 2 get row height × count minus 25; a row height of 22 and 7 matches give 5 × 22
            ' − 25 = 85. One row gives 22, and none visible gives 0. With no rows at all, the
            ' height is left unchanged.
            Dim visibleCount As Int16 = GetVisibleRowsCount()

            If visibleCount > 5 Then
                visibleCount = 5
            End If

            dgvAutoComplete.ScrollBars = ScrollBars.Vertical

            If visibleCount = 2 Then
                dgvAutoComplete.Height = 70
                dgvAutoComplete.ScrollBars = ScrollBars.None
            ElseIf dgvAutoComplete.Rows.Count > 0 Then
                dgvAutoComplete.Height = dgvAutoComplete.Rows(0).Height * visibleCount
            End If

            If visibleCount > 2 Then
                dgvAutoComplete.Height = dgvAutoComplete.Height - 25
            End If

            ' A new height moves the top edge, so the location is recomputed.
            SetLocation()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' This fucntions selects the item when it is double clicked 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ListBoxAutoComplete_DoubleClick(sender As Object, e As System.EventArgs)
        Try
            ' Double-click inserts the current row, whether or not other rows are hidden.
            If Not dgvAutoComplete.CurrentRow Is Nothing Then
                SelectItem()
                dgvAutoComplete.Hide()
                _typed = String.Empty
                _tBox.Focus()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' This function handles key down event of textbox 
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TextBoxKeyDown(e As System.Windows.Forms.KeyEventArgs) As Boolean Implements IChatCommandArgType.TextBoxKeyDown
        Try
            ' The entries and e.KeyData go through the same string conversion, so only these exact
            ' key and modifier combinations match: Shift+2 (@ on US layouts) and Ctrl+Shift+Q.
            Dim shortcutKeys() As String = {Keys.D2 Or Keys.Shift, Keys.Control Or Keys.Shift Or Keys.Q}
            Dim keycode As Int16 = e.KeyCode
            ' Returns False when the key was used by the list: an insert, an arrow move, Ctrl, or
            ' closing the list.
            Dim showResult As Boolean = True
            Dim showAutoComplete As Boolean

            If shortcutKeys.Contains(CStr(e.KeyData)) Then
                showAutoComplete = True

            End If

            ' Until the list has been shown once there may be no grid; only Space and the
            ' shortcut keys build it.
            If dgvAutoComplete Is Nothing AndAlso keycode <> Keys.Space AndAlso Not showAutoComplete Then Return True

            ' Space opens a hidden list; on a visible list it inserts the selected entry and
            ' closes the list.
            If keycode = Keys.Space Then
                If dgvAutoComplete Is Nothing OrElse Not dgvAutoComplete.Visible Then
                    _lastCharacter = " "
                    ShowListBoxAutoComplete()
                Else
                    SelectItem()
                    _typed = String.Empty
                    dgvAutoComplete.Hide()
                    showResult = False

                End If
            ElseIf showAutoComplete Then

                If dgvAutoComplete Is Nothing OrElse Not dgvAutoComplete.Visible Then
                    ' Marking @ makes ShowListBoxAutoComplete re-place the cursor at the selection
                    ' start.
                    _lastCharacter = ChatCommandConstants.AT
                    ShowListBoxAutoComplete()
                Else
                    SelectItem()
                    _typed = String.Empty
                    dgvAutoComplete.Hide()
                    showResult = False

                End If
            ElseIf keycode = Keys.Back Then
                ' KeyDown runs before the character is deleted, so _typed is rebuilt from the text
                ' and its last character dropped; "bob" becomes "bo".
                If _typed.Length > 0 Then
                    _lastCharacter = GetLastCharacter()
                    _typed = GetLastWord()

                    If StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) Then
                        _typed = GetTextAfterAtCmd()
                    End If

                    If Not String.IsNullOrEmpty(_typed) Then
                        _typed = _typed.Substring(0, _typed.Length - 1)
                    End If
                    SelectList()

                    ' After Backspace the list is shown even when the filter left no visible rows.
                    If Not dgvAutoComplete.Visible Then
                        ChangeLocation(_typed)
                        dgvAutoComplete.Show()
                    End If
                ElseIf GetWordArrayLength() > 1 Then

                    ' _lastCharacter is a space only when Space opened the list and no entry was
                    ' inserted since, because SelectItem clears it. Deleting that space hides the
                    ' list before it is rebuilt below.
                    If Not String.IsNullOrEmpty(_lastCharacter) AndAlso AscW(_lastCharacter) = 32 Then
                        _lastCharacter = String.Empty
                        dgvAutoComplete.Hide()
                        ChangeLocation(GetLastWord)
                        If GetLastCharacter().Equals(ChatCommandConstants.DOUBLE_QUOTES) Then
                            _currentCharacter = ChatCommandConstants.DOUBLE_QUOTES
                        End If
                        showResult = True
                    End If

                    _typed = GetLastWord()
                    If _selectedText Is Nothing Then _selectedText = String.Empty

                    If _typed.Equals(_selectedText) OrElse (_typed.Length > 0 AndAlso Not _selectedText.StartsWith(_typed)) Then
                        ChangeLocation(_selectedText)
                    ElseIf _typed.Contains(" ") Then
                        _typed = GetLastWord()
                    End If

                    SelectList()

                    If Not dgvAutoComplete.Visible Then
                        dgvAutoComplete.Show()
                    End If

                Else
                    ' With one word or fewer there is no argument, so the list closes.
                    dgvAutoComplete.Hide()
                End If
                ' Backspace always returns True.
                showResult = True
            ElseIf e.KeyCode = Keys.Up Then
                If dgvAutoComplete.Visible AndAlso Not dgvAutoComplete.CurrentRow Is Nothing Then
                    ' Only the directly adjacent row is considered, and only if it is visible.
                    If dgvAutoComplete.CurrentRow.Index > 0 AndAlso dgvAutoComplete.Rows(dgvAutoComplete.CurrentRow.Index - 1).Visible Then
                        dgvAutoComplete(0, dgvAutoComplete.CurrentRow.Index - 1).Selected = True
                    End If
                    showResult = False
                End If
            ElseIf e.KeyCode = Keys.Down Then
                If dgvAutoComplete.Visible AndAlso Not dgvAutoComplete.CurrentRow Is Nothing Then
                    If dgvAutoComplete.CurrentRow.Index < dgvAutoComplete.Rows.Count - 1 AndAlso dgvAutoComplete.Rows(dgvAutoComplete.CurrentRow.Index + 1).Visible Then
                        dgvAutoComplete(0, dgvAutoComplete.CurrentRow.Index + 1).Selected = True
                    End If
                    showResult = False
                End If
            ElseIf e.KeyCode = Keys.ControlKey Then
                showResult = False
            ElseIf e.KeyCode = Keys.Space Then
            ElseIf keycode < 48 OrElse ((keycode >= 58 AndAlso keycode <= 64) OrElse (keycode >= 91 AndAlso keycode <= 96) OrElse keycode > 122) Then
                ' Other keys outside the digit and letter ranges, such as Enter, Tab or Escape,
                ' close a visible list. Enter and Tab insert the selected entry first.
                If dgvAutoComplete.Visible Then

                    If keycode = Keys.Enter OrElse keycode = Keys.Tab OrElse keycode = Keys.Space Then
                        SelectItem()
                        _typed = String.Empty
                    End If
                    dgvAutoComplete.Hide()
                    showResult = False
                End If
            ElseIf dgvAutoComplete.Visible OrElse dgvAutoComplete.Tag = "1" Then
                ' ChrW on a letter key gives the upper-case letter regardless of Shift; SelectList
                ' lower-cases it before matching.
                Dim val As Char = ChrW(keycode)
                _typed &= val

                ' Inside a mention the key has not reached the text yet, so the filter is the text
                ' after the last @ before the cursor plus this character.
                If StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) Then
                    _typed = GetTextAfterAtCmd() & val
                End If

                SelectList()
            Else
                ' Typing while the list is closed, with no pending no-match state, discards the
                ' filter text.
                _typed = String.Empty
            End If

            Return showResult
        Catch ex As Exception
            LogData(ex)
        End Try


    End Function

End Class
