Namespace OMLS
    ''' <summary>The admin channel's address parts ("host[:port]", "[v6]:port") and whether the channel is up.</summary>
    Public Module ModConnection

        Public CSCONNECTED As Boolean

        Public Function ServerIP(address As String) As String
            If String.IsNullOrEmpty(address) Then Return ""
            Return Client.XMPPConnection.SplitHostPort(address.Trim()).Key
        End Function

        ''' <summary>The port written in the address, or "" when it has none.</summary>
        Public Function ServerPort(address As String) As String
            If String.IsNullOrEmpty(address) Then Return ""
            Dim a = address.Trim()
            Dim parts = a.Split(":"c)
            If parts.Length = 2 OrElse (parts.Length > 2 AndAlso a.Contains("]:")) Then Return parts(parts.Length - 1)
            Return ""
        End Function

    End Module
End Namespace
