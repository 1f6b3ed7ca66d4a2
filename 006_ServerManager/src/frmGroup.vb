' A dialog for adding or editing one group. When the form's Tag holds a positive group ID,
' LoadData reads that group through gLS and fills the name, the block-files checkbox and the
' filter option; otherwise the form starts blank. LoadData then lists every group of the company,
' checking those already held as restrictions. The three option buttons decide whether that list
' is enabled and which filter code is saved. On OK a Group is built from the controls and added or
' updated through gLS, and RESTRICTIONGROUPS receives the checked groups' names for the caller.
Imports OM.OMLSDB.DTO

Public Class frmGroup
    ''' <summary>
    ''' Reset to empty on each OK click and filled only when a filter option other than none is
    ''' selected.
    ''' </summary>
    Public RESTRICTIONGROUPS As String

    Public Enum IMAGE
        USER = 0
        GROUP = 1
    End Enum

    ''' <summary>
    ''' Returns Nothing for the none option. Otherwise each checked row's Tag, set to the GroupID in
    ''' LoadListView, and its text become one restriction.
    ''' </summary>
    Private Function CollectGroupRestriction() As List(Of GroupRestriction)
        If optNoneGroup.Checked Then
            Return Nothing
        Else
            Dim restrictions = New List(Of GroupRestriction)
            Dim groups = Me.lstUsers.CheckedItems
            For Each g As ListViewItem In groups
                restrictions.Add(New GroupRestriction With {.RestrictionGroupID = g.Tag, .DisplayName = g.Text})
            Next
            Return restrictions
        End If

    End Function

    ''' <summary>
    ''' LoadData maps these codes back to the buttons, and any other value, including empty, selects
    ''' the none option.
    ''' </summary>
    Public Function GetFilterType() As String
        If optGrandGroup.Checked Then
            Return "GG"
        ElseIf optDeniedGroup.Checked Then
            Return "DG"
        Else
            Return String.Empty
        End If
    End Function

    Public Sub LoadData()
        Dim g = New OM.OMLSDB.DTO.Group
        GroupTabControl.SelectedIndex = 0
        txtGroupName.Select()
        ' Val yields 0 for a missing or non-numeric Tag, so a new group skips loading and the
        ' empty Group's RestrictionGroups goes to LoadListView.
        If Val(Me.Tag) > 0 Then
            g = gLS.GetGroup(CShort(Me.Tag))
            txtGroupName.Text = g.GroupName
            ' The loaded name is kept here so btnOk_Click can tell whether the group was renamed.
            txtGroupName.Tag = g.GroupName
            txtGroupName.SelectAll()
            If g.BlockFile IsNot Nothing Then chkBlockFiles.Checked = g.BlockFile
            Select Case g.FilterType
                Case "GG"
                    optGrandGroup.Checked = True
                Case "DG"
                    optDeniedGroup.Checked = True
                Case Else
                    optNoneGroup.Checked = True
            End Select
        End If
        LoadListView(g.RestrictionGroups)
    End Sub

    Private Sub LoadListView(restrictions As List(Of GroupRestriction))

        Dim groups = gLS.GetGroupList(COMPANY_ID)
        lstUsers.Columns.Clear()
        lstUsers.Columns.Add("Group", lstUsers.Width - 24, HorizontalAlignment.Left)
        lstUsers.Sorting = SortOrder.None
        lstUsers.Items.Clear()

        For Each g In groups
            Dim item As ListViewItem
            item = lstUsers.Items.Add(g.GroupName, IMAGE.GROUP)
            item.Tag = g.GroupID
            ' A row is checked when its GroupID appears among the restrictions. For example,
            ' restrictions with IDs 3 and 7 check only those two rows.
            If restrictions IsNot Nothing AndAlso restrictions.Where(Function(r) r.RestrictionGroupID = g.GroupID).Count > 0 Then
                item.Checked = True
            End If
        Next
    End Sub

    Private Sub optGrandGroup_CheckedChanged(sender As Object, e As EventArgs) Handles optNoneGroup.CheckedChanged, optGrandGroup.CheckedChanged, optDeniedGroup.CheckedChanged
        Call EnableRestriction()
    End Sub

    Private Sub EnableRestriction()
        If optNoneGroup.Checked Then
            lstUsers.Enabled = False
        Else
            lstUsers.Enabled = True
        End If
    End Sub


    Private Sub lstUsers_ItemChecked(sender As Object, e As System.Windows.Forms.ItemCheckedEventArgs) Handles lstUsers.ItemChecked
        ' This also fires when LoadListView sets Checked, so preloaded restrictions appear bold
        ' too.
        e.Item.Font = New Font(Me.lstUsers.Font, IIf(e.Item.Checked, FontStyle.Bold, FontStyle.Regular))
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        RESTRICTIONGROUPS = String.Empty
        If Trim(txtGroupName.Text).Length = 0 Then
            errP.SetError(txtGroupName, "Required!")
            Exit Sub
        Else
            errP.SetError(txtGroupName, "")
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            ' A name such as "A,B" is saved as "A B".
            If txtGroupName.Text.Contains(",") Then
                txtGroupName.Text = Replace(txtGroupName.Text, ",", " ")
            End If
            Dim g As New OM.OMLSDB.DTO.Group With {.CompanyID = COMPANY_ID, .GroupID = Me.Tag, .GroupName = txtGroupName.Text, .BlockFile = chkBlockFiles.Checked, .FilterType = GetFilterType()}

            ' With the none option, RestrictionGroups is never set on g and RESTRICTIONGROUPS
            ' stays empty.
            If Not String.IsNullOrEmpty(g.FilterType) Then
                g.RestrictionGroups = CollectGroupRestriction()
                RESTRICTIONGROUPS = String.Join(", ", g.RestrictionGroups.Select(Function(r) r.DisplayName).ToArray)
            End If

            ' A Tag of 0 means a new group, and the ID returned by AddGroup is stored back in Tag.
            ' For an existing group, WebAPIClient is notified only when the name differs from the
            ' loaded one.
            If Me.Tag = 0 Then
                Me.Tag = gLS.AddGroup(g)
            Else
                gLS.UpdateGroup(g)
                If Not txtGroupName.Tag.Equals(g.GroupName) Then
                    WebAPIClient.UpdateGroup(g.GroupID)
                End If
            End If

            Me.Cursor = Cursors.Default
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            ' On failure the form stays open, and any inner exception's message is appended to the
            ' outer one.
            If ex.InnerException Is Nothing Then
                MsgBox(ex.Message)
            Else
                MsgBox(ex.Message & "-" & ex.InnerException.Message)
            End If

        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
