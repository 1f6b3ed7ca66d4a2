''' <summary>Orders list rows by the text of one column, ascending or descending.</summary>
Public Class ListViewComparer
    Implements IComparer

    Private _column As Integer
    Private _sortOrder As Windows.Forms.SortOrder

    Public Sub New(column As Integer, sortOrder As Windows.Forms.SortOrder)
        _column = column
        _sortOrder = sortOrder
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim result As Integer = String.Compare(CellText(x), CellText(y), StringComparison.CurrentCultureIgnoreCase)
        If _sortOrder = Windows.Forms.SortOrder.Descending Then result = -result
        Return result
    End Function

    Private Function CellText(item As Object) As String
        Dim li As ListViewItem = DirectCast(item, ListViewItem)
        If _column < li.SubItems.Count Then Return li.SubItems(_column).Text
        Return ""
    End Function

End Class
