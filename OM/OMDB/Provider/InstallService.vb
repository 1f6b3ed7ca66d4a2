Imports System.Configuration

Namespace OMDB.Provider

    ''' <summary>Registers the SQLite ADO.NET provider that the repositories use for this process.</summary>
    Public Class InstallService

        Public Sub Initialize()
            Try
                Dim ds = TryCast(ConfigurationManager.GetSection("system.data"), DataSet)
                If ds Is Nothing OrElse ds.Tables.IndexOf("DbProviderFactories") < 0 Then Exit Sub
                Dim t = ds.Tables("DbProviderFactories")
                If t.Select("InvariantName='Mono.Data.Sqlite'").Length > 0 Then Exit Sub
                t.Rows.Add("SQLite Data Provider", "Mono's SQLite provider", "Mono.Data.Sqlite",
                           GetType(Mono.Data.Sqlite.SqliteFactory).AssemblyQualifiedName)
            Catch ex As Exception
                Global.OM.Common.Func.LogData(ex)
            End Try
        End Sub

    End Class

End Namespace
