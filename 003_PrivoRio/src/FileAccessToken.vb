' Stores one access token as encrypted text in TAG.txt, placed under FILE_PATH or under the
' application data folder when FILE_PATH is empty. AddToken encrypts the token and overwrites the
' file, GetToken reads and decrypts it, and DeleteToken removes it. Errors are logged, not thrown.
Imports OM.Common.Func

Public Class FileAccessToken
    Implements IAccessToken

    Private _tokenPath As String
    Private Const TOKEN_ENCRYPT_KEY = "YOUR_TOKEN_ENCRYPT_KEY"

    ''' <summary>
    ''' The path is fixed when the object is built, so a later change to FILE_PATH does not move the
    ''' file used by an existing instance.
    ''' </summary>
    Public Sub New()
        Dim om_Folder = FILE_PATH
        If String.IsNullOrEmpty(om_Folder) Then
            om_Folder = Actions.GetAppDataPath()
        End If
        _tokenPath = IO.Path.Combine(om_Folder, "TAG.txt")
    End Sub

    Public Function GetToken() As String Implements IAccessToken.GetToken
        Try
            If IO.File.Exists(_tokenPath) Then
                Dim encToken = IO.File.ReadAllText(_tokenPath)
                If String.IsNullOrEmpty(encToken) Then
                    Return String.Empty
                End If

                ' When Decrypt returns an empty result, the stored text is returned unchanged. If
                ' an exception occurs, the function returns Nothing.
                Dim decryptToken = Decrypt(encToken, TOKEN_ENCRYPT_KEY)
                If String.IsNullOrEmpty(decryptToken) Then
                    Return encToken
                End If
                Return decryptToken
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub AddToken(token As String) Implements IAccessToken.AddToken
        Try
            Dim enc_token = Encrypt(token, TOKEN_ENCRYPT_KEY)
            IO.File.WriteAllText(_tokenPath, enc_token)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DeleteToken() Implements IAccessToken.DeleteToken
        Try
            If IO.File.Exists(_tokenPath) Then
                IO.File.Delete(_tokenPath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
