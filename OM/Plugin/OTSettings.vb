Namespace Plugin

    ''' <summary>Key/value settings kept in the Task plug-in's database (sync dates, calendar settings).</summary>
    Public Class OTSettings

        ''' <summary>The stored value, or Nothing when the key was never saved.</summary>
        Public Function GetSettingValue(ByVal db As OTDatabase, ByVal key As String) As String
            Return CStr(db.Db.Scalar("SELECT SettingValue FROM Settings WHERE SettingKey=@p0", key))
        End Function

        ''' <summary>Saves the value, replacing an earlier one of the same key.</summary>
        Public Sub AddSetting(ByVal db As OTDatabase, ByVal key As String, ByVal value As String)
            If db.Db.Execute("UPDATE Settings SET SettingValue=@p0 WHERE SettingKey=@p1", value, key) = 0 Then
                db.Db.Execute("INSERT INTO Settings (SettingKey, SettingValue) VALUES (@p0, @p1)", key, value)
            End If
        End Sub

    End Class

End Namespace
