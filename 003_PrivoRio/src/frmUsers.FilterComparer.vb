' Orders the rows of a user-list grid by comparing two DataGridViewRow objects through the
' TextAndImageCell in their first column. The cell's Tag string gives each row a kind, and the two
' kinds choose which rule applies. Shared flags read at call time also decide which rule block is
' tried first: the favourite-user display, the recent and all-users tabs, filter, offline-user
' grouping and SORT_VIEW. The blocks run top to bottom and the first Return ends the comparison,
' so moving or widening a block changes the order of every pair it covers. Two user rows are
' ordered by keys from one set, in varying order: search-result flag, favourite user, group and
' favourite group, descending rank, a name token matched against the main form's search box, and
' display name.
Imports OM.Common

Partial Public Class frmUsers
    Inherits Form

#Region "Class: CDataGridViewFilterComparer"
    Partial Public Class CDataGridViewFilterComparer : Implements IComparer

        ''' <summary>
        ''' Gives a negative result when row x belongs before row y and a positive one when it
        ''' belongs after. Fixed rules return -1 or 1, and name rules pass on the sign of
        ''' String.Compare. Besides the two rows it reads frmMain.txtSearch and the shared flags on
        ''' every call. The same pair can therefore compare differently once the search text, tab,
        ''' filter or SORT_VIEW changes, and the order is only consistent while that state stays the
        ''' same for a whole sort.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements _
         IComparer.Compare


            Dim r1 As DataGridViewRow
            Dim r2 As DataGridViewRow
            ' Never assigned, so it keeps the Integer default of 0. The closing Return hands that
            ' 0 back after a caught exception and for any pair that no rule returns for, and a
            ' sort reads 0 as the two rows being equal.
            Dim xValue1 As Integer


            ' These casts sit before the Try, so an argument that is not a DataGridViewRow raises
            ' InvalidCastException straight to the caller instead of being logged. A Nothing
            ' argument passes the cast and only fails at the first Cells access inside the Try,
            ' which ends in a result of 0.
            r1 = CType(x, DataGridViewRow)
            r2 = CType(y, DataGridViewRow)

            ' The tokens start as empty strings rather than Nothing. The ToLower and Contains
            ' calls in the token checks therefore never meet a null, even for rows whose name has
            ' no space or whose kind is not a user row.
            Dim IsOnline1 As String = ""
            Dim IsOnline2 As String = ""
            ' Receive the part of each cell value before the first '>'. They feed the token split
            ' below and the final String.Compare of display names in the user rules.
            Dim FirstName1 As String = ""
            Dim FirstName2 As String = ""
            ' From here every step is guarded. An unexpected cell type, a cell value of Nothing or
            ' a flag text that does not convert to Boolean all end in the Catch, which logs the
            ' exception and leaves the result at 0.
            Try
                ' The direct cast throws InvalidCastException when column 0 holds some other cell
                ' type. Such a row therefore fails into the Catch before any of its cell
                ' properties are used.
                Dim xValue As TextAndImageCell = CType(r1.Cells(0), TextAndImageCell)

                ' The Tag of cell 0 is the row kind that every branch below tests against fixed
                ' strings. A Tag of Nothing equals none of those strings under Visual Basic
                ' comparison, so such a row matches no rule and the pair falls through to 0.
                Dim mode1 As String = r1.Cells(0).Tag
                Dim mode2 As String = r2.Cells(0).Tag
                ' Lower-cased once per call and matched against lower-cased tokens, which makes
                ' the token checks case-insensitive. Every string contains the empty string, so an
                ' empty search box makes both tokens match, and the token checks then never decide
                ' an order.
                Dim searchText As String = frmMain.txtSearch.Text.ToLower
                ' Each property is read through a fresh cast of cell 0. Group names decide
                ' grouping, both through equality and through the IsFavouriteGroup test, and
                ' culture-sensitive String.Compare orders them when nothing else separates two
                ' rows.
                Dim groupname1 As String = CType(r1.Cells(0), TextAndImageCell).GroupName
                Dim groupname2 As String = CType(r2.Cells(0), TextAndImageCell).GroupName
                ' User ids are only passed to IsFavouriteUser and are never compared with each
                ' other. Two rows for the same user are therefore ordered by the same rules as any
                ' other pair.
                Dim Uid1 As String = CType(r1.Cells(0), TextAndImageCell).UserId
                Dim Uid2 As String = CType(r2.Cells(0), TextAndImageCell).UserId
                ' Rank is compared in descending order wherever it is used. The row with the
                ' larger rank returns -1 and goes first, so a rank-7 row precedes a rank-2 row.
                Dim rank1 As Long = CType(r1.Cells(0), TextAndImageCell).Rank
                Dim rank2 As Long = CType(r2.Cells(0), TextAndImageCell).Rank
                ' Custom chat group names and ids steer the rules for CU, CGU and CG rows, and for
                ' group or user rows whose custom group id is non-empty. The names are compared
                ' with String.Equals, so a difference in letter case counts as a different group.
                Dim CustomGroupName1 As String = CType(r1.Cells(0), TextAndImageCell).CustomChatGroupName
                Dim CustomGroupName2 As String = CType(r2.Cells(0), TextAndImageCell).CustomChatGroupName
                Dim CustomGroupId1 As String = CType(r1.Cells(0), TextAndImageCell).CustomGroupId
                Dim CustomGroupId2 As String = CType(r2.Cells(0), TextAndImageCell).CustomGroupId
                ' Kept as String but used directly as a Boolean condition, which relies on Visual
                ' Basic converting text such as "True", "False" or a number. Text that does not
                ' convert throws InvalidCastException, and the Catch turns that into a result of 0
                ' for the pair.
                Dim IsDefault1 As String = CType(r1.Cells(0), TextAndImageCell).IsDefaultGroup
                Dim IsDefault2 As String = CType(r2.Cells(0), TextAndImageCell).IsDefaultGroup
                ' Converted to Boolean the same way as the default flags. Where a rule tests it, a
                ' row flagged as a search result moves ahead of one that is not, and in most user
                ' rules this flag is read before rank and name.
                Dim IsUsersSearch1 As String = CType(r1.Cells(0), TextAndImageCell).IsUsersSearch
                Dim IsUsersSearch2 As String = CType(r2.Cells(0), TextAndImageCell).IsUsersSearch
                ' The cell value is cast to String. A value of Nothing makes the Contains call
                ' below throw NullReferenceException, so such a pair is logged and compares as 0.
                Dim data1 As String = CType(r1.Cells(0).Value, String)
                Dim data2 As String = CType(r2.Cells(0).Value, String)
                ' Cuts the value at the first '>'. For "Ann Smith>note", InStr returns 10, so Mid
                ' from position 1 for 9 characters gives "Ann Smith". A value without '>' is used
                ' whole, and a value starting with '>' gives an empty name.
                If data1.Contains(">") Then
                    FirstName1 = Mid(data1, 1, InStr(data1, ">") - 1)
                Else
                    FirstName1 = data1
                End If
                If data2.Contains(">") Then
                    FirstName2 = Mid(data2, 1, InStr(data2, ">") - 1)
                Else
                    FirstName2 = data2
                End If
                ' Only U and OU rows get a token, taken as the second space-separated word of the
                ' name, so "Ann Smith" yields "Smith". The Contains guard ensures the split result
                ' has an element at index 1. A double space yields an empty token, and every other
                ' row kind keeps the empty string.
                If FirstName1.Contains(" ") Then
                    If mode1 = "U" OrElse mode1 = "OU" Then
                        IsOnline1 = FirstName1.Split(" ")(1)
                    End If
                End If
                If FirstName2.Contains(" ") Then
                    If mode2 = "U" OrElse mode2 = "OU" Then
                        IsOnline2 = FirstName2.Split(" ")(1)
                    End If
                End If
                ' Two group rows never go on to the user rules. Favourite status, then the default
                ' flags, then the group names decide, and every path in this block returns.
                If mode1 = "G" AndAlso mode2 = "G" Then
                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                        ' A favourite group precedes a non-favourite one unless the default flags
                        ' point the other way. When only the second group is default the result is
                        ' 1, so the default group still comes first. With both default or neither,
                        ' the favourite wins with -1.
                        If IsDefault1 AndAlso Not IsDefault2 Then
                            Return -1
                        ElseIf IsDefault2 AndAlso Not IsDefault1 Then
                            Return 1
                        Else
                            Return -1
                        End If
                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                        ' The mirror of the case above. The favourite second group wins with 1,
                        ' except that a default first group facing a non-default second group
                        ' still returns -1.
                        If IsDefault1 AndAlso Not IsDefault2 Then
                            Return -1
                        ElseIf IsDefault2 AndAlso Not IsDefault1 Then
                            Return 1
                        Else
                            Return 1
                        End If
                    Else
                        ' Both groups are favourites or neither is. A lone default group goes
                        ' first; otherwise the names decide, which also orders two default groups.
                        If IsDefault1 AndAlso Not IsDefault2 Then
                            Return -1
                        ElseIf IsDefault2 AndAlso Not IsDefault1 Then
                            Return 1
                        End If
                        ' String.Compare is culture-sensitive and places a Nothing name before any
                        ' text, so a group without a name sorts first in this tier.
                        Return String.Compare(groupname1, groupname2)
                    End If
                End If
                ' Tried when the favourite-user view is off or when the recent or all-users tab is
                ' selected. It handles only pairs of U and OU rows, and a pair it does not return
                ' for falls through to the blocks below.
                If Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED Then
                    ' Two U rows always enter. A mix of U and OU rows enters only when offline
                    ' users are not a separate group, SORT_VIEW is SortType.Groups and filter is
                    ' off. With OFFLINEUSER_SEPARATEGROUP on, for example, a U row against an OU
                    ' row skips this block and is ordered by the later U-versus-OU rules.
                    If (mode1 = "U" AndAlso mode2 = "U") OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter AndAlso ((mode1 = "OU" AndAlso mode2 = "OU") OrElse ((mode1 = "U" AndAlso mode2 = "OU") OrElse (mode1 = "OU" AndAlso mode2 = "U")))) Then
                        ' Grouped sorting. The three branches below differ in whether favourite
                        ' users or search results are looked at first. All of them end in the same
                        ' fallback: group order for rows of different groups, and rank, token and
                        ' name for rows of one group.
                        If SORT_VIEW = SortType.Groups Then
                            ' Mixed U and OU pairs enter the block only with filter off, so only
                            ' two U rows reach this case. A favourite view that is switched on
                            ' here also means the recent or all-users tab is selected, because the
                            ' enclosing block requires one of them.
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                ' Both rows are favourites, so the favourite test cannot separate
                                ' them and the search-result flag is tested first. A row flagged
                                ' as a search result goes ahead with -1 or 1.
                                If IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                    If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        ' When both rows are search results, a U row precedes an
                                        ' OU row. Two rows of the same kind are then ordered by
                                        ' rank, token and name.
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            ' Rank sorts in descending order: rank 5 against rank
                                            ' 3 returns -1, so the higher rank appears first. Only
                                            ' equal ranks reach the token and name checks.
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                ' Runs only when at least one token is non-empty. A
                                                ' token containing the search text pushes its row
                                                ' after the other: with search text "sm", tokens
                                                ' "Smith" and "Jones" return 1 for the first row.
                                                ' When both or neither match, the names decide.
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                ' The last key after equal rank and an undecided
                                                ' token check. The display names before '>' are
                                                ' compared with String.Compare, whose sign becomes
                                                ' the result.
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            ' Among two search results only an OU row facing a U
                                            ' row is left here. It returns 1, so the U row stays
                                            ' ahead.
                                            Return 1
                                        End If
                                    Else
                                        ' Neither row is a search result. Rows of one group are
                                        ' ordered by rank, token and name, and rows of different
                                        ' groups follow the order of their groups.
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            ' Different groups. A group that passes
                                            ' IsFavouriteGroup puts its row before a row from a
                                            ' group that does not. Otherwise String.Compare of the
                                            ' two group names decides.
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' The rows are not both favourites. A single favourite user
                                    ' goes first before any other key, then search results lead,
                                    ' then the same search and group rules as above apply.
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            ' Both rows are search results with equal favourite
                                            ' status, so rank is compared next. Ranks 4 and 4 move
                                            ' on to the token check and then the names.
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            Return 1
                                        End If
                                    Else
                                        ' Unflagged rows of one group. Here equal ranks go
                                        ' straight to the name comparison, without the
                                        ' search-token step that the other same-group rules apply.
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Grouped sorting without the filter-and-favourites case: search
                                ' results lead. Between two search results, favourite users are
                                ' tested before rank. Unflagged rows fall back to the group order.
                                If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                    Return -1
                                ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                    Return 1
                                ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                    If mode1 = "U" AndAlso mode2 = "OU" Then
                                        Return -1
                                    ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                        ' Inside this pair of search results, favourite status
                                        ' outranks rank. A favourite with rank 1 therefore sorts
                                        ' ahead of a non-favourite with rank 9.
                                        If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                            Return 1
                                        ElseIf rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                        ' Two OU search results use the same keys as two U search
                                        ' results: favourite user, then descending rank, then
                                        ' token, then name.
                                        If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                            Return 1
                                        ElseIf rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        ' An OU search result facing a U search result returns 1,
                                        ' keeping U rows first as the other sub-branches do.
                                        Return 1
                                    End If
                                Else
                                    ' Rows not flagged as search results. One group is ordered by
                                    ' rank, token and name; different groups by favourite group
                                    ' and then group name.
                                    If groupname1 = groupname2 Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        ' A favourite group precedes an ordinary one. Two
                                        ' favourite or two ordinary groups compare by name, so
                                        ' "Design" comes before "Sales".
                                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                            Return 1
                                        Else
                                            Return String.Compare(groupname1, groupname2)
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                            ' Reached when SORT_VIEW is not groups, the favourite view is on and
                            ' the all-users tab is not selected. The enclosing block then requires
                            ' the recent tab. Mixed U and OU pairs need grouped sorting to enter
                            ' the block, so only two U rows reach this branch and the two after
                            ' it.
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                    If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            ' Two favourite search results are ordered by rank.
                                            ' Rank 2 against rank 8 returns 1, placing the rank-8
                                            ' row first.
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            Return 1
                                        End If
                                    Else
                                        ' Neither row is flagged. The same group is ordered by
                                        ' rank, token and name; different groups by favourite
                                        ' group and then group name.
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' The rows are not both favourites. A lone favourite user
                                    ' leads, then search results, and two search results are
                                    ' ordered by rank, token and name.
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            Return 1
                                        End If
                                    Else
                                        ' Unflagged rows. Here equal ranks in one group also go
                                        ' through the token check before the names are compared.
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Outside the filter-and-favourites case the search flag leads.
                                ' Two search results are ordered by rank, token and name, and
                                ' favourite status is not tested for them here.
                                If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                    Return -1
                                ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                    Return 1
                                ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                    If mode1 = "U" AndAlso mode2 = "OU" Then
                                        Return -1
                                    ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    If groupname1 = groupname2 Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                            Return 1
                                        Else
                                            Return String.Compare(groupname1, groupname2)
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf groupname1 = groupname2 Then
                            ' Reached without grouped sorting, with the favourite view off or the
                            ' all-users tab selected, for two U rows whose group names are equal.
                            ' Filter together with the favourite view here implies the all-users
                            ' tab, since the favourite view on only gets this far with that tab.
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                    If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            Return 1
                                        End If
                                    Else
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' The rows are not both favourites. A lone favourite user
                                    ' comes first, then search results, then rank, token and name
                                    ' for rows of this shared group.
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                        Return -1
                                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                        Return 1
                                    ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                        If mode1 = "U" AndAlso mode2 = "OU" Then
                                            Return -1
                                        ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                                Return 1
                                            ElseIf rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            Return 1
                                        End If
                                    Else
                                        ' Unflagged rows of the shared group are ordered by
                                        ' descending rank, then by the token check, then by name.
                                        If groupname1 = groupname2 Then
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            Else
                                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                        Return 1
                                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                        Return -1
                                                    End If
                                                End If
                                                Return String.Compare(FirstName1, FirstName2)
                                            End If
                                        Else
                                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                                Return -1
                                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                                Return 1
                                            Else
                                                Return String.Compare(groupname1, groupname2)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Without filter and favourites, the search flag decides first.
                                ' Two search results, or two unflagged rows of the group, are
                                ' ordered by rank, search token and name.
                                If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                    Return -1
                                ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                    Return 1
                                ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                    If mode1 = "U" AndAlso mode2 = "OU" Then
                                        Return -1
                                    ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                        ' Two search results from the same group: rank 10 beats
                                        ' rank 6 with -1. Equal ranks go on to the token check and
                                        ' then the names.
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    If groupname1 = groupname2 Then
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        Else
                                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                    Return 1
                                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                    Return -1
                                                End If
                                            End If
                                            Return String.Compare(FirstName1, FirstName2)
                                        End If
                                    Else
                                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                            Return 1
                                        Else
                                            Return String.Compare(groupname1, groupname2)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Two U rows from different groups outside grouped sorting. Search
                            ' results lead. Two search results go by favourite user, rank, token
                            ' and name, and unflagged rows follow the order of their groups.
                            If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                Return -1
                            ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                Return 1
                            ElseIf IsUsersSearch1 AndAlso IsUsersSearch2 Then
                                If mode1 = "U" AndAlso mode2 = "OU" Then
                                    Return -1
                                ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                                    ' Between two search results in different groups, a favourite
                                    ' user leads before rank is read.
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                ElseIf mode1 = "OU" AndAlso mode2 = "OU" Then
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    Return 1
                                End If
                            Else
                                ' The groups differ in this branch, so unflagged rows are ordered
                                ' by favourite group and then by group name.
                                If groupname1 = groupname2 Then
                                    If rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                        Return 1
                                    Else
                                        Return String.Compare(groupname1, groupname2)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Two OU rows reach this block in two cases. Either the favourite view is on with
                ' neither the recent nor the all-users tab selected. Or the block above did not
                ' admit them because offline users form a separate group, filter is on or
                ' SORT_VIEW is not groups.
                If mode1 = "OU" AndAlso mode2 = "OU" Then
                    ' With filter and favourites, two favourites are split first by search flag,
                    ' then by group, rank, token and name. Otherwise a lone favourite leads before
                    ' the search flag is looked at.
                    If filter AndAlso SHOW_FAVOURITE_USERS Then
                        If IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                            If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                Return -1
                            ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                Return 1
                            Else
                                ' Same group: rank, token, name. Different groups: favourite group
                                ' first, then group name.
                                If groupname1 = groupname2 Then
                                    If rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        ' Equal ranks in one group. The token check runs only when
                                        ' one of the tokens is non-empty, and then the names
                                        ' decide.
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                        Return 1
                                    Else
                                        Return String.Compare(groupname1, groupname2)
                                    End If
                                End If
                            End If
                        Else
                            If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                Return -1
                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                Return 1
                            ElseIf IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                Return -1
                            ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                Return 1
                            Else
                                If groupname1 = groupname2 Then
                                    If rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                        Return 1
                                    Else
                                        Return String.Compare(groupname1, groupname2)
                                    End If
                                End If
                            End If
                        End If
                    ElseIf SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                        ' Favourite view with neither tab selected. Rows are compared by custom
                        ' chat group name before any user key is read.
                        If CustomGroupName1 <> CustomGroupName2 Then
                            ' When the custom names differ, a row whose default flag is set goes
                            ' first. Row 1 is tested first, so two default rows return -1.
                            ' Otherwise names "Alpha" and "Beta" give a negative String.Compare,
                            ' and the Alpha row goes first.
                            If IsDefault1 Then
                                Return -1
                            ElseIf IsDefault2 Then
                                Return 1
                            Else
                                Return String.Compare(CustomGroupName1, CustomGroupName2)
                            End If
                        Else
                            ' Same custom chat group: search result first, then favourite user,
                            ' then group, rank, token and name.
                            If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                Return -1
                            ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                Return 1
                            ElseIf IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                Return -1
                            ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                Return 1
                            Else
                                ' Same search and favourite status. One group is ordered by rank,
                                ' token and name, and different groups by favourite group and then
                                ' name.
                                If groupname1 = groupname2 Then
                                    If rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                        Return 1
                                    Else
                                        Return String.Compare(groupname1, groupname2)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The remaining OU pairs. A search result comes first; inside one group a
                        ' favourite user leads; then the group and rank rules below apply.
                        If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                            Return -1
                        ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                            Return 1
                        Else
                            If groupname1 = groupname2 Then
                                ' Inside one group a lone favourite user leads. If both or neither
                                ' are favourites, the code goes on to the group and rank tests.
                                If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                    Return -1
                                ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                    Return 1
                                End If
                            End If
                            ' Different groups: favourite group first, then group name. Equal
                            ' groups fall to rank, token and name.
                            If groupname1 <> groupname2 Then
                                If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                    Return -1
                                ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                    Return 1
                                Else
                                    Return String.Compare(groupname1, groupname2)
                                End If
                            Else
                                If rank1 > rank2 Then
                                    Return -1
                                ElseIf rank1 < rank2 Then
                                    Return 1
                                Else
                                    If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                        If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                            Return 1
                                        ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                            Return -1
                                        End If
                                    End If
                                    Return String.Compare(FirstName1, FirstName2)
                                End If
                            End If
                        End If
                    End If
                End If
                ' Group row against user row, under the same view flags as the user block above.
                If Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED Then
                    ' A G row facing a U row always enters. A G row facing an OU row enters only
                    ' with offline users not separated, grouped sorting on and filter off.
                    If (mode1 = "G" AndAlso mode2 = "U") OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter AndAlso mode1 = "G" AndAlso mode2 = "OU") Then
                        ' With filter on, every group row goes ahead of the user row it is
                        ' compared with.
                        If filter Then
                            Return -1
                        End If
                        ' Same group name. A default group goes first; otherwise a user flagged as
                        ' a search result rises above the group. Failing both, the group's rank
                        ' and the user's rank decide, and equal ranks return -1 so the group row
                        ' stays ahead.
                        If groupname1 = groupname2 Then
                            If IsDefault1 Then
                                Return -1
                            ElseIf IsUsersSearch2 Then
                                Return 1
                            Else
                                If groupname1 <> groupname2 Then
                                    If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                        Return 1
                                    Else
                                        Return String.Compare(groupname1, groupname2)
                                    End If
                                Else
                                    If rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    End If
                                    Return -1
                                End If
                            End If
                        Else
                            ' When either group name is the literal "Online Users", a default
                            ' group row goes first. Otherwise the two groups are ordered by
                            ' favourite status and then by name.
                            If groupname1 = "Online Users" OrElse groupname2 = "Online Users" Then
                                If IsDefault1 Then
                                    Return -1
                                Else
                                    If groupname1 <> groupname2 Then
                                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                            Return 1
                                        Else
                                            Return String.Compare(groupname1, groupname2)
                                        End If
                                    Else
                                        If rank1 > rank2 Then
                                            Return -1
                                        ElseIf rank1 < rank2 Then
                                            Return 1
                                        End If
                                        Return -1
                                    End If
                                End If


                            Else
                                ' A favourite group row against a user from a non-favourite group.
                                ' A default group row goes first; otherwise the group names are
                                ' compared with String.Compare, so favourite status alone does not
                                ' place the group first here.
                                If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                    If IsDefault1 Then
                                        Return -1
                                    Else
                                        If groupname1 <> groupname2 Then
                                            Return String.Compare(groupname1, groupname2)
                                        Else
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            End If
                                            Return -1
                                        End If
                                    End If
                                ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                    ' A non-favourite group row against a user from a favourite
                                    ' group. A default group row goes first; otherwise the result
                                    ' is 1, placing the user's favourite group ahead.
                                    If IsDefault1 Then
                                        Return -1
                                    Else
                                        If groupname1 <> groupname2 Then
                                            Return 1
                                        Else
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            End If
                                            Return -1
                                        End If
                                    End If
                                Else
                                    ' Both groups are favourites or neither is. The default group
                                    ' comes first, otherwise the group names set the order.
                                    If IsDefault1 Then
                                        Return -1
                                    Else
                                        If groupname1 <> groupname2 Then
                                            Return String.Compare(groupname1, groupname2)
                                        Else
                                            If rank1 > rank2 Then
                                                Return -1
                                            ElseIf rank1 < rank2 Then
                                                Return 1
                                            End If
                                            Return -1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' This chain does not read the view flags. It covers pairs of CU, CGU, O and G
                ' rows and the U pairs that the earlier blocks left.
                If mode1 = "CU" AndAlso mode2 = "CU" Then
                    ' Two CU rows compare by the display name before '>'.
                    Return String.Compare(FirstName1, FirstName2)
                ElseIf mode1 = "CGU" AndAlso mode2 = "CGU" Then
                    ' Two CGU rows compare by the whole cell value, so text after '>' separates
                    ' rows whose names are equal.
                    Return String.Compare(data1, data2)
                ElseIf mode1 = "G" AndAlso mode2 = "O" Then
                    ' A G row goes ahead of an O row only if its group is default; otherwise the O
                    ' row comes first.
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "CGU" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                    ' A G row with a non-empty custom group id and the same custom chat group name
                    ' precedes the CGU row. The fixed-pair table below also returns -1 for the
                    ' other G/CGU pairs.
                    Return -1
                ElseIf mode1 = "G" AndAlso mode2 = "CU" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                    ' The same test for a CU row: the group row goes ahead of a CU row of the
                    ' custom group that shares its name.
                    Return -1
                ElseIf mode1 = "G" AndAlso mode2 = "CU" AndAlso Not CustomGroupId1.Equals("") AndAlso Not CustomGroupName1.Equals(CustomGroupName2) Then
                    ' Different custom names. A default group row goes first, otherwise the custom
                    ' chat group names are compared. A G row with an empty custom id is ordered by
                    ' the later G/CU entry instead.
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return String.Compare(CustomGroupName1, CustomGroupName2)
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "U" Then
                    ' Two U rows reach this only when the earlier blocks returned nothing for
                    ' them. For U pairs that happens when the favourite view is on with neither
                    ' tab selected. The keys are search flag, then favourite user, then group and
                    ' rank.
                    If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                        Return -1
                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                        Return 1
                    ElseIf IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                        Return -1
                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                        Return 1
                    Else
                        ' Same favourite status. One group is ordered by rank, token and name;
                        ' rows of different groups by String.Compare of the group names alone,
                        ' with no favourite-group step.
                        If groupname1 = groupname2 Then
                            If rank1 > rank2 Then
                                Return -1
                            ElseIf rank1 < rank2 Then
                                Return 1
                            Else
                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                        Return 1
                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                        Return -1
                                    End If
                                End If
                                Return String.Compare(FirstName1, FirstName2)
                            End If
                        Else
                            Return String.Compare(groupname1, groupname2)
                        End If
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "CU" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                    Return -1
                End If
                ' A G row with a custom group id goes ahead of a user row that shares its custom
                ' chat group name.
                If mode1 = "G" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                            Return -1
                        End If
                    End If
                End If
                ' Different custom chat groups: a default group row leads, otherwise the custom
                ' names decide.
                If mode1 = "G" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If Not CustomGroupId1.Equals("") AndAlso Not CustomGroupName1.Equals(CustomGroupName2) Then
                            If IsDefault1 Then
                                Return -1
                            Else
                                Return String.Compare(CustomGroupName1, CustomGroupName2)
                            End If
                        End If
                    End If
                End If
                ' CU against G. When the group has a custom id and the custom names differ, the CU
                ' row goes first.
                If mode1 = "CU" AndAlso mode2 = "G" AndAlso Not CustomGroupId2.Equals("") AndAlso Not CustomGroupName1.Equals(CustomGroupName2) Then
                    Return -1
                ElseIf mode1 = "CU" AndAlso mode2 = "G" AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                    ' With equal custom names, the CU row gives way only to a default group.
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "U" Then
                    ' G against U gets here only when the favourite view is on with neither tab
                    ' selected, and only if the custom group rules just above did not return. The
                    ' earlier group-versus-user block returns for every G/U pair it admits. A
                    ' default group leads, then a search-result user, then a group ahead of users
                    ' that share its name.
                    If IsDefault1 Then
                        Return -1
                    ElseIf IsUsersSearch2 Then
                        Return 1
                    Else
                        If groupname1 = groupname2 Then
                            Return -1
                        Else
                            ' Different groups: favourite group first, otherwise name order
                            ' decides where the group row falls among the users.
                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                Return -1
                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                Return 1
                            Else
                                Return String.Compare(groupname1, groupname2)
                            End If
                        End If
                    End If
                End If
                ' A user row against a G row whose custom id is set and whose custom name differs.
                ' The user row's own default flag can put it first; otherwise the custom names
                ' decide.
                If mode1 = "OU" OrElse mode1 = "U" Then
                    If mode2 = "G" AndAlso Not CustomGroupId2.Equals("") AndAlso Not CustomGroupName1.Equals(CustomGroupName2) Then
                        If IsDefault1 Then
                            Return -1
                        Else
                            Return String.Compare(CustomGroupName1, CustomGroupName2)
                        End If
                    End If
                End If
                ' This test reads the user row's custom id. When it is set and the custom names
                ' are equal, the user goes after the group.
                If mode1 = "OU" OrElse mode1 = "U" Then
                    If mode2 = "G" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                        Return 1
                    End If
                End If
                If mode1 = "CU" AndAlso mode2 = "CU" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                    Return String.Compare(FirstName1, FirstName2)
                End If
                ' CU against a U or OU row. The user goes first only when it is a search result;
                ' otherwise the CU row leads. This test and the next give the same answer for
                ' equal and unequal custom names, so together they settle every such pair.
                If mode1 = "CU" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If CustomGroupName1.Equals(CustomGroupName2) Then
                            If IsUsersSearch2 Then
                                Return 1
                            Else
                                Return -1
                            End If
                        End If
                    End If
                End If
                If mode1 = "CU" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If Not CustomGroupName1.Equals(CustomGroupName2) Then
                            If IsUsersSearch2 Then
                                Return 1
                            Else
                                Return -1
                            End If
                        End If
                    End If
                End If
                ' A user against a CU row of the same custom group, with row 1's custom id set.
                ' Row 1's default flag puts the user first, otherwise the CU row leads.
                If mode1 = "OU" OrElse mode1 = "U" Then
                    If mode2 = "CU" AndAlso Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                        If IsDefault1 Then
                            Return -1
                        Else
                            Return 1
                        End If
                    End If
                End If
                ' Two U rows and two OU rows have already returned above, so only mixed U and OU
                ' pairs can be here. With row 1's custom id set and a shared custom chat group, a
                ' search result comes first.
                If mode1 = "U" OrElse mode1 = "OU" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If Not CustomGroupId1.Equals("") AndAlso CustomGroupName1.Equals(CustomGroupName2) Then
                            If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                                Return -1
                            ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                                Return 1
                            Else
                                ' Same group: favourite user, rank, token and name, in that order.
                                ' Rows of different groups are compared by group name only.
                                If groupname1 = groupname2 Then
                                    If IsFavouriteUser(Uid1) AndAlso Not IsFavouriteUser(Uid2) Then
                                        Return -1
                                    ElseIf Not IsFavouriteUser(Uid1) AndAlso IsFavouriteUser(Uid2) Then
                                        Return 1
                                    ElseIf rank1 > rank2 Then
                                        Return -1
                                    ElseIf rank1 < rank2 Then
                                        Return 1
                                    Else
                                        If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                            If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                                Return 1
                                            ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                                Return -1
                                            End If
                                        End If
                                        Return String.Compare(FirstName1, FirstName2)
                                    End If
                                Else
                                    Return String.Compare(groupname1, groupname2)
                                End If
                            End If
                        End If
                    End If
                End If
                ' Different custom chat groups with row 1's custom id set. Row 1's default flag
                ' wins, otherwise the custom names decide.
                If mode1 = "U" OrElse mode1 = "OU" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If Not CustomGroupId1.Equals("") AndAlso Not CustomGroupName1.Equals(CustomGroupName2) Then
                            If IsDefault1 Then
                                Return -1
                            Else
                                Return String.Compare(CustomGroupName1, CustomGroupName2)
                            End If
                        End If
                    End If
                End If
                ' From here each test fixes the order of one ordered pair of row kinds. Among the
                ' constant entries the order runs O, C, CU, CG, CGU. For example, O before C, C
                ' before CU, CU before CG and CG before CGU, with every reverse pair returning 1.
                ' G rows defer to the default flag.
                If mode1 = "G" AndAlso mode2 = "CG" Then
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "C" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "O" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "O" Then
                    Return 1
                ElseIf mode1 = "O" AndAlso mode2 = "C" Then
                    Return -1
                ElseIf mode1 = "O" AndAlso mode2 = "G" Then
                    ' O against G. Both default gives 1, only the O row default gives -1, only the
                    ' group default gives 1, and neither gives -1. The inner kind test always sees
                    ' "O" here.
                    If IsDefault1 AndAlso IsDefault2 Then
                        If mode1 = "O" Then
                            Return 1
                        Else
                            Return -1
                        End If
                    ElseIf IsDefault1 Then
                        Return -1
                    Else
                        If IsDefault2 Then
                            Return 1
                        Else
                            Return -1
                        End If
                    End If
                ElseIf mode1 = "C" AndAlso mode2 = "G" Then
                    ' C against G: the C row follows a default group and precedes any other group.
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "C" AndAlso mode2 = "O" Then
                    ' O and C rows sit ahead of CU rows, and an O row also precedes C, OU and CGU
                    ' rows.
                    Return 1
                ElseIf mode1 = "O" AndAlso mode2 = "OU" Then
                    Return -1
                ElseIf mode1 = "O" AndAlso mode2 = "CU" Then
                    Return -1
                ElseIf mode1 = "C" AndAlso mode2 = "CU" Then
                    Return -1
                ElseIf mode1 = "O" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "OU" Then
                    ' A CG or C row against an OU row. A search-result user goes first, otherwise
                    ' the CG or C row leads; the reverse pairs below mirror this.
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "C" AndAlso mode2 = "OU" Then
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "O" Then
                    ' An OU row always follows an O row, even as a search result. A U row facing
                    ' an O row goes first only when it is a search result.
                    Return 1
                ElseIf mode1 = "G" AndAlso mode2 = "CU" Then
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "CU" AndAlso mode2 = "G" Then
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "CGU" AndAlso mode2 = "G" Then
                    Return 1
                ElseIf mode1 = "CG" AndAlso mode2 = "CG" Then
                    ' Two CG rows: a blank custom chat group name sorts first, and otherwise the
                    ' custom names are compared.
                    If CustomGroupName1.Equals("") AndAlso Not CustomGroupName2.Equals("") Then
                        Return -1
                    ElseIf CustomGroupName2.Equals("") AndAlso Not CustomGroupName1.Equals("") Then
                        Return 1
                    Else
                        Return String.Compare(CustomGroupName1, CustomGroupName2)
                    End If
                ElseIf mode1 = "CGU" AndAlso mode2 = "O" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "O" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "C" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "CU" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "C" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "C" Then
                    Return 1
                ElseIf mode1 = "CG" AndAlso mode2 = "CU" Then
                    Return 1
                ElseIf mode1 = "CGU" AndAlso mode2 = "CU" Then
                    Return 1
                ElseIf mode1 = "CGU" AndAlso mode2 = "CG" Then
                    Return 1
                ElseIf mode1 = "OU" AndAlso mode2 = "C" Then
                    ' User rows against C, CG and CGU rows go first only as search results;
                    ' otherwise they follow.
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "CG" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "O" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "G" Then
                    ' OU against G. A default group leads, then a search-result user. Different
                    ' groups follow favourite group and then name, and a user after a group of the
                    ' same name returns 1.
                    If IsDefault2 Then
                        Return 1
                    ElseIf IsUsersSearch1 Then
                        Return -1
                    Else
                        If groupname1 <> groupname2 Then
                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                Return -1
                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                Return 1
                            Else
                                Return String.Compare(groupname1, groupname2)
                            End If
                        Else
                            Return 1
                        End If
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "C" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "CGU" AndAlso mode2 = "C" Then
                    Return 1
                ElseIf mode1 = "CG" AndAlso mode2 = "G" Then
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "CG" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "CGU" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "O" AndAlso mode2 = "U" Then
                    ' O against U mirrors the U-against-O rule: a search-result user goes ahead of
                    ' the O row, otherwise the O row leads.
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "CGU" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "CGU" AndAlso mode2 = "OU" Then
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "C" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "C" AndAlso mode2 = "U" Then
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "CG" AndAlso mode2 = "U" Then
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "AIU" AndAlso mode2 = "AIU" Then
                    ' Two AIU rows compare by display name. An AI row precedes any AIU row in
                    ' either argument order.
                    Return String.Compare(FirstName1, FirstName2)
                ElseIf mode1 = "AI" AndAlso mode2 = "AIU" Then
                    Return -1
                ElseIf mode1 = "AIU" AndAlso mode2 = "AI" Then
                    Return 1
                ElseIf mode1 = "AI" AndAlso mode2 = "G" Then
                    ' AI rows follow a default group and precede other groups; the reverse pair
                    ' mirrors this.
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "AI" Then
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "AI" AndAlso mode2 = "O" Then
                    ' An AI row follows O, C and CU rows and comes before CG and CGU rows.
                    Return 1
                ElseIf mode1 = "O" AndAlso mode2 = "AI" Then
                    Return -1
                ElseIf mode1 = "AI" AndAlso mode2 = "C" Then
                    Return 1
                ElseIf mode1 = "C" AndAlso mode2 = "AI" Then
                    Return -1
                ElseIf mode1 = "AI" AndAlso mode2 = "CU" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "AI" Then
                    Return -1
                ElseIf mode1 = "AI" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "AI" Then
                    Return 1
                ElseIf mode1 = "AI" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "CGU" AndAlso mode2 = "AI" Then
                    Return 1
                ElseIf mode1 = "AI" AndAlso mode2 = "U" Then
                    ' AI against user rows: a search-result user moves ahead, otherwise the AI row
                    ' leads.
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "AI" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "AI" AndAlso mode2 = "OU" Then
                    If IsUsersSearch2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "AI" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "AIU" Then
                    ' AIU rows sit against G the same way AI rows do: after a default group and
                    ' before other groups. Both kinds follow O rows.
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "AIU" AndAlso mode2 = "G" Then
                    If IsDefault2 Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf mode1 = "O" AndAlso mode2 = "AIU" Then
                    Return -1
                ElseIf mode1 = "AIU" AndAlso mode2 = "O" Then
                    Return 1
                End If
                ' AIU against U or OU: the user goes first only as a search result. The next test
                ' mirrors this for the reverse order.
                If mode1 = "AIU" Then
                    If mode2 = "OU" OrElse mode2 = "U" Then
                        If IsUsersSearch2 Then
                            Return 1
                        Else
                            Return -1
                        End If
                    End If
                End If
                If mode1 = "OU" OrElse mode1 = "U" Then
                    If mode2 = "AIU" Then
                        If IsUsersSearch1 Then
                            Return -1
                        Else
                            Return 1
                        End If
                    End If
                End If
                ' AIU follows C and CU rows and precedes CG and CGU rows, the same positions that
                ' AI rows take.
                If mode1 = "AIU" AndAlso mode2 = "C" Then
                    Return 1
                ElseIf mode1 = "C" AndAlso mode2 = "AIU" Then
                    Return -1
                ElseIf mode1 = "AIU" AndAlso mode2 = "CU" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "AIU" Then
                    Return -1
                ElseIf mode1 = "AIU" AndAlso mode2 = "CG" Then
                    Return -1
                ElseIf mode1 = "CG" AndAlso mode2 = "AIU" Then
                    Return 1
                ElseIf mode1 = "AIU" AndAlso mode2 = "CGU" Then
                    Return -1
                ElseIf mode1 = "CGU" AndAlso mode2 = "AIU" Then
                    Return 1
                ElseIf (mode1 = "U" AndAlso mode2 = "G") OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter AndAlso mode1 = "OU" AndAlso mode2 = "G") Then
                    ' U against G when no earlier rule returned. Filter on, a default group or a
                    ' group of the same name all put the group first with 1. Past those checks the
                    ' group is not default, so an "Online Users" name on either side puts the user
                    ' first. Other pairs follow favourite group and then group name.
                    If filter Then
                        Return 1
                    End If
                    If IsDefault2 Then
                        Return 1
                    End If
                    If groupname1 = groupname2 Then
                        Return 1
                    End If
                    If groupname1 = "Online Users" OrElse groupname2 = "Online Users" Then
                        If IsDefault2 Then
                            Return 1
                        Else
                            Return -1
                        End If
                    Else
                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                            Return -1
                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                            Return 1
                        Else
                            Return String.Compare(groupname1, groupname2)
                        End If
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "OU" Then
                    ' G against OU when the earlier group block did not take the pair. A default
                    ' group goes first, then a search-result user, then the group ahead of users
                    ' sharing its name. Any remaining pair follows favourite group and then name.
                    If IsDefault1 Then
                        Return -1
                    ElseIf IsUsersSearch2 Then
                        Return 1
                    Else
                        If groupname1 = groupname2 Then
                            Return -1
                        Else
                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                Return -1
                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                Return 1
                            Else
                                Return String.Compare(groupname1, groupname2)
                            End If
                        End If
                    End If
                ElseIf mode1 = "G" AndAlso mode2 = "C" Then
                    ' G against C: only a default group precedes the C row.
                    If IsDefault1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                End If
                If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Groups Then
                    If mode1 = "OU" AndAlso mode2 = "G" Then
                        If IsDefault2 Then
                            Return 1
                        ElseIf IsUsersSearch1 Then
                            Return -1
                        Else
                            If groupname1 = groupname2 Then
                                Return 1
                            Else
                                Return String.Compare(groupname1, groupname2)
                            End If
                        End If
                    End If
                End If
                If mode1 = "C" AndAlso mode2 = "G" Then
                    Return 1
                ElseIf mode1 = "U" AndAlso mode2 = "OU" Then
                    ' U against OU rows left by the earlier blocks, for example when offline users
                    ' form a separate group. A lone search result leads. Unflagged rows go by
                    ' favourite group and group name across groups, and by rank and token within
                    ' one group.
                    If IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                        Return -1
                    ElseIf IsUsersSearch2 AndAlso Not IsUsersSearch1 Then
                        Return 1
                    ElseIf Not IsUsersSearch1 AndAlso Not IsUsersSearch2 Then
                        ' Neither row is flagged. Different groups are ordered by favourite group
                        ' and then name; one group by descending rank and then the token check.
                        If groupname1 <> groupname2 Then
                            If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                                Return -1
                            ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                                Return 1
                            Else
                                Return String.Compare(groupname1, groupname2)
                            End If
                        ElseIf rank1 > rank2 Then
                            Return -1
                        ElseIf rank1 < rank2 Then
                            Return 1
                        Else
                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                    Return 1
                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                    Return -1
                                End If
                            End If
                            ' Equal rank with an undecided token check returns -1, so the U row
                            ' stays ahead of the OU row.
                            Return -1
                        End If
                    ElseIf groupname1 <> groupname2 Then
                        ' Two search results in different groups: the U row goes first with -1.
                        If (mode1 = "U" AndAlso mode2 = "U") OrElse (mode1 = "OU" AndAlso mode2 = "OU") Then
                            Return String.Compare(groupname1, groupname2)
                        ElseIf mode1 = "U" AndAlso mode2 = "OU" Then
                            Return -1
                        ElseIf mode1 = "OU" AndAlso mode2 = "U" Then
                            Return 1
                        End If
                    Else
                        ' Two search results in the same group are ordered by display name.
                        Return String.Compare(FirstName1, FirstName2)
                    End If
                ElseIf mode1 = "U" AndAlso mode2 = "CU" Then
                    ' A U or OU row against a CU row: a search-result user leads, otherwise the CU
                    ' row does.
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "OU" AndAlso mode2 = "CU" Then
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf mode1 = "CU" AndAlso mode2 = "OU" Then
                    Return 1
                ElseIf mode1 = "CU" AndAlso mode2 = "U" Then
                    Return 1
                ElseIf mode1 = "OU" AndAlso mode2 = "U" Then
                    ' OU against U rows left by the earlier blocks. Two search results go by rank,
                    ' token and name within one group; across groups the U row goes first.
                    If IsUsersSearch1 AndAlso IsUsersSearch2 Then
                        If groupname1 = groupname2 Then
                            If rank1 > rank2 Then
                                Return -1
                            ElseIf rank1 < rank2 Then
                                Return 1
                            Else
                                If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                    If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                        Return 1
                                    ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                        Return -1
                                    End If
                                End If
                                Return String.Compare(FirstName1, FirstName2)
                            End If
                        ElseIf groupname1 <> groupname2 Then
                            If (mode1 = "U" AndAlso mode2 = "U") OrElse (mode1 = "OU" AndAlso mode2 = "OU") Then
                                Return String.Compare(groupname1, groupname2)
                            ElseIf mode1 = "U" AndAlso mode2 = "OU" Then
                                Return -1
                            ElseIf mode1 = "OU" AndAlso mode2 = "U" Then
                                Return 1
                            End If
                        Else
                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                    Return 1
                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                    Return -1
                                End If
                            End If
                            Return String.Compare(FirstName1, FirstName2)
                        End If
                    ElseIf IsUsersSearch1 Then
                        ' Only one row is flagged as a search result, and that row leads.
                        Return -1
                    ElseIf IsUsersSearch2 Then
                        Return 1
                    ElseIf groupname1 = groupname2 Then
                        If rank1 > rank2 Then
                            Return -1
                        ElseIf rank1 < rank2 Then
                            Return 1
                        Else
                            If Not String.IsNullOrEmpty(IsOnline1) OrElse Not String.IsNullOrEmpty(IsOnline2) Then
                                If IsOnline1.ToLower.Contains(searchText) AndAlso Not IsOnline2.ToLower.Contains(searchText) Then
                                    Return 1
                                ElseIf Not IsOnline1.ToLower.Contains(searchText) AndAlso IsOnline2.ToLower.Contains(searchText) Then
                                    Return -1
                                End If
                            End If
                            Return String.Compare(FirstName1, FirstName2)
                        End If
                    Else
                        If IsFavouriteGroup(groupname1) AndAlso Not IsFavouriteGroup(groupname2) Then
                            Return -1
                        ElseIf Not IsFavouriteGroup(groupname1) AndAlso IsFavouriteGroup(groupname2) Then
                            Return 1
                        Else
                            Return String.Compare(groupname1, groupname2)
                        End If
                    End If
                    If IsUsersSearch1 Then
                        Return -1
                    Else
                        Return 1
                    End If
                End If

            Catch ex As Exception
                ' Logs the exception through Func.LogData and falls through to the final Return,
                ' so any failure makes the pair compare as equal.
                Func.LogData(ex)
            End Try
            ' Reached after an exception or when no rule matched the two kinds, for example two O
            ' rows or two C rows, and returns 0.
            Return xValue1
        End Function
    End Class
#End Region

End Class
