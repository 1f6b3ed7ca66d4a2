Imports OM.Common

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Class CDataGridViewFilterComparer"

    Partial Class CDataGridViewFilterComparer
        Implements IComparer

#Region "IComparer Members"

        ''' <summary>
        ''' Orders two contact-list rows for a sort. A negative result puts x above y, a positive
        ''' one puts it below, and zero leaves them equal. The choice is a first-match chain keyed
        ''' on the type tags in cell 0's Tag. An earlier branch hides any later branch for the same
        ''' pair of tags.
        ''' </summary>
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            ' These two casts sit outside the Try. An argument that is not a DataGridViewRow
            ' throws to the caller here and is never logged.
            Dim row1 As DataGridViewRow = DirectCast(x, DataGridViewRow)
            ' Only cell 0 of each row is read below, and nothing in either row is changed. Besides
            ' the two rows, the result depends on the live search text and on the global view
            ' settings tested in the branches, so the same pair can compare differently after the
            ' user types or switches view.
            Dim row2 As DataGridViewRow = DirectCast(y, DataGridViewRow)

            ' Both last names default to empty. Rows whose name has no space, or that are not U or
            ' OU rows, keep the empty value and skip the last-name tie-break.
            Dim lastName1 As String = ""
            Dim lastName2 As String = ""
            ' The parsed display names start empty and are replaced before any branch reads them.
            ' They decide through String.Compare when rank and the last-name rule leave two user
            ' rows tied. CU and AIU pairs are ordered by them alone.
            Dim name1 As String = ""
            Dim name2 As String = ""

            ' Every result the sorter gets from the branches below comes from inside this block.
            ' SHOW_FAVOURITE_USERS, RECENT_TAB_SELECTED, ALL_USERS_TAB_SELECTED,
            ' OFFLINEUSER_SEPARATEGROUP, SORT_VIEW and filter are read again on every call. For
            ' one sort to follow one set of rules, they need to stay unchanged until the sort
            ' ends; otherwise early and late comparisons in the same sort would take different
            ' branches.
            Try

                ' Cell 0 of row1 must be a TextAndImageCell. If it is not, this cast throws before
                ' any other property is read, and the pair ends in the catch and compares as
                ' equal. Row2's cell 0 is cast the same way a few lines down, so a wrong cell type
                ' on either side has the same effect.
                Dim tCell As TextAndImageCell = DirectCast(row1.Cells(0), TextAndImageCell)

                ' The Tag of cell 0 carries the row type code that picks the branch below. The
                ' codes tested include G, U, OU, O, C, CG, CU, CGU, AI and AIU. CStr turns the Tag
                ' into text, and a code that no branch tests falls through to the tie returned at
                ' the end.
                Dim itemType1 As String = CStr(row1.Cells(0).Tag)
                Dim itemType2 As String = CStr(row2.Cells(0).Tag)

                ' Read from the live search box on every comparison and lowered once. The last
                ' names are also lowered before Contains, so the match ignores case. With an empty
                ' box, every last name contains the key, and the last-name rule falls through to a
                ' plain name comparison.
                Dim searchKey As String = frmMain.txtSearch.Text.ToLower

                ' GroupName keeps user rows together. When two user rows share it, rank and then
                ' name order them; when it differs, the favourite-group check and then
                ' String.Compare on the group names decide. The exception is two search matches:
                ' several branches then compare rank without looking at the group, so matches from
                ' different groups interleave by rank.
                Dim group1 As String = DirectCast(row1.Cells(0), TextAndImageCell).GroupName
                Dim group2 As String = DirectCast(row2.Cells(0), TextAndImageCell).GroupName

                ' UserId is turned into text only so it can be handed to IsFavouriteUser. It plays
                ' no other part in the ordering, so two rows with the same UserId are still told
                ' apart by search flag, type, rank, group and name.
                Dim userId1 As String = CStr(DirectCast(row1.Cells(0), TextAndImageCell).UserId)
                Dim userId2 As String = CStr(DirectCast(row2.Cells(0), TextAndImageCell).UserId)

                ' Rank is read as a Long and is only compared with > and <. The higher value goes
                ' first: Rank 7 against Rank 3 returns -1, 3 against 7 returns 1, and equal ranks
                ' hand over to the name rules. In the header-against-user branches, a header's own
                ' Rank is weighed against a user's Rank in the same way.
                Dim user1Score As Long = DirectCast(row1.Cells(0), TextAndImageCell).Rank
                Dim user2Score As Long = DirectCast(row2.Cells(0), TextAndImageCell).Rank

                ' CustomChatGroupName is the grouping key for the custom rows (CU, CGU, CG) and
                ' for the branches that pair G, U and OU rows with them. Equals is called on
                ' customGroup1 itself in those branches, so if it is Nothing those calls throw and
                ' the pair ties through the catch.
                Dim customGroup1 As String = DirectCast(row1.Cells(0), TextAndImageCell).CustomChatGroupName
                Dim customGroup2 As String = DirectCast(row2.Cells(0), TextAndImageCell).CustomChatGroupName

                ' CustomGroupId is only tested against the empty string. A G row with an empty id
                ' skips every custom-group branch that needs an id and drops to the later fallback
                ' for its pair of tags; for example, G against CU then ends in the plain branch
                ' where only the header's default flag decides.
                Dim customGroupId1 As String = DirectCast(row1.Cells(0), TextAndImageCell).CustomGroupId
                Dim customGroupId2 As String = DirectCast(row2.Cells(0), TextAndImageCell).CustomGroupId

                ' Holds the text form of IsDefaultGroup. It is only ever compared against True or
                ' False below. Keep it apart from IsFavouriteGroup(group1): that call looks up the
                ' group name, while this value is the row's own flag.
                Dim isFavouriteGroup1 As String = CStr(DirectCast(row1.Cells(0), TextAndImageCell).IsDefaultGroup)
                Dim isFavouriteGroup2 As String = CStr(DirectCast(row2.Cells(0), TextAndImageCell).IsDefaultGroup)

                ' Text form of IsUsersSearch. In most user comparisons below, a row with this flag
                ' set rises above one without it before favourites, rank or group are looked at.
                Dim isSearchUser1 As String = CStr(DirectCast(row1.Cells(0), TextAndImageCell).IsUsersSearch)
                Dim isSearchUser2 As String = CStr(DirectCast(row2.Cells(0), TextAndImageCell).IsUsersSearch)

                ' The Value of cell 0 is turned into text once here. The name, the last name and
                ' the CGU comparison all derive from these two strings. A change to how rows store
                ' their display text therefore affects every name-based rule below, not just the
                ' final tie-breaks.
                Dim cellString1 As String = CStr(row1.Cells(0).Value)
                Dim cellString2 As String = CStr(row2.Cells(0).Value)

                ' Only the text before the first ">" counts as the name. For example, "Alpha
                ' Beta>x" gives "Alpha Beta". A leading ">" gives an empty name, and text with no
                ' ">" is used whole.
                If cellString1.Contains(">") Then
                    ' InStr is 1-based and returns the position of the first '>', so Mid keeps the
                    ' characters before it. For "Alpha Beta>x", InStr gives 11, and
                    ' Mid(cellString1, 1, 10) returns the ten characters "Alpha Beta". A second
                    ' '>' later in the text is ignored because only the first one is located.
                    name1 = Mid(cellString1, 1, InStr(cellString1, ">") - 1)
                Else
                    name1 = cellString1
                End If

                If cellString2.Contains(">") Then
                    ' Row2's text is cut at its first '>' by the same rule, so both names are
                    ' compared on equal terms. Anything after the marker affects only the CGU
                    ' comparison, which uses the full text.
                    name2 = Mid(cellString2, 1, InStr(cellString2, ">") - 1)
                Else
                    name2 = cellString2
                End If

                ' The last name is the second space-separated word, and only U and OU rows get
                ' one. "Alpha Beta Gamma" gives "Beta". A doubled space, as in "Alpha  Beta",
                ' gives an empty second word.
                If name1.Contains(" ") Then
                    ' Rows of other types keep lastName empty even when their name contains a
                    ' space. With a non-empty search key, an empty last name does not contain the
                    ' key, so in the tie-break it counts as a non-match. With an empty key, it
                    ' counts as a match like any other string.
                    If itemType1 = "U" OrElse itemType1 = "OU" Then
                        ' Split on a single space keeps empty pieces, so the spacing matters. "
                        ' Alpha" splits into "" and "Alpha" and yields "Alpha" as the last name.
                        ' "Alpha " splits into "Alpha" and "" and yields an empty one. Index 1
                        ' exists whenever the name contains a space, so this lookup stays in
                        ' range.
                        lastName1 = name1.Split(New Char() {" "c})(1)
                    End If
                End If

                If name2.Contains(" ") Then
                    If itemType2 = "U" OrElse itemType2 = "OU" Then
                        lastName2 = name2.Split(New Char() {" "c})(1)
                    End If
                End If

                ' Group header against group header. Favourite groups found by name lead, but a
                ' row's own default flag can override that. Between two plain groups, the group
                ' names decide.
                If itemType1 = "G" AndAlso itemType2 = "G" Then

                    ' Only group1 is a favourite by name. Row1 goes first unless row2 alone
                    ' carries the default flag, in which case row2 leads.
                    If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then

                        ' This branch and the next mirror each other. Swapping x and y turns the
                        ' -1 results here into 1 there for the same two groups and flags. For
                        ' example, flags True and False give -1 here, and the swapped call, with
                        ' flags False and True, gives 1 there. The sorter relies on that symmetry
                        ' to settle the order.
                        If isFavouriteGroup1 = True AndAlso isFavouriteGroup2 = False Then
                            Return -1
                        ElseIf isFavouriteGroup2 = True AndAlso isFavouriteGroup1 = False Then
                            Return 1
                        Else
                            Return -1
                        End If

                    ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then

                        ' Only group2 is a favourite by name. Row2 goes first unless row1 alone
                        ' carries the default flag.
                        If isFavouriteGroup1 = True AndAlso isFavouriteGroup2 = False Then
                            Return -1
                        ElseIf isFavouriteGroup2 = True AndAlso isFavouriteGroup1 = False Then
                            Return 1
                        Else
                            Return 1
                        End If

                    Else

                        ' Both groups or neither are favourites by name. A single default flag
                        ' decides. Otherwise the group names are compared with String.Compare,
                        ' which uses the current culture.
                        If isFavouriteGroup1 = True AndAlso isFavouriteGroup2 = False Then
                            ' A single default flag outranks the name order even between plain
                            ' groups. Two groups "Beta" and "Alpha" with flags True and False give
                            ' -1, so "Beta" is listed first although it sorts later by name.
                            Return -1
                        ElseIf isFavouriteGroup2 = True AndAlso isFavouriteGroup1 = False Then
                            Return 1
                        Else
                            ' String.Compare uses the current culture, so "alpha" comes before
                            ' "Beta" here. An ordinal compare would put "Beta" first because
                            ' uppercase letters have lower character codes. The result can be any
                            ' negative or positive number, not just -1 or 1; only its sign matters
                            ' to a sorter.
                            Return String.Compare(group1, group2)
                        End If

                    End If

                ElseIf (SHOW_FAVOURITE_USERS = False OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED) AndAlso ((itemType1 = "U" AndAlso itemType2 = "U") OrElse _
                        (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso ((itemType1 = "OU" AndAlso itemType2 = "OU") OrElse _
                        ((itemType1 = "U" AndAlso itemType2 = "OU") OrElse (itemType1 = "OU" AndAlso itemType2 = "U"))))) Then

                    ' This branch takes U/U pairs when favourites are hidden or the recent or
                    ' all-users tab is selected. It also takes OU/OU and mixed U/OU pairs when
                    ' offline users are not a separate group, the view is Groups and no filter is
                    ' on. Inside, the Recent sort view comes first, then the favourites view, then
                    ' the rest.
                    If SORT_VIEW = SortType.Recent Then

                        ' Inside this outer branch, SHOW_FAVOURITE_USERS can be true only while
                        ' the recent tab or the all-users tab is selected, because the branch
                        ' condition requires favourites hidden or one of those tabs. This test
                        ' therefore takes the filtered case with favourites shown on one of those
                        ' two tabs.
                        If filter = True AndAlso SHOW_FAVOURITE_USERS = True Then

                            If IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then

                                ' Among two favourites, a search match leads. Only when both or
                                ' neither match do type, rank, group and name decide.
                                If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                    Return -1
                                ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                    Return 1
                                Else

                                    ' When both rows are search matches, the group boundary is not
                                    ' consulted in this block. Matched rows from different groups
                                    ' are ordered by type and rank alone, so search results gather
                                    ' at the top of the list whatever group they belong to.
                                    If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                        ' When both rows are search matches, an online U row stays
                                        ' above an offline OU row.
                                        If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                            Return -1
                                        ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                            ' Higher Rank comes first. Ranks are compared as Long
                                            ' values rather than subtracted, so large ranks cannot
                                            ' overflow the Integer result.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                ' Last-name tie-break, used when ranks are equal. It
                                                ' runs only when at least one row has a last name. A
                                                ' row whose last name contains the search key goes
                                                ' below one whose last name does not. With key
                                                ' "bet", "Alpha Beta" (last name "Beta") sorts after
                                                ' "Beta Gamma" (last name "Gamma", no match), so
                                                ' first-name matches lead. If both or neither match,
                                                ' the full names decide.
                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        ' With key "ga", row1 "Alpha Gamma" and row2 "Gamma
                                                        ' Beta" give the last names "gamma" (match) and
                                                        ' "beta" (no match). The result is 1, so row1 goes
                                                        ' after row2, whose first name is the one that
                                                        ' starts with the key.
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        ' A row without a last name counts as a non-match
                                                        ' when the key is not empty. Row1 "Alpha" against
                                                        ' row2 "Gamma Delta" with key "del" gives "" and
                                                        ' "delta", so this returns -1 and the single-word
                                                        ' name goes first.
                                                        Return -1
                                                    Else
                                                        ' Both last names contain the key, or neither does.
                                                        ' With key "a", "Alpha Gamma" and "Beta Gamma" both
                                                        ' match on "gamma", so the full names decide and
                                                        ' "Alpha Gamma" sorts first.
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    ' Neither row has a last name, for example two
                                                    ' single-word names, or names that end in one
                                                    ' trailing space. The full names decide.
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                            ' Two offline search matches follow the same steps as
                                            ' two online ones: higher Rank first, then the
                                            ' last-name rule, then the full names. OU Rank 4
                                            ' against OU Rank 9 returns 1.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else
                                            ' The only pair left here is OU against U, so
                                            ' returning 1 keeps the offline row below the online
                                            ' one.
                                            Return 1
                                        End If

                                    Else

                                        ' Neither row is a search match. Rows in the same group go
                                        ' by rank and then name. Rows in different groups go by
                                        ' group.
                                        If group1 = group2 Then

                                            ' Only rows of the same group reach this rank test, so
                                            ' here Rank does not move a row across a group
                                            ' boundary. A Rank of 100 in group "Beta" still sorts
                                            ' after rows of group "Alpha" when neither group is a
                                            ' favourite.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else

                                            ' Rows in different groups: a favourite group by name
                                            ' leads. Otherwise the group names decide, so members
                                            ' of one group stay together.
                                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                ' A favourite group leads even when the other row
                                                ' has the higher rank or the earlier name.
                                                ' IsFavouriteGroup is asked about each group by
                                                ' name, up to twice per side, before a result is
                                                ' returned.
                                                Return -1
                                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                Return 1
                                            Else
                                                ' Neither group or both groups are favourites, so
                                                ' the group names decide. Two favourite groups are
                                                ' therefore ordered by name as well, for example
                                                ' "Alpha" before "Beta".
                                                Return String.Compare(group1, group2)
                                            End If

                                        End If

                                    End If

                                End If

                            Else

                                ' At most one row is a favourite user. The favourite leads, and
                                ' only then do search flags, type, rank and group apply.
                                If IsFavouriteUser(userId1) = True AndAlso IsFavouriteUser(userId2) = False Then
                                    ' The favourite user leads before any search flag is looked
                                    ' at. A favourite that does not match the search therefore
                                    ' still sorts above a non-favourite that does.
                                    Return -1
                                ElseIf IsFavouriteUser(userId1) = False AndAlso IsFavouriteUser(userId2) = True Then
                                    Return 1
                                Else

                                    ' Both rows here are non-favourites, since the case of two
                                    ' favourites was split off above and a single favourite has
                                    ' already returned. The search flags decide next.
                                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                        Return -1
                                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                        Return 1
                                    Else

                                        If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                            ' Two non-favourite search matches get the same type
                                            ' and rank rules as the favourites block above: U
                                            ' before OU, then Rank, then the last-name rule.
                                            If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                                Return -1
                                            ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                                If user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                                If user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            Else
                                                ' Only OU against U is left at this point. 1 places
                                                ' the offline row second, the mirror of the U
                                                ' against OU case, which returns -1.
                                                Return 1
                                            End If

                                        Else

                                            If group1 = group2 Then

                                                ' Equal ranks on this path go straight to the full
                                                ' names. With key "gam", "Alpha Gamma" and "Beta
                                                ' Delta" give a negative result and "Alpha Gamma"
                                                ' goes first. The last-name rule used elsewhere
                                                ' would have put "Beta Delta" first, because only
                                                ' "gamma" matches.
                                                If user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else
                                                    ' Unlike the other same-group ties, this path ends
                                                    ' on a plain name comparison with no last-name rule.
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else

                                                ' Different groups: the favourite group comes first,
                                                ' then the group names. Ranks are not consulted
                                                ' across groups here.
                                                If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                    Return -1
                                                ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                    Return 1
                                                Else
                                                    Return String.Compare(group1, group2)
                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        Else

                            ' In the Recent view, without a filter or with favourites hidden,
                            ' search matches lead. Favourite users count only among two search
                            ' matches of the same type.
                            If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                ' Search flags are compared before favourites, type or group on
                                ' this path. A matched row from any group goes above an unmatched
                                ' row from any other group.
                                Return -1
                            ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                Return 1
                            Else

                                If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                    ' Among two search matches, an online U row goes above an
                                    ' offline OU row whatever their ranks. A U row of Rank 1 still
                                    ' sorts above an OU row of Rank 50.
                                    If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                        Return -1
                                    ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                        ' Among U/U search matches on this path, a favourite user
                                        ' leads before rank is compared.
                                        If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                            Return 1
                                        ElseIf user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                        ' Same as above for two offline OU search matches: a
                                        ' favourite user first, then rank, then names.
                                        If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                            Return 1
                                        ElseIf user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else
                                        ' Mixed OU against U search matches: the offline row goes
                                        ' below.
                                        Return 1
                                    End If

                                Else

                                    ' Neither row is a search match. The favourite-user rule does
                                    ' not apply here; group, rank and name decide.
                                    If group1 = group2 Then

                                        ' Unmatched rows in one group go by Rank first. Rank 2
                                        ' against Rank 6 returns 1 and row2 moves up. A tie falls
                                        ' to the last-name rule and then to the names.
                                        If user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else

                                        ' Different groups with neither row matched: the
                                        ' favourite-group check runs before the names. A favourite
                                        ' group named "Zeta" therefore comes before a plain group
                                        ' named "Alpha".
                                        If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                            Return -1
                                        ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                            Return 1
                                        Else
                                            Return String.Compare(group1, group2)
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    ElseIf SHOW_FAVOURITE_USERS AndAlso ALL_USERS_TAB_SELECTED = False Then

                        ' To get here, the outer condition must hold with favourites shown and the
                        ' all-users tab off, so RECENT_TAB_SELECTED is true. This block is the
                        ' recent tab in a sort view other than Recent. Since SHOW_FAVOURITE_USERS
                        ' is already known to be true, this test turns on the filter alone.
                        If filter = True AndAlso SHOW_FAVOURITE_USERS Then

                            ' Filtered, and both rows are favourite users: search matches lead,
                            ' then type, rank and names.
                            If IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then

                                If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                    Return -1
                                ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                    Return 1
                                Else

                                    If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                        If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                            Return -1
                                        ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                            ' Two matched online favourites: Rank 10 against Rank
                                            ' 11 returns 1. Rank 10 against Rank 10 moves on to
                                            ' the last-name rule and then the full names.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else
                                            ' Matched OU against matched U is the only pair left
                                            ' here. 1 puts the offline row second.
                                            Return 1
                                        End If

                                    Else

                                        If group1 = group2 Then

                                            ' Neither row is a search match. Within one group,
                                            ' Rank first: Rank 8 against Rank 3 gives -1. Across
                                            ' groups, the branch below takes over before ranks are
                                            ' seen.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else

                                            ' Different groups among two favourite users: a
                                            ' favourite group by name leads, and otherwise
                                            ' String.Compare on the group names keeps each group's
                                            ' members together.
                                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                Return -1
                                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                Return 1
                                            Else
                                                Return String.Compare(group1, group2)
                                            End If

                                        End If

                                    End If

                                End If

                            Else

                                ' Filtered, and at most one row is a favourite user: the favourite
                                ' leads before any search or rank rule.
                                If IsFavouriteUser(userId1) = True AndAlso IsFavouriteUser(userId2) = False Then
                                    ' A favourite user leads here even when the other row is a
                                    ' search match and the favourite is not.
                                    Return -1
                                ElseIf IsFavouriteUser(userId1) = False AndAlso IsFavouriteUser(userId2) = True Then
                                    Return 1
                                Else

                                    ' Neither row is a favourite user from here on, so the search
                                    ' flags take over as the first test that can separate them.
                                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                        Return -1
                                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                        Return 1
                                    Else

                                        If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                            If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                                Return -1
                                            ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                                If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                    Return -1
                                                ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                    Return 1
                                                ElseIf user1Score > user2Score Then
                                                    ' With the favourite tests tied, the higher Rank
                                                    ' goes first: Rank 12 against Rank 5 gives -1.
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                                If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                    Return -1
                                                ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                    Return 1
                                                ElseIf user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            Else
                                                ' Only OU against U is left among two search
                                                ' matches; 1 keeps the offline row below.
                                                Return 1
                                            End If

                                        Else

                                            ' Neither row is a search match: group first, then
                                            ' rank within the group.
                                            If group1 = group2 Then

                                                ' Unmatched rows of one group: Rank, then the
                                                ' last-name rule, then the names. Two rows of equal
                                                ' Rank named "Beta" and "Alpha", with no last names,
                                                ' give a positive result and "Alpha" goes first.
                                                If user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            Else

                                                ' A favourite group by name leads across groups,
                                                ' otherwise the group names decide; ranks are not
                                                ' compared here.
                                                If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                    Return -1
                                                ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                    Return 1
                                                Else
                                                    Return String.Compare(group1, group2)
                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        Else

                            ' Unfiltered: search matches lead, and the favourite-user flag plays
                            ' no part in this block.
                            If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                ' Unfiltered on this path: a matched row leads whatever its group,
                                ' favourite status or rank.
                                Return -1
                            ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                Return 1
                            Else

                                If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                    ' Among search matches, online U rows stay above offline OU
                                    ' rows, as in the other views.
                                    If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                        Return -1
                                    ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                        ' Two matched online rows: higher Rank first, then the
                                        ' last-name rule. Rank 3 against Rank 3 with key "al" and
                                        ' names "Alpha Beta" and "Gamma Alpha" gives last names
                                        ' "beta" and "alpha", so this path returns -1 and "Alpha
                                        ' Beta" goes first.
                                        If user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                        ' Two matched offline rows follow the same Rank and
                                        ' last-name steps as the online pair above.
                                        If user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else
                                        ' Matched OU against matched U is the last pair left; 1
                                        ' keeps the offline row second.
                                        Return 1
                                    End If

                                Else

                                    ' Rows that are not search matches stay grouped. A favourite
                                    ' group by name comes first, then the group names decide.
                                    If group1 = group2 Then

                                        ' Unmatched rows in the same group: Rank 1 against Rank 4
                                        ' returns 1, so the higher-ranked row2 goes first.
                                        If user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else

                                        ' Different groups, neither row matched: favourite group
                                        ' first, then the group names.
                                        If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                            Return -1
                                        ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                            Return 1
                                        Else
                                            Return String.Compare(group1, group2)
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    Else

                        ' This last part of the outer branch covers the Groups or other non-Recent
                        ' sort views while favourites are hidden or the all-users tab is selected.
                        ' It splits first on whether the two rows share a group. The same-group
                        ' half then repeats the filter and favourite tests seen above.
                        If group1 = group2 Then

                            ' Same group, filtered, with favourites shown: two favourite users are
                            ' ordered among themselves, and otherwise the favourite leads.
                            If filter = True AndAlso SHOW_FAVOURITE_USERS Then

                                ' Since this part runs only with favourites hidden or the
                                ' all-users tab selected, this test succeeds only on the all-users
                                ' tab while a filter is on.
                                If IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then

                                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                        Return -1
                                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                        Return 1
                                    Else

                                        If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                            If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                                Return -1
                                            ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                                ' Both rows are known favourites at this point, so
                                                ' this check never decides and rank takes over.
                                                If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                    Return -1
                                                ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                    Return 1
                                                ElseIf user1Score > user2Score Then
                                                    ' Two matched online favourites in one group: Rank 5
                                                    ' against Rank 2 gives -1. Equal ranks go on to the
                                                    ' last-name rule.
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                                ' Two matched offline favourites in one group go
                                                ' through the same steps as the online pair above:
                                                ' favourite test, Rank, then names.
                                                If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                    Return -1
                                                ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                    Return 1
                                                ElseIf user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            Else
                                                Return 1
                                            End If

                                        Else

                                            If group1 = group2 Then

                                                ' Unmatched favourite rows in one group: Rank first,
                                                ' then the last-name rule, then the names.
                                                If user1Score > user2Score Then
                                                    Return -1
                                                ElseIf user1Score < user2Score Then
                                                    Return 1
                                                Else

                                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                            Return 1
                                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                            Return -1
                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                End If

                                            Else

                                                ' Rows of different groups: a favourite group by
                                                ' name leads, otherwise the group names decide.
                                                If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                    Return -1
                                                ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                    Return 1
                                                Else
                                                    Return String.Compare(group1, group2)
                                                End If

                                            End If

                                        End If

                                    End If

                                Else

                                    ' At most one row is a favourite user: it goes first, then
                                    ' search flags, then type and rank.
                                    If IsFavouriteUser(userId1) = True AndAlso IsFavouriteUser(userId2) = False Then
                                        ' A single favourite user leads here before the search
                                        ' flags are compared.
                                        Return -1
                                    ElseIf IsFavouriteUser(userId1) = False AndAlso IsFavouriteUser(userId2) = True Then
                                        Return 1
                                    Else

                                        ' Neither row is a favourite user, so the search flags
                                        ' decide next. A matched row goes above an unmatched one.
                                        If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                            Return -1
                                        ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                            Return 1
                                        Else

                                            If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                                ' Among two search matches, U goes above OU before
                                                ' any rank is compared.
                                                If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                                    Return -1
                                                ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                                    If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                        Return -1
                                                    ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                        Return 1
                                                    ElseIf user1Score > user2Score Then
                                                        Return -1
                                                    ElseIf user1Score < user2Score Then
                                                        Return 1
                                                    Else

                                                        If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                            If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                                Return 1
                                                            ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                                Return -1
                                                            Else
                                                                Return String.Compare(name1, name2)
                                                            End If

                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    End If

                                                ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                                    If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                                        Return -1
                                                    ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                                        Return 1
                                                    ElseIf user1Score > user2Score Then
                                                        Return -1
                                                    ElseIf user1Score < user2Score Then
                                                        Return 1
                                                    Else

                                                        If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                            If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                                Return 1
                                                            ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                                Return -1
                                                            Else
                                                                Return String.Compare(name1, name2)
                                                            End If

                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    End If

                                                Else
                                                    ' Matched OU against matched U: 1 places the offline
                                                    ' row second.
                                                    Return 1
                                                End If

                                            Else

                                                If group1 = group2 Then

                                                    ' Unmatched rows of one group: Rank 6 against Rank 6
                                                    ' goes to the last-name rule. Rank 6 against Rank 7
                                                    ' returns 1.
                                                    If user1Score > user2Score Then
                                                        Return -1
                                                    ElseIf user1Score < user2Score Then
                                                        Return 1
                                                    Else

                                                        If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                            If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                                Return 1
                                                            ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                                Return -1
                                                            Else
                                                                Return String.Compare(name1, name2)
                                                            End If

                                                        Else
                                                            Return String.Compare(name1, name2)
                                                        End If

                                                    End If

                                                Else

                                                    ' Different groups: the favourite group by name
                                                    ' first, then the names.
                                                    If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                        Return -1
                                                    ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                        Return 1
                                                    Else
                                                        Return String.Compare(group1, group2)
                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            Else

                                ' Same group without the filter: search matches lead. Among them U
                                ' rows stay above OU rows, then rank and names.
                                If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                    ' Same group, without the filtered-favourites case: favourite
                                    ' users play no part in this block, so the search flag is the
                                    ' first test.
                                    Return -1
                                ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                    Return 1
                                Else

                                    If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                        If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                            Return -1
                                        ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                            ' Two matched online rows in one group: higher Rank
                                            ' first, then the last-name rule.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                            ' Two matched offline rows: the same Rank and
                                            ' last-name steps as the online pair.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else
                                            ' Matched OU against matched U: the offline row goes
                                            ' second.
                                            Return 1
                                        End If

                                    Else

                                        If group1 = group2 Then

                                            ' Unmatched rows in one group: Rank 9 against Rank 2
                                            ' gives -1 and row1 stays first.
                                            If user1Score > user2Score Then
                                                Return -1
                                            ElseIf user1Score < user2Score Then
                                                Return 1
                                            Else

                                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                        Return 1
                                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                        Return -1
                                                    Else
                                                        Return String.Compare(name1, name2)
                                                    End If

                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            End If

                                        Else

                                            ' Different groups: favourite group first, then the
                                            ' group names.
                                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                                Return -1
                                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                                Return 1
                                            Else
                                                Return String.Compare(group1, group2)
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        Else

                            ' Rows in different groups on this path: search matches lead. Among
                            ' two search matches, a favourite user leads before rank.
                            If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                ' Rows of different groups on this path: a matched row still
                                ' crosses the group boundary and goes first.
                                Return -1
                            ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                Return 1
                            Else

                                If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                                    If itemType1 = "U" AndAlso itemType2 = "OU" Then
                                        Return -1
                                    ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then

                                        ' Among two matched online rows, the favourite user leads
                                        ' before Rank. Two favourites, or two non-favourites, go
                                        ' by Rank and then names.
                                        If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                            Return 1
                                        ElseIf user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    ElseIf itemType1 = "OU" AndAlso itemType2 = "OU" Then

                                        ' Two matched offline rows: a favourite user first, then
                                        ' Rank, then the last-name rule and names.
                                        If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                            Return -1
                                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                            Return 1
                                        ElseIf user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else
                                        ' Matched OU against matched U: 1 puts the offline row
                                        ' below.
                                        Return 1
                                    End If

                                Else

                                    If group1 = group2 Then

                                        ' Neither row is matched and they share a group: Rank
                                        ' first, then the last-name rule.
                                        If user1Score > user2Score Then
                                            Return -1
                                        ElseIf user1Score < user2Score Then
                                            Return 1
                                        Else

                                            If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                                If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                                    Return 1
                                                ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                                    Return -1
                                                Else
                                                    Return String.Compare(name1, name2)
                                                End If

                                            Else
                                                Return String.Compare(name1, name2)
                                            End If

                                        End If

                                    Else

                                        ' Neither row is a search match and the groups differ: a
                                        ' favourite group by name leads, otherwise the group names
                                        ' decide.
                                        If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                            Return -1
                                        ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                            Return 1
                                        Else
                                            Return String.Compare(group1, group2)
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Recent) AndAlso itemType1 = "OU" AndAlso itemType2 = "OU" Then 'deciding between offline users

                    ' OU/OU pair when offline users form their own group, a filter is on, or the
                    ' view is Recent. Pairs taken by the earlier branch never reach here.
                    If filter = True AndAlso SHOW_FAVOURITE_USERS Then

                        ' Both are favourite users: search matches first. Within one group, order
                        ' by rank and names. Across groups, order by favourite group and then
                        ' group name.
                        If IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then

                            ' The search flags decide before the group test here, so a matched
                            ' offline favourite from any group goes above an unmatched one.
                            If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                Return -1
                            ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                Return 1
                            ElseIf group1 = group2 Then

                                ' Same group: Rank 3 against Rank 1 returns -1. Equal ranks move
                                ' on to the last-name rule and the names.
                                If user1Score > user2Score Then
                                    Return -1
                                ElseIf user1Score < user2Score Then
                                    Return 1
                                Else

                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                            Return 1
                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                            Return -1
                                        Else
                                            Return String.Compare(name1, name2)
                                        End If

                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                End If

                            Else

                                If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                    Return -1
                                ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                    Return 1
                                Else
                                    Return String.Compare(group1, group2)
                                End If

                            End If

                        Else

                            ' At most one is a favourite user: the favourite leads, then search
                            ' matches, then the same group and rank rules.
                            If IsFavouriteUser(userId1) = True AndAlso IsFavouriteUser(userId2) = False Then
                                Return -1
                            ElseIf IsFavouriteUser(userId1) = False AndAlso IsFavouriteUser(userId2) = True Then
                                Return 1
                            ElseIf isSearchUser1 = True AndAlso isSearchUser2 = False Then
                                Return -1
                            ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                                Return 1
                            ElseIf group1 = group2 Then

                                ' Same group after the favourite and search tests tie: the higher
                                ' Rank first, then the last-name rule.
                                If user1Score > user2Score Then
                                    Return -1
                                ElseIf user1Score < user2Score Then
                                    Return 1
                                Else

                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                            Return 1
                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                            Return -1
                                        Else
                                            Return String.Compare(name1, name2)
                                        End If

                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                End If

                            Else

                                ' Different groups: favourite group by name first, then
                                ' String.Compare on the group names.
                                If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                    Return -1
                                ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                    Return 1
                                Else
                                    Return String.Compare(group1, group2)
                                End If

                            End If

                        End If

                    ElseIf SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then

                        ' Favourites view on neither the recent nor the all-users tab. Offline
                        ' users of different custom groups are separated first: a row with the
                        ' default flag leads, otherwise the custom group names decide. An empty
                        ' custom group name sorts before a non-empty one.
                        If customGroup1 <> customGroup2 Then

                            ' Row1's flag is looked at before row2's. With flags False and True
                            ' the result is 1, so row2 goes first. With neither flag set,
                            ' String.Compare on the custom group names decides.
                            If isFavouriteGroup1 = True Then
                                Return -1
                            ElseIf isFavouriteGroup2 = True Then
                                Return 1
                            Else
                                Return String.Compare(customGroup1, customGroup2)
                            End If

                        ElseIf isSearchUser1 = True AndAlso isSearchUser2 = False Then
                            ' From here on the custom group names are equal. On this path the
                            ' search flag comes before the favourite-user test, the reverse of the
                            ' filtered block above, where a favourite leads before the search
                            ' flags.
                            Return -1
                        ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                            Return 1
                        ElseIf IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                            Return -1
                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                            Return 1
                        ElseIf group1 = group2 Then

                            ' Same custom group and same group after the search and favourite
                            ' tests tie: Rank decides, then the last-name rule.
                            If user1Score > user2Score Then
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                Else
                                    Return String.Compare(name1, name2)
                                End If

                            End If

                        Else

                            ' Different groups within the same custom group: favourite group by
                            ' name first, then the group names.
                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    Else

                        ' Remaining cases: a search match leads whatever its group.
                        If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                            Return -1
                        ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                            Return 1
                        End If

                        ' A favourite user leads only against a row of the same group. Across
                        ' groups, the group order below takes over.
                        If group1 = group2 Then
                            If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                Return -1
                            ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                Return 1
                            End If
                        End If

                        ' Different groups: a favourite group by name first, then group name. Same
                        ' group: rank, then the last-name rule.
                        If group1 <> group2 Then

                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        Else

                            ' Same group after the search and favourite tests tie: Rank 6 against
                            ' Rank 2 returns -1.
                            If user1Score > user2Score Then
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                Else
                                    Return String.Compare(name1, name2)
                                End If

                            End If

                        End If

                    End If

                ElseIf (SHOW_FAVOURITE_USERS = False OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED) AndAlso ((itemType1 = "G" AndAlso itemType2 = "U") OrElse _
                        (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso itemType1 = "G" AndAlso itemType2 = "OU")) Then 'moving offline users below common groups when sorted by group and when it is searched

                    ' While a filter is on, a group header stays above any user row paired with it
                    ' here.
                    If filter = True Then
                        Return -1
                    End If

                    ' User inside the header's own group. A header with the default flag stays on
                    ' top. A search-matched user rises above the header. Otherwise the ranks of
                    ' the two rows decide, and a tie keeps the header above.
                    If group1 = group2 Then

                        ' isFavouriteGroup1 is the header's own default flag and isSearchUser2 the
                        ' user's search flag. The header's flag is tested first, so a flagged
                        ' header stays above even a matched user of its group.
                        If isFavouriteGroup1 = True Then
                            Return -1
                        ElseIf isSearchUser2 = True Then
                            Return 1
                        Else

                            If group1 = group2 Then

                                ' The header's own Rank is weighed against the user's Rank here. A
                                ' header Rank of 2 against a user Rank of 5 returns 1 and lifts
                                ' the user above its own header.
                                If user1Score > user2Score Then
                                    Return -1
                                ElseIf user1Score < user2Score Then
                                    Return 1
                                Else
                                    Return -1
                                End If

                            ElseIf IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    ElseIf (group1 = "Online Users" OrElse group2 = "Online Users") Then

                        ' Either side is the group named "Online Users". A flagged header leads.
                        ' Otherwise rank decides within one group, and group order decides across
                        ' groups.
                        If isFavouriteGroup1 = True Then
                            ' With "Online Users" on one side, the header's default flag is the
                            ' only shortcut. The user's search flag is not tested in this case.
                            Return -1
                        Else

                            If group1 = group2 Then

                                If user1Score > user2Score Then
                                    Return -1
                                ElseIf user1Score < user2Score Then
                                    Return 1
                                Else
                                    Return -1
                                End If

                            ElseIf IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    Else

                        ' Header and user belong to different groups, and only the header's group
                        ' is a favourite. A flagged header leads; otherwise the group names
                        ' decide.
                        If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then

                            If isFavouriteGroup1 = True Then
                                Return -1
                            Else

                                If group1 = group2 Then

                                    If user1Score > user2Score Then
                                        Return -1
                                    ElseIf user1Score < user2Score Then
                                        Return 1
                                    Else
                                        Return -1
                                    End If

                                Else
                                    ' The names alone decide here. A header of group "Beta"
                                    ' against a user of group "Alpha" gives a positive result, so
                                    ' the user goes first although the header's group is the
                                    ' favourite by name.
                                    Return String.Compare(group1, group2)
                                End If

                            End If

                        ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then

                            If isFavouriteGroup1 = True Then
                                Return -1
                            Else

                                If group1 = group2 Then

                                    If user1Score > user2Score Then
                                        Return -1
                                    ElseIf user1Score < user2Score Then
                                        Return 1
                                    Else
                                        Return -1
                                    End If

                                Else
                                    ' Only the user's group is a favourite, so the user's group
                                    ' comes first and the header goes below the user.
                                    Return 1
                                End If

                            End If

                        Else

                            ' Neither group or both groups are favourites by name: a flagged
                            ' header leads, otherwise the group names decide.
                            If isFavouriteGroup1 = True Then
                                Return -1
                            Else

                                If group1 = group2 Then

                                    If user1Score > user2Score Then
                                        Return -1
                                    ElseIf user1Score < user2Score Then
                                        Return 1
                                    Else
                                        Return -1
                                    End If

                                Else
                                    Return String.Compare(group1, group2)
                                End If

                            End If

                        End If

                    End If

                ElseIf itemType1 = "CU" AndAlso itemType2 = "CU" Then
                    ' CU rows are ordered by the name part only. Any text after ">" is ignored.
                    Return String.Compare(name1, name2)
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "CGU" Then
                    ' CGU rows are compared on the full cell text, including anything after ">".
                    ' "Alpha>1" and "Alpha>2" are therefore told apart, whereas as CU rows they
                    ' would tie.
                    Return String.Compare(cellString1, cellString2)
                ElseIf itemType1 = "G" AndAlso itemType2 = "O" Then
                    ' A G row goes above an O row only when it carries the default flag; otherwise
                    ' it goes below.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf (itemType1 = "G" AndAlso itemType2 = "CGU") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    ' A G row with a non-empty custom group id goes above a CGU row of the same
                    ' custom group.
                    Return -1
                ElseIf (itemType1 = "G" AndAlso itemType2 = "CU") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    ' A CU row of the header's own custom group goes below the header, as long as
                    ' the header has a custom group id.
                    Return -1
                ElseIf (itemType1 = "G" AndAlso itemType2 = "CU") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) = False Then
                    ' The CU row is in another custom group: a flagged header leads, otherwise the
                    ' custom group names decide.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    End If
                    ' The header and the CU row are in different custom groups and the header has
                    ' no default flag. "Alpha" against "Beta" gives a negative result and the
                    ' header goes first.
                    Return String.Compare(customGroup1, customGroup2)
                ElseIf itemType1 = "U" AndAlso itemType2 = "U" Then
                    ' A U/U pair reaches here only when favourites are shown and neither the
                    ' recent nor the all-users tab is selected. Order is search match, then
                    ' favourite user, then rank within a group. Across groups the group name alone
                    ' decides, with no favourite-group check.
                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                        Return -1
                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                        Return 1
                    Else
                        ' The search flags have tied, so a favourite user leads before any group
                        ' or rank is compared.
                        If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                            Return -1
                        ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                            Return 1
                        Else

                            If group1 = group2 Then

                                If user1Score > user2Score Then
                                    Return -1
                                ElseIf user1Score < user2Score Then
                                    Return 1
                                Else

                                    If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                        If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                            Return 1
                                        ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                            Return -1
                                        Else
                                            Return String.Compare(name1, name2)
                                        End If

                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                End If

                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If
                    End If
                ElseIf (itemType1 = "G" AndAlso itemType2 = "CU") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    Return -1
                ElseIf itemType1 = "G" AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    ' A G row with a custom group id stays above U and OU rows of the same custom
                    ' group. This applies when the earlier G/U branches did not take the pair.
                    Return -1
                ElseIf itemType1 = "G" AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) = False Then
                    ' U or OU row in another custom group: a flagged header leads, otherwise the
                    ' custom group names decide.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return String.Compare(customGroup1, customGroup2)
                    End If
                ElseIf itemType1 = "CU" AndAlso itemType2 = "G" AndAlso customGroupId2.Equals("") = False AndAlso customGroup1.Equals(customGroup2) = False Then
                    ' A CU row goes above a G row of a different custom group when that G row has
                    ' a custom group id.
                    Return -1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "G" AndAlso customGroup1.Equals(customGroup2) Then
                    ' Same custom group: the CU row goes above the G row unless the G row carries
                    ' the default flag.
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "U" Then
                    ' Fallback for G against U. A flagged header first, then a search-matched
                    ' user. A header stays above users of its own group, and other groups follow
                    ' the favourite-group and name order.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    ElseIf isSearchUser2 = True Then
                        Return 1
                    ElseIf group1 = group2 Then
                        ' A header goes above rows of its own group here whatever their rank; this
                        ' fallback does not compare ranks.
                        Return -1
                    ElseIf IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                        Return -1
                    ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                        Return 1
                    Else
                        Return String.Compare(group1, group2)
                    End If
                ElseIf (itemType1 = "OU" OrElse itemType1 = "U") AndAlso itemType2 = "G" AndAlso customGroupId2.Equals("") = False AndAlso customGroup1.Equals(customGroup2) = False Then
                    ' The user row is in another custom group from the G row: a user row with the
                    ' default flag leads, otherwise the custom group names decide.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return String.Compare(customGroup1, customGroup2)
                    End If
                ElseIf (itemType1 = "OU" OrElse itemType1 = "U") AndAlso itemType2 = "G" AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    ' A user row of the G row's own custom group goes below it.
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "CU" AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    Return String.Compare(name1, name2)
                ElseIf itemType1 = "CU" AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroup1.Equals(customGroup2) Then
                    ' A CU row goes above U and OU rows, whether or not they share a custom group,
                    ' unless the user row is a search match.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "CU" AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroup1.Equals(customGroup2) = False Then
                    ' The CU row goes above the user row unless the user is a search match, the
                    ' same rule as for a shared custom group just above.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf (itemType1 = "OU" OrElse itemType1 = "U") AndAlso (itemType2 = "CU") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then
                    ' User row against a CU row of the same custom group: the user leads only when
                    ' it carries the default flag.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf (itemType1 = "U" OrElse itemType1 = "OU") AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) Then 'deciding between offline users
                    ' Users of the same custom group: search matches first. Within one group,
                    ' favourite user, then rank, then names. Across groups, group name.
                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                        Return -1
                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                        Return 1
                    Else
                        If group1 = group2 Then

                            If IsFavouriteUser(userId1) AndAlso Not IsFavouriteUser(userId2) Then
                                Return -1
                            ElseIf Not IsFavouriteUser(userId1) AndAlso IsFavouriteUser(userId2) Then
                                Return 1
                            ElseIf user1Score > user2Score Then
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                Else
                                    Return String.Compare(name1, name2)
                                End If

                            End If

                        Else
                            ' Across groups within a custom group, the group names alone decide:
                            ' "Alpha" before "Beta", with no favourite-group check.
                            Return String.Compare(group1, group2)
                        End If
                    End If
                ElseIf (itemType1 = "U" OrElse itemType1 = "OU") AndAlso (itemType2 = "OU" OrElse itemType2 = "U") AndAlso customGroupId1.Equals("") = False AndAlso customGroup1.Equals(customGroup2) = False Then 'deciding between offline users
                    ' Users of different custom groups: a row with the default flag leads,
                    ' otherwise the custom group names decide.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return String.Compare(customGroup1, customGroup2)
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "CG" Then
                    ' A G row goes above a CG row only when it carries the default flag.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "CG" Then
                    ' Read together, the fixed -1 and 1 results in this run of branches place O
                    ' above C, C above CU, CU above AI, AI above AIU, AIU above CG and CG above
                    ' CGU. Each of these pairs is answered in both argument orders with opposite
                    ' signs.
                    Return -1
                ElseIf itemType1 = "O" AndAlso itemType2 = "CG" Then
                    Return -1
                ElseIf itemType1 = "O" AndAlso itemType2 = "C" Then
                    Return -1
                ElseIf itemType1 = "O" AndAlso itemType2 = "G" Then
                    ' Mirror of the G against O branch. A flagged G row goes above the O row,
                    ' which returns 1 here, and an unflagged one goes below it, which returns -1
                    ' unless the O row alone carries the flag.
                    If isFavouriteGroup1 = True AndAlso isFavouriteGroup2 = True Then
                        If itemType1 = "O" Then
                            Return 1
                        Else
                            Return -1
                        End If
                    ElseIf isFavouriteGroup1 = True Then
                        Return -1
                    ElseIf isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "G" Then
                    ' A C row goes above a G row unless the G row carries the default flag. The G
                    ' against C branch further down gives the mirrored results.
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "O" AndAlso itemType2 = "OU" Then
                    ' O rows go above offline OU rows without a search check. The OU against O
                    ' branch below returns 1 to match.
                    Return -1
                ElseIf itemType1 = "O" AndAlso itemType2 = "CU" Then
                    Return -1
                ElseIf itemType1 = "C" AndAlso itemType2 = "CU" Then
                    Return -1
                ElseIf itemType1 = "O" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "OU" Then
                    ' Search-matched user rows rise above C, CG, O and AI rows throughout these
                    ' branches. Unmatched ones stay below.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "OU" Then
                    ' Same search rule for a C row against an offline row: a matched OU row rises
                    ' above the C row, and an unmatched one stays below.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "G" AndAlso itemType2 = "CU" Then
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "G" Then
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "G" Then
                    Return 1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "CG" Then
                    ' Between CG rows, the one with an empty custom group name comes first.
                    ' Otherwise the names decide: "" against "Team" gives -1.
                    If customGroup1.Equals("") AndAlso customGroup2.Equals("") = False Then
                        Return -1
                    ElseIf customGroup2.Equals("") AndAlso customGroup1.Equals("") = False Then
                        Return 1
                    Else
                        ' Both names are non-empty, or both are empty. String.Compare decides, and
                        ' two empty names give 0.
                        Return String.Compare(customGroup1, customGroup2)
                    End If
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "C" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "CG" Then
                    Return -1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "C" AndAlso itemType2 = "CG" Then
                    Return -1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "C" Then
                    Return 1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "CU" Then
                    Return 1
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "CU" Then
                    Return 1
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "CG" Then
                    Return 1
                ElseIf itemType1 = "OU" AndAlso itemType2 = "C" Then
                    ' Mirror of C against OU: a matched OU row goes above the C row, otherwise
                    ' below.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "CG" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "U" AndAlso itemType2 = "O" Then
                    ' A matched U row rises above an O row, and an unmatched one stays below. The
                    ' O against U branch gives the mirrored results.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "G" Then

                    ' An offline row that is a search match goes above a G row. Otherwise it stays
                    ' below its own group's header, and rows of other groups follow the
                    ' favourite-group and name order.
                    If isSearchUser1 = True Then

                        Return -1

                    Else

                        If group1 = group2 Then
                            Return 1
                        Else

                            ' An unmatched OU row of another group: the favourite group by name
                            ' comes first, then the group names, so the row stays with its own
                            ' group's block.
                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    End If

                ElseIf itemType1 = "U" AndAlso itemType2 = "C" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "C" Then
                    Return 1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "G" Then
                    ' A CG row goes above a G row unless the G row carries the default flag.
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "U" AndAlso itemType2 = "CG" Then
                    ' U against CG: a matched user goes above the CG row, and an unmatched one
                    ' below. CG against U, further down, mirrors this.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "U" AndAlso itemType2 = "CGU" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "O" AndAlso itemType2 = "U" Then
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "CGU" Then
                    ' OU against CGU mirrors CGU against OU below: a matched offline row goes
                    ' first, otherwise the CGU row does.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "OU" Then
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "C" AndAlso itemType2 = "U" Then
                    ' C against U: an unmatched user goes below the C row, and a matched one above
                    ' it.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "CG" AndAlso itemType2 = "U" Then
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "AIU" Then
                    ' AIU rows are ordered by the name part only.
                    Return String.Compare(name1, name2)
                ElseIf itemType1 = "AI" AndAlso itemType2 = "AIU" Then
                    ' An AI row always goes above AIU rows.
                    Return -1
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "AI" Then
                    ' Mirror of the AI against AIU branch, so an AI row goes above an AIU row
                    ' whichever argument it is.
                    Return 1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "G" Then
                    ' AI rows go above G headers unless the header has the default flag. G against
                    ' AI below gives the mirrored result.
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "AI" Then
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "AI" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "O" AndAlso itemType2 = "AI" Then
                    Return -1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "C" Then
                    Return 1
                ElseIf itemType1 = "C" AndAlso itemType2 = "AI" Then
                    Return -1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "CU" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "AI" Then
                    Return -1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "CG" Then
                    ' AI rows go above CG rows, while O, C and CU rows go above AI rows.
                    Return -1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "AI" Then
                    Return 1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "AI" Then
                    Return 1
                ElseIf itemType1 = "AI" AndAlso itemType2 = "U" Then
                    ' An AI row goes above an unmatched user row and below a matched one. U
                    ' against AI mirrors this.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "U" AndAlso itemType2 = "AI" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "AI" AndAlso itemType2 = "OU" Then
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "AI" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "AIU" Then
                    ' AIU follows the same header rule as AI: a flagged G header leads, otherwise
                    ' the AIU row does.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "G" Then
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf itemType1 = "O" AndAlso itemType2 = "AIU" Then
                    Return -1
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "O" Then
                    Return 1
                ElseIf itemType1 = "AIU" AndAlso (itemType2 = "OU" OrElse itemType2 = "U") Then
                    ' AIU against U or OU handles both user types in one test, with the same
                    ' search rule as AI.
                    If isSearchUser2 = True Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf (itemType1 = "OU" OrElse itemType1 = "U") AndAlso itemType2 = "AIU" Then
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "C" Then
                    Return 1
                ElseIf itemType1 = "C" AndAlso itemType2 = "AIU" Then
                    Return -1
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "CU" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "AIU" Then
                    Return -1
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "CG" Then
                    Return -1
                ElseIf itemType1 = "CG" AndAlso itemType2 = "AIU" Then
                    Return 1
                ElseIf itemType1 = "AIU" AndAlso itemType2 = "CGU" Then
                    Return -1
                ElseIf itemType1 = "CGU" AndAlso itemType2 = "AIU" Then
                    Return 1
                ElseIf (itemType1 = "U" AndAlso itemType2 = "G") OrElse _
                    (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso itemType1 = "OU" AndAlso itemType2 = "G") Then 'moving offline users below common groups when sorted by group and when it is searched

                    ' While a filter is on, a user row goes below the header in this branch before
                    ' groups are compared.
                    If filter = True Then
                        Return 1
                    End If

                    ' A user row always goes below the header of its own group.
                    If group1 = group2 Then
                        Return 1
                    Else

                        ' One side is the group named "Online Users": the user row goes above the
                        ' header unless the header carries the default flag.
                        If (group1 = "Online Users" OrElse group2 = "Online Users") Then
                            If isFavouriteGroup2 = True Then
                                Return 1
                            Else
                                Return -1
                            End If
                        Else

                            ' The user and the header are in different groups and neither is
                            ' "Online Users": favourite group by name first, then String.Compare
                            ' on the group names.
                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    End If

                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Recent OrElse SHOW_FAVOURITE_USERS) AndAlso itemType1 = "G" AndAlso itemType2 = "OU" Then
                    ' Offline row against a header when offline users form their own group, a
                    ' filter is on, the view is Recent, or favourites are shown. A flagged header leads, then a
                    ' search-matched offline user. A header stays above its own group's rows.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    ElseIf isSearchUser2 = True Then
                        Return 1
                    ElseIf group1 = group2 Then
                        Return -1
                    ElseIf IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                        Return -1
                    ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                        Return 1
                    Else
                        Return String.Compare(group1, group2)
                    End If
                ElseIf itemType1 = "G" AndAlso itemType2 = "C" Then
                    ' G against C: a flagged header goes above the C row, otherwise below, the
                    ' mirror of the C against G branch.
                    If isFavouriteGroup1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Recent) AndAlso itemType1 = "OU" AndAlso itemType2 = "G" Then
                    ' A header with the default flag goes first. Otherwise a matched offline row
                    ' rises above it.
                    If isFavouriteGroup2 = True Then
                        Return 1
                    Else
                        If isSearchUser1 = True Then
                            Return -1
                        Else

                            If group1 = group2 Then
                                Return 1
                            Else
                                ' Across groups the names decide. An OU row of group "Alpha" goes
                                ' above the header of group "Beta".
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    End If
                ElseIf itemType1 = "C" AndAlso itemType2 = "G" Then
                    Return 1
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Recent) AndAlso itemType1 = "U" AndAlso itemType2 = "OU" Then 'deciding between offline users
                    ' Online U row against offline OU row in these modes: search matches first.
                    ' When neither matches, the U row stays above within the same group unless the
                    ' OU row has the higher rank.
                    If isSearchUser1 = True AndAlso isSearchUser2 = False Then
                        Return -1
                    ElseIf isSearchUser2 = True AndAlso isSearchUser1 = False Then
                        Return 1
                    ElseIf isSearchUser1 = False AndAlso isSearchUser2 = False Then

                        If group1 = group2 Then

                            If user1Score > user2Score Then
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        ' A tie on rank and last-name rule still returns -1, so
                                        ' the online row stays above the offline one.
                                        Return -1
                                    End If

                                Else
                                    ' Neither row has a last name, and the ranks are equal. -1
                                    ' keeps the online row above the offline one.
                                    Return -1
                                End If

                            End If

                        Else

                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                ' Different groups: favourite group by name first, then the group
                                ' names.
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    Else

                        ' Both rows are search matches. Within one group, the names decide. Across
                        ' groups, the U row goes first.
                        If group1 = group2 Then
                            Return String.Compare(name1, name2)
                        ElseIf (itemType1 = "U" AndAlso itemType2 = "U") OrElse (itemType1 = "OU" AndAlso itemType2 = "OU") Then
                            Return String.Compare(group1, group2)
                        ElseIf itemType1 = "U" AndAlso itemType2 = "OU" Then
                            Return -1
                        ElseIf itemType1 = "OU" AndAlso itemType2 = "U" Then
                            Return 1
                        End If

                    End If
                ElseIf itemType1 = "U" AndAlso itemType2 = "CU" Then
                    ' A user row goes above a CU row only when it is a search match.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "OU" AndAlso itemType2 = "CU" Then
                    ' Same rule for an offline row against a CU row: a match rises above it,
                    ' otherwise it goes below.
                    If isSearchUser1 = True Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf itemType1 = "CU" AndAlso itemType2 = "OU" Then
                    Return 1
                ElseIf itemType1 = "CU" AndAlso itemType2 = "U" Then
                    Return 1
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Recent) AndAlso itemType1 = "OU" AndAlso itemType2 = "U" Then 'deciding between offline users
                    ' Offline OU row against online U row, where both are search matches. Within
                    ' one group, rank and then names decide. Across groups, the offline row goes
                    ' below.
                    If isSearchUser1 = True AndAlso isSearchUser2 = True Then

                        If group1 = group2 Then

                            If user1Score > user2Score Then
                                ' Both rows are matched and share a group. Rank decides between
                                ' them whatever their online state: OU Rank 9 against U Rank 4
                                ' returns -1.
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                Else
                                    Return String.Compare(name1, name2)
                                End If

                            End If

                        Else

                            If (itemType1 = "U" AndAlso itemType2 = "U") OrElse (itemType1 = "OU" AndAlso itemType2 = "OU") Then
                                Return String.Compare(group1, group2)
                            ElseIf itemType1 = "U" AndAlso itemType2 = "OU" Then
                                Return -1
                            ElseIf itemType1 = "OU" AndAlso itemType2 = "U" Then
                                Return 1
                            Else
                                If isSearchUser1 = True Then
                                    Return -1
                                Else
                                    Return 1
                                End If
                            End If

                        End If

                    ElseIf isSearchUser1 = True Then
                        ' Only one row is a search match, and it leads regardless of online state.
                        Return -1
                    ElseIf isSearchUser2 = True Then
                        Return 1
                    Else

                        ' Neither row is a search match. Within one group, rank and then the
                        ' last-name rule decide. Across groups, favourite group and then group
                        ' name decide.
                        If group1 = group2 Then

                            ' Unmatched rows of one group: Rank first. OU Rank 2 against U Rank 5
                            ' returns 1 and the online row goes first.
                            If user1Score > user2Score Then
                                Return -1
                            ElseIf user1Score < user2Score Then
                                Return 1
                            Else

                                If String.IsNullOrEmpty(lastName1) = False OrElse String.IsNullOrEmpty(lastName2) = False Then

                                    If lastName1.ToLower.Contains(searchKey) = True AndAlso lastName2.ToLower.Contains(searchKey) = False Then
                                        Return 1
                                    ElseIf lastName1.ToLower.Contains(searchKey) = False AndAlso lastName2.ToLower.Contains(searchKey) = True Then
                                        Return -1
                                    Else
                                        Return String.Compare(name1, name2)
                                    End If

                                Else
                                    Return String.Compare(name1, name2)
                                End If

                            End If

                        Else

                            ' Different groups: favourite group by name first, then the group
                            ' names.
                            If IsFavouriteGroup(group1) = True AndAlso Not IsFavouriteGroup(group2) = True Then
                                Return -1
                            ElseIf IsFavouriteGroup(group1) = False AndAlso IsFavouriteGroup(group2) = True Then
                                Return 1
                            Else
                                Return String.Compare(group1, group2)
                            End If

                        End If

                    End If
                End If

            Catch ex As Exception
                ' Any failure reading the cells lands here, such as cell 0 not being a
                ' TextAndImageCell or a missing Tag. The exception goes to Func.LogData and the
                ' pair then compares as equal, so one bad row does not stop the whole sort.
                Func.LogData(ex)
            End Try

            ' Reached after a caught exception, or when no branch matched the pair of tags.
            ' Nothing converted to Integer is 0, so such rows compare as equal. A new row type
            ' therefore needs a branch for each order of the pair, since the sorter passes rows
            ' either way round.
            Return Nothing

        End Function

#End Region

    End Class

#End Region

End Class
