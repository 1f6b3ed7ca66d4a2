Imports OM.Common
Imports Xunit

''' <summary>The contact list's order (frmUsers.CDataGridViewComparer over the rows the list keeps).</summary>
Public Class ContactListSortTests

    ' A row as frmUsers keeps it: name, kind, status, key, department, custom group id/name, default flag, recent flag, sort order.
    Private Shared Function Row(name As String, kind As String, key As String, group As String) As String
        Return String.Join("|^|", {name, kind, "Online", key, group, "", "", "False", "False", "0"})
    End Function

    <Fact>
    Public Sub DepartmentsSortByNameWithTheirContactsUnderThemAlphabetically()
        Modcommon.SORT_VIEW = Modcommon.SortType.Groups
        Modcommon.ALL_USERS_TAB_SELECTED = True
        Modcommon.RECENT_TAB_SELECTED = False
        Dim rows As New List(Of String) From {
            Row("Zoe", "U", "3@srv", "Sales"), Row("Sales", "G", "Sales", "Sales"), Row("Adam", "U", "1@srv", "Sales"),
            Row("Admin", "G", "Admin", "Admin"), Row("Bob", "U", "2@srv", "Admin")}
        rows.Sort(New PrivoRio.frmUsers.CDataGridViewComparer(False))
        Assert.Equal({"Admin", "Bob", "Sales", "Adam", "Zoe"}, rows.Select(Function(r) r.Split({"|^|"}, StringSplitOptions.None)(0)).ToArray())
    End Sub

End Class
