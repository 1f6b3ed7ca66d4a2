''' <summary>The program's per-user settings, by section, under its product name (VB GetSetting/SaveSetting).</summary>
Friend NotInheritable Class RegistryHelper

    ''' <summary>The stored value as text, or defaultValue when none is stored.</summary>
    Public Shared Function GetValue(regSection As String, name As String, defaultValue As Object) As Object
        Try
            Return GetSetting(Application.ProductName, regSection, name, defaultValue).ToString()
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Stores the value as text; Nothing is not stored.</summary>
    Public Shared Sub SetValue(regSection As String, name As String, value As Object)
        Try
            If value Is Nothing Then Return
            SaveSetting(Application.ProductName, regSection, name, value)
        Catch ex As Exception
            Func.AppendFile("RegistryHelper.SetValue", ex)
        End Try
    End Sub

End Class
