Imports OM.OMDB

''' <summary>
''' Factory for creating chat providers based on the configured type.
''' Default is "socket". Set to "api" for direct AI API integration.
''' </summary>
Public NotInheritable Class ChatProviderFactory

    ''' <summary>
    ''' Creates an instance of the appropriate chat provider.
    ''' </summary>
    ''' <param name="providerType">The provider type: "socket" or "api".</param>
    ''' <returns>An IChatProvider instance.</returns>
    Public Shared Function CreateProvider(ByVal providerType As String) As IChatProvider
        Dim pt As String = providerType.ToLower()

        If pt = PROVIDER_API Then
            Console.WriteLine("ChatProviderFactory: Creating API provider.")
            Dim provider As New ApiChatProvider(ModCommon.API_SERVER_URL, ModCommon.API_MODEL_NAME, ModCommon.API_API_KEY)
            provider.Service.Client.SystemPrompt = ModCommon.API_SYSTEM_PROMPT
            provider.Service.MaxHistorySize = ModCommon.API_MAX_HISTORY
            Return provider
        Else
            Console.WriteLine("ChatProviderFactory: Creating Socket provider.")
            Return New SocketChatProvider()
        End If
    End Function

    ''' <summary>
    ''' Creates a chat provider using an AIChat DB record (for direct API mode).
    ''' </summary>
    Public Shared Function CreateProvider(ByVal chat As DTO.AIChat) As IChatProvider
        Console.WriteLine("ChatProviderFactory: Creating API provider from DB settings.")
        Dim provider As New ApiChatProvider(chat.ServerUrl, chat.ModelName, If(chat.ApiKey, String.Empty))
        provider.Service.Client.SystemPrompt = If(String.IsNullOrEmpty(chat.SystemPrompt), ModCommon.API_SYSTEM_PROMPT, chat.SystemPrompt)
        provider.Service.MaxHistorySize = If(chat.MaxHistoryMessages, ModCommon.API_MAX_HISTORY)
        If chat.Temperature.HasValue Then
            provider.Service.Client.Temperature = chat.Temperature.Value
        End If
        Return provider
    End Function

    ''' <summary>
    ''' Gets the configured default provider type.
    ''' </summary>
    Public Shared Function GetConfiguredProviderType() As String
        Return ModCommon.CHAT_TYPE
    End Function

    ''' <summary>Provider type constant for socket-based (OMServer AI).</summary>
    Public Const PROVIDER_SOCKET As String = "socket"

    ''' <summary>Provider type constant for direct API integration.</summary>
    Public Const PROVIDER_API As String = "api"

End Class
