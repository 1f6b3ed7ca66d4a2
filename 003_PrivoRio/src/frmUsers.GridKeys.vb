' Handles key presses for both the full user list grid and the filtered-user search grid through
' one shared handler. Ctrl+letter shortcuts switch tabs on the main form, and Shift combinations
' start an "@" search or collapse and expand all groups. Plain keys open the context menu, send
' Enter to the search box, log filter or chat, and move a highlight through the rows. The
' highlight uses the cell's mrow flag plus the form-level SelIndex, which is cleared on the old
' row before it is set on the new one. Any exception is logged and not raised.
Imports Microsoft.Win32
Imports OM.Common
Imports NHunspell
Imports System.Text.RegularExpressions

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Search - User List"
    ''' <summary>
    ''' The sender is cast once to dgvList, but many steps still use the late-bound sender directly,
    ''' so they work on whichever grid raised the event.
    ''' </summary>
    Public Sub dgvUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvUsers.KeyDown, dgvFilterUsers.KeyDown
        Try
            Dim dgvList As DataGridView = DirectCast(sender, DataGridView)
            ' Ctrl without Alt: each tab shortcut below suppresses the key and exits, so none of
            ' the later key handling runs for it.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.D 'select desktop tab
                        frmMain.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.E 'select drive tab
                        frmMain.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.M 'select mail
                        frmMain.ChangeMailListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.N 'select notes
                        frmMain.ChangeNotesListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.P 'select report
                        frmMain.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.R 'select reminder
                        frmMain.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.T 'select task
                        frmMain.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.W 'select wall
                        frmMain.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select


                ' Ctrl+Home or Ctrl+End only clears the mrow flag on the highlighted row. SelIndex
                ' keeps its value and the grid's own navigation is not suppressed.
                If e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End Then
                    If (SelIndex > -1) Then
                        DirectCast(sender.Item(0, SelIndex), TextAndImageCell).mrow = False
                    End If
                End If
            End If

            ' Shift+2 starts a user search seeded with "@". The minus keys collapse every group
            ' and Shift+8 or numpad multiply expands them. Both always act on dgvUsers, even when
            ' the key came from the filter grid.
            If e.Shift Then
                Select Case e.KeyCode
                    Case Keys.D2
                        Call StartToSearchUser(dgvList, "@")
                    Case Keys.Subtract, Keys.OemMinus 'collapase
                        Call ExpandHideGroupsAll(dgvUsers, True)
                    Case Keys.D8, Keys.Multiply
                        Call ExpandHideGroupsAll(dgvUsers, False)
                End Select
            End If

            ' This Select runs for every key, including keys combined with Shift or Ctrl that were
            ' not handled above.
            Select Case e.KeyCode 'application context menu
                Case Keys.Apps
                    If dgvList.CurrentRow IsNot Nothing Then Call ShowMenuInUserlist(DirectCast(sender, DataGridView), dgvList.CurrentRow.Index, 0, 0)

                Case Keys.Escape
                    ' Escape closes the search only when the filter grid raised it, but the key is
                    ' suppressed in both grids.
                    If sender.name.Equals(dgvFilterUsers.Name) Then frmMain.HideSearch(False, True, False, False)
                    e.SuppressKeyPress = True

                Case Keys.Delete
                    ' Delete is swallowed so the grid takes no action of its own on it.
                    e.SuppressKeyPress = True

                Case Keys.Enter
                    ' Enter takes one of three paths. If a valid @ command matches users, the
                    ' chosen user goes into the search box. If it matches none and the text has a
                    ' space, the log is filtered. Otherwise the log search is reset and filtered,
                    ' or a chat is opened.
                    Dim strSearchtext = frmMain.GetSearchText()
                    Dim blSearchvalidated = frmMain.IsValidAtCommand()
                    'If user selects from filter users and hits ENTER - set the space?
                    If blSearchvalidated AndAlso Not USER_LOG_SELECTED AndAlso dgvFilterUsers.Rows.Count > 0 Then 'do nothing
                        ' Without a current row in the filter grid, row 1 (the first row under the
                        ' heading) is used, or row 0 when it is the only row.
                        Dim intRowIndex As Short = If(dgvFilterUsers.Rows.Count > 1, 1, 0)
                        ' A current row in the filter grid overrides the default row index chosen
                        ' above.
                        If dgvFilterUsers.CurrentRow IsNot Nothing Then
                            intRowIndex = CShort(dgvFilterUsers.CurrentRow.Index)
                        End If
                        ' The cell value holds fields joined by TEXT_SEPARATOR, and only the first
                        ' field is passed to the search box.
                        Dim arrUser() = Split(DirectCast(dgvFilterUsers.Item(0, intRowIndex), TextAndImageCell).Value, TEXT_SEPARATOR)
                        frmMain.SetSpaceinSearchbox(arrUser(0))
                    ElseIf blSearchvalidated AndAlso dgvFilterUsers.Rows.Count = 0 AndAlso strSearchtext.Contains(" ") Then
                        'If there is no user found and user types a space then verify possible only for ReminderBox, NotesGroup, EditNote Group, FilterByText GROUP
                        Call FilterlogbySearchtext(False)
                    Else
                        ' The log filter is reset and rerun only when the search box has focus and
                        ' holds text, and no filtered user exists or a log is already selected.
                        If frmMain.HasSearchFocus() AndAlso (dgvFilterUsers.Rows.Count = 0 OrElse USER_LOG_SELECTED) AndAlso Not strSearchtext.Equals(String.Empty) Then
                            Call ResetLogSearch() : Call FilterlogbySearchtext(False)
                        Else
                            ' Passing -1 here is the fallback path when neither search branch
                            ' applies.
                            Call ShowChat(DirectCast(sender, DataGridView), -1)
                        End If
                    End If

                    ' After any Enter path, the highlighted row loses its mrow flag, while
                    ' SelIndex keeps its value.
                    If SelIndex > -1 Then sender.Item(0, SelIndex).mrow = False
                    e.SuppressKeyPress = True

                ' Ctrl+letters not caught by the tab shortcuts are offered to ChangeTab, and the
                ' key is suppressed only if it reports it handled them.
                Case Keys.A To Keys.Z
                    If e.Control AndAlso Not e.Alt Then
                        If ChangeTab(e) Then e.SuppressKeyPress = True : Exit Select
                    End If

                Case Keys.Back
                    ' In the filter grid, Backspace edits the search text directly. Math.Max keeps
                    ' Substring valid on empty text, since length 0 gives Substring(0, 0). Focus
                    ' then returns to the box with the cursor at the end, so typing continues
                    ' there.
                    If Not dgvList.Name = dgvUsers.Name Then frmMain.txtSearch.Text = frmMain.txtSearch.Text.Substring(0, Math.Max(0, frmMain.txtSearch.Text.Length - 1)) : frmMain.txtSearch.Focus() : frmMain.MoveCursorToEnd()
                    ''Column Index inc and show next row
                Case Keys.Up
                    ' Up does nothing on an empty grid. Otherwise it moves only when a row exists
                    ' above the current one.
                    If sender.Rows.Count <= 0 Then Exit Select
                    If sender.CurrentRow.Index > 0 OrElse ((Modcommon.SHOW_FAVOURITE_USERS AndAlso Not Modcommon.ALL_USERS_TAB_SELECTED) AndAlso (sender.CurrentRow.Index - 1) >= 0 AndAlso dgvUsers.Visible) Then
                        ' A hidden row above, such as a member of a collapsed group, stops the
                        ' move.
                        If sender.Item(0, sender.CurrentRow.Index - 1).Visible = False Then Exit Select
                        If SelIndex > -1 Then
                            sender.Item(0, SelIndex).Selected = False
                            sender.Item(0, SelIndex).mrow = False
                        End If
                        sender.Item(0, sender.CurrentRow.Index - 1).mrow = True
                        SelIndex = sender.CurrentRow.Index - 1
                        sender.Item(0, sender.CurrentRow.Index - 1).Selected = True
                        ' When the row at CurrentCell is a group row (User is False), the
                        ' highlight and selection are set again on the visible row above
                        ' CurrentCell.
                        If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User = False Then
                            If sender.CurrentCell.RowIndex > 0 AndAlso sender.Item(0, sender.CurrentCell.RowIndex - 1).Visible = True Then
                                If SelIndex > -1 Then
                                    sender.Item(0, SelIndex).Selected = False
                                    sender.Item(0, SelIndex).mrow = False
                                End If
                                DirectCast(sender.Item(0, sender.CurrentCell.RowIndex - 1), TextAndImageCell).mrow = True
                                SelIndex = sender.CurrentCell.RowIndex - 1
                                DirectCast(sender.Item(0, sender.CurrentCell.RowIndex - 1), DataGridViewCell).Selected = True
                            End If
                        End If
                        ' Focus goes back to the grid, and the key is suppressed even when no move
                        ' happened.
                        sender.Focus()
                    End If
                    e.SuppressKeyPress = True

                Case Keys.Down
                    ' Down stops when there is no current row, at the last row, or when the next
                    ' row is hidden. For example, with 5 rows and current index 4, 4 + 1 >= 5, so
                    ' nothing moves. The key is suppressed only when the grid has rows.
                    If dgvList.CurrentRow Is Nothing OrElse dgvList.CurrentRow.Index + 1 >= dgvList.Rows.Count OrElse sender.Item(0, sender.CurrentRow.Index + 1).Visible = False Then
                        If Not dgvList.RowCount = 0 Then sender.Focus() : e.SuppressKeyPress = True
                        Exit Select

                    End If
                    ' As with Up, the old SelIndex row is cleared first so the previous highlight
                    ' does not stay behind.
                    If SelIndex > -1 Then
                        sender.Item(0, SelIndex).Selected = False
                        sender.Item(0, SelIndex).mrow = False
                    End If
                    sender.Item(0, sender.CurrentRow.Index + 1).mrow = True
                    SelIndex = sender.CurrentRow.Index + 1
                    sender.Item(0, sender.CurrentRow.Index + 1).Selected = True
                    ' If the row at CurrentCell is a group row, the highlight is set again on the
                    ' visible row below CurrentCell.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User = False Then
                        If sender.Item(0, sender.CurrentCell.RowIndex + 1).Visible = True Then
                            If SelIndex > -1 Then
                                sender.Item(0, SelIndex).Selected = False
                                sender.Item(0, SelIndex).mrow = False
                            End If
                            DirectCast(sender.Item(0, sender.CurrentCell.RowIndex + 1), TextAndImageCell).mrow = True
                            SelIndex = sender.CurrentCell.RowIndex + 1
                            DirectCast(sender.Item(0, sender.CurrentCell.RowIndex + 1), DataGridViewCell).Selected = True
                        End If
                    End If
                    sender.Focus()
                    e.SuppressKeyPress = True

                Case Keys.Right
                    ' Right on a collapsed group row expands it and selects the first row below
                    ' the header. User rows and expanded groups only get focus.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User = False Then
                        If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Expand = False Then
                            Call ExpandHideGroups(DirectCast(sender, DataGridView), sender.CurrentCell.RowIndex, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Tag)
                            sender.Item(0, sender.CurrentCell.RowIndex + 1).Selected = True
                        End If
                    End If
                    sender.Focus()
                    e.SuppressKeyPress = True

                Case Keys.Left
                    ' Left on a user row selects its group header, found by IsGroupRow from the
                    ' row's GroupName.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User Then
                        Dim intNumber As Integer = IsGroupRow(DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName)
                        sender.Item(0, intNumber).Selected = True
                    End If

                    ' The same ExpandHideGroups call that Right uses to expand is used here when
                    ' Expand is True, collapsing the group at CurrentCell.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Expand Then Call ExpandHideGroups(DirectCast(sender, DataGridView), sender.CurrentCell.RowIndex, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Tag)
                    sender.Focus()
                    e.SuppressKeyPress = True

            End Select
        Catch ex As Exception
            ' Failures in any key path are logged here, so an exception never leaves the KeyDown
            ' handler.
            Call LogData(ex)
        End Try
    End Sub
#End Region

End Class
