''' <summary>
''' Descriptor of a host ready to be shared: the primary address, the port,
''' the connection pin and the certificate fingerprint.
''' </summary>
Public NotInheritable Class RdHostInfo
    Public Address As String
    Public Port As Integer
    Public Pin As String
    Public Fingerprint As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, as does Warnings below.
    ''' </summary>
    Public Candidates As String = String.Empty

    Public Warnings As String = String.Empty

End Class
