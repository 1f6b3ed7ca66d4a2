''' <summary>
''' Contract to read, store and remove an access token held as a string.
''' </summary>
Public Interface IAccessToken

    Function GetToken() As String
    Sub AddToken(ByVal token As String)
    Sub DeleteToken()
End Interface
