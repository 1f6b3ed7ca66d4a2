Imports OM.User

Namespace Common
    ''' <summary>
    ''' The user picker listing every user, sorted as the user list is (by status or by name).
    ''' </summary>
    Public Class frmSelectUsers
        Inherits SelectedUsersMaster

        ''' <param name="sortType">A Modcommon.SortType value.</param>
        ''' <param name="displayMobileStatusOnline">"True" when users online on mobile count as online.</param>
        ''' <param name="isGroupChat">Passed by the callers; the list does not depend on it.</param>
        Public Sub New(selectedNames As String, sortType As Integer, displayMobileStatusOnline As String, isGroupChat As Boolean)
            MyBase.New(selectedNames)
            Dim mobileOnline As Boolean = String.Equals(displayMobileStatusOnline, "True", StringComparison.OrdinalIgnoreCase)
            Dim users As IEnumerable(Of UserInfo) = UserServices.GetUserList().Where(Function(u) u.UserId <> UserServices.GetCurrentUserID())
            If sortType = Modcommon.SortType.UserStatus OrElse sortType = Modcommon.SortType.Availability Then
                ' Online users first (mobile ones too when they count as online), then by name.
                users = users.OrderBy(Function(u) If(u.UserStatus = UserStatus.Offline OrElse (Not mobileOnline AndAlso u.UserStatus = UserStatus.Mobile), 1, 0)).ThenBy(Function(u) u.Name)
            Else
                users = users.OrderBy(Function(u) u.Name)
            End If
            LoadUsers(users)
        End Sub
    End Class
End Namespace
