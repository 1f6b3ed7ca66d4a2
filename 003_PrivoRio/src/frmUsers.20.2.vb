' Orders encoded row strings, group rows and user rows among them, into one fixed relative order.
' Compare splits both strings with GetParsed and reads a type code from column 1, the display text
' from column 0, and the group id, id, key, Fav, default-group flag and an optional sort order
' from fixed columns. It then decides in two stages. First, plain user pairs are settled by name,
' favourite user or group when favourites are hidden, when the recent or all-users tab is active,
' or when offline users are mixed into groups. Otherwise a table keyed on both type codes decides.
' Every result also depends on shared state set elsewhere: SHOW_FAVOURITE_USERS,
' RECENT_TAB_SELECTED, ALL_USERS_TAB_SELECTED, OFFLINEUSER_SEPARATEGROUP, SORT_VIEW, filter and
' the favourite checks.
Imports OM.Common.Func

Partial Public Class frmUsers
    Inherits Form

    Partial Public Class CDataGridViewComparer
        Inherits Comparer(Of String)
        ''' <summary>
        ''' Follows the Comparer convention: a negative result puts x first, a positive result puts
        ''' y first, and 0 treats the two as equal. Any type pair the branches below do not match,
        ''' and any exception caught by the outer Try, ends in the final Return 0, so those rows
        ''' keep no defined order between them.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As String, ByVal y As String) As Int32
            Dim value1 As String = x
            Dim value2 As String = y
            ' These parses and the column reads just below sit outside the Try. A row that yields
            ' fewer than two columns therefore throws to the caller instead of being logged.
            Dim value1Columns As String() = GetParsed(value1)
            Dim value2Columns As String() = GetParsed(value2)
            ' Column 1 carries the row's type code, which selects every branch below. Column 0 is
            ' the display text used for name ordering.
            Dim value1Type As String = value1Columns(1)
            Dim value2Type As String = value2Columns(1)
            Dim value1DisplayText As String = value1Columns(0)
            Dim value2DisplayText As String = value2Columns(0)
            ' A sort order of 0 means that no custom order is in effect. Every sort-order test
            ' below needs both values above 0 and different from each other.
            Dim value1SortOrder As Integer = 0
            Dim value2SortOrder As Integer = 0
            Try
                If value1Columns.Length > 9 Then
                    ' Column 9 holds a custom sort order and is read for each row that
                    ' has more than nine columns. Otherwise that order stays 0 and every
                    ' sort-order test below falls back to names or Fav values. CType throws on
                    ' non-numeric text, which ends in the outer catch.
                    value1SortOrder = CType(value1Columns(9), Integer)
                End If
                If value2Columns.Length > 9 Then
                    value2SortOrder = CType(value2Columns(9), Integer)
                End If
                ' Defaults for fields that a branch may fail to read. An empty key makes the key
                ' tests below treat the row as keyless, and False means the row is not the default
                ' group.
                Dim value1GroupId As String = ""
                Dim value2GroupId As String = ""
                Dim value1Id As String = ""
                Dim value2Id As String = ""
                Dim value1Key As String = ""
                Dim value2Key As String = ""
                Dim value1Fav As String = ""
                Dim value2Fav As String = ""
                Dim value2DefaultGroup As Boolean = False
                Dim value1DefaultGroup As Boolean = False
                ' Group-like rows (G, CG, O, C, AI) use column 0 both as their group id and as
                ' their id. CG is rewritten to G here, so every later test treats a CG row exactly
                ' like a G row.
                If value1Type = "G" OrElse value1Type = "CG" OrElse value1Type = "O" OrElse value1Type = "C" OrElse value1Type = "AI" Then
                    value1GroupId = value1Columns(0)
                    value1Id = value1Columns(0)
                    If value1Type = "CG" Then
                        value1Type = "G"
                    End If
                    value1Key = value1Columns(5)
                    value1Fav = value1Columns(6)
                    ' A G row with a non-empty key takes its Fav value from column 4 instead of
                    ' column 6. For example, with key "k", column 4 "2" and column 6 "5",
                    ' value1Fav becomes "2". With an empty key it stays "5".
                    If value1Type = "G" Then
                        If Not value1Key.Equals("") Then
                            value1Fav = value1Columns(4)
                        End If
                    End If
                    ' Column 7 is converted by CBoolean into the flag that puts the default group
                    ' ahead in the G/G ordering and in several user-versus-group ties.
                    value1DefaultGroup = CBoolean(value1Columns(7))
                Else
                    ' For every other row type, the group id comes from column 4 and the id from
                    ' column 3. A missing column 4 to 7 is logged here, and the fields after it
                    ' keep their empty or False defaults. A missing column 3 is read outside this
                    ' inner Try, so it ends in the outer catch instead.
                    Try
                        value1GroupId = value1Columns(4)
                        value1Key = value1Columns(5)
                        value1Fav = value1Columns(6)
                        value1DefaultGroup = CBoolean(value1Columns(7))
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                    value1Id = value1Columns(3)
                End If
                ' y is read with the same layout as x. Its non-group branch has no inner Try, so
                ' any missing column from 3 to 7 sends the whole comparison to the outer catch and
                ' the result is 0.
                If value2Type = "G" OrElse value2Type = "CG" OrElse value2Type = "O" OrElse value2Type = "C" OrElse value2Type = "AI" Then
                    value2GroupId = value2Columns(0)
                    value2Id = value2Columns(0)
                    If value2Type = "CG" Then
                        value2Type = "G"
                    End If
                    value2Key = value2Columns(5)
                    value2Fav = value2Columns(6)
                    If value2Type = "G" Then
                        If Not value2Key.Equals("") Then
                            value2Fav = value2Columns(4)
                        End If
                    End If
                    ' Column 7 is assigned straight to a Boolean here through Visual Basic's
                    ' implicit string conversion, not through CBoolean. Text that does not convert
                    ' throws and ends in the outer catch.
                    value2DefaultGroup = value2Columns(7)
                Else
                    value2GroupId = value2Columns(4)
                    value2Id = value2Columns(3)
                    value2Key = value2Columns(5)
                    value2Fav = value2Columns(6)
                    value2DefaultGroup = value2Columns(7)
                End If
                ' This block takes two U rows, or any U/OU mix, when offline users share group
                ' sections in the group view without a filter. It applies only while favourites
                ' are hidden or the recent or all-users tab is active. Every path inside returns,
                ' so such pairs never reach the type table below. For example, two U rows with
                ' SHOW_FAVOURITE_USERS False are ordered here only by name, by favourite user or
                ' by group.
                If (Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED) AndAlso ((value1Type = "U" AndAlso value2Type = "U") OrElse (NOT OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso ((value1Type = "OU" AndAlso value2Type = "OU") OrElse (((value1Type = "U" AndAlso value2Type = "OU"))) OrElse ((value1Type = "OU" AndAlso value2Type = "U"))))) Then
                    If SORT_VIEW = SortType.Username Then
                        ' While filtering with favourites shown, a favourite user comes before a
                        ' non-favourite user. When both or neither are favourites, the branch
                        ' falls through and the display text decides.
                        If filter AndAlso SHOW_FAVOURITE_USERS Then
                            If frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                Return String.Compare(value1DisplayText, value2DisplayText)
                            ElseIf frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso Not frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                Return -1
                            ElseIf Not frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                Return 1
                            End If
                        End If
                        Return String.Compare(value1DisplayText, value2DisplayText)
                    Else
                        ' Under the enclosing condition, SHOW_FAVOURITE_USERS being True with the
                        ' all-users tab not selected means the recent tab is selected. Group ids
                        ' are then ignored, and rows are ordered by favourite status when
                        ' filtering, and by name otherwise.
                        If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return String.Compare(value1DisplayText, value2DisplayText)
                                ElseIf frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso Not frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return -1
                                ElseIf Not frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return 1
                                End If
                            End If
                            Return String.Compare(value1DisplayText, value2DisplayText)
                        ElseIf value1GroupId = value2GroupId Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return String.Compare(value1DisplayText, value2DisplayText)
                                ElseIf frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso Not frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return -1
                                ElseIf Not frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                    Return 1
                                End If
                            End If
                            Return String.Compare(value1DisplayText, value2DisplayText)
                        ElseIf IsFavouriteGroup(value1GroupId) AndAlso Not IsFavouriteGroup(value2GroupId) Then
                            Return -1
                        ElseIf Not IsFavouriteGroup(value1GroupId) AndAlso IsFavouriteGroup(value2GroupId) Then
                            Return 1
                        Else
                            Return String.Compare(value1GroupId, value2GroupId)
                        End If
                    End If
                End If
                ' Table keyed on x's type and then y's type. Each inner case returns a fixed order
                ' or applies a tie rule. A pair with no case, such as C against C or AI against
                ' AI, leaves the Select and returns 0.
                Select Case value1Type
                    Case "G"
                        Select Case value2Type
                            Case "G"
                                ' Favourite groups are decided before anything else, so a
                                ' favourite group precedes the default group. Only after that
                                ' do the default group, the custom order and the
                                ' display text decide.
                                If frmUsers.IsFavouriteGroup(value1DisplayText) AndAlso Not frmUsers.IsFavouriteGroup(value2DisplayText) Then
                                    Return -1
                                ElseIf Not frmUsers.IsFavouriteGroup(value1DisplayText) AndAlso frmUsers.IsFavouriteGroup(value2DisplayText) Then
                                    Return 1
                                End If
                                If value1DefaultGroup AndAlso Not value2DefaultGroup Then Return -1
                                If value2DefaultGroup AndAlso Not value1DefaultGroup Then Return 1
                                ' Custom order applies only when both values are positive and
                                ' differ. For example, 3 against 7 returns -1. A pair of 4 and 4,
                                ' or of 0 and 7, falls back to the display text.
                                If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                    Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                Else
                                    Return String.Compare(value1DisplayText, value2DisplayText)
                                End If
                            ' A G row always comes before a C row. The C/G case further down
                            ' returns 1 to match.
                            Case "C"
                                Return -1
                            ' G against CU: a keyless G comes first, and so does a keyed G whose
                            ' Fav equals the CU row's Fav. When the Fav values differ, x's default
                            ' flag, then y's default flag, then the custom order, then the Fav
                            ' strings decide.
                            Case "CU"
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return -1
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                Else
                                    Return -1
                                End If
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                ' Runs only under the same tab and favourite condition as the
                                ' early block. It places a group next to user rows by group: when
                                ' filtering, or when the group ids match, the group row comes
                                ' first, so a header precedes its members.
                                If Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED Then
                                    If value2Type = "U" OrElse Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso value2Type = "OU" Then
                                        If filter Then Return -1
                                        If value1GroupId = value2GroupId Then
                                            Return -1
                                        Else
                                            ' A row pair in which either group id is "Online
                                            ' Users" always puts the G row first. Only after this
                                            ' check does the favourite-group test run, followed by
                                            ' the plain group-id comparison.
                                            If value1GroupId = "Online Users" OrElse value2GroupId = "Online Users" Then Return -1
                                            If frmUsers.IsFavouriteGroup(value1GroupId) AndAlso Not frmUsers.IsFavouriteGroup(value2GroupId) Then
                                                Return -1
                                            ElseIf Not frmUsers.IsFavouriteGroup(value1GroupId) AndAlso frmUsers.IsFavouriteGroup(value2GroupId) Then
                                                Return 1
                                            Else
                                                Return String.Compare(value1GroupId, value2GroupId)
                                            End If
                                        End If
                                    End If
                                End If
                                ' Reached when the tab block above did not return. A keyed G row
                                ' then uses the same Fav, default-group and sort-order ladder as
                                ' the CU case.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return -1
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf value2Type = "OU" AndAlso (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Username) Then
                                    Return -1
                                End If
                            ' G comes before O, AI and AIU rows. G against CGU is handled above
                            ' and also puts G first.
                            Case "O"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' C rows come after G, O, U and OU rows, and before CU, CGU, AI and AIU rows.
                    Case "C"
                        Select Case value2Type
                            Case "G"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "O"
                                Return 1
                            Case "CU"
                                Return -1
                            Case "U"
                                Return 1
                            Case "OU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' AI rows come after G, O, C, CU, U and OU rows, and before CGU and AIU rows.
                    Case "AI"
                        Select Case value2Type
                            Case "G"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "O"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                            Case "OU"
                                Return 1
                            Case "AIU"
                                Return -1
                        End Select
                    ' AIU rows are ordered by name among themselves. They come after G, O, AI, C,
                    ' CU, U and OU rows, and before CGU rows.
                    Case "AIU"
                        Select Case value2Type
                            Case "AIU"
                                Return String.Compare(value1DisplayText, value2DisplayText)
                            Case "G"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "O"
                                Return 1
                            Case "AI"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                Return 1
                        End Select
                    Case "CG"
                        Select Case value2Type
                            Case "CGU"
                                Return -1
                            Case "C"
                                Return 1
                            Case "AI"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "AIU"
                                Return 1
                            Case "U"
                                Return 1
                        End Select
                    ' O rows come after U and G rows, and before C, CU, CGU, OU, AI and AIU rows.
                    Case "O"
                        Select Case value2Type
                            Case "U"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "G"
                                Return 1
                            Case "C"
                                Return -1
                            Case "CU"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "OU"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' CU rows are ordered by name among themselves. They come after O and C rows,
                    ' and before CGU, AI and AIU rows.
                    Case "CU"
                        Select Case value2Type
                            Case "CU"
                                Return String.Compare(value1DisplayText, value2DisplayText)
                            Case "G"
                                ' A CU row goes before a G row only when the G row has a key and
                                ' the two Fav values differ. In every other case the G row comes
                                ' first.
                                If Not String.IsNullOrEmpty(value2Key) Then
                                    If Not value1Fav.Equals(value2Fav) Then
                                        Return -1
                                    End If
                                    Return 1
                                End If
                                Return 1
                            Case "O"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                            Case "U", "OU"
                                ' A keyed CU row whose Fav differs from the user's Fav comes
                                ' first, unless the user row is in the default group. In all other
                                ' cases the user row comes first.
                                If Not String.IsNullOrEmpty(value1Key) AndAlso Not value1Fav.Equals(value2Fav) Then
                                    If value2DefaultGroup Then Return 1
                                    Return -1
                                End If
                                Return 1
                        End Select
                    Case "OU"
                        Select Case value2Type
                            Case "U"
                                ' OU against U: when either row has a key, equal Fav values fall
                                ' back to the display text. When the Fav values differ,
                                ' default-group flags and then the Fav strings decide. With x
                                ' keyed, the custom order also applies before the Fav strings.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(value2Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value2DefaultGroup Then Return 1
                                        Return String.Compare(value1Fav, value2Fav)
                                    End If
                                ElseIf OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Username Then
                                    Return 1
                                End If
                            Case "OU"
                                ' OU against OU: in these three modes every path through this
                                ' block returns a result. The key-based rules after it therefore
                                ' apply only in the group view without a separate offline section
                                ' and without a filter.
                                If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Username Then
                                    ' When filtering with favourites shown, favourite offline
                                    ' users come first and the rest are ordered by name. The
                                    ' Return after the favourite tests makes sure this branch
                                    ' never falls through.
                                    If filter AndAlso SHOW_FAVOURITE_USERS Then
                                        If frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                            Return String.Compare(value1DisplayText, value2DisplayText)
                                        ElseIf frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso Not frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                            Return -1
                                        ElseIf Not frmUsers.IsFavouriteUser(UserID(value1Id)) AndAlso frmUsers.IsFavouriteUser(UserID(value2Id)) Then
                                            Return 1
                                        End If
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    End If
                                    ' With favourites shown and neither tab selected, rows whose
                                    ' Fav values differ are ordered by default-group flag, then by
                                    ' custom order, then by Fav string. Rows with equal Fav values
                                    ' are ordered by name.
                                    If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                                        If value1Fav <> value2Fav Then
                                            If value1DefaultGroup Then Return -1
                                            If value2DefaultGroup Then Return 1
                                            ' Column 9 is read again here without a length check.
                                            ' A row with fewer than ten columns throws, and the
                                            ' comparison then returns 0 through the outer catch.
                                            value1SortOrder = CType(value1Columns(9), Integer)
                                            value2SortOrder = CType(value2Columns(9), Integer)
                                            If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                                Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                            Else
                                                Return String.Compare(value1Fav, value2Fav)
                                            End If
                                        Else
                                            Return String.Compare(value1DisplayText, value2DisplayText)
                                        End If
                                    Else
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    End If
                                End If
                                ' Key-based ordering for offline users in shared group sections.
                                ' When neither row has a key, the pair falls through to 0.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(value2Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value2DefaultGroup Then Return 1
                                        ' Column 9 is read again here as well, so a short row
                                        ' reaches the outer catch and returns 0.
                                        value1SortOrder = CType(value1Columns(9), Integer)
                                        value2SortOrder = CType(value2Columns(9), Integer)
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                End If
                            Case "G"
                                ' A keyed OU row against a G row: when the Fav values differ, y's
                                ' default flag wins first, then x's, then the custom order, then
                                ' the Fav strings. When the Fav values are equal, the group row
                                ' comes first.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If Not value1Fav.Equals(value2Fav) Then
                                        If value2DefaultGroup Then Return 1
                                        If value1DefaultGroup Then Return -1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                    Return 1
                                End If
                                ' Keyless OU rows in shared group sections follow their group. The
                                ' group row comes first when the ids match or when either id is
                                ' "Online Users". Otherwise favourite groups come first, and then
                                ' the group ids are compared as strings.
                                If Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False Then
                                    If value1GroupId = value2GroupId Then
                                        Return 1
                                    Else
                                        If value1GroupId = "Online Users" OrElse value2GroupId = "Online Users" Then Return 1
                                        If frmUsers.IsFavouriteGroup(value1GroupId) AndAlso Not frmUsers.IsFavouriteGroup(value2GroupId) Then
                                            Return -1
                                        ElseIf Not frmUsers.IsFavouriteGroup(value1GroupId) AndAlso frmUsers.IsFavouriteGroup(value2GroupId) Then
                                            Return 1
                                        Else
                                            Return String.Compare(value1GroupId, value2GroupId)
                                        End If
                                    End If
                                ElseIf OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Username Then
                                    Return 1
                                End If
                            Case "CG"
                                Return -1
                            Case "O"
                                Return 1
                            Case "C"
                                Return -1
                            Case "CU"
                                ' A keyed OU row goes before a CU row only when it is in the
                                ' default group. A keyless OU row always comes first.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1DefaultGroup Then Return -1
                                    Return 1
                                End If
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' CGU rows are ordered by name among themselves and go after every other type
                    ' listed here.
                    Case "CGU"
                        Select Case value2Type
                            Case "CGU"
                                Return String.Compare(value1DisplayText, value2DisplayText)
                            Case "C", "U", "OU"
                                Return 1
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "AI"
                                Return 1
                            Case "AIU"
                                Return 1
                            Case "CG"
                                Return 1
                        End Select
                    Case "U"
                        Select Case value2Type
                            ' The early block returns for every U/U pair unless favourites are
                            ' shown and neither the recent tab nor the all-users tab is selected.
                            ' So this case runs only in that mode.
                            Case "U"
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(value2Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value2DefaultGroup Then Return 1
                                        ' The sort order used here is the one read from column 9
                                        ' at the top. A row without a tenth column keeps 0, and
                                        ' the comparison then falls back to the Fav strings.
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                End If
                            ' U against OU follows the same key and Fav ladder as U/U. With
                            ' neither row keyed, the U row comes first when offline users form
                            ' their own section, when filtering, or in the username view.
                            ' Otherwise the result is 0.
                            Case "OU"
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value1DefaultGroup Then Return -1
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(value2Key) Then
                                    If value1Fav.Equals(value2Fav) Then
                                        Return String.Compare(value1DisplayText, value2DisplayText)
                                    Else
                                        If value2DefaultGroup Then Return 1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                ElseIf OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Username Then
                                    Return -1
                                End If
                            Case "G"
                                ' A keyed U row against a G row uses the same ladder as a keyed OU
                                ' row. A keyless U row goes after the group while filtering, after
                                ' its own group or the "Online Users" group, and otherwise follows
                                ' the favourite-group test and the group ids.
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If Not value1Fav.Equals(value2Fav) Then
                                        If value2DefaultGroup Then Return 1
                                        If value1DefaultGroup Then Return -1
                                        If value1SortOrder > 0 AndAlso value2SortOrder > 0 AndAlso value1SortOrder <> value2SortOrder Then
                                            Return Int32.Parse(value1SortOrder).CompareTo(Int32.Parse(value2SortOrder))
                                        Else
                                            Return String.Compare(value1Fav, value2Fav)
                                        End If
                                    End If
                                    Return 1
                                End If
                                If filter Then Return 1
                                If value1GroupId = value2GroupId Then
                                    Return 1
                                Else
                                    If value1GroupId = "Online Users" OrElse value2GroupId = "Online Users" Then Return 1
                                    If frmUsers.IsFavouriteGroup(value1GroupId) AndAlso Not frmUsers.IsFavouriteGroup(value2GroupId) Then
                                        Return -1
                                    ElseIf Not frmUsers.IsFavouriteGroup(value1GroupId) AndAlso frmUsers.IsFavouriteGroup(value2GroupId) Then
                                        Return 1
                                    Else
                                        Return String.Compare(value1GroupId, value2GroupId)
                                    End If
                                End If
                            Case "C"
                                Return -1
                            ' A keyed U row goes before a CU row only when it is in the default
                            ' group. A keyless U row always comes first.
                            Case "CU"
                                If Not String.IsNullOrEmpty(value1Key) Then
                                    If value1DefaultGroup Then Return -1
                                    Return 1
                                End If
                                Return -1
                            ' U rows come after CG rows, and before O, CGU, AI and AIU rows.
                            Case "CG"
                                Return 1
                            Case "O"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                End Select
            Catch ex As Exception
                ' Failed conversions or missing columns are logged, and the comparison then
                ' reports the rows as equal through the Return below.
                LogData(ex)
            End Try
            ' Reached after a caught exception and for any type pair that no case above returns
            ' for. In both situations the two rows are treated as equal.
            Return 0
        End Function

    End Class

End Class
