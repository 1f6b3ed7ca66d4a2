Imports System.Threading

''' <summary>
''' High-level service that combines the AIChatClient HTTP layer with conversation
''' history management, cancellation support, and event-based streaming.
''' </summary>
Public NotInheritable Class AIChatService
    Implements IDisposable

#Region "Events"

    Public Event ResponseChunkReceived(sender As Object, e As AIResponseChunkEventArgs)
    Public Event ResponseCompleted(sender As Object, e As AIResponseCompletedEventArgs)
    Public Event ResponseError(sender As Object, e As AIResponseErrorEventArgs)
    Public Event ProcessingStarted(sender As Object, e As EventArgs)

#End Region

#Region "Event Args"

    Public Class AIResponseChunkEventArgs
        Inherits EventArgs
        Public Property Text As String
        Public Property Done As Boolean
        Public Sub New(text As String, done As Boolean)
            Me.Text = text
            Me.Done = done
        End Sub
    End Class

    Public Class AIResponseCompletedEventArgs
        Inherits EventArgs
        Public Property FullResponse As String
        Public Property MessageId As String
        Public Sub New(fullResponse As String, messageId As String)
            Me.FullResponse = fullResponse
            Me.MessageId = messageId
        End Sub
    End Class

    Public Class AIResponseErrorEventArgs
        Inherits EventArgs
        Public Property ErrorMessage As String
        Public Sub New(errorMessage As String)
            Me.ErrorMessage = errorMessage
        End Sub
    End Class

#End Region

#Region "Conversation Message"

    ''' <summary>
    ''' Extended chat message with metadata for the UI layer.
    ''' </summary>
    Public Class ConversationMessage
        Public Property Role As String
        Public Property Content As String
        Public Property Timestamp As DateTime
        Public Property MessageId As String
        ''' <summary>Base64-encoded image data (for image attachments)</summary>
        Public Property ImageBase64 As String
        ''' <summary>MIME type of the image (e.g. "image/png")</summary>
        Public Property ImageMimeType As String
        ''' <summary>Original file name of the attached file</summary>
        Public Property FileName As String
        ''' <summary>Extracted text content of a text file attachment</summary>
        Public Property FileContentText As String
        ''' <summary>True if this message contains an image attachment</summary>
        Public Property HasImage As Boolean

        Public Sub New(role As String, content As String)
            Me.Role = role
            Me.Content = content
            Me.Timestamp = DateTime.Now
            ' The "N" format gives 32 hex digits with no hyphens.
            Me.MessageId = Guid.NewGuid().ToString("N")
        End Sub
    End Class

#End Region

#Region "Private Fields"

    Private ReadOnly _client As AIChatClient
    Private ReadOnly _conversationHistory As List(Of ConversationMessage)
    Private ReadOnly _syncLock As New Object()
    Private _currentCts As CancellationTokenSource
    Private _isProcessing As Boolean
    Private _disposed As Boolean

#End Region

