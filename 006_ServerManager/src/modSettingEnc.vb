Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the passwords and names kept in the options and the registry: TripleDES keyed by the
''' MD5 of the given key, stored as Base64. An empty or unreadable value decrypts to "".
''' </summary>
Public Module modSettingEnc

    Private Function CreateCipher(key As String) As TripleDESCryptoServiceProvider
        Dim des As New TripleDESCryptoServiceProvider()
        Using md5 As New MD5CryptoServiceProvider()
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
        End Using
        des.Mode = CipherMode.ECB
        Return des
    End Function

    Public Function EncryptStr(text As String, key As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Using des = CreateCipher(key)
            Dim b As Byte() = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    Public Function DecryptStr(text As String, key As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Try
            Using des = CreateCipher(key)
                Dim b As Byte() = Convert.FromBase64String(text)
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
