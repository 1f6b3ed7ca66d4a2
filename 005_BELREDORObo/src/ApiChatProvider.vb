Imports OM.Common.Func
Imports OM.OMDB

''' <summary>
''' Chat provider that talks to any OpenAI-compatible LLM API directly,
''' bypassing OMServer. Translates API responses into OboDataDetails
''' so the existing OboChat/BubbleChatView UI works unchanged.
''' </summary>
Public Class ApiChatProvider
    Implements IChatProvider

    ''' <summary>
    ''' Owns the service whose events are wired in the constructors and unhooked in Dispose; every
    ''' send, cancel and history clear goes through it.
    ''' </summary>
    Private _service As AIChatService
    ''' <summary>
    ''' Starts True, so SendMessage and SendMessageWithFile accept input before Connect runs or
    ''' before its background test finishes; only a failed test, a throw in Connect or Disconnect
    ''' sets it False.
    ''' </summary>
    Private _isConnected As Boolean = True
    ''' <summary>
    ''' Set True only when the connection test fails or throws, and reset by a later successful
    ''' test.
    ''' </summary>
    Private _isAuthFailed As Boolean = False
    ''' <summary>
    ''' Correlation id shared by the chunk, completion and error handlers for one streamed reply;
    ''' empty means no chunk of the current reply has arrived yet, so the next chunk creates a new
    ''' id.
    ''' </summary>
    Private _currentStreamId As String = String.Empty

    Public Event ClientSignIn As IChatProvider.ClientSignInEventHandler Implements IChatProvider.ClientSignIn
    Public Event ClientDisconnect As IChatProvider.ClientDisconnectEventHandler Implements IChatProvider.ClientDisconnect
    Public Event MessageReceived As IChatProvider.MessageReceivedEventHandler Implements IChatProvider.MessageReceived

#Region "Constructor"

    ''' <summary>
    ''' Uses the service's default client settings; Connect later fills any blank URL, model, key or
    ''' prompt from ModCommon.
    ''' </summary>
    Public Sub New()
        _service = New AIChatService()
        WireServiceEvents()
    End Sub

    ''' <summary>
    ''' Blank values given here are also replaced from ModCommon when Connect runs, so an empty
    ''' apiKey falls back to the configured one.
    ''' </summary>
    Public Sub New(ByVal serverUrl As String, ByVal modelName As String, Optional ByVal apiKey As String = "")
        _service = New AIChatService(serverUrl, modelName, apiKey)
        WireServiceEvents()
    End Sub

#End Region

#Region "IChatProvider Implementation"

    ''' <summary>
    ''' Gets the underlying AIChatService instance.
    ''' </summary>
    Public ReadOnly Property Service As AIChatService
        Get
            Return _service
        End Get
    End Property

    ''' <summary>Whether the provider is connected.</summary>
    Public ReadOnly Property IsConnected As Boolean Implements IChatProvider.IsConnected
        Get
            Return _isConnected
        End Get
    End Property

    ''' <summary>Whether authentication failed.</summary>
    Public ReadOnly Property IsAuthenticationFailed As Boolean Implements IChatProvider.IsAuthenticationFailed
        Get
            Return _isAuthFailed
        End Get
    End Property

    ''' <summary>Provider type identifier.</summary>
    Public ReadOnly Property ProviderType As String Implements IChatProvider.ProviderType
        Get
            Return ChatProviderFactory.PROVIDER_API
        End Get
    End Property

    ''' <summary>Whether this is an Obo proxy provider. Always False for API.</summary>
    Public ReadOnly Property IsObo As Boolean Implements IChatProvider.IsObo
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Connects to the API by sending a test ping.
    ''' </summary>
    Public Sub Connect() Implements IChatProvider.Connect
        Try
            Console.WriteLine("ApiChatProvider: Connecting to API server...")

            ' Only empty settings are filled, so values passed to the constructor or set through
            ' Service beforehand win over the ModCommon defaults.
            If String.IsNullOrEmpty(_service.Client.ServerUrl) Then
                _service.Client.ServerUrl = ModCommon.API_SERVER_URL
            End If
            If String.IsNullOrEmpty(_service.Client.ModelName) Then
                _service.Client.ModelName = ModCommon.API_MODEL_NAME
            End If
            If String.IsNullOrEmpty(_service.Client.ApiKey) Then
                _service.Client.ApiKey = ModCommon.API_API_KEY
            End If
            If String.IsNullOrEmpty(_service.Client.SystemPrompt) Then
                _service.Client.SystemPrompt = ModCommon.API_SYSTEM_PROMPT
            End If

            ' The test call runs on a background thread, so Connect returns before the outcome is
            ' known, and ClientSignIn is raised on that thread rather than the caller's; listeners
            ' that touch UI must marshal back themselves.
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  Dim result = _service.Client.TestConnection()
                                                  If result.Success Then
                                                      _isConnected = True
                                                      _isAuthFailed = False
                                                      Console.WriteLine("ApiChatProvider: Connected successfully.")
                                                      RaiseEvent ClientSignIn()
                                                  Else
                                                      ' A failed test counts as an authentication failure
                                                      ' as well as a disconnect, so IsAuthenticationFailed
                                                      ' reports True for any unsuccessful result, not only
                                                      ' rejected keys.
                                                      _isConnected = False
                                                      _isAuthFailed = True
                                                      Console.WriteLine($"ApiChatProvider: Connection failed - {result.ErrorMessage}")
                                                  End If
                                              Catch ex As Exception
                                                  _isConnected = False
                                                  _isAuthFailed = True
                                                  Console.WriteLine($"ApiChatProvider: Connection error - {ex.Message}")
                                                  LogData("ApiChatProvider.Connect.Thread", ex)
                                              End Try
                                          End Sub) With {.IsBackground = True, .Name = "ApiChatConnect"}
            t.Start()
        Catch ex As Exception
            ' Reached only if setting up the thread itself throws; unlike the thread's handlers,
            ' it leaves _isAuthFailed unchanged.
            _isConnected = False
            LogData("ApiChatProvider.Connect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects the API provider.
    ''' </summary>
    Public Sub Disconnect() Implements IChatProvider.Disconnect
        Try
            ' The flag drops before the request is cancelled, so sends that arrive during
            ' cancellation are already refused.
            _isConnected = False
            _service.CancelCurrentRequest()
            RaiseEvent ClientDisconnect()
        Catch ex As Exception
            LogData("ApiChatProvider.Disconnect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Signs out - clears history and state.
    ''' </summary>
    Public Sub SignOut() Implements IChatProvider.SignOut
        Try
            ' Disconnect runs first so the pending request is cancelled before the history is
            ' cleared; afterwards only a new Connect whose test succeeds enables sending again.
            Disconnect()
            _service.ClearHistory()
        Catch ex As Exception
            LogData("ApiChatProvider.SignOut", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message to the API and raises MessageReceived events
    ''' with OboDataDetails that the existing UI expects.
    ''' </summary>
    Public Sub SendMessage(ByVal type As String, Optional ByVal message As String = "", Optional ByVal chatKey As String = "",
                          Optional ByVal pluginid As String = "", Optional ByVal search As String = "",
                          Optional ByVal id As String = "", Optional ByVal agent As String = "") Implements IChatProvider.SendMessage
        Try
            If Not _isConnected Then
                Console.WriteLine("ApiChatProvider: Not connected. Message not sent.")
                Return
            End If

            ' A type string that is not numeric makes CInt throw; the catch below only logs it, so
            ' the caller gets no MessageReceived reply.
            Select Case CInt(type)
                Case OboCAD.SEARCHMSG ' Chat
                    SendApiMessage(message, search, id, agent)

                Case OboCAD.STOP_SEARCH ' CancelAIChat
                    _service.CancelCurrentRequest()

                Case OboCAD.DEBUG ' Debug
                    Console.WriteLine($"ApiChatProvider: Debug - {message}")

                ' Answered locally with an empty JSON array under type code 12 and d set True,
                ' because no agents are fetched in this mode.
                Case OboCAD.AGENT_LIST ' GetAIList
                    ' Return empty plugin list for API mode
                    Dim response As New OboDataDetails()
                    response.type = CStr(12)
                    response.message = "[]"
                    response.d = True
                    RaiseEvent MessageReceived(response)

                Case OboCAD.MODEL_DETAILS ' GetCurrentAI
                    Dim response As New OboDataDetails()
                    response.type = CStr(9)
                    ' Builds a one-field JSON object from the configured model name, returned
                    ' under type code 9; for example a ModelName of m1 yields {"name":"m1"}.
                    response.message = $"{{""name"":""{ _service.Client.ModelName }""}}"
                    response.d = True
                    RaiseEvent MessageReceived(response)

                ' Accepted and ignored so it does not reach the unhandled-type log below.
                Case 51  ' ServerAuth
                    Exit Select

                Case Else
                    Console.WriteLine($"ApiChatProvider: Unhandled message type {type}")
            End Select

        Catch ex As Exception
            LogData("ApiChatProvider.SendMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message with an attached file to the API.
    ''' </summary>
    Public Sub SendMessageWithFile(ByVal message As String, ByVal filePath As String) Implements IChatProvider.SendMessageWithFile
        Try
            If Not _isConnected Then
                Console.WriteLine("ApiChatProvider: Not connected. Message not sent.")
                Return
            End If
            ' Skips the search and agent handling of SendApiMessage; the message goes to the
            ' service as is.
            _service.SendMessageWithFile(message, filePath)
        Catch ex As Exception
            LogData("ApiChatProvider.SendMessageWithFile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raw sends are not supported in API mode.
    ''' </summary>
    Public Sub SendRaw(Of T)(ByVal obj As T) Implements IChatProvider.SendRaw
        ' Only logs, so any object passed here is dropped.
        Console.WriteLine("ApiChatProvider: SendRaw not supported in API mode.")
    End Sub

    ''' <summary>
    ''' Stops the current AI streaming request.
    ''' </summary>
    Public Sub StopCurrentRequest() Implements IChatProvider.StopCurrentRequest
        Try
            _service.CancelCurrentRequest()
        Catch ex As Exception
            LogData("ApiChatProvider.StopCurrentRequest", ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Sends a message to the API service.
    ''' </summary>
    Private Sub SendApiMessage(ByVal userMessage As String, ByVal search As String, ByVal messageId As String, ByVal agent As String)
        Try
            ' Cleared before each send so the first chunk of this reply gets a fresh id and does
            ' not continue an earlier stream's id.
            _currentStreamId = String.Empty

            ' Build the message - if there is a search context, append it
            Dim fullMessage As String = userMessage
            If Not String.IsNullOrEmpty(search) Then
                ' For example, userMessage "Hi" with search "docs" becomes "Hi", then a blank
                ' line, then "[Context: docs]".
                fullMessage = $"{userMessage}{vbLf}{vbLf}[Context: {search}]"
            End If

            ' If an agent is specified, append the agent context to the system prompt temporarily
            If Not String.IsNullOrEmpty(agent) Then
                ' The agent line is added to the existing prompt for this one send, and the saved
                ' prompt is put back once _service.SendMessage returns, so later sends without an
                ' agent see the original text.
                Dim originalPrompt As String = _service.Client.SystemPrompt
                _service.Client.SystemPrompt = $"{originalPrompt}{vbLf}You are acting as agent: {agent}"
                _service.SendMessage(fullMessage)
                _service.Client.SystemPrompt = originalPrompt
            Else
                _service.SendMessage(fullMessage)
            End If

        Catch ex As Exception
            LogData("ApiChatProvider.SendApiMessage", ex)
            ' A failure to start the send reaches the UI as a finished type-54 message tagged with
            ' the caller's message id; a failure during the reply arrives through OnResponseError
            ' with the stream id.
            Dim errData As New OboDataDetails()
            errData.type = CStr(54)
            errData.message = $"API Error: {ex.Message}"
            errData.id = messageId
            errData.d = True
            RaiseEvent MessageReceived(errData)
        End Try
    End Sub

    ''' <summary>
    ''' Wires AIChatService events to translate API responses into OboDataDetails
    ''' that the existing BubbleChatView can render.
    ''' </summary>
    Private Sub WireServiceEvents()
        AddHandler _service.ProcessingStarted, AddressOf OnProcessingStarted
        AddHandler _service.ResponseChunkReceived, AddressOf OnResponseChunkReceived
        AddHandler _service.ResponseCompleted, AddressOf OnResponseCompleted
        AddHandler _service.ResponseError, AddressOf OnResponseError
    End Sub

    ''' <summary>
    ''' Tells the UI a reply is under way with a type-53 message whose d flag is False, so the UI
    ''' does not treat it as final.
    ''' </summary>
    Private Sub OnProcessingStarted(sender As Object, e As EventArgs)
        Try
            Dim data As New OboDataDetails()
            data.type = CStr(53)
            data.message = "Processing..."
            data.d = False
            RaiseEvent MessageReceived(data)
        Catch ex As Exception
            LogData("ApiChatProvider.OnProcessingStarted", ex)
        End Try
    End Sub

    Private Sub OnResponseChunkReceived(sender As Object, e As AIChatService.AIResponseChunkEventArgs)
        Try
            ' The id is created on the first chunk only, so every chunk of one reply carries the
            ' same id and the UI can add each to the same bubble.
            If String.IsNullOrEmpty(_currentStreamId) Then
                _currentStreamId = GetUniqueAlphaNumericID()
            End If

            ' Wrap chunk text in the {"r":"text"} format
            Dim wrapped As String = $"{{""r"":""{ EscapeJsonString(e.Text) }""}}"
            Dim data As New OboDataDetails()
            data.type = CStr(3)
            data.message = wrapped
            data.id = _currentStreamId
            ' Every chunk goes out with s True and d False; only OnResponseCompleted sends d True
            ' for the same id.
            data.s = True
            data.d = False
            RaiseEvent MessageReceived(data)
        Catch ex As Exception
            LogData("ApiChatProvider.OnResponseChunkReceived", ex)
        End Try
    End Sub

    Private Sub OnResponseCompleted(sender As Object, e As AIChatService.AIResponseCompletedEventArgs)
        Try
            ' Send final empty chunk to terminate the stream on the client
            Dim wrapped As String = $"{{""r"":""{ EscapeJsonString(String.Empty) }""}}"
            Dim data As New OboDataDetails()
            data.type = CStr(3)
            data.message = wrapped
            ' If no chunk arrived, _currentStreamId is still empty, so the service's MessageId is
            ' used and the closing message still carries an id.
            data.id = If(String.IsNullOrEmpty(_currentStreamId), e.MessageId, _currentStreamId)
            data.s = True
            data.d = True
            RaiseEvent MessageReceived(data)
            ' Cleared after the closing message so the next reply starts a new stream id.
            _currentStreamId = String.Empty
        Catch ex As Exception
            LogData("ApiChatProvider.OnResponseCompleted", ex)
        End Try
    End Sub

    Private Sub OnResponseError(sender As Object, e As AIChatService.AIResponseErrorEventArgs)
        Try
            Dim data As New OboDataDetails()
            data.type = CStr(54)
            data.message = $"API Error: {e.ErrorMessage}"
            ' Carries the id of the stream in progress, or an empty id if the error came before
            ' any chunk.
            data.id = _currentStreamId
            data.d = True
            RaiseEvent MessageReceived(data)
            _currentStreamId = String.Empty
        Catch ex As Exception
            LogData("ApiChatProvider.OnResponseError", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a string for embedding in a JSON value.
    ''' </summary>
    Private Shared Function EscapeJsonString(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        ' Backslashes are doubled first, because doubling them later would also double the
        ' backslashes just added for quotes and control characters; for example a"b becomes a\"b
        ' and a line feed becomes \n. Null or empty input returns an empty string.
        Return value.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

#End Region

#Region "Cleanup"

    ''' <summary>
    ''' Removes the four handlers added in WireServiceEvents before disposing the service, so the
    ''' service stops calling into this provider.
    ''' </summary>
    Public Sub Dispose()
        Try
            If _service IsNot Nothing Then
                RemoveHandler _service.ProcessingStarted, AddressOf OnProcessingStarted
                RemoveHandler _service.ResponseChunkReceived, AddressOf OnResponseChunkReceived
                RemoveHandler _service.ResponseCompleted, AddressOf OnResponseCompleted
                RemoveHandler _service.ResponseError, AddressOf OnResponseError
                _service.Dispose()
            End If
        Catch ex As Exception
            LogData("ApiChatProvider.Dispose", ex)
        End Try
    End Sub

#End Region

End Class
