' Collapses and expands groups in the users grid by moving rows between userstable and
' Hideuserstable, which hold the same kind of rows. Each row is keyed by its cellgrid string,
' where group names and row kinds appear as tokens wrapped in TXTSEPARATOR, and a predicate on
' that string picks which rows move. Expand, hide and collapse-all each make cellgrid the primary
' key of both tables if needed, call MoveUserRowsBulk, accept changes, resize and sort the grid,
' then restore its scroll position. Collapse-all also records the collapsed group names in
' HideGroupHelper and saves them as a setting. Smaller helpers find header rows in the filter grid
' and put photos on its rows.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports NHunspell
Imports OM.Common
Imports OM.Common.Framework
Imports OM.OMDB.DTO
Imports OM.Plugin

Partial Public Class frmUsers
    Inherits Form

#Region " Designer"

#End Region

    ''' <summary>
    ''' Returns the index of the first filter-grid row whose first cell's text contains "Groups", or
    ''' -1 if there is none; the match is a substring test, so the topmost row containing the word
    ''' wins.
    ''' </summary>
    Private Function GetFilterCustomGroupIndex() As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Groups")).FirstOrDefault()

            If row IsNot Nothing Then Return row.Index
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetFilterCustomGroupIndex, but for the first row whose text contains
    ''' "Assistants".
    ''' </summary>
    Private Function GetFilterAIChatsIndex() As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Assistants")).FirstOrDefault()

            If row IsNot Nothing Then Return row.Index
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Puts a user's photo on that user's filter-grid row, but only while the filter grid is
    ''' visible; an unknown user ID leaves the grid unchanged.
    ''' </summary>
    Private Sub SetPhotoInFilterUser(uID As Long, img As Image)
        Try
            If dgvFilterUsers.Visible = False Then Return
            Dim user = UserCollection.GetUser(CInt(uID))
            If user Is Nothing Then Return
            ' A row matches when its second cell's Tag is a non-empty sequence whose first item is
            ' the very same user object from UserCollection, by reference and not by equality.
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(1).Value IsNot Nothing _
                           AndAlso r.Cells(1).Tag IsNot Nothing AndAlso CType(r.Cells(1).Tag, IEnumerable(Of Object)).Count > 0 AndAlso CType(r.Cells(1).Tag, IEnumerable(Of Object))(0) Is user).FirstOrDefault()
            If row IsNot Nothing Then
                ' The image is cropped to a circle through CropToCircle with 21, and Invalidate
                ' makes the grid repaint with it.
                CType(dgvFilterUsers(0, row.Index), TextAndImageCell).Image = OM.Common.Modcommon.CropToCircle(img, 21)
                dgvFilterUsers.Invalidate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the image, uncropped, on the first filter-grid row whose text contains str; the result
    ''' is -1 whether or not a row matched.
    ''' </summary>
    Private Function SetPhotoInFilterChatRoom(str As String, img As Image) As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows
                       Where (r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains(str))).FirstOrDefault()

            If row IsNot Nothing Then CType(dgvFilterUsers(0, row.Index), TextAndImageCell).Image = img
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike the filter lookups above, this takes the grid as a parameter, so it works on either
    ''' grid; it returns the index of the first row containing "Chat Rooms", or -1.
    ''' </summary>
    Private Function GetChatRoomsIndex(dgv As DataGridView) As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgv.Rows
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Chat Rooms")).FirstOrDefault()

            If row IsNot Nothing Then Return row.Index
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Grid-parameter form of GetFilterCustomGroupIndex: first row containing "Groups", or -1.
    ''' </summary>
    Private Function GetCustomGroupIndex(dgv As DataGridView) As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgv.Rows
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Groups")).FirstOrDefault()

            If row IsNot Nothing Then Return row.Index
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the header row for a group in dgvUsers, or -1 when none is found.
    ''' </summary>
    Private Function IsGroupRow(group As String) As Integer
        Try
            Try
                ' A header is a row whose fourth cell equals the name exactly and whose
                ' fourth-cell Tag is an empty Object array; if any row's Tag is Nothing or not an
                ' Object array, the cast or Length throws and the inner Catch returns -1.
                Dim row = (From r As DataGridViewRow In dgvUsers.Rows
                           Where (r.Cells(0).Value IsNot Nothing AndAlso r.Cells(3).Value IsNot Nothing) AndAlso
                               r.Cells(3).Value.ToString().Equals(group) AndAlso
                               DirectCast(r.Cells(3).Tag, Object()).Length = 0).FirstOrDefault()
                If row IsNot Nothing Then Return row.Index

            Catch ex As Exception
                Return -1
            End Try

            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Expands a group by moving its rows from Hideuserstable back into userstable, then re-sorts,
    ''' reselects the group and keeps the scroll position.
    ''' </summary>
    Private Function ExpandUserInDataTable(groupname As String)
        Try
            dgvUsers.SuspendLayout()
            Dim firstRowIndex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            ' The cellgrid primary key is set on both tables together, the first time either
            ' grouping call runs.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' Token for custom and department groups: for " Sales " this is TXTSEPARATOR + "Sales"
            ' + TXTSEPARATOR, so only whole tokens match and not names that merely contain
            ' "Sales".
            Dim gp = TXTSEPARATOR + groupname.Trim() + TXTSEPARATOR
            If groupname.Equals("Offline Users") Then
                ' Expanding offline users brings back every row carrying the OU, CU or AIU token.
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            ElseIf groupname.Trim().Equals("Favorites") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "F" + TXTSEPARATOR) OrElse cellgrid.Contains(gp))
            ElseIf groupname.Equals("Chat Rooms") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "CHR" + TXTSEPARATOR) OrElse cellgrid.Contains(gp))
            ElseIf groupname.Equals("AI Assistants") Then
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            Else
                ' Rows are matched by the group's name: a custom group's in the favourites view, a
                ' department's on the other tabs, as loading a closed group puts its rows aside.
                MoveUserRowsBulk(Hideuserstable, userstable, Function(cellgrid) cellgrid.Contains(gp))
            End If
            ' MoveUserRowsBulk rebuilds rows, which leaves them in Added state; accepting changes
            ' on both tables marks them unchanged before the grid is refreshed.
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            ChangeUserSelection(groupname, True)
            Try
                ' The old top row is restored only if it was past the first row and the table
                ' still has that many rows; a failure here is logged on its own, so layout is
                ' still resumed.
                If firstRowIndex > 0 AndAlso userstable.Rows.Count >= firstRowIndex Then _
                    dgvUsers.FirstDisplayedScrollingRowIndex = firstRowIndex
            Catch ex As Exception
                LogData(ex)
            End Try

        Catch ex As Exception
            LogData(ex)
        Finally
            ' Finally resumes layout and repaints even when a move or sort throws, so the grid is
            ' not left suspended.
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Function

    ''' <summary>
    ''' Collapses a group: its rows move from userstable to Hideuserstable, keeping the header row
    ''' so the group can be opened again.
    ''' </summary>
    Private Function HideUserInDataTable(groupname As String)
        Try
            dgvUsers.SuspendLayout()
            Dim firstRowIndex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' Example: hiding "Sales" moves a row containing TXTSEPARATOR + "Sales" +
            ' TXTSEPARATOR, but not one that also contains TXTSEPARATOR + "G" + TXTSEPARATOR,
            ' since that is the header.
            Dim gp = TXTSEPARATOR + groupname.Trim() + TXTSEPARATOR
            If groupname.Equals("Offline Users") Then
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            ElseIf groupname.Trim().Equals("Favorites") Then
                ' the group's header ("G") stays, as on loading a closed group
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) (cellgrid.Contains(TXTSEPARATOR + "F" + TXTSEPARATOR) OrElse cellgrid.Contains(gp)) AndAlso Not cellgrid.Contains(TXTSEPARATOR + "G" + TXTSEPARATOR))
            ElseIf groupname.Equals("Chat Rooms") Then
                ' the header ("C") stays, as for the other groups
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) (cellgrid.Contains(TXTSEPARATOR + "CHR" + TXTSEPARATOR) OrElse cellgrid.Contains(gp)) AndAlso Not cellgrid.Contains(TXTSEPARATOR + "C" + TXTSEPARATOR))
            ElseIf groupname.Equals("AI Assistants") Then
                ' Unlike the other branches, no header token is excluded here; every row with the
                ' AIU token moves.
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            Else
                ' the group's header ("G") stays, as on loading a closed group
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(gp) AndAlso Not cellgrid.Contains(TXTSEPARATOR + "G" + TXTSEPARATOR))
            End If
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            ChangeUserSelection(groupname, True)
            Try
                If firstRowIndex > 0 AndAlso userstable.Rows.Count >= firstRowIndex Then _
                    dgvUsers.FirstDisplayedScrollingRowIndex = firstRowIndex
            Catch ex As Exception
                LogData(ex)
            End Try

        Catch ex As Exception
            LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Function

    ''' <summary>
    ''' Collapses every group at once and saves the set of collapsed names, so the choice outlives
    ''' the session.
    ''' </summary>
    Private Sub CollapseAllUserInDataTable()
        Try

            dgvUsers.SuspendLayout()
            Dim firstRowIndex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' Outside the All Users and Recent tabs, the names recorded are Favorites, every
            ' custom group and AI Assistants; on those two tabs they are every department except
            ' Offline Users, plus Chat Rooms and AI Assistants.
            If Not Modcommon.ALL_USERS_TAB_SELECTED AndAlso Not Modcommon.RECENT_TAB_SELECTED Then
                HideGroupHelper.AddGroup("Favorites")
                Dim cgl = Modcommon.OMDB.GetCustomGroups()
                If cgl.Count > 0 Then
                    For Each fgl In cgl
                        HideGroupHelper.AddGroup(fgl.CustomGroupName)
                    Next
                End If
                HideGroupHelper.AddGroup("AI Assistants")
                ' Only rows carrying the U, OU, CU or AIU token move; the predicate has no header
                ' token, and both branches use the same token set.
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "U" + TXTSEPARATOR) _
                OrElse cellgrid.Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            Else
                Dim gl = OM.User.UserServices.GetGroupList()
                For Each g In gl
                    If Not g.Groupname.Equals("Offline Users") Then
                        HideGroupHelper.AddGroup(g.Groupname)
                    End If
                Next
                ' On these tabs the offline group is marked hidden through this flag, since its
                ' name is skipped in the loop above.
                _hideofflineusers = True
                HideGroupHelper.AddGroup("Chat Rooms")
                HideGroupHelper.AddGroup("AI Assistants")
                MoveUserRowsBulk(userstable, Hideuserstable, Function(cellgrid) cellgrid.Contains(TXTSEPARATOR + "U" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) _
            OrElse cellgrid.Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR) OrElse cellgrid.Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR))
            End If
            ' Settings are saved before the tables accept their changes; ChangeUserSelection is
            ' not called here, unlike in single-group expand and hide.
            SaveHideGroupSettings()

            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            Try
                If firstRowIndex > 0 AndAlso userstable.Rows.Count >= firstRowIndex Then _
                    dgvUsers.FirstDisplayedScrollingRowIndex = firstRowIndex
            Catch ex As Exception
                LogData(ex)
            End Try

        Catch ex As Exception
            LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Splits sourceTable by the predicate on cellgrid and moves the matching keys into destTable,
    ''' keeping the order of rows left in the source.
    ''' </summary>
    Private Sub MoveUserRowsBulk(ByVal sourceTable As DataTable, ByVal destTable As DataTable, shouldMove As Func(Of String, Boolean))
        Try
            Dim remainingRows As New List(Of String)()
            Dim rowsToMove As New List(Of String)()

            For Each row As DataRow In sourceTable.Rows
                Dim cellgrid As String = row.Field(Of String)("cellgrid")
                If shouldMove(cellgrid) Then
                    rowsToMove.Add(cellgrid)
                Else
                    remainingRows.Add(cellgrid)
                End If
            Next

            ' When nothing matches, neither table is touched, so no keys are removed and no rows
            ' are rebuilt.
            If rowsToMove.Count = 0 Then Return

            ' Build a lookup set from destination rows for fast existence-check
            Dim destExistingKeys As New HashSet(Of String)()
            ' Keys already in the destination are collected first so each moved key is checked in
            ' constant time instead of by a search per row.
            For Each row As DataRow In destTable.Rows
                destExistingKeys.Add(row.Field(Of String)("cellgrid"))
            Next

            ' 3. Disable primary keys
            Dim sourcePK() As DataColumn = sourceTable.PrimaryKey
            Dim destPK() As DataColumn = destTable.PrimaryKey
            ' An empty DataColumn array removes both keys, so the bulk clear and adds below skip
            ' per-row index upkeep; the saved arrays put them back afterwards.
            sourceTable.PrimaryKey = New DataColumn(-1) {}
            destTable.PrimaryKey = New DataColumn(-1) {}

            ' 4. Rebuild source table
            sourceTable.Rows.Clear()
            For Each key As String In remainingRows
                sourceTable.Rows.Add(key)
            Next

            ' 5. Append only missing rows to destination
            For Each key As String In rowsToMove
                ' A key already in the destination is not added again, so the destination keeps
                ' one row per cellgrid and restoring its primary key finds no duplicates.
                If Not destExistingKeys.Contains(key) Then
                    destTable.Rows.Add(key)
                End If
            Next

            ' 6. Restore primary keys
            sourceTable.PrimaryKey = sourcePK
            destTable.PrimaryKey = destPK

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores HideGroupHelper's current group list as one Settings entry of Type "HideGroups" in
    ''' its BigValue, passed to OMDB.SaveSettings as a one-item list.
    ''' </summary>
    Private Sub SaveHideGroupSettings()
        Try
            Dim lst As New List(Of Settings)
            Dim hgp As New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()}
            lst.Add(hgp)
            Modcommon.OMDB.SaveSettings(lst)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
