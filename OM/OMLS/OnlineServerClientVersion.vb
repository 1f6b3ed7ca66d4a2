Imports System.Net

Namespace OMLS

    ''' <summary>Asks the site at VersionsUrl (ServerManager's VersionsUrl option) for the newest versions and compares versions.</summary>
    Public Module OnlineServerClientVersion

        Public Property VersionsUrl As String = "http://www.chatvendor.example/api/versions"

        Public Function GetVersions(companyName As String, licenseKey As String) As ClientServerVersionResponse
            Using wc As New WebClient()
                Dim url As String = String.Format("{0}?companyname={1}&licensekey={2}", VersionsUrl, Uri.EscapeDataString(If(companyName, "")), Uri.EscapeDataString(If(licenseKey, "")))
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of ClientServerVersionResponse)(wc.DownloadString(url))
            End Using
        End Function

        ''' <summary>True when the offered version is newer than the one in use.</summary>
        Public Function IsLatestVersion(offered As Version, current As Version) As Boolean
            If offered Is Nothing OrElse current Is Nothing Then Return False
            Return offered > current
        End Function

    End Module

End Namespace
