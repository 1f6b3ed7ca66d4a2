Imports System.Configuration
Imports System.Threading

''' <summary>
''' Whether this remote-desktop channel is on for this install. The
''' channel is on unless the configuration says to turn it off:
'''
'''     &lt;add key="RDProEnabled" value="False" /&gt;
'''
''' Every RDPro gate consults this. RDPro is inert when off - nothing
''' changes from a build without it.
'''
''' The key is missing day one; the first call that resolves the
''' setting also writes "RDProEnabled" plus the fallback and voice keys
''' into the config on a threadpool thread, with value "True" (the voice
''' key with the value RDProEnabled resolved to), so the
''' switches are visible and editable rather than invisible built-in
''' defaults. If the file cannot be written, nothing changes except the
''' line of explanation in the log, because every one of these keys
''' already defaults to on when it is missing.
''' </summary>
Public NotInheritable Class RdProSettings

    Const SettingKey As String = "RDProEnabled"
    Const FallbackKey As String = "RDProFallbackToTeamTalk"

    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean

    Private Shared _fallbackResolved As Boolean
    Private Shared _fallbackEnabled As Boolean

    Private Shared _configChecked As Boolean

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Enabled As Boolean
        Get
            ' Resolved once per process, so later edits to the config file are not seen by this
            ' property until restart.
            If _resolved Then Return _enabled

            Dim raw As String = Nothing
            Try
                raw = ConfigurationManager.AppSettings(SettingKey)
            Catch ex As Exception
                ' leave raw Nothing - the default below applies (on)
            End Try

            If String.IsNullOrEmpty(raw) Then
                _enabled = True
            Else
                ' Only "false", "0" and "no" turn a switch off, after trimming and ignoring case;
                ' a missing or empty value, or anything else such as "off", leaves it on.
                Dim v As String = raw.Trim().ToLower()
                _enabled = Not (v.Equals("false") OrElse v.Equals("0") OrElse v.Equals("no"))
            End If
            ' Marked resolved before logging and the config write, so the cached value is what was
            ' read, not what gets written.
            _resolved = True
            RdProLog.Write("Remote Desktop Test enabled = " & _enabled.ToString &
                           " (config RDProEnabled=" & If(raw Is Nothing, "<missing>", raw) & ")")
            EnsureConfigDefaults()
            Return _enabled
        End Get
    End Property

    ''' <summary>
    ''' Idempotently ensures RDProEnabled, RDProFallbackToTeamTalk and
    ''' RDProVoiceEnabled exist in app.config, written with value "True"
    ''' (RDProVoiceEnabled with the value of Enabled) - exactly what a
    ''' first resolution of each will find anyway. The
    ''' first call marks the check done and does the work on a threadpool
    ''' thread; nothing is saved when every key is already present.
    ''' Best-effort all the way down - every item already defaults to on
    ''' when its key is missing.
    ''' </summary>
    Public Shared Sub EnsureConfigDefaults()
        ' The flag is set before the work is queued, so later calls return at once and a failed
        ' write is not retried in this process.
        If _configChecked Then Return
        _configChecked = True
        ThreadPool.QueueUserWorkItem(Sub(ignored)
            Try
                Dim config As Configuration =
                    ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
                Dim settings As KeyValueConfigurationCollection = config.AppSettings.Settings
                Dim added As New List(Of String)
                If settings(SettingKey) Is Nothing Then
                    settings.Add(SettingKey, "True")
                    added.Add("RDProEnabled added")
                End If

                ' Once this key is written, RdProVoice.Enabled reads it instead of following
                ' RDProEnabled.
                For Each key As String In New String() {FallbackKey, "RDProVoiceEnabled"}
                    If settings(key) Is Nothing Then
                        settings.Add(key, If(key = FallbackKey, "True", Enabled.ToString()))
                        added.Add(key & " added")
                    End If
                Next

                ' With nothing missing there is no save, so the file is not touched.
                If added.Count = 0 Then Return
                config.Save(ConfigurationSaveMode.Modified)
                RdProLog.Write("config updated (" & config.FilePath & "): " &
                               String.Join(", ", added.ToArray))
            Catch ex As Exception
                RdProLog.Write("config not updated (" & ex.Message & ") - RDPro is on by default anyway")
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' Resolved once like Enabled, but it never triggers the config write.
    ''' </summary>
    Public Shared ReadOnly Property FallbackToTeamTalk As Boolean
        Get
            If _fallbackResolved Then Return _fallbackEnabled

            Try
                Dim raw As String = ConfigurationManager.AppSettings(FallbackKey)
                If String.IsNullOrEmpty(raw) Then
                    _fallbackEnabled = True
                Else
                    Dim v As String = raw.Trim().ToLower()
                    _fallbackEnabled = Not (v.Equals("false") OrElse v.Equals("0") OrElse v.Equals("no"))
                End If
            Catch ex As Exception
                ' A failed read leaves the fallback on, just as a missing key does.
                _fallbackEnabled = True
            End Try
            _fallbackResolved = True
            RdProLog.Write("RDPro TeamTalk fallback enabled = " & _fallbackEnabled.ToString)
            Return _fallbackEnabled
        End Get
    End Property

End Class
