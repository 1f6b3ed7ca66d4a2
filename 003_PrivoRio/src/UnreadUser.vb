''' <summary>The unread messages of one chat, by log table.</summary>
Public Class UnreadUser
    Public Property Key As String
    Private ReadOnly _tables As New Dictionary(Of String, UnreadUserTable)

    Public Function GetTable(tableKey As String, create As Boolean) As UnreadUserTable
        Dim table As UnreadUserTable = Nothing
        If Not _tables.TryGetValue(tableKey, table) AndAlso create Then
            table = New UnreadUserTable With {.TableKey = tableKey}
            _tables.Add(tableKey, table)
        End If
        Return table
    End Function

    Public Function GetTables() As UnreadUserTable()
        Return _tables.Values.ToArray()
    End Function

    Public Function GetTableCount() As Integer
        Return _tables.Count
    End Function
End Class
