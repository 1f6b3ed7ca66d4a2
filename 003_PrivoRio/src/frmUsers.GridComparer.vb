' Sorts delimited row strings, ordering first by a kind code and then, within compatible kinds, by
' favourite status, a flag, a numeric index, group text and display names. Compare splits both
' strings with GetParsed and copies the name, user key, role, group and flag fields into locals.
' Which field feeds which local depends on the kind. An early block then settles plain user pairs
' using the shared settings SHOW_FAVOURITE_USERS, RECENT_TAB_SELECTED, ALL_USERS_TAB_SELECTED,
' OFFLINEUSER_SEPARATEGROUP, SORT_VIEW and filter. Anything left goes to a nested Select on the
' two kinds, where most mixed pairs get a fixed -1 or 1. Because those settings are read on every
' call, the same pair can sort differently once they change.
Imports OM.Common
Partial Public Class frmUsers
    Inherits Form

    Partial Public Class CDataGridViewComparer
        Inherits Comparer(Of String)
        ''' <summary>
        ''' Returns a negative value when x sorts before y and a positive value when it sorts after.
        ''' It returns 0 when no branch returns, which VB does for a Function that ends without
        ''' Return, and also after any logged exception. Both strings must parse to at least two
        ''' elements; elements 0 and 1 are read before the Try, so a shorter result throws out of
        ''' Compare rather than being logged.
        ''' </summary>
        Public Overrides Function Compare(x As String, y As String) As Integer

            Dim strX As String = x
            Dim strY As String = y
            ' Element 0 of each parsed array is the display name used by most name comparisons
            ' below, and element 1 is the kind code that drives every branch.
            Dim arrX As String() = GetParsed(strX)
            Dim arrY As String() = GetParsed(strY)
            ' The kind codes are copied into locals because the group branch below rewrites CG to
            ' G in xParsed and yParsed, while the arrays keep the original text.
            Dim xParsed As String = arrX(1)
            Dim yParsed As String = arrY(1)
            Dim xDisplayName As String = arrX(0)
            Dim yDisplayName As String = arrY(0)
            ' Index 0 means no index. Every index test requires both values above 0 and different,
            ' so one missing or equal index drops to the next tie-breaker. For example, 3 and 7
            ' give -1, while 3 and 0 fall through to text order.
            Dim xIndex As Integer = 0
            Dim yIndex As Integer = 0
            ' These defaults stay in place for any field a row does not supply. A group-kind row
            ' leaves nothing empty, but an x row whose inner read fails keeps empty role and group
            ' text.
            Dim strUserX As String = ""
            Dim strUserY As String = ""
            Dim strDisplayNameX As String = ""
            Dim strDisplayNameY As String = ""
            Dim strRoleX As String = ""
            Dim strRoleY As String = ""
            Dim strGroupX As String = ""
            Dim strGroupY As String = ""
            ' False unless field 7 of the row converts to True.
            Dim xIsInsideGroup As Boolean = False
            Dim yIsInsideGroup As Boolean = False
            Try
                ' Index ordering needs field 9. A row with 9 or fewer fields keeps index 0, so
                ' every index test below is skipped.
                If arrX.Length > 9 Then
                    ' ElementAt yields a string that is implicitly converted to Integer, so "12"
                    ' becomes 12. Text that is not numeric throws InvalidCastException, which the
                    ' outer Catch logs, and the pair then compares as 0.
                    xIndex = arrX.ElementAt(9)
                End If
                If arrY.Length > 9 Then
                    yIndex = arrY.ElementAt(9)
                End If
                ' Group-like kinds take their name and user key from field 0 and, as for y, their
                ' group from field 6 (field 4 with a role); field 5 holds the role and field 7 the flag.
                If xParsed = "G" OrElse xParsed = "CG" OrElse xParsed = "O" OrElse xParsed = "C" OrElse xParsed = "AI" Then
                    'Group
                    strDisplayNameX = arrX.ElementAt(0)
                    ' For group-like kinds the user key is the same field 0 as the display name.
                    ' It is passed to UserID only in the early block, which is entered only for U
                    ' and OU kinds.
                    strUserX = arrX.ElementAt(0)
                    ' Folding CG into G here means the role test just below, and the kind Select
                    ' later on, treat CG rows with the G rules. The same folding is done for y.
                    If xParsed = "CG" Then
                        xParsed = "G"
                    End If
                    ' Group-like rows must have at least eight fields. A shorter x row throws
                    ' here, outside the inner Try, so the pair is logged and returns 0.
                    strRoleX = arrX.ElementAt(5)
                    strGroupX = arrX.ElementAt(6)
                    ' Only a G row with a non-empty role swaps its group source to field 4. O, C
                    ' and AI rows keep field 6 even when they carry a role.
                    If xParsed = "G" AndAlso Not strRoleX.Equals("") Then
                        strGroupX = arrX.ElementAt(4)
                    End If
                    ' Field 7 becomes the in-group flag. The group, index and name tie-breakers
                    ' below consult this flag after the favourite tests.
                    xIsInsideGroup = CBoolean(arrX.ElementAt(7))
                Else
                    ' The inner Try lets a short or malformed x row still be compared. A failure
                    ' at any read logs the exception and keeps the fields already read; a
                    ' six-field row, for example, keeps its name and role but has empty group text
                    ' and a False flag.
                    Try
                        strDisplayNameX = arrX.ElementAt(4)
                        strRoleX = arrX.ElementAt(5)
                        strGroupX = arrX.ElementAt(6)
                        xIsInsideGroup = CBoolean(arrX.ElementAt(7))
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                    ' The user key comes from field 3 and is read outside the inner Try. An x row
                    ' with three or fewer fields therefore still reaches the outer handler and
                    ' compares as 0.
                    strUserX = arrX.ElementAt(3)
                End If
                If yParsed = "G" OrElse yParsed = "CG" OrElse yParsed = "O" OrElse yParsed = "C" OrElse yParsed = "AI" Then
                    'Group
                    strDisplayNameY = arrY.ElementAt(0)
                    strUserY = arrY.ElementAt(0)
                    If yParsed = "CG" Then
                        yParsed = "G"
                    End If
                    strRoleY = arrY.ElementAt(5)
                    strGroupY = arrY.ElementAt(6)
                    If yParsed = "G" AndAlso Not strRoleY.Equals("") Then
                        strGroupY = arrY.ElementAt(4)
                    End If
                    ' CBool accepts text such as "True" or "False". Any other text throws
                    ' InvalidCastException to the outer handler, which ends the comparison with 0.
                    yIsInsideGroup = CBool(arrY.ElementAt(7))
                Else
                    ' Unlike the x branch, this has no inner Try. A y row with fewer than eight
                    ' fields, or with a flag that cannot be converted, sends the whole pair to the
                    ' outer Catch, and the pair returns 0.
                    strDisplayNameY = arrY.ElementAt(4)
                    strUserY = arrY.ElementAt(3)
                    strRoleY = arrY.ElementAt(5)
                    strGroupY = arrY.ElementAt(6)
                    yIsInsideGroup = CBool(arrY.ElementAt(7))
                End If
                ' The early block runs when favourites are hidden, or when the recent or all-users
                ' tab is selected. Otherwise control goes straight to the kind Select.
                If Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED Then
                    ' AndAlso binds tighter than OrElse, so this accepts two U rows, or any U/OU
                    ' mix when offline users are not separated, SORT_VIEW is Groups and no filter
                    ' is on. For example, x "U", y "OU", OFFLINEUSER_SEPARATEGROUP False, Groups
                    ' view and filter False enters the block.
                    If xParsed = "U" AndAlso yParsed = "U" OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter AndAlso (xParsed = "OU" AndAlso yParsed = "OU" OrElse (xParsed = "U" AndAlso yParsed = "OU" OrElse xParsed = "OU" AndAlso yParsed = "U"))) Then
                        ' Only the UserStatus view is handled here, and every path inside it
                        ' returns. In other views control continues to the favourite and group
                        ' checks after End Select.
                        Select Case SORT_VIEW
                            Case SortType.UserStatus
                                ''This sort is used when user is filtered by text and favourite is checked.
                                ''So in this case need to show favourite user first followed by other users
                                If filter AndAlso SHOW_FAVOURITE_USERS Then
                                    ' Favourite users come before others, and two favourites, or
                                    ' two non-favourites, are ordered by display name. For
                                    ' example, a favourite x against a non-favourite y returns -1.
                                    If IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If IsFavouriteUser(UserID(strUserX)) AndAlso Not IsFavouriteUser(UserID(strUserY)) Then
                                            Return -1
                                        Else
                                            If Not IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                                Return 1
                                            Else
                                                Return String.Compare(xDisplayName, yDisplayName)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' With no filter, or with favourites hidden, UserStatus view
                                    ' orders these rows purely by the display name from element 0.
                                    Return String.Compare(xDisplayName, yDisplayName)
                                End If
                        End Select
                        ' The enclosing test makes this branch reachable only when favourites are
                        ' shown, the recent tab is selected and the all-users tab is not.
                        If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                ' Same favourite-first ranking as the UserStatus case, applied to
                                ' the recent tab while a filter is on.
                                If IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                    Return String.Compare(xDisplayName, yDisplayName)
                                Else
                                    If IsFavouriteUser(UserID(strUserX)) AndAlso Not IsFavouriteUser(UserID(strUserY)) Then
                                        Return -1
                                    Else
                                        If Not IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                            Return 1
                                        Else
                                            Return String.Compare(xDisplayName, yDisplayName)
                                        End If
                                    End If
                                End If
                            Else
                                ' Without a filter the recent tab falls back to plain display-name
                                ' order.
                                Return String.Compare(xDisplayName, yDisplayName)
                            End If
                        Else
                            ' This is reached when favourites are hidden or the all-users tab is
                            ' selected. For U and OU rows these locals hold field 4, so rows with
                            ' equal field 4 are ranked as users, while unequal ones are ranked by
                            ' that field.
                            If strDisplayNameX = strDisplayNameY Then
                                If filter AndAlso SHOW_FAVOURITE_USERS Then
                                    If IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If IsFavouriteUser(UserID(strUserX)) AndAlso Not IsFavouriteUser(UserID(strUserY)) Then
                                            Return -1
                                        Else
                                            If Not IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                                Return 1
                                            Else
                                                Return String.Compare(xDisplayName, yDisplayName)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' No filter, or favourites hidden, leaves rows with the same
                                    ' field 4 in display-name order.
                                    Return String.Compare(xDisplayName, yDisplayName)
                                End If
                            Else
                                ' Field 4 is checked with IsFavouriteGroup, so rows whose field 4
                                ' is a favourite come first. If both or neither are favourites,
                                ' the field 4 text decides; for example, "Alpha" against "Beta"
                                ' returns a negative value.
                                If IsFavouriteGroup(strDisplayNameX) AndAlso Not IsFavouriteGroup(strDisplayNameY) Then
                                    Return -1
                                Else
                                    If Not IsFavouriteGroup(strDisplayNameX) AndAlso IsFavouriteGroup(strDisplayNameY) Then
                                        Return 1
                                    Else
                                        Return String.Compare(strDisplayNameX, strDisplayNameY)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Pairs the early block did not return on are settled by the two kind codes. A
                ' combination with no matching Case falls out of the Select and returns 0.
                Select Case xParsed
                    Case "G"
                        Select Case yParsed
                            Case "G"
                                ' Favourite groups are tested first, so they outrank the field 7
                                ' flag and the index.
                                If IsFavouriteGroup(xDisplayName) AndAlso Not IsFavouriteGroup(yDisplayName) Then
                                    Return -1
                                Else
                                    If Not IsFavouriteGroup(xDisplayName) AndAlso IsFavouriteGroup(yDisplayName) Then
                                        Return 1
                                    Else
                                        ' A group flagged in field 7 comes before any unflagged group,
                                        ' ahead of both index and name order.
                                        If xIsInsideGroup AndAlso Not yIsInsideGroup Then
                                            Return -1
                                        ElseIf yIsInsideGroup AndAlso Not xIsInsideGroup Then
                                            Return 1
                                        End If
                                        ' xIndex and yIndex are already Integers, and Int32.Parse
                                        ' turns their string form back into the same numbers. The
                                        ' result is a plain numeric comparison: indexes 2 and 5
                                        ' give -1.
                                        If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                            Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                        End If
                                        ' With no usable index, G rows fall back to culture-aware
                                        ' display-name order from String.Compare.
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    End If
                                End If
                            ' A G row sorts before a C row regardless of any field.
                            Case "C"
                                Return -1
                            Case "CU"
                                ' G against CU puts G first unless x has a role and the groups
                                ' differ. In that case x's flag gives -1, y's flag gives 1, then
                                ' indexes are compared, then group text. Equal groups, or an empty
                                ' role, give -1.
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return -1
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    Return -1
                                End If
                            ' A G row precedes a CGU row.
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                ' Repeats the early block's entry test. A G row against U, or
                                ' against OU under the grouped-view settings, is placed here
                                ' relative to the user's group.
                                If Not SHOW_FAVOURITE_USERS OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED Then
                                    If yParsed = "U" OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter AndAlso yParsed = "OU") Then
                                        ' While a filter is on, the G row simply goes first.
                                        If filter Then
                                            Return -1
                                        Else
                                            ' Here strDisplayNameX is field 0 of the G row and
                                            ' strDisplayNameY is field 4 of the user row. When
                                            ' they match, the G row sorts before that user.
                                            If strDisplayNameX = strDisplayNameY Then
                                                Return -1
                                            Else
                                                ' The literal "Online Users" in either name puts the
                                                ' G row first without any further tests.
                                                If strDisplayNameX = "Online Users" OrElse strDisplayNameY = "Online Users" Then
                                                    Return -1
                                                Else
                                                    ' Otherwise favourite status of the G name against
                                                    ' the user's field 4 decides, then their text. For
                                                    ' example, a non-favourite G "Sales" against a user
                                                    ' whose field 4 is a favourite returns 1.
                                                    If IsFavouriteGroup(strDisplayNameX) AndAlso Not IsFavouriteGroup(strDisplayNameY) Then
                                                        Return -1
                                                    Else
                                                        If Not IsFavouriteGroup(strDisplayNameX) AndAlso IsFavouriteGroup(strDisplayNameY) Then
                                                            Return 1
                                                        Else
                                                            Return String.Compare(strDisplayNameX, strDisplayNameY)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' Reached when the block above did not apply or did not return. A
                                ' role on x makes same-group pairs put G first; different groups
                                ' go by flag, then index, then group text.
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return -1
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Without a role on x, only an OU y under separate offline
                                    ' users, a filter or UserStatus view returns -1. Other pairs
                                    ' fall out of the Select and compare as 0.
                                    If yParsed = "OU" AndAlso (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.UserStatus) Then
                                        Return -1
                                    End If
                                End If
                            ' G precedes O, AI and AIU rows outright.
                            Case "O"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' C rows sort after G, O, OU and U, and before CG, CU, CGU, AI and AIU. Two C
                    ' rows match no Case and compare as 0.
                    Case "C"
                        Select Case yParsed
                            Case "CG"
                                Return -1
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "CU"
                                Return -1
                            Case "OU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                        End Select
                    ' AI rows sort after G, O, C, CU, OU and U, and before CG, AIU and CGU. Two AI
                    ' rows compare as 0.
                    Case "AI"
                        Select Case yParsed
                            Case "CG"
                                Return -1
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "AIU"
                                Return -1
                            Case "OU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                        End Select
                    ' AIU rows sort after G, O, AI, C, CU, U and OU, and before CG and CGU. Two
                    ' AIU rows are ordered by display name.
                    Case "AIU"
                        Select Case yParsed
                            Case "AIU"
                                Return String.Compare(xDisplayName, yDisplayName)
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "AI"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                Return 1
                        End Select
                    ' O rows sort after G and U only. They precede CG, C, AI, OU, CU, AIU and CGU,
                    ' and two O rows compare as 0.
                    Case "O"
                        Select Case yParsed
                            Case "CG"
                                Return -1
                            Case "C"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "G"
                                Return 1
                            Case "OU"
                                Return -1
                            Case "CU"
                                Return -1
                            Case "AIU"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                        End Select
                    ' CG rows are placed after C, AI, CU, AIU and U, and before CGU, by fixed
                    ' returns.
                    Case "CG"
                        Select Case yParsed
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
                    Case "OU"
                        Select Case yParsed
                            ' Two OU rows reach this only when the early block was skipped or fell
                            ' through without returning.
                            Case "OU"
                                ' Under separate offline users, a filter or UserStatus view, OU
                                ' pairs are ranked here. In grouped view they skip to the role
                                ' checks at the end of this Case.
                                If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.UserStatus Then
                                    ' With a filter and favourites shown, favourite users come
                                    ' first, and ties are broken by display name.
                                    If filter AndAlso SHOW_FAVOURITE_USERS Then
                                        If IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                            Return String.Compare(xDisplayName, yDisplayName)
                                        Else
                                            If IsFavouriteUser(UserID(strUserX)) AndAlso Not IsFavouriteUser(UserID(strUserY)) Then
                                                Return -1
                                            Else
                                                If Not IsFavouriteUser(UserID(strUserX)) AndAlso IsFavouriteUser(UserID(strUserY)) Then
                                                    Return 1
                                                Else
                                                    Return String.Compare(xDisplayName, yDisplayName)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' With favourites shown and neither tab selected, rows in
                                    ' different groups go by flag, then index, then group text.
                                    ' Rows in the same group go by display name.
                                    If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                                        If strGroupX <> strGroupY Then
                                            ' Only one side's flag is decisive. When both flags
                                            ' are equal the code moves on to the index test.
                                            If xIsInsideGroup Then
                                                Return -1
                                            Else
                                                If yIsInsideGroup Then
                                                    Return 1
                                                End If
                                            End If
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        Else
                                            Return String.Compare(xDisplayName, yDisplayName)
                                        End If
                                    Else
                                        ' Favourites hidden, or a tab selected, leaves OU pairs in
                                        ' display-name order.
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    End If
                                End If
                                ' A role on x: equal groups use display names, and different
                                ' groups go by x's flag, y's flag, index, then group text.
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A role only on y: equal groups use names, y's flag puts y
                                    ' first, and otherwise index and then group text decide. With
                                    ' no role on either side the pair compares as 0.
                                    If Not String.IsNullOrEmpty(strRoleY) Then
                                        If strGroupX.Equals(strGroupY) Then
                                            Return String.Compare(xDisplayName, yDisplayName)
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            End If
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        End If
                                    End If
                                End If
                            ' OU rows sort after O rows and before C, AI, AIU, CG and CGU.
                            Case "O"
                                Return 1
                            Case "C"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                            Case "CG"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "G"
                                ' An OU row with a role is placed against a G row by group. A
                                ' different group is decided by y's flag, x's flag, index, then
                                ' group text; the same group puts G first.
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If Not strGroupX.Equals(strGroupY) Then
                                        If yIsInsideGroup Then
                                            Return 1
                                        ElseIf xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    ' Without a role, in grouped view with no filter, the OU row's
                                    ' field 4 is compared with the G row's field 0. The tests
                                    ' mirror the G-against-U branch with the sign reversed, so a
                                    ' match or "Online Users" puts the G row first.
                                    If Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups AndAlso Not filter Then
                                        If strDisplayNameX = strDisplayNameY Then
                                            Return 1
                                        Else
                                            If strDisplayNameX = "Online Users" OrElse strDisplayNameY = "Online Users" Then
                                                Return 1
                                            Else
                                                If IsFavouriteGroup(strDisplayNameX) AndAlso Not IsFavouriteGroup(strDisplayNameY) Then
                                                    Return -1
                                                Else
                                                    If Not IsFavouriteGroup(strDisplayNameX) AndAlso IsFavouriteGroup(strDisplayNameY) Then
                                                        Return 1
                                                    Else
                                                        Return String.Compare(strDisplayNameX, strDisplayNameY)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' The opposite settings put the G row first. A SORT_VIEW
                                        ' other than Groups or UserStatus, with neither flag nor
                                        ' filter set, leaves the pair at 0.
                                        If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.UserStatus Then
                                            Return 1
                                        End If
                                    End If
                                End If
                            ' OU against CU: with a role on x, x's flag alone decides the order;
                            ' without one, the OU row goes first.
                            Case "CU"
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If xIsInsideGroup Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return -1
                                End If
                            ' OU against U uses the same role, group, flag and index cascade as
                            ' the other user pairs. Neither role, under separate offline users, a
                            ' filter or UserStatus view, puts the U row first; otherwise the pair
                            ' compares as 0.
                            Case "U"
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(strRoleY) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If yIsInsideGroup Then
                                            Return 1
                                        Else
                                            Return String.Compare(strGroupX, strGroupY)
                                        End If
                                    End If
                                Else
                                    If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.UserStatus Then
                                        Return 1
                                    End If
                                End If
                        End Select
                    ' CU rows compare with each other by display name. Against G, a role on y with
                    ' a different group puts CU first; every other G case puts CU second.
                    Case "CU"
                        Select Case yParsed
                            Case "CU"
                                Return String.Compare(xDisplayName, yDisplayName)
                            Case "G"
                                If Not String.IsNullOrEmpty(strRoleY) Then
                                    If Not strGroupX.Equals(strGroupY) Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return 1
                                End If
                            ' CU follows O and C, and precedes CG, CGU, AI and AIU.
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
                                ' Against U or OU, CU goes after the user unless x has a role and
                                ' the groups differ. In that case y's flag puts y first, and
                                ' without it CU goes first.
                                If Not String.IsNullOrEmpty(strRoleX) AndAlso Not strGroupX.Equals(strGroupY) Then
                                    If yIsInsideGroup Then
                                        Return 1
                                    Else
                                        Return -1
                                    End If
                                End If
                                Return 1
                        End Select
                    ' U rows precede O, C, AI, AIU and CGU, and follow CG.
                    Case "U"
                        Select Case yParsed
                            Case "O"
                                Return -1
                            Case "C"
                                Return -1
                            Case "AI"
                                Return -1
                            Case "AIU"
                                Return -1
                            Case "CG"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "G"
                                ' U against G mirrors the OU-against-G rules when x has a role: a
                                ' different group is decided by the two flags, then index, then
                                ' group text, and the same group puts G first.
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If Not strGroupX.Equals(strGroupY) Then
                                        If yIsInsideGroup Then
                                            Return 1
                                        ElseIf xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    ' Without a role, a filter puts G first. Otherwise the user's
                                    ' field 4 is matched against the group's field 0 just as in
                                    ' the G-against-U branch, with the sign reversed.
                                    If filter Then
                                        Return 1
                                    Else
                                        If strDisplayNameX = strDisplayNameY Then
                                            Return 1
                                        Else
                                            If strDisplayNameX = "Online Users" OrElse strDisplayNameY = "Online Users" Then
                                                Return 1
                                            Else
                                                If IsFavouriteGroup(strDisplayNameX) AndAlso Not IsFavouriteGroup(strDisplayNameY) Then
                                                    Return -1
                                                Else
                                                    If Not IsFavouriteGroup(strDisplayNameX) AndAlso IsFavouriteGroup(strDisplayNameY) Then
                                                        Return 1
                                                    Else
                                                        Return String.Compare(strDisplayNameX, strDisplayNameY)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            ' U pairs use the shared cascade. A role on x checks the group, then
                            ' x's flag, then y's flag, then index, then group text; a role only on
                            ' y checks only y's flag before the index. With neither role the pair
                            ' compares as 0.
                            Case "U"
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(strRoleY) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If yIsInsideGroup Then
                                            Return 1
                                        Else
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        End If
                                    End If
                                End If
                            ' U against OU follows the same cascade. When neither row has a role,
                            ' separate offline users, a filter or UserStatus view put the U row
                            ' first; otherwise the pair compares as 0.
                            Case "OU"
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If xIsInsideGroup Then
                                            Return -1
                                        Else
                                            If yIsInsideGroup Then
                                                Return 1
                                            Else
                                                If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                    Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                                Else
                                                    Return String.Compare(strGroupX, strGroupY)
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf Not String.IsNullOrEmpty(strRoleY) Then
                                    If strGroupX.Equals(strGroupY) Then
                                        Return String.Compare(xDisplayName, yDisplayName)
                                    Else
                                        If yIsInsideGroup Then
                                            Return 1
                                        Else
                                            If xIndex > 0 AndAlso yIndex > 0 AndAlso xIndex <> yIndex Then
                                                Return Int32.Parse(xIndex).CompareTo(Int32.Parse(yIndex))
                                            Else
                                                Return String.Compare(strGroupX, strGroupY)
                                            End If
                                        End If
                                    End If
                                Else
                                    If OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.UserStatus Then
                                        Return -1
                                    End If
                                End If
                            ' U against CU: with a role on x, x's flag decides; without a role,
                            ' the U row precedes the CU row.
                            Case "CU"
                                If Not String.IsNullOrEmpty(strRoleX) Then
                                    If xIsInsideGroup Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return -1
                                End If
                        End Select
                    ' CGU rows are ordered by display name among themselves and sort after every
                    ' other kind listed.
                    Case "CGU"
                        Select Case yParsed
                            Case "CGU"
                                Return String.Compare(xDisplayName, yDisplayName)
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
                End Select
            Catch ex As Exception
                ' Any exception during field reads, conversions or lookups is logged, and the
                ' function returns 0, so the pair keeps whatever relative order the sort gives
                ' equal items.
                LogData(ex)
            End Try
        End Function
    End Class

End Class
