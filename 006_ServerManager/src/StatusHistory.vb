' Shows a filterable history of user status changes in a grid and can export that grid to a CSV
' file. On load, the status and user combo boxes are filled before the history query runs, because
' LoadStatusHistory reads their current selections. The Go button reruns the query with the
' current filters. The export link is shown only after a query puts rows in the grid, and it
' writes the grid's headers and cell text as quoted, comma-separated lines.
Imports OM.OMLSDB.DTO
Imports OM.OMLSDB.DAL
Imports System.IO
Imports System.Text

Public Class StatusHistory

    ''' <summary>
    ''' The order matters: both combo boxes must have selections before LoadStatusHistory reads
    ''' them.
    ''' </summary>
    Private Sub StatusHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadStatus()
        LoadUsers()
        LoadStatusHistory()
    End Sub

    Private Sub LoadUsers()
        Try
            If gLS IsNot Nothing Then
                Dim allusers = gLS.GetUserList(COMPANY_ID).OrderBy(Function(u) u.DisplayName).ToList()
                ' UserID 0 marks the "All Users" choice, which LoadStatusHistory checks to decide
                ' whether to sort.
                allusers.Insert(0, New User With {.UserID = 0, .DisplayName = "-- All Users --"})
                ' The data source is detached first, because Items cannot be cleared while the
                ' list is bound.
                cboUser.DataSource = Nothing
                cboUser.Items.Clear()
                cboUser.DisplayMember = "DisplayName"
                cboUser.ValueMember = "UserID"
                cboUser.DataSource = allusers
                ' Index 1 selects the first real user in name order, not the "All Users" entry. If
                ' the service returns no users, this index does not exist, and the exception is
                ' caught below.
                cboUser.SelectedIndex = 1
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            AppendFile("LoadUsers", ex)
        End Try
    End Sub

    Private Sub LoadStatus()
        Try
            Dim states() As String = {"-- All Status --", "Online", "Offline", "Idle", "Stepped Out", "Lunch", "Meeting", "Busy"}
            cboStatus.Items.Clear()
            For Each state In states
                cboStatus.Items.Add(state)
            Next
            cboStatus.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            AppendFile("LoadUsers", ex)
        End Try
    End Sub

    Private Sub LoadStatusHistory()
        Try
            Dim status As String = cboStatus.SelectedItem.ToString()
            lblLoading.Visible = True
            lblExport.Visible = False
            Cursor = Cursors.WaitCursor
            ' Lets the loading label and wait cursor repaint before the blocking service call.
            Application.DoEvents()

            ' The placeholder text is replaced with String.Empty so it is never passed to the
            ' service as a status value.
            If status = "-- All Status --" Then
                status = String.Empty
            End If

            Dim userstatuses = gLS.GetUserStatusHistory(cboUser.SelectedValue(), status)

            ' When all users are requested, the results are grouped by user name, with the newest
            ' entries first within each user. For a single user, the service's order is kept.
            If cboUser.SelectedValue() = 0 Then
                userstatuses = userstatuses.OrderBy(Function(s) s.UserName).ThenByDescending(Function(s) s.StatusDate).ToArray
            End If

            dgvStatusHistory.Rows.Clear()
            lblFailure.Visible = False
            If userstatuses IsNot Nothing AndAlso userstatuses.Count() > 0 Then
                For Each statusEntry In userstatuses
                    Dim rowindex = dgvStatusHistory.Rows.Add()
                    ' Cell 0 holds the date converted to local time, cell 1 the user name and cell
                    ' 2 the status.
                    dgvStatusHistory.Rows.Item(rowindex).Cells(0).Value = CDate(statusEntry.StatusDate).ToLocalTime()
                    dgvStatusHistory.Rows.Item(rowindex).Cells(1).Value = statusEntry.UserName
                    dgvStatusHistory.Rows.Item(rowindex).Cells(2).Value = statusEntry.Status
                Next
                If dgvStatusHistory.Rows.Count > 0 Then lblExport.Visible = True
            Else
                ' An empty or Nothing result shows the failure label instead of the export link.
                lblFailure.Visible = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            AppendFile("LoadStatusHistory", ex)
        Finally
            ' Runs even when the query fails, so the loading label and wait cursor are always
            ' reset.
            lblLoading.Visible = False
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        LoadStatusHistory()
    End Sub

    Private Sub lblExport_Click(sender As Object, e As EventArgs) Handles lblExport.Click
        Try
            lblExport.Enabled = False
            Cursor = Cursors.WaitCursor

            Dim sb As New StringBuilder
            Dim columns = dgvStatusHistory.Columns().Cast(Of DataGridViewColumn)()
            ' The header line wraps each column header in double quotes.
            sb.AppendLine(String.Join(",", columns.Select(Function(column As DataGridViewColumn)
                                                              Return """" & column.HeaderText & """"
                                                          End Function).ToArray()))
            For Each row As DataGridViewRow In dgvStatusHistory.Rows()
                Dim cells = row.Cells().Cast(Of DataGridViewCell)()
                sb.AppendLine(String.Join(",", cells.Select(Function(cell As DataGridViewCell)
                                                                Return """" + cell.Value + """"
                                                            End Function).ToArray()))
            Next

            Dim saveDialog As New SaveFileDialog()
            saveDialog.Filter = "CSV files (*.csv)|*.csv"
            saveDialog.FileName = "UserStatus.csv"
            If saveDialog.ShowDialog() = DialogResult.OK Then
                ' Passing False overwrites any existing file at the chosen path.
                Using writer As New StreamWriter(saveDialog.FileName, False)
                    writer.WriteLine(sb.ToString())
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            AppendFile("lblExport_Click", ex)
        Finally
            ' Re-enables the export link whether the save succeeded, failed or was cancelled.
            lblExport.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
