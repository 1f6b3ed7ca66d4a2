' Shared plugin state and small helpers for the report plugin: host, plugin ID, the single open
' report form and the temp data path are module-level fields read across the plugin. The helpers
' translate UI text through the host, convert objects to and from JSON with Json.NET, format
' timestamps relative to today, collapse separator characters, build chat addresses and resolve
' the central log download folder.
Imports OM.Common
Imports OM.Packet
Imports OM.Plugin
Imports Newtonsoft.Json
Imports System.IO

Module ModCommon
    ''' <summary>
    ''' Plugin host object.
    ''' </summary>
    Public PLUGIN_HOST As IPluginHost

    ''' <summary>
    ''' Parent plugin ID after initialized the plugin.
    ''' </summary>
    Public PLUGIN_ID As String

    ''' <summary>
    ''' Main form after successful initialized the plugin.
    ''' </summary>
    Public REPORT_MAIN_FORM As ReportMain

    Public TEMP_APPDATA_PATH As String

    Public Function ChangeLanguageForText(ByVal msg As String) As String
        Try
            ' Returns the text untranslated when no host is set yet or the host conversion throws.
            If PLUGIN_HOST Is Nothing Then Return msg
            Return PLUGIN_HOST.ConvertTextLanguage(msg)
        Catch ex As Exception
            Func.LogData(ex)
            Return msg
        End Try
    End Function

    ''' <summary>
    ''' Converts json string into a class object.
    ''' </summary>
    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

    Public Function ToObjectToString(ByVal obj As Object) As String
        Return JsonConvert.SerializeObject(obj)
    End Function

    ''' <summary>
    ''' Returns date(if NOT today), time and full date(if NOT this year) upon the given param value.
    ''' </summary>
    Public Function ToFullDateTimeFormat(ByVal dt As Date) As String
        ' Counts calendar days from dt to today, so times are ignored: 0 gives time only, 1 gives
        ' "Yesterday" plus time.
        Dim dd As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Select Case dd
            Case 0 : Return dt.ToShortTimeString
            Case 1 : Return String.Format("Yesterday {0}", dt.ToShortTimeString)
            ' Any other gap, including future dates, gives month abbreviation and day, with the
            ' year prefixed only when it differs from the current year.
            Case Else : Return String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString)
        End Select
    End Function

    Public Function ExReplace(ByVal val As String, ByVal oldChars() As Char, ByVal newString As String) As String
        If val Is Nothing Then Return String.Empty
        ' Splitting on any of the characters and dropping empty pieces collapses runs: "a,,b,"
        ' with ',' and "-" becomes "a-b".
        Return String.Join(newString, val.Split(oldChars, StringSplitOptions.RemoveEmptyEntries))
    End Function

    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As Jid
        ' The slash is added only for a non-empty resource, so no trailing "/" appears without
        ' one.
        If Not String.IsNullOrEmpty(resource) Then resource = "/" & resource
        ' A key that already contains "@" is used as the full address, with the resource appended.
        If uKey.Contains("@") Then Return New Packet.Jid(uKey & resource)
        Return New Packet.Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))
    End Function

    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As Jid
        ' "u1", "srv", "r" gives the address "u1@srv/r".
        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)
    End Function

    Public Function CreateJID(ByVal uKey As String) As Jid
        Return CreateJID(uKey, "")
    End Function

#Region "Central Log"
    Public Function GetCentralLogRootPath() As String
        Try
            ' If the combine throws, for example while TEMP_APPDATA_PATH is unset, the error is
            ' logged and the function returns Nothing.
            Return Path.Combine(TEMP_APPDATA_PATH, "DownloadCentralLogs")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region
End Module
