Imports System.Security.Cryptography.X509Certificates

Public Class CertificateHelper
    ''' <summary>
    ''' Returns the first certificate in the store that matches, or Nothing when nothing matches or
    ''' any step throws; errors are logged through Func.AppendFile. Passing False for validOnly
    ''' means expired or untrusted certificates are returned too.
    ''' </summary>
    Public Shared Function FindCertificate(ByVal location As StoreLocation, name As StoreName, ByVal findType As X509FindType, ByVal findValue As String) As X509Certificate2
        Try
            Dim store As X509Store = New X509Store(name, location)

            Try
                store.Open(OpenFlags.ReadWrite)

                Dim certificates As X509Certificate2Collection = store.Certificates.Find(findType, findValue, False)

                ' Return the first certificate that conforms to the search criterion
                If certificates.Count > 0 Then
                    Return certificates(0)
                Else
                    Return Nothing
                End If
            Finally
                ' Close runs on both Return paths and on exceptions, before the outer Catch logs
                ' anything.
                store.Close()
            End Try
        Catch ex As Exception
            Func.AppendFile("FindCertificate", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only checks that the file loads with the password, and the loaded object is discarded. A
    ''' failure is shown to the user in a message box instead of being logged.
    ''' </summary>
    Public Shared Function CheckCertificate(ByVal fileName As String, ByVal password As String) As Boolean
        Try
            Dim certificate As New X509Certificate2(fileName, password)
            Return True
        Catch ex As Exception
            MsgBox("Custom Certificate: " & ex.Message)
            Return False
        End Try
    End Function
    Public Shared Sub ImportCert(ByVal location As StoreLocation, name As StoreName, ByVal fileName As String, ByVal password As String)
        Try
            ' PersistKeySet keeps the private key after this object is gone. The key is placed in
            ' the machine key set for LocalMachine and in the user key set otherwise, matching the
            ' target store. Any failure is logged and swallowed, so the caller gets no signal.
            Dim certificate As New X509Certificate2(fileName, password, X509KeyStorageFlags.PersistKeySet Or If(location = StoreLocation.LocalMachine, X509KeyStorageFlags.MachineKeySet, X509KeyStorageFlags.UserKeySet))
            Dim store As X509Store = New X509Store(name, location)
            Try
                store.Open(OpenFlags.ReadWrite)

                store.Add(certificate)
            Finally
                store.Close()
            End Try
        Catch ex As Exception
            Func.AppendFile("ImportCert", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the thumbprint as a hex string. It returns Nothing when loading fails, because
    ''' execution falls out of the Try without a Return.
    ''' </summary>
    Public Shared Function GetCertThumbPrint(ByVal fileName As String, ByVal password As String) As String
        Try
            Dim certificate As New X509Certificate2(fileName, password)
            If certificate IsNot Nothing Then
                Return certificate.Thumbprint
            End If
        Catch ex As Exception
            Func.AppendFile("GetCertThumbPrint", ex)
        End Try
    End Function
End Class
