Namespace Plugin

    ''' <summary>The Task plug-in's local SQLite database; its tables are made when first opened.</summary>
    Public Class OTDatabase
        Friend ReadOnly Db As OMDB.DbAccess

        Public Sub New(ByVal dbPath As String)
            Db = OMDB.DbAccess.OpenSQLite(dbPath)
            Db.EnsureTable("Settings", GetType(OTSettingRow), key:="SettingKey")
            Db.EnsureTable("Workflows", GetType(OTWorkflowArgs), key:="ServerWorkflowID")
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub

    End Class

    ''' <summary>One row of the Settings table.</summary>
    Friend Class OTSettingRow
        Public Property SettingKey As String
        Public Property SettingValue As String
    End Class

End Namespace
