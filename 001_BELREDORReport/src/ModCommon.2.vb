' Shared state and helpers for the report plugin. Module-level fields hold the main report form,
' the plugin host, the plugin id and the temp app-data root. The functions translate text through
' the host, round-trip objects through Newtonsoft JSON, format dates relative to today, collapse
' separator runs in strings and build Jid addresses through one core overload.
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.Packet

Module ModCommon

    Public REPORT_MAIN_FORM As ReportMain
    ''' <summary>
    ''' May be Nothing; ChangeLanguageForText then returns text unchanged.
    ''' </summary>
    Public PLUGIN_HOST As OM.Plugin.IPluginHost
    Public PLUGIN_ID As String

    Public TEMP_APPDATA_PATH As String

    ''' <summary>
    ''' Returns the untranslated text when no host is set, or when the host call throws (the error
    ''' is logged).
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal msg As String) As String
        Try
            If PLUGIN_HOST Is Nothing Then Return msg
            Return PLUGIN_HOST.ConvertTextLanguage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return msg
        End Try
    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

    Public Function ToObjectToString(ByVal obj As Object) As String
        Return JsonConvert.SerializeObject(obj)
    End Function

    Public Function ToFullDateTimeFormat(ByVal dt As Date) As String
        ' DateDiff counts calendar-day boundaries, not 24-hour spans: 23:50 yesterday seen at
        ' 00:10 today gives 1, so "Yesterday". Future dates give negative values and fall to Case
        ' Else.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0 'today
                Return dt.ToShortTimeString()
            Case 1 'yesterday
                Return String.Format("Yesterday {0}", dt.ToShortTimeString())
            Case Else
                ' The year is prefixed only outside the current year, followed by the abbreviated
                ' month, the day with a comma, and the short time.
                Return String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString())
        End Select
    End Function

    Public Function ExReplace(val As String, oldChars() As Char, newString As String) As String
        If val Is Nothing Then
            Return String.Empty
        Else
            ' RemoveEmptyEntries drops empty pieces, so "a,,b" split on ',' and joined with "-"
            ' gives "a-b"; leading and trailing separators vanish too.
            Return String.Join(newString, val.Split(oldChars, StringSplitOptions.RemoveEmptyEntries))
        End If
    End Function
#Region "CreateJID"
    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As Jid
        If Not String.IsNullOrEmpty(resource) Then resource = "/" & resource
        ' uKey must not be Nothing, or Contains throws. A key that already has "@" is used as-is
        ' plus the "/resource" suffix.
        If uKey.Contains("@") Then
            Return New Jid(uKey & resource)
        Else
            Return New Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))
        End If
    End Function
    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As Jid
        ' The built "uID@serverId" always contains "@", so the core overload takes its first
        ' branch.
        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)
    End Function
    Public Function CreateJID(ByVal uKey As String) As Jid
        Return CreateJID(uKey, "")
    End Function

#End Region

    Public Function GetCentralLogRootPath() As String
        Try
            ' If Combine throws, the error is logged and the function returns Nothing by VB's
            ' implicit default.
            Return IO.Path.Combine(TEMP_APPDATA_PATH, "DownloadCentralLogs")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

End Module