#Region "Public Properties"

    ''' <summary>Maximum number of messages kept in history (excluding system prompt)</summary>
    Public Property MaxHistorySize As Integer = 50

    ''' <summary>Whether the service is currently processing a request</summary>
    Public ReadOnly Property IsProcessing As Boolean
        Get
            Return _isProcessing
        End Get
    End Property

    ''' <summary>The underlying AI chat client</summary>
    Public ReadOnly Property Client As AIChatClient
        Get
            Return _client
        End Get
    End Property

    ''' <summary>All conversation messages (thread-safe snapshot)</summary>
    Public ReadOnly Property History As List(Of ConversationMessage)
        Get
            SyncLock _syncLock
                ' This copies the list but not the messages, so edits to an item still change the
                ' stored message.
                Return New List(Of ConversationMessage)(_conversationHistory)
            End SyncLock
        End Get
    End Property

    ''' <summary>Number of messages in history</summary>
    Public ReadOnly Property HistoryCount As Integer
        Get
            SyncLock _syncLock
                Return _conversationHistory.Count
            End SyncLock
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Create a new AIChatService.
    ''' </summary>
    Public Sub New()
        _client = New AIChatClient()
        _conversationHistory = New List(Of ConversationMessage)()
    End Sub

    Public Sub New(serverUrl As String, modelName As String, Optional apiKey As String = "")
        _client = New AIChatClient()
        _client.ServerUrl = serverUrl
        _client.ModelName = modelName
        _client.ApiKey = apiKey
        _conversationHistory = New List(Of ConversationMessage)()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Send a user message and stream the response via events.
    ''' </summary>
    ''' <param name="userMessage">The user's text message</param>
    Public Sub SendMessage(userMessage As String)
        SendMessageInternal(userMessage, Nothing, Nothing, Nothing, Nothing, False)
    End Sub

    ''' <summary>
    ''' Send a user message with a file attachment.
    ''' Images are sent as base64 to the model. Text files have their content inserted into the message.
    ''' </summary>
    ''' <param name="userMessage">The user's text message</param>
    ''' <param name="filePath">Path to the file to attach</param>
    Public Sub SendMessageWithFile(userMessage As String, filePath As String)
        ' A missing or empty path falls back to a plain text send and ignores the attachment.
        If String.IsNullOrEmpty(filePath) OrElse Not IO.File.Exists(filePath) Then
            SendMessage(userMessage)
            Return
        End If

        ' Lower-casing lets ".PNG" or ".JpG" match the checks below.
        Dim ext = IO.Path.GetExtension(filePath).ToLower()
        Dim name = IO.Path.GetFileName(filePath)

        ' Check if it's an image
        If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse
           ext = ".gif" OrElse ext = ".bmp" OrElse ext = ".webp" Then

            Dim bytes = IO.File.ReadAllBytes(filePath)
            Dim base64 = Convert.ToBase64String(bytes)
            ' This default is kept only for ".png". Every other image extension overrides it
            ' below.
            Dim mimeType As String = "image/png"
            If ext = ".jpg" OrElse ext = ".jpeg" Then mimeType = "image/jpeg"
            If ext = ".gif" Then mimeType = "image/gif"
            If ext = ".bmp" Then mimeType = "image/bmp"
            If ext = ".webp" Then mimeType = "image/webp"

            SendMessageInternal(userMessage, base64, mimeType, name, Nothing, True)
        Else
            ' Text/code file - read content
            Dim content As String = String.Empty
            Try
                content = IO.File.ReadAllText(filePath)
                ' Truncate very large files
                If content.Length > 10000 Then
                    content = content.Substring(0, 10000) & vbLf & "... [truncated]"
                End If
            Catch
                ' A read failure still sends the message, with this placeholder as the file
                ' content.
                content = "[Unable to read file content]"
            End Try
            SendMessageInternal(userMessage, Nothing, Nothing, name, content, False)
        End If
    End Sub

    ''' <summary>
    ''' Internal message dispatch logic shared by both SendMessage and SendMessageWithFile.
    ''' </summary>
    Private Sub SendMessageInternal(userMessage As String, imageBase64 As String,
                                     mimeType As String, fileName As String,
                                     fileContentText As String, isImage As Boolean)
        ' Nothing is sent when there is no text, image or file text. An attached file alone is
        ' enough.
        If String.IsNullOrEmpty(userMessage) AndAlso String.IsNullOrEmpty(imageBase64) AndAlso
           String.IsNullOrEmpty(fileContentText) Then Return
        ' A send made while another is in progress is dropped, not queued.
        If _isProcessing Then Return

        ' Build display text
        Dim displayContent = If(String.IsNullOrEmpty(userMessage), "", userMessage)

        ' Add user message to history
        Dim userMsg = New ConversationMessage("user", displayContent)
        userMsg.ImageBase64 = imageBase64
        userMsg.ImageMimeType = mimeType
        userMsg.FileName = fileName
        userMsg.FileContentText = fileContentText
        userMsg.HasImage = isImage
        SyncLock _syncLock
            _conversationHistory.Add(userMsg)
            TrimHistory()
        End SyncLock

        _isProcessing = True
        RaiseEvent ProcessingStarted(Me, EventArgs.Empty)

        ' Create cancellation token
        If _currentCts IsNot Nothing Then _currentCts.Dispose()
        _currentCts = New CancellationTokenSource()
        Dim token = _currentCts.Token

        ' Build the API request messages from history
        Dim apiMessages = BuildApiMessages()

        ' Start streaming on a background thread
        Dim streamClient = New AIChatClient()
        streamClient.ServerUrl = _client.ServerUrl
        streamClient.ModelName = _client.ModelName
        streamClient.ApiKey = _client.ApiKey
        streamClient.SystemPrompt = _client.SystemPrompt
        streamClient.Temperature = _client.Temperature
        streamClient.TimeoutSeconds = _client.TimeoutSeconds

        ' The flag drops only the empty chunks that arrive before any text. Once one chunk has
        ' text, later empty chunks are passed on, including a final Done chunk with no text.
        Dim isFirstChunk As Boolean = False

        ' Set up all handlers before the thread starts so that no early chunk, completion or error
        ' is missed.
        AddHandler streamClient.StreamChunkReceived,
            Sub(s, e)
                ' Skip empty chunks that arrive before the first real content.
                If Not isFirstChunk AndAlso String.IsNullOrEmpty(e.Text) Then Return
                isFirstChunk = True
                RaiseEvent ResponseChunkReceived(Me, New AIResponseChunkEventArgs(e.Text, e.Done))
            End Sub

        AddHandler streamClient.StreamCompleted,
            Sub(s, e)
                ' Save assistant response to history
                Dim assistantMsg = New ConversationMessage("assistant", e.FullResponse)
                ' This handler can run while the UI thread reads or changes history, so the add
                ' and trim must stay inside the lock.
                SyncLock _syncLock
                    _conversationHistory.Add(assistantMsg)
                    TrimHistory()
                End SyncLock

                ' The reply is stored before ResponseCompleted is raised, so handlers already see
                ' it in History.
                _isProcessing = False
                streamClient.Dispose()
                RaiseEvent ResponseCompleted(Me, New AIResponseCompletedEventArgs(e.FullResponse, assistantMsg.MessageId))
            End Sub

        AddHandler streamClient.StreamError,
            Sub(s, e)
                _isProcessing = False
                streamClient.Dispose()
                RaiseEvent ResponseError(Me, New AIResponseErrorEventArgs(e.ErrorMessage))
            End Sub

        ' The catch block raises ResponseError on this worker thread. Windows Forms handlers must
        ' marshal to the UI thread before touching controls.
        Dim t = New Thread(Sub()
                               Try
                                   streamClient.SendStreamingChatRequest(apiMessages, token)
                               Catch ex As Exception
                                   _isProcessing = False
                                   streamClient.Dispose()
                                   RaiseEvent ResponseError(Me, New AIResponseErrorEventArgs(String.Format("Thread error: {0}", ex.Message)))
                               End Try
                           End Sub)
        t.IsBackground = True
        t.Name = "AIChatStream"
        t.Start()
    End Sub

    ''' <summary>
    ''' Send a message and get the response synchronously.
    ''' </summary>
    Public Function SendMessageSync(userMessage As String) As String
        If String.IsNullOrEmpty(userMessage) Then Return String.Empty

        ' Add user message to history
        SyncLock _syncLock
            ' If the request fails, this user message stays in history with no reply after it.
            _conversationHistory.Add(New ConversationMessage("user", userMessage))
            TrimHistory()
        End SyncLock

        ' Build the API request messages from history
        Dim apiMessages = BuildApiMessages()

        ' Send synchronously
        Dim response = _client.SendChatRequest(apiMessages)

        If response.Success Then
            ' Save assistant response to history
            SyncLock _syncLock
                _conversationHistory.Add(New ConversationMessage("assistant", response.Content))
                TrimHistory()
            End SyncLock

            Return response.Content
        Else
            ' Errors come back as text and are not thrown, so callers cannot tell them from a
            ' reply unless they check for the prefix.
            Return String.Format("[Error] {0}", response.ErrorMessage)
        End If
    End Function

    ''' <summary>
    ''' Cancel any in-progress request.
    ''' </summary>
    Public Sub CancelCurrentRequest()
        If _currentCts IsNot Nothing AndAlso Not _currentCts.IsCancellationRequested Then
            _currentCts.Cancel()
        End If
        ' The busy flag is cleared at once, without waiting for the background thread to stop.
        _isProcessing = False
    End Sub

    ''' <summary>
    ''' Clear the conversation history.
    ''' </summary>
    Public Sub ClearHistory()
        SyncLock _syncLock
            _conversationHistory.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Test connection to the AI server. Returns True if successful.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Dim result = _client.TestConnection()
        Return result.Success
    End Function

    ''' <summary>
    ''' Get available models from the server.
    ''' </summary>
    Public Function GetAvailableModels() As List(Of String)
        Return _client.GetAvailableModels()
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Build the list of ChatMessage objects to send to the API from the conversation history.
    ''' Injects system prompt as first message.
    ''' </summary>
    Private Function BuildApiMessages() As List(Of AIChatClient.ChatMessage)
        Dim messages = New List(Of AIChatClient.ChatMessage)()

        ' Add system prompt first
        If Not String.IsNullOrEmpty(_client.SystemPrompt) Then
            messages.Add(New AIChatClient.ChatMessage("system", _client.SystemPrompt))
        End If

        ' Add conversation history in order
        SyncLock _syncLock
            For Each msg In _conversationHistory
                ' If a message has both an image and file text, the image wins and the file text
                ' is not sent.
                If msg.HasImage AndAlso Not String.IsNullOrEmpty(msg.ImageBase64) Then
                    messages.Add(New AIChatClient.ChatMessage(msg.Role, msg.Content, msg.ImageBase64, msg.ImageMimeType))
                ElseIf Not String.IsNullOrEmpty(msg.FileContentText) Then
                    messages.Add(New AIChatClient.ChatMessage(msg.Role, msg.Content, msg.FileName, msg.FileContentText, True))
                Else
                    messages.Add(New AIChatClient.ChatMessage(msg.Role, msg.Content))
                End If
            Next
        End SyncLock

        Return messages
    End Function

    ''' <summary>
    ''' Trim conversation history to MaxHistorySize.
    ''' Must be called within SyncLock.
    ''' </summary>
    Private Sub TrimHistory()
        ' Removes the oldest messages first. With MaxHistorySize 50, adding a 51st message drops
        ' the first one. Zero or a negative value empties the list. The system prompt is not
        ' stored here, so it is never trimmed.
        While _conversationHistory.Count > MaxHistorySize
            _conversationHistory.RemoveAt(0)
        End While
    End Sub

#End Region

#Region "IDisposable"

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' Cancel before disposing, so any running request sees the cancellation first.
        CancelCurrentRequest()
        If _currentCts IsNot Nothing Then _currentCts.Dispose()
        _client.Dispose()
        _disposed = True
    End Sub

#End Region

End Class
