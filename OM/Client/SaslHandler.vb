Imports System.Text

Namespace Client

    ''' <summary>Builds the sign-in message: user, password, access key, AD name, device id and Kerberos SPN, NUL-separated, base64.</summary>
    Public Class SaslHandler

        Public Function CustomAuthMessage(userName As String, password As String, accessKey As String, adName As String, withDevice As Boolean, deviceID As String, Optional kerberosSpn As String = "") As String
            Dim fields() As String = {userName, password, accessKey, adName, If(withDevice, deviceID, ""), kerberosSpn}
            For i = 0 To fields.Length - 1
                If fields(i) Is Nothing Then fields(i) = ""
            Next
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Join(ControlChars.NullChar, fields)))
        End Function

        ''' <summary>The fields of a sign-in message, in the order CustomAuthMessage writes them.</summary>
        Public Shared Function ReadAuthMessage(message As String) As String()
            Return Encoding.UTF8.GetString(Convert.FromBase64String(message)).Split(ControlChars.NullChar)
        End Function

    End Class

End Namespace
