''' <summary>
''' The networks (IP ranges) the server tells users apart by: each network number has its icon
''' in the resources (network1_10 … network17_10), shown beside the contact when ranges are on.
''' </summary>
Public NotInheritable Class IPRangeHelper

    Public Shared Function GetDeviceImage(networkID As Short) As Image
        Try
            If Not IS_ENABLED_IP_RANGE OrElse networkID <= 0 Then Return Nothing
            Return TryCast(My.Resources.ResourceManager.GetObject(String.Format("network{0}_10", networkID)), Image)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>Title of a network's icon in the chat page: its number, "" for none.</summary>
    Public Shared Function GetNerworkName(networkID As Short) As String
        If networkID <= 0 Then Return String.Empty
        Return String.Format("{0} {1}", ChangeLanguageForText("Network"), networkID)
    End Function

    ''' <summary>The server address to use from a ";"-list of servers (host[:port]): the first one given.</summary>
    Public Shared Function GetValidIP(serverIPs As String) As String
        If String.IsNullOrEmpty(serverIPs) Then Return serverIPs
        For Each ip In serverIPs.Split(";"c)
            If Not String.IsNullOrWhiteSpace(ip) Then Return ip.Trim()
        Next
        Return serverIPs
    End Function

End Class
