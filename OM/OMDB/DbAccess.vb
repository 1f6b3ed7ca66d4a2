Imports System.Data.Common
Imports System.Reflection

Namespace OMDB

    ''' <summary>
    ''' One open connection shared by a repository: SQL with values as parameters (@p0, @p1...),
    ''' rows read into DTOs by column name, and tables made from a DTO's properties when missing.
    ''' Dialect: "D" SQLite, "M" MySQL/MariaDB, "S" SQL Server.
    ''' </summary>
    Friend Class DbAccess
        Private ReadOnly _conn As DbConnection
        Public ReadOnly Dialect As String

        Public Sub New(conn As DbConnection, dialect As String)
            _conn = conn
            Me.Dialect = dialect
            _conn.Open()
        End Sub

        ''' <summary>SQLite file database, created when new.</summary>
        Public Shared Function OpenSQLite(dbPath As String) As DbAccess
            ' The native library does not map Windows separators as MONO_IOMAP does for managed IO.
            If IO.Path.DirectorySeparatorChar = "/"c Then dbPath = dbPath.Replace("\"c, "/"c)
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(dbPath))
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            Return New DbAccess(New Mono.Data.Sqlite.SqliteConnection("Data Source=" & dbPath), "D")
        End Function

        Public Sub Close()
            SyncLock Me
                _conn.Close()
            End SyncLock
        End Sub

        Private Function NewCommand(sql As String, values() As Object) As DbCommand
            Dim cmd = _conn.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                Dim p = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                Dim v = values(i)
                If v Is Nothing Then
                    v = DBNull.Value
                ElseIf TypeOf v Is Boolean AndAlso Dialect = "D" Then
                    v = If(CBool(v), 1, 0)
                End If
                p.Value = v
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Public Function Execute(sql As String, ParamArray values() As Object) As Integer
            SyncLock Me
                Using cmd = NewCommand(sql, values)
                    Return cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        Public Function Scalar(sql As String, ParamArray values() As Object) As Object
            SyncLock Me
                Using cmd = NewCommand(sql, values)
                    Dim o = cmd.ExecuteScalar()
                    Return If(o Is DBNull.Value, Nothing, o)
                End Using
            End SyncLock
        End Function

        Public Function Table(sql As String, ParamArray values() As Object) As DataTable
            SyncLock Me
                Using cmd = NewCommand(sql, values), rd = cmd.ExecuteReader()
                    Dim dt As New DataTable
                    dt.Load(rd)
                    Return dt
                End Using
            End SyncLock
        End Function

        ''' <summary>First column of every row.</summary>
        Public Function Column(Of T)(sql As String, ParamArray values() As Object) As List(Of T)
            Dim list As New List(Of T)
            For Each r As DataRow In Table(sql, values).Rows
                list.Add(CType(ConvertTo(r(0), GetType(T)), T))
            Next
            Return list
        End Function

        Public Function Query(Of T As New)(sql As String, ParamArray values() As Object) As List(Of T)
            Dim dt = Table(sql, values)
            Dim list As New List(Of T)
            Dim props As New List(Of KeyValuePair(Of DataColumn, PropertyInfo))
            For Each c As DataColumn In dt.Columns
                Dim pi = GetType(T).GetProperty(c.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If pi IsNot Nothing AndAlso pi.CanWrite Then props.Add(New KeyValuePair(Of DataColumn, PropertyInfo)(c, pi))
            Next
            For Each r As DataRow In dt.Rows
                Dim o As New T
                For Each kv In props
                    kv.Value.SetValue(o, ConvertTo(r(kv.Key), kv.Value.PropertyType), Nothing)
                Next
                list.Add(o)
            Next
            Return list
        End Function

        Public Function QueryFirst(Of T As New)(sql As String, ParamArray values() As Object) As T
            Return Query(Of T)(sql, values).FirstOrDefault()
        End Function

        Private Shared Function ConvertTo(v As Object, t As Type) As Object
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            If v Is Nothing OrElse v Is DBNull.Value Then
                Return If(t.IsValueType AndAlso Nullable.GetUnderlyingType(t) Is Nothing, Activator.CreateInstance(t), Nothing)
            End If
            If u.IsInstanceOfType(v) Then Return v
            If u Is GetType(Boolean) Then
                If TypeOf v Is String Then Return v.ToString() = "1" OrElse v.ToString().Equals("True", StringComparison.OrdinalIgnoreCase)
                Return Convert.ToInt64(v) <> 0
            End If
            If u Is GetType(Date) AndAlso TypeOf v Is String Then Return Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
            If u Is GetType(Object) Then Return v
            Return Convert.ChangeType(v, u, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Properties of a DTO that are stored as columns.</summary>
        Public Shared Function Columns(t As Type) As List(Of PropertyInfo)
            Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
                Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso IsStored(p.PropertyType)).ToList()
        End Function

        Private Shared Function IsStored(t As Type) As Boolean
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            Return u.IsPrimitive OrElse u Is GetType(String) OrElse u Is GetType(Date) OrElse u Is GetType(Decimal)
        End Function

        Private Function SqlType(t As Type) As String
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            If u Is GetType(String) Then Return If(Dialect = "D", "TEXT", If(Dialect = "M", "LONGTEXT", "NVARCHAR(MAX)"))
            If u Is GetType(Date) Then Return If(Dialect = "S", "DATETIME2", "DATETIME")
            If u Is GetType(Boolean) Then Return If(Dialect = "S", "BIT", "INTEGER")
            If u Is GetType(Double) OrElse u Is GetType(Single) OrElse u Is GetType(Decimal) Then Return "FLOAT"
            Return "BIGINT"
        End Function

        ''' <summary>
        ''' Creates the table from the DTO's properties if it is missing. The identity column is an
        ''' auto-numbered key; a string key column gets a short type so it can be indexed.
        ''' </summary>
        Public Sub EnsureTable(name As String, t As Type, Optional identity As String = Nothing, Optional key As String = Nothing, Optional skip As String = "")
            If TableExists(name) Then Exit Sub
            Dim cols As New List(Of String)
            Dim skipped = skip.Split(","c)
            For Each p In Columns(t)
                If skipped.Contains(p.Name) Then Continue For
                If identity IsNot Nothing AndAlso p.Name.Equals(identity, StringComparison.OrdinalIgnoreCase) Then
                    Select Case Dialect
                        Case "D" : cols.Add(p.Name & " INTEGER PRIMARY KEY AUTOINCREMENT")
                        Case "M" : cols.Add(p.Name & " BIGINT AUTO_INCREMENT PRIMARY KEY")
                        Case Else : cols.Add(p.Name & " BIGINT IDENTITY(1,1) PRIMARY KEY")
                    End Select
                ElseIf key IsNot Nothing AndAlso p.Name.Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    cols.Add(p.Name & " " & If(p.PropertyType Is GetType(String), "VARCHAR(190)", SqlType(p.PropertyType)) & " PRIMARY KEY")
                Else
                    cols.Add(p.Name & " " & SqlType(p.PropertyType))
                End If
            Next
            Execute(String.Format("CREATE TABLE {0} ({1})", name, String.Join(", ", cols)))
        End Sub

        Public Function TableExists(name As String) As Boolean
            Return TableNames().Any(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function TableNames() As List(Of String)
            Select Case Dialect
                Case "D" : Return Column(Of String)("SELECT name FROM sqlite_master WHERE type='table'")
                Case "M" : Return Column(Of String)("SELECT table_name FROM information_schema.tables WHERE table_schema=DATABASE()")
                Case Else : Return Column(Of String)("SELECT name FROM sys.tables")
            End Select
        End Function

        ''' <summary>Inserts the DTO's stored properties (all but the identity); returns the new identity.</summary>
        Public Function Insert(name As String, o As Object, Optional identity As String = Nothing) As Long
            Dim cols = StoredColumns(name, o.GetType()).Where(Function(p) identity Is Nothing OrElse Not p.Name.Equals(identity, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", name,
                                    String.Join(", ", cols.Select(Function(p) p.Name)),
                                    String.Join(", ", cols.Select(Function(p, i) "@p" & i)))
            SyncLock Me
                Execute(sql, cols.Select(Function(p) p.GetValue(o, Nothing)).ToArray())
                If identity Is Nothing Then Return 0
                Dim id = Scalar(If(Dialect = "D", "SELECT last_insert_rowid()", If(Dialect = "M", "SELECT LAST_INSERT_ID()", "SELECT @@IDENTITY")))
                Dim pi = o.GetType().GetProperty(identity)
                pi.SetValue(o, ConvertTo(id, pi.PropertyType), Nothing)
                Return Convert.ToInt64(id)
            End SyncLock
        End Function

        Private ReadOnly _tableColumns As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The DTO's properties that are columns of the table.</summary>
        Private Function StoredColumns(name As String, t As Type) As List(Of PropertyInfo)
            Dim names As List(Of String) = Nothing
            SyncLock _tableColumns
                If Not _tableColumns.TryGetValue(name, names) Then
                    names = Table("SELECT * FROM " & name & " WHERE 1=0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
                    _tableColumns(name) = names
                End If
            End SyncLock
            Return Columns(t).Where(Function(p) names.Contains(p.Name, StringComparer.OrdinalIgnoreCase)).ToList()
        End Function

        ''' <summary>Writes the DTO's stored properties to the row whose key column matches.</summary>
        Public Function Update(name As String, o As Object, key As String) As Integer
            Dim cols = StoredColumns(name, o.GetType()).Where(Function(p) Not p.Name.Equals(key, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim values = cols.Select(Function(p) p.GetValue(o, Nothing)).ToList()
            values.Add(o.GetType().GetProperty(key).GetValue(o, Nothing))
            Dim sql = String.Format("UPDATE {0} SET {1} WHERE {2}=@p{3}", name,
                                    String.Join(", ", cols.Select(Function(p, i) p.Name & "=@p" & i)), key, cols.Count)
            Return Execute(sql, values.ToArray())
        End Function

    End Class

End Namespace
