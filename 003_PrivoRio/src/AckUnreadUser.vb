''' <summary>The messages of one chat that wait for the user's acknowledgement, by log table.</summary>
Public Class AckUnreadUser
    Public Property Key As String
    Private ReadOnly _tables As New Dictionary(Of String, AckUnreadUserTable)

    Public Function GetTable(tableKey As String, create As Boolean) As AckUnreadUserTable
        Dim table As AckUnreadUserTable = Nothing
        If Not _tables.TryGetValue(tableKey, table) AndAlso create Then
            table = New AckUnreadUserTable With {.TableKey = tableKey}
            _tables.Add(tableKey, table)
        End If
        Return table
    End Function

    Public Function GetTables() As AckUnreadUserTable()
        Return _tables.Values.ToArray()
    End Function

    Public Sub RemoveEmptyTables()
        For Each k In _tables.Where(Function(t) t.Value.MessageList.Count = 0).Select(Function(t) t.Key).ToList()
            _tables.Remove(k)
        Next
    End Sub
End Class
