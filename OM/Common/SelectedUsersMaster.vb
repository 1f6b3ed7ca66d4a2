Imports OM.User

Namespace Common
    ''' <summary>
    ''' Base of the user pickers: a checked list of users. OK raises OnSelectedUsers with the
    ''' checked names and keys (";"-separated, in the same order); closing raises OnClose.
    ''' </summary>
    Public Class SelectedUsersMaster
        Inherits Form

        Public Event OnSelectedUsers(fUsers As SelectedUsersMaster, displayNames As String, userKeys As String)
        Public Event OnClose(fUsers As SelectedUsersMaster)

        Protected WithEvents lstUsers As CheckedListBox
        Protected WithEvents btnOK As Button
        Protected WithEvents btnCancel As Button
        Private ReadOnly _selectedNames As List(Of String)
        Private _accepted As Boolean

        ''' <param name="selectedNames">Names already chosen, ";"-separated; they start checked.</param>
        Protected Sub New(selectedNames As String)
            _selectedNames = If(selectedNames, "").Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
            lstUsers = New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True, .DisplayMember = "Name", .BorderStyle = BorderStyle.None}
            btnOK = New Button() With {.Text = Modcommon.ChangeLanguageForText("OK"), .Dock = DockStyle.Right, .Width = 80}
            btnCancel = New Button() With {.Text = Modcommon.ChangeLanguageForText("Cancel"), .Dock = DockStyle.Right, .Width = 80}
            Dim pnlButtons As New Panel() With {.Dock = DockStyle.Bottom, .Height = 32, .Padding = New Padding(4)}
            pnlButtons.Controls.Add(btnOK)
            pnlButtons.Controls.Add(btnCancel)
            Controls.Add(lstUsers)
            Controls.Add(pnlButtons)
            Text = Modcommon.ChangeLanguageForText("Select Users")
            Size = New Size(300, 420)
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
        End Sub

        ''' <summary>Fills the list, checking the names chosen so far.</summary>
        Protected Sub LoadUsers(users As IEnumerable(Of UserInfo))
            lstUsers.BeginUpdate()
            lstUsers.Items.Clear()
            For Each u As UserInfo In users
                lstUsers.Items.Add(u, _selectedNames.Contains(u.Name))
            Next
            lstUsers.EndUpdate()
        End Sub

        ''' <summary>Keeps the choice while the list is narrowed and refilled.</summary>
        Private Sub lstUsers_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstUsers.ItemCheck
            Dim name As String = DirectCast(lstUsers.Items(e.Index), UserInfo).Name
            If e.NewValue = CheckState.Checked Then
                If Not _selectedNames.Contains(name) Then _selectedNames.Add(name)
            Else
                _selectedNames.Remove(name)
            End If
        End Sub

        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            Try
                Dim chosen As List(Of UserInfo) = UserServices.GetUserList().Where(Function(u) _selectedNames.Contains(u.Name)).ToList()
                _accepted = True
                RaiseEvent OnSelectedUsers(Me, String.Join(";", chosen.Select(Function(u) u.Name)), String.Join(";", chosen.Select(Function(u) u.Key)))
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            Close()
        End Sub

        Private Sub SelectedUsersMaster_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
            If Not _accepted Then RaiseEvent OnClose(Me)
        End Sub
    End Class
End Namespace
