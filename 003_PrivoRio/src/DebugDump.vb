' TEMPORARY diagnostic (privorio): remove before hand-back.
Friend Module DebugDump
    Sub Schedule(root As Control)
        If Environment.GetEnvironmentVariable("PRIVORIO_DUMP") Is Nothing Then Exit Sub
        Dim t As New Timer With {.Interval = 8000}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim sb As New System.Text.StringBuilder()
                               Dump(root, 0, sb)
                               IO.File.WriteAllText("/tmp/prun/tree.txt", sb.ToString())
                           End Sub
        t.Start()
    End Sub
    Private Sub Dump(c As Control, d As Integer, sb As System.Text.StringBuilder)
        sb.AppendLine(New String(" "c, d * 2) & c.GetType().Name & " " & c.Name & " vis=" & c.Visible & " b=" & c.Bounds.ToString() & If(TypeOf c Is DataGridView, " rows=" & CType(c, DataGridView).RowCount & " cols=" & CType(c, DataGridView).ColumnCount, ""))
        If d > 7 Then Exit Sub
        For Each ch As Control In c.Controls
            Dump(ch, d + 1, sb)
        Next
    End Sub
End Module
