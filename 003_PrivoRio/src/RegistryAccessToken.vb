''' <summary>
''' Stores the access token as the AccessKey value in the "Security" registry section through
''' RegistryHelper, giving IAccessToken its get, add and delete operations.
''' </summary>
Public Class RegistryAccessToken
    Implements IAccessToken

    Public Function GetToken() As String Implements IAccessToken.GetToken
        Return RegistryHelper.GetValue("Security", RegistryKeyword.AccessKey)
    End Function

    Public Sub AddToken(ByVal token As String) Implements IAccessToken.AddToken
        RegistryHelper.SetValue("Security", RegistryKeyword.AccessKey, token)
    End Sub

    Public Sub DeleteToken() Implements IAccessToken.DeleteToken
        RegistryHelper.DeleteValue("Security", RegistryKeyword.AccessKey)
    End Sub

End Class
