Imports OM.Common
Imports Newtonsoft.Json

''' <summary>
'''     This module contains the common functions.
''' </summary>
Friend Module ModCommon
#Region "Global Variables"
    ''' <summary>
    '''     Gets/sets the plugin host.
    ''' </summary>
    Public PLUGIN_HOST As OM.Plugin.IPluginHost

    ''' <summary>
    '''     Gets/sets the plugin id.
    ''' </summary>
    Public PLUGIN_ID As String

    ''' <summary>
    '''     Gets/sets the om.db path.
    ''' </summary>
    Public OM_DB_PATH As String

    ''' <summary>
    '''     Gets/sets the om.log path.
    ''' </summary>
    Public OM_LOG_DB_PATH As String

    ''' <summary>
    '''     Gets/sets the Obo client.
    ''' </summary>
    Public OBO_CLIENT As OboClient

    ''' <summary>
    '''     Gets/sets the Obo key.
    ''' </summary>
    Public OBO_KEY As String = Plugin.Func.GetPluginGroupChatKey("Obo", "")

    ''' <summary>
    '''     Gets/sets the Obo port.
    ''' </summary>
    Public OBO_PORT As Long = 14127

    ''' <summary>
    '''     Gets/sets the Obo save chat log option.
    ''' </summary>
    Public CHATLOG_SAVE As Boolean = True

    ''' <summary>
    '''     Gets/sets the Obo chat style.
    ''' </summary>
    Public CHAT_TYPE As String = "socket"

    ''' <summary>
    '''     Gets/sets the app temp path.
    ''' </summary>
    Public APP_TEMP_PATH As String

    ''' <summary>
    ''' Set by SetupObo to the AIChat folder under APP_TEMP_PATH. It stays Nothing until the
    ''' path-taking Init has run.
    ''' </summary>
    Public TEMP_AI_CHAT_PATH As String

    Public ICHAT_DESIGN As IChatView

    ''' <summary>
    '''     Gets/sets the default Agent's server URL.
    ''' </summary>
    Public API_SERVER_URL As String = "http://127.0.0.1:18789"

    ''' <summary>
    '''     Gets/sets the default model for the Agent.
    ''' </summary>
    Public API_MODEL_NAME As String = "openai-codex/gpt-5.4"

    ''' <summary>
    '''     Gets/sets the default API key for the Agent.
    ''' </summary>
    Public API_API_KEY As String = String.Empty

    ''' <summary>
    '''     Gets/sets the default system prompt for the Agent.
    ''' </summary>
    Public API_SYSTEM_PROMPT As String = "You are a helpful AI assistant. Be concise and clear in your responses."

    ''' <summary>
    '''     Gets/sets the default max history count.
    ''' </summary>
    Public API_MAX_HISTORY As Integer = 50
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns str when the host call throws, for example before PLUGIN_HOST is assigned. The
    ''' failure is logged.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            Return PLUGIN_HOST.ConvertTextLanguage(str)
        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
            Return str
        End Try
    End Function

    ''' <summary>
    '''     Gets the development date.
    ''' </summary>
    ''' <returns>the development date.</returns>
    Public Function GetDevelopmentDate() As Date
        Try
            Return New Date(2025, 6, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Adds the ";EOL;" marker after the JSON text, so every payload ends with it. ToJsonString
    ''' returns the JSON without the marker.
    ''' </summary>
    Public Function ToJsonByte(Of T)(ByVal obj As T) As Byte()
        Dim json As String = JsonConvert.SerializeObject(obj)
        Return StringToBytes(String.Format("{0}{1}", json, ";EOL;"))
    End Function

    Public Function ToJsonString(Of T)(obj As T) As String
        Return JsonConvert.SerializeObject(obj)
    End Function

    ''' <summary>
    ''' A deserialization error does not throw. It returns Nothing, which is the default of T, such
    ''' as 0 or False for value types. Callers therefore cannot tell malformed text from a JSON
    ''' null.
    ''' </summary>
    Public Function ToClassObject(Of T)(s As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(s)
        Catch
            Return Nothing
        End Try
    End Function
End Module
