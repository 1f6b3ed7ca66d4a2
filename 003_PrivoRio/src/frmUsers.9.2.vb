' Helpers on the users form that find heading rows in the user grids, put avatars into grid cells,
' and show or hide the members of a group. Showing and hiding move rows between two DataTables:
' userstable holds the shown rows and Hideuserstable holds the hidden ones. Each row is keyed on
' one cellgrid string, and separator-delimited tags inside it (OU, FU, CR, AIU, U, CU or a group
' name) decide which group the row belongs to. Expand, hide and collapse each pick a tag test and
' pass it to MoveUserRowsBulk, then commit both tables, recount and re-sort the grid, and restore
' the scroll position. Each method catches its own exceptions and logs them through LogData.
Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Web
Imports NHunspell.Extender
Imports OM
Imports OM.Common
Imports OM.DragDrop
Imports OM.Email
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packets
Imports OM.Plugin
Imports OM.RD
Imports OM.User
Imports OM.User.User
Imports System.Web.Script.Serialization
Imports System.Net.Http

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Function"

#Region "Get Filter users grid index"

    ''' <summary>
    ''' Get Custom group index..
    ''' </summary>
    ''' <returns></returns>
    Private Function GetFilterCustomGroupIndex() As Integer
        Try
            ' Scans the filter grid from the top and takes the first row whose first-cell text
            ' contains "Groups", so a heading such as "Custom Groups" also matches; -1 means no
            ' such row exists.
            Dim groupRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Groups")).FirstOrDefault()
            If groupRow IsNot Nothing Then
                Return groupRow.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get AI chats index...
    ''' </summary>
    ''' <returns></returns>
    Private Function GetFilterAIChatsIndex() As Integer
        Try
            ' Same search as for groups, matching first-cell text that contains "Assistants", so a
            ' heading like "AI Assistants" is found.
            Dim assistantRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Assistants")).FirstOrDefault()
            If assistantRow IsNot Nothing Then
                Return assistantRow.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "Set image in grid"

    ''' <summary>
    ''' Set Photo In Filter User...
    ''' </summary>
    ''' <param name="uID">User id</param>
    ''' <param name="img">Image</param>
    Private Sub SetPhotoInFilterUser(uID As Long, img As Image)
        Try
            ' Nothing is done while the filter grid is hidden, so an avatar that arrives then is
            ' not stored in it.
            If dgvFilterUsers.Visible = False Then Exit Sub
            ' The id is narrowed to Integer for the user lookup, and an unknown user ends the
            ' call.
            Dim myuser = UserCollection.GetUser(CInt(uID))
            If myuser Is Nothing Then Exit Sub
            ' Column 3 of the filter grid holds the user id that identifies each user row.
            Dim dr As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(3).Value = myuser.UserID).FirstOrDefault()
            If dr IsNot Nothing Then
                ' The photo is cropped to a circle (size argument 21) and placed in the
                ' text-and-image cell of column 0; Invalidate makes the grid repaint it.
                DirectCast(dgvFilterUsers(0, dr.Index), TextAndImageCell).Image = OM.Common.Modcommon.CropToCircle(img, 21)
                dgvFilterUsers.Invalidate()
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set photo In filter chat room....
    ''' </summary>
    ''' <param name="str">Chat room name</param>
    ''' <param name="img">Chat room image</param>
    ''' <returns></returns>
    Private Function SetPhotoInFilterChatRoom(str As String, img As Image) As Integer
        Try
            ' Chat room rows are found by an exact, case-sensitive match of column 10 against the
            ' room name, and the image goes in as given, without the circular crop used for user
            ' photos.
            Dim dr As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(10).Value IsNot Nothing AndAlso r.Cells(10).Value.ToString().Equals(str)).FirstOrDefault()
            If dr IsNot Nothing Then
                DirectCast(dgvFilterUsers(0, dr.Index), TextAndImageCell).Image = img
            End If
            ' The result is -1 whether or not a matching row was found.
            Return -1
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "Get Chat Room Index"

    ''' <summary>
    ''' Get chat room index....
    ''' </summary>
    ''' <param name="dgv">Grid</param>
    ''' <returns></returns>
    Private Function GetChatRoomsIndex(dgv As DataGridView) As Integer
        Try
            ' Works on any grid passed in and returns the first row whose first-cell text contains
            ' "Chat Rooms", or -1.
            Dim groupRow = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Chat Rooms")).FirstOrDefault()
            If groupRow IsNot Nothing Then
                Return groupRow.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "Get custom grid"

    ''' <summary>
    ''' Custom group index....
    ''' </summary>
    ''' <param name="dgv">Grid</param>
    ''' <returns></returns>
    Private Function GetCustomGroupIndex(dgv As DataGridView) As Integer
        Try
            ' Same as GetFilterCustomGroupIndex but on the grid passed in: the first row whose
            ' first cell contains "Groups", or -1.
            Dim groupRow = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Groups")).FirstOrDefault()
            If groupRow IsNot Nothing Then
                Return groupRow.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "Get Group Index"

    ''' <summary>
    ''' Get group index....
    ''' </summary>
    ''' <param name="group">Group name</param>
    ''' <returns></returns>
    Private Function IsGroupRow(group As String) As Integer
        Try
            Try
                ' Looks in the main users grid for a row whose column 10 equals the group name
                ' exactly; an error inside this search also returns -1 and is not logged.
                Dim Row As DataGridViewRow = dgvUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(10).Value IsNot Nothing AndAlso r.Cells(10).Value.ToString().Equals(group)).FirstOrDefault()
                If Row IsNot Nothing Then
                    Return Row.Index
                End If
            Catch ex As Exception
                Return -1
            End Try
            Return -1
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "User Expand And Hide"

    ''' <summary>
    ''' Expand user in data table ....
    ''' </summary>
    ''' <param name="groupname"></param>
    ''' <returns></returns>
    Private Function ExpandUserInDataTable(groupname As String)
        Try
            ' Layout is suspended while rows move and resumed in Finally, so the grid redraws once
            ' even if a step throws.
            dgvUsers.SuspendLayout()
            ' The top visible row is saved so the view does not jump back to the first row when
            ' the row count changes.
            Dim selectedrowindex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            ' Both tables are keyed on cellgrid the first time show, hide or collapse runs; only
            ' userstable is checked, so the two keys are expected to be set together.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' The separators stop partial matches: a group "Sales" matches the wrapped tag for
            ' "Sales" and not the one for "Sales Team".
            Dim searchtext As String = TXTSEPARATOR & groupname.Trim() & TXTSEPARATOR

            ' Built-in groups are matched by fixed tags, not by display name: Offline Users by OU,
            ' Favorites by FU, Chat Rooms by CR and AI Assistants by AIU; only Favorites is
            ' compared after trimming.
            If groupname.Equals("Offline Users") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR))
            ElseIf groupname.Trim().Equals("Favorites") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "FU" & TXTSEPARATOR))
            ElseIf groupname.Equals("Chat Rooms") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "CR" & TXTSEPARATOR))
            ElseIf groupname.Equals("AI Assistants") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "AIU" & TXTSEPARATOR))
            Else
                ' For any other name, rows tagged FU move when favourites are shown and neither
                ' the Recent nor the All Users tab is active; otherwise rows carrying the wrapped
                ' group name move.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "FU" & TXTSEPARATOR))
                ElseIf OFFLINEUSER_SEPARATEGROUP Then
                    MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(searchtext))
                Else
                    MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(searchtext))
                End If
            End If

            ' Committing both tables marks the moved rows as Unchanged before the grid is
            ' refreshed from them.
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()

            ' Row count, sort and selection are refreshed in that order, once the tables hold
            ' their final rows.
            Call ChangeGridRowCount()
            Call SortGrid()
            Call ChangeUserSelection(groupname, True)

            Try
                ' The saved position is reapplied only if it was past the first row and the table
                ' still has that many rows; with a saved index of 15 and 10 rows left, the grid
                ' keeps its new position.
                If selectedrowindex > 0 AndAlso userstable.Rows.Count >= selectedrowindex Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = selectedrowindex
                End If
            Catch ex As Exception
                Call LogData(ex)
            End Try

        Catch ex As Exception
            Call LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Function

    ''' <summary>
    ''' Hide user In data table....
    ''' </summary>
    ''' <param name="groupname">User group</param>
    ''' <returns></returns>
    Private Function HideUserInDataTable(groupname As String)
        Try
            dgvUsers.SuspendLayout()
            Dim selectedrowindex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If

            ' Mirror of ExpandUserInDataTable: the same tag tests choose the rows, but they move
            ' from userstable into Hideuserstable.
            Dim searchtext As String = TXTSEPARATOR & groupname.Trim() & TXTSEPARATOR

            If groupname.Equals("Offline Users") Then
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR))
            ElseIf groupname.Trim().Equals("Favorites") Then
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "FU" & TXTSEPARATOR))
            ElseIf groupname.Equals("Chat Rooms") Then
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "CR" & TXTSEPARATOR))
            ElseIf groupname.Equals("AI Assistants") Then
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "AIU" & TXTSEPARATOR))
            Else
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "FU" & TXTSEPARATOR))
                ElseIf OFFLINEUSER_SEPARATEGROUP Then
                    MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(searchtext))
                Else
                    MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(searchtext))
                End If
            End If

            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()

            Call ChangeGridRowCount()
            Call SortGrid()
            Call ChangeUserSelection(groupname, True)
            Try
                If selectedrowindex > 0 AndAlso userstable.Rows.Count >= selectedrowindex Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = selectedrowindex
                End If
            Catch ex As Exception
                Call LogData(ex)
            End Try

        Catch ex As Exception
            Call LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Function

    ''' <summary>
    ''' Collapse All User in data table ...
    ''' </summary>
    Private Sub CollapseAllUserInDataTable()
        Try
            dgvUsers.SuspendLayout()
            Dim selectedrowindex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' With neither the All Users nor the Recent tab active, Favorites, every saved custom
            ' group and AI Assistants are recorded as hidden, and rows tagged OU, U, CU, AIU or FU
            ' leave the visible table.
            If Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                HideGroupHelper.AddGroup("Favorites")
                ' Custom group names are read from the database on each call.
                Dim lstcustomgroup As List(Of CustomGroup) = Modcommon.OMDB.GetCustomGroups()
                If lstcustomgroup.Count > 0 Then
                    For Each customgroup As CustomGroup In lstcustomgroup
                        HideGroupHelper.AddGroup(customgroup.CustomGroupName)
                    Next
                End If
                HideGroupHelper.AddGroup("AI Assistants")
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "AIU" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "FU" & TXTSEPARATOR))
            Else
                ' On the All Users or Recent tab, every group except Offline Users is recorded by
                ' name, and offline users are flagged through _hideofflineusers instead; FU rows
                ' stay visible in this branch.
                For Each group As GroupInfo In UserServices.GetGroupList()
                    If Not group.Groupname.Equals("Offline Users") Then
                        HideGroupHelper.AddGroup(group.Groupname)
                    End If
                Next
                _hideofflineusers = True
                HideGroupHelper.AddGroup("Chat Rooms")
                HideGroupHelper.AddGroup("AI Assistants")
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR & "AIU" & TXTSEPARATOR))
            End If
            ' The hidden group list is saved before the tables are committed, so it is stored even
            ' if the refresh below fails.
            SaveHideGroupSettings()

            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ' Unlike expanding or hiding one group, a full collapse does not change the selection.
            Call ChangeGridRowCount()
            Call SortGrid()

            Try
                If selectedrowindex > 0 AndAlso userstable.Rows.Count >= selectedrowindex Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = selectedrowindex
                End If
            Catch ex As Exception
                Call LogData(ex)
            End Try

        Catch ex As Exception
            Call LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' Move the rows that match from one table to the other in bulk
    ''' </summary>
    Private Sub MoveUserRowsBulk(sourceTable As DataTable, destTable As DataTable, shouldMove As Func(Of String, Boolean))
        Try
            ' Count and identify rows to move/keep
            Dim rowsToKeep As New List(Of String)()
            Dim rowsToMove As New List(Of String)()

            ' Each source row is tested once on its cellgrid string, and both lists keep the rows'
            ' original order.
            For Each row As DataRow In sourceTable.Rows
                Dim cellgrid As String = row.Field(Of String)("cellgrid")
                If shouldMove.Invoke(cellgrid) Then
                    rowsToMove.Add(cellgrid)
                Else
                    rowsToKeep.Add(cellgrid)
                End If
            Next

            ' When nothing matches, neither table is rebuilt.
            If rowsToMove.Count = 0 Then Exit Sub

            ' Get existing keys in dest to avoid duplicates
            Dim existingDestKeys As New HashSet(Of String)()
            ' Destination keys are read first so a row already present there is not added twice,
            ' which would break the primary key when it is restored.
            For Each row As DataRow In destTable.Rows
                existingDestKeys.Add(row.Field(Of String)("cellgrid"))
            Next

            ' The keys are saved so they can be put back after the rebuild; putting them back
            ' checks again that cellgrid is unique in both tables.
            Dim sourcePK As DataColumn() = sourceTable.PrimaryKey
            Dim destPK As DataColumn() = destTable.PrimaryKey

            ' Temporarily clear primary keys for performance
            sourceTable.PrimaryKey = New DataColumn() {}
            destTable.PrimaryKey = New DataColumn() {}

            ' Clear source and rebuild with only the rows to keep
            sourceTable.Rows.Clear()
            ' Rows.Add with one value fills only the first column, so each table is rebuilt from
            ' cellgrid strings alone; this depends on cellgrid being the first column and on no
            ' other column data needing to survive.
            For Each kept As String In rowsToKeep
                sourceTable.Rows.Add(kept)
            Next

            ' Add rows to dest (skip duplicates)
            For Each moved As String In rowsToMove
                ' Example: moving A and B into a table that already holds B adds only A, while
                ' both A and B still leave the source.
                If Not existingDestKeys.Contains(moved) Then
                    destTable.Rows.Add(moved)
                End If
            Next

            ' Restore primary keys
            sourceTable.PrimaryKey = sourcePK
            destTable.PrimaryKey = destPK
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the hidden group list as one settings entry of type HideGroups, with its value taken
    ''' from HideGroupHelper.GetGroups(), through the database settings save.
    ''' </summary>
    Private Sub SaveHideGroupSettings()
        Try
            Dim lst As New List(Of OMDB.DTO.Settings)
            lst.Add(New OMDB.DTO.Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
            Modcommon.OMDB.SaveSettings(lst)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
