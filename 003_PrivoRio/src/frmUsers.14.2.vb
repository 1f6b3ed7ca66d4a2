Imports System.Management
Imports OM.Common
Imports OM.Core
Imports OM.User
Imports OM.CommonTask
Imports OM.Plugin.MyPlugin
Imports PrivoRio.Server
Imports PrivoRio.Common
Imports PrivoRio.Core

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Key Down Event of users datagridview"
    ''' <summary>
    ''' Shared by dgvUsers and dgvFilterUsers. sender is typed Object, so the sender.Item, .mrow and
    ''' .Rows calls below are late-bound, while lst is the same grid cast to DataGridView.
    ''' </summary>
    Public Sub dgvUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvUsers.KeyDown, dgvFilterUsers.KeyDown
        Try
            Dim lst = DirectCast(sender, DataGridView)
            ' Ctrl without Alt switches the main window's tabs. Each case suppresses the key press
            ' and exits so the grid never acts on the letter.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.D
                        frmMain.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.E
                        frmMain.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.M
                        frmMain.ChangeMailListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.N
                        frmMain.ChangeNotesListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.P
                        frmMain.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.R
                        frmMain.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.T
                        frmMain.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.W
                        frmMain.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select

                ' Clears the custom highlight on the tracked row before the grid jumps to the
                ' first or last row; otherwise the old row stays highlighted.
                If (e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End) Then
                    If SelIndex > -1 Then
                        DirectCast(sender.Item(0, SelIndex), TextAndImageCell).mrow = False
                    End If
                End If

            End If

            ' These Shift shortcuts always expand or collapse groups in dgvUsers, even when the
            ' filter list has focus. They exit without suppressing the key press.
            If e.Shift Then
                Select Case e.KeyCode

                    Case Keys.D8, Keys.Multiply
                        ExpandHideGroupsAll(dgvUsers, False)
                        Exit Sub
                    Case Keys.D2
                        ' Shift+D2 starts a user search seeded with "@".
                        StartToSearchUser(lst, "@")
                        Exit Sub
                    Case Keys.OemMinus, Keys.Subtract
                        ExpandHideGroupsAll(dgvUsers, True)
                        Exit Sub
                End Select
            End If
            Select Case e.KeyCode
                ' Opens the context menu for the grid's current row.
                Case Keys.Apps
                    'Shortcut key event fired
                    If lst.CurrentRow IsNot Nothing Then ShowMenuInUserlist(sender, lst.CurrentRow.Index, 0, 0)
                Case Keys.Escape
                    ' Only the filter list closes the search on Escape, but both lists suppress
                    ' the key.
                    If sender.name.Equals(dgvFilterUsers.Name) Then
                        frmMain.HideSearch(False, True, False, False)
                    End If
                    'Suppress the event on list
                    e.SuppressKeyPress = True
                Case Keys.Delete
                    ' Suppressed so the grid takes no action of its own on Delete.
                    e.SuppressKeyPress = True
                    'When user presses Enter key
                Case Keys.Enter
                    Dim txtSearchText As String = frmMain.GetSearchText()
                    Dim valid = frmMain.IsValidAtCommand
                    ' Each cell value holds fields joined by TEXT_SEPARATOR. Only the first field
                    ' goes to the search box.
                    If valid AndAlso Not USER_LOG_SELECTED AndAlso dgvFilterUsers.Rows.Count > 0 Then

                        Dim index As Int16 = If(dgvFilterUsers.Rows.Count > 1, 1, 0)

                        If Not dgvFilterUsers.CurrentRow Is Nothing Then
                            index = dgvFilterUsers.CurrentRow.Index
                        End If

                        Dim userArr As String() = Split(DirectCast(dgvFilterUsers.Item(0, index), TextAndImageCell).Value, TEXT_SEPARATOR)

                        frmMain.SetSpaceinSearchbox(userArr(0))
                    ElseIf valid AndAlso dgvFilterUsers.Rows.Count = 0 AndAlso txtSearchText.Contains(" ") Then
                        'This code will execute when no user is filtered and user has searched logs in filter box
                        FilterlogbySearchtext(False)
                    Else
                        'This condition will execute when no user is found in userlist(technically in the datatable)
                        'after that log search is executed in the search box
                        'check if search box has focus and current tab is log tab
                        If frmMain.HasSearchFocus() AndAlso (dgvFilterUsers.Rows.Count = 0 OrElse USER_LOG_SELECTED) AndAlso Not txtSearchText.Equals("") Then

                            'Reset the search server so that OM will search logs 
                            'from all logs instead of previous search
                            ResetLogSearch()

                            ' Logs are searched afresh here, after ResetLogSearch, rather than
                            ' narrowing the previous result.
                            FilterlogbySearchtext(False)
                        Else
                            ' Opens a chat when neither the @ command nor a log search applies.
                            ShowChat(sender, -1)
                        End If
                    End If
                    ' Enter leaves no row highlighted.
                    If SelIndex > -1 Then sender.Item(0, SelIndex).mrow = False

                    'Suppress the event on list
                    e.SuppressKeyPress = True
                ' Ctrl+D, E, M, N, P, R, T and W have already exited above, so only the other
                ' letters reach ChangeTab. The key is suppressed only when ChangeTab reports it
                ' handled it; otherwise the grid still sees it.
                Case Keys.A To Keys.Z
                    If e.Control AndAlso Not e.Alt Then
                        If ChangeTab(e) Then
                            e.SuppressKeyPress = True
                        End If
                    End If

                Case Keys.Back
                    'When search box is active in log history tab and
                    'user is performing search in log history then remove the text 
                    'from the search box
                    If Not lst.Name = dgvUsers.Name Then
                        ' Only the filter list forwards Backspace. It drops the last character of
                        ' the search text, then gives focus back to the search box with the cursor
                        ' at the end.
                        If frmMain.txtSearch.Text.Length > 0 Then frmMain.txtSearch.Text = frmMain.txtSearch.Text.Substring(0, frmMain.txtSearch.Text.Length - 1)
                        frmMain.txtSearch.Focus()
                        frmMain.MoveCursorToEnd()
                    End If

                Case Keys.Up

                    'TO select previous the item from the userlist on pressing the up key
                    If sender.Rows.Count <= 0 Then Return
                    ' True means the highlight moves up inside this list. False leaves the
                    ' selection unchanged, and the key is still suppressed.
                    Dim bUserTab As Boolean

                    If sender.CurrentRow.Index > 0 Then '- User is not in the first row
                        bUserTab = True
                    Else
                        If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED AndAlso (sender.CurrentRow.Index - 1) >= 0 Then
                            bUserTab = dgvUsers.Visible 'If user tab is visible then do not switch tab
                        Else
                            bUserTab = False ' Switch the tab
                        End If
                    End If

                    If bUserTab Then

                        'If the user is in the current row of selected user then first make the previous row selection unset
                        If sender.Item(0, sender.CurrentRow.Index - 1).Visible = False Then Exit Sub

                        If SelIndex > -1 Then
                            sender.Item(0, SelIndex).Selected = False
                            'row selection
                            sender.Item(0, SelIndex).mrow = False
                        End If
                        ' mrow draws the highlight and SelIndex remembers its row, so the next
                        ' move can clear exactly one row.
                        sender.Item(0, sender.CurrentRow.Index - 1).mrow = True
                        SelIndex = sender.CurrentRow.Index - 1

                        sender.Item(0, sender.CurrentRow.Index - 1).Selected = True

                        ' When the current row is not a user row, the highlight is set again on
                        ' the visible row above it.
                        If Not DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User Then
                            'Set the row selection to true means fire the background color property for the inactive window selection
                            If sender.CurrentCell.RowIndex > 0 AndAlso sender.Item(0, sender.CurrentCell.RowIndex - 1).Visible Then
                                If SelIndex > -1 Then
                                    sender.Item(0, SelIndex).Selected = False
                                    'row selection
                                    sender.Item(0, SelIndex).mrow = False
                                End If
                                'row selection
                                DirectCast(sender.Item(0, sender.CurrentCell.RowIndex - 1), TextAndImageCell).mrow = True
                                SelIndex = sender.CurrentCell.RowIndex - 1
                                DirectCast(sender.Item(0, sender.CurrentCell.RowIndex - 1), TextAndImageCell).Selected = True

                            End If
                        End If

                        sender.Focus()
                    End If

                    'Suppress the event on list
                    e.SuppressKeyPress = True

                ' No current row, the last row, or a hidden next row stops the move. If rows
                ' exist, the key is still suppressed so the grid does not move on its own. With an
                ' empty grid it passes through.
                Case Keys.Down
                    'TO select the next item from the userlist on press of down key
                    If lst.CurrentRow Is Nothing OrElse lst.CurrentRow.Index + 1 >= lst.Rows.Count OrElse sender.Item(0, sender.CurrentRow.Index + 1).Visible = False Then
                        If lst.RowCount > 0 Then
                            sender.Focus()
                            e.SuppressKeyPress = True
                        End If
                        Exit Sub
                    End If
                    ' Same sequence as Up: clear the old highlight, mark the new row, record
                    ' SelIndex, select it.
                    If SelIndex > -1 Then
                        sender.Item(0, SelIndex).Selected = False
                        'Row selection
                        sender.Item(0, SelIndex).mrow = False
                    End If
                    'Row selection
                    sender.Item(0, sender.CurrentRow.Index + 1).mrow = True
                    SelIndex = sender.CurrentRow.Index + 1
                    sender.Item(0, sender.CurrentRow.Index + 1).Selected = True
                    If Not DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User Then
                        'If user is in the next row but it is no visible to user then further selection of the same row will not happen
                        If sender.Item(0, sender.CurrentCell.RowIndex + 1).Visible Then
                            If SelIndex > -1 Then
                                sender.Item(0, SelIndex).Selected = False
                                'Row selection
                                sender.Item(0, SelIndex).mrow = False
                            End If
                            'Row selection
                            DirectCast(sender.Item(0, sender.CurrentCell.RowIndex + 1), TextAndImageCell).mrow = True
                            SelIndex = sender.CurrentCell.RowIndex + 1
                            DirectCast(sender.Item(0, sender.CurrentCell.RowIndex + 1), TextAndImageCell).Selected = True
                        End If
                    End If

                    sender.Focus()
                    'Suppress the event on list
                    e.SuppressKeyPress = True

                Case Keys.Right
                    ' Right only acts on a collapsed group row. It expands the group and selects
                    ' the row directly below it.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User = False Then
                        If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Expand = False Then
                            ExpandHideGroups(sender, sender.CurrentCell.RowIndex, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Tag)

                            sender.Item(0, sender.CurrentCell.RowIndex + 1).Selected = True

                        End If
                    End If
                    'focus on the List box
                    sender.Focus()

                    'Suppress the event on list
                    e.SuppressKeyPress = True

                Case Keys.Left
                    ' On a user row, Left selects that user's group row. An expanded current row
                    ' is then collapsed.
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).User Then
                        sender.Item(0, IsGroupRow(DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName)).Selected = True

                    End If
                    If DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Expand = True Then

                        ExpandHideGroups(sender, sender.CurrentCell.RowIndex, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).GroupName, DirectCast(sender.Item(0, sender.CurrentCell.RowIndex), TextAndImageCell).Tag)

                    End If
                    'focus on the List box
                    sender.Focus()

                    'Suppress the event on list
                    e.SuppressKeyPress = True
            End Select

        Catch ex As Exception
            ' Any failure during key handling is logged and swallowed. Keys whose suppression had
            ' not been set yet fall through to the grid.
            LogData(ex)

        End Try
    End Sub
#End Region

End Class
