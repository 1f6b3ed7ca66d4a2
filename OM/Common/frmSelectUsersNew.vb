Imports OM.User

Namespace Common
    ''' <summary>
    ''' The user picker for large user lists: a search box narrows the list as the user types.
    ''' </summary>
    Public Class frmSelectUsersNew
        Inherits SelectedUsersMaster

        Private WithEvents txtSearch As TextBox
        Private ReadOnly _users As List(Of UserInfo)

        ''' <param name="filterUser">Id of a user left out of the list (for example the chat partner).</param>
        ''' <param name="isGroupChat">Passed by the callers; the list does not depend on it.</param>
        Public Sub New(selectedNames As String, sortType As Integer, filterUser As String, displayMobileStatusOnline As Boolean, isGroupChat As Boolean)
            MyBase.New(selectedNames)
            txtSearch = New TextBox() With {.Dock = DockStyle.Top}
            Controls.Add(txtSearch)
            Dim filterID As Long
            Long.TryParse(filterUser, filterID)
            _users = UserServices.GetUserList().Where(Function(u) u.UserId <> filterID AndAlso u.UserId <> UserServices.GetCurrentUserID()).OrderBy(Function(u) u.Name).ToList()
            LoadUsers(_users)
        End Sub

        Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
            Dim text As String = txtSearch.Text.Trim()
            LoadUsers(_users.Where(Function(u) u.Name IsNot Nothing AndAlso u.Name.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0))
        End Sub
    End Class
End Namespace
