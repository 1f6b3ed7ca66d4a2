Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' HTTP layer for an OpenAI-compatible chat-completions server: lists the models, sends a
''' conversation and reads the answer whole or streamed (server-sent events).
''' </summary>
Public NotInheritable Class AIChatClient
    Implements IDisposable

#Region "Types"

    ''' <summary>One message of the conversation sent to the server.</summary>
    Public Class ChatMessage
        Public Property Role As String
        Public Property Content As String
        Public Property ImageBase64 As String
        Public Property ImageMimeType As String
        Public Property FileName As String
        Public Property FileContentText As String

        Public Sub New(role As String, content As String)
            Me.Role = role
            Me.Content = content
        End Sub

        Public Sub New(role As String, content As String, imageBase64 As String, imageMimeType As String)
            Me.New(role, content)
            Me.ImageBase64 = imageBase64
            Me.ImageMimeType = imageMimeType
        End Sub

        Public Sub New(role As String, content As String, fileName As String, fileContentText As String, isFile As Boolean)
            Me.New(role, content)
            Me.FileName = fileName
            Me.FileContentText = fileContentText
        End Sub

        ''' <summary>The message as the API takes it: an image goes as a data URL part, a file's text after the message.</summary>
        Public Function ToJson() As JObject
            Dim o As New JObject()
            o("role") = Role
            If Not String.IsNullOrEmpty(ImageBase64) Then
                Dim parts As New JArray()
                parts.Add(New JObject(New JProperty("type", "text"), New JProperty("text", If(Content, ""))))
                parts.Add(New JObject(New JProperty("type", "image_url"),
                                      New JProperty("image_url", New JObject(New JProperty("url", "data:" & ImageMimeType & ";base64," & ImageBase64)))))
                o("content") = parts
            ElseIf Not String.IsNullOrEmpty(FileContentText) Then
                o("content") = If(Content, "") & vbLf & vbLf & "[File: " & FileName & "]" & vbLf & FileContentText
            Else
                o("content") = If(Content, "")
            End If
            Return o
        End Function
    End Class

    Public Class ConnectionResult
        Public Property Success As Boolean
        Public Property ErrorMessage As String = String.Empty
    End Class

    Public Class ChatResult
        Public Property Success As Boolean
        Public Property Content As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
    End Class

    Public Class StreamCompletedEventArgs
        Inherits EventArgs
        Public Property FullResponse As String
        Public Sub New(fullResponse As String)
            Me.FullResponse = fullResponse
        End Sub
    End Class

#End Region

    Public Event StreamChunkReceived(sender As Object, e As AIChatService.AIResponseChunkEventArgs)
    Public Event StreamCompleted(sender As Object, e As StreamCompletedEventArgs)
    Public Event StreamError(sender As Object, e As AIChatService.AIResponseErrorEventArgs)

    Public Property ServerUrl As String = String.Empty
    Public Property ModelName As String = String.Empty
    Public Property ApiKey As String = String.Empty
    Public Property SystemPrompt As String = String.Empty
    Public Property Temperature As Double = 0.7
    Public Property TimeoutSeconds As Integer = 120

    Private _request As HttpWebRequest

    ''' <summary>The API root: the server URL with "/v1" added unless it already ends in it.</summary>
    Private Function ApiUrl(path As String) As String
        Dim root As String = If(ServerUrl, "").Trim().TrimEnd("/"c)
        If Not root.EndsWith("/v1", StringComparison.OrdinalIgnoreCase) Then root &= "/v1"
        Return root & path
    End Function

    Private Function CreateRequest(method As String, url As String) As HttpWebRequest
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = method
        req.Timeout = TimeoutSeconds * 1000
        req.ReadWriteTimeout = TimeoutSeconds * 1000
        req.Accept = "application/json"
        If Not String.IsNullOrEmpty(ApiKey) Then req.Headers("Authorization") = "Bearer " & ApiKey
        Return req
    End Function

    Private Function PostJson(body As JObject) As HttpWebResponse
        Dim req = CreateRequest("POST", ApiUrl("/chat/completions"))
        req.ContentType = "application/json"
        _request = req
        Dim bytes = Encoding.UTF8.GetBytes(body.ToString(Newtonsoft.Json.Formatting.None))
        Using s = req.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Return CType(req.GetResponse(), HttpWebResponse)
    End Function

    Private Function BuildBody(messages As List(Of ChatMessage), stream As Boolean) As JObject
        Dim arr As New JArray()
        For Each m In messages
            arr.Add(m.ToJson())
        Next
        Dim body As New JObject()
        body("model") = ModelName
        body("messages") = arr
        body("temperature") = Temperature
        body("stream") = stream
        Return body
    End Function

    ''' <summary>The server's own error text when it sent one, else the exception's message.</summary>
    Private Shared Function ErrorText(ex As Exception) As String
        Dim wex = TryCast(ex, WebException)
        If wex IsNot Nothing AndAlso wex.Response IsNot Nothing Then
            Try
                Using r As New StreamReader(wex.Response.GetResponseStream())
                    Dim text = r.ReadToEnd()
                    Dim o = JObject.Parse(text)
                    Dim msg = If(o.SelectToken("error.message"), o("error"))
                    If msg IsNot Nothing Then Return msg.ToString()
                    Return text
                End Using
            Catch
            End Try
        End If
        Return ex.Message
    End Function

    ''' <summary>Asks the model for a one-token answer; any HTTP success counts.</summary>
    Public Function TestConnection() As ConnectionResult
        Dim result As New ConnectionResult()
        Try
            Dim body = BuildBody(New List(Of ChatMessage) From {New ChatMessage("user", "ping")}, False)
            body("max_tokens") = 1
            Using resp = PostJson(body)
                result.Success = True
            End Using
        Catch ex As Exception
            result.ErrorMessage = ErrorText(ex)
        End Try
        Return result
    End Function

    ''' <summary>The model ids the server lists; throws when the server cannot be asked.</summary>
    Public Function GetAvailableModels() As List(Of String)
        Dim models As New List(Of String)()
        Try
            Dim req = CreateRequest("GET", ApiUrl("/models"))
            Using resp = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
                Dim data = TryCast(JObject.Parse(r.ReadToEnd())("data"), JArray)
                If data IsNot Nothing Then
                    For Each m In data
                        If m("id") IsNot Nothing Then models.Add(m("id").ToString())
                    Next
                End If
            End Using
        Catch ex As WebException
            Throw New InvalidOperationException(ErrorText(ex), ex)
        End Try
        Return models
    End Function

    Public Function SendChatRequest(messages As List(Of ChatMessage)) As ChatResult
        Dim result As New ChatResult()
        Try
            Using resp = PostJson(BuildBody(messages, False)), r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Dim o = JObject.Parse(r.ReadToEnd())
                Dim content = o.SelectToken("choices[0].message.content")
                result.Content = If(content Is Nothing, String.Empty, content.ToString())
                result.Success = True
            End Using
        Catch ex As Exception
            result.ErrorMessage = ErrorText(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends the conversation with stream=true and raises a chunk per delta. Cancelling ends
    ''' the stream early and completes it with what came so far.
    ''' </summary>
    Public Sub SendStreamingChatRequest(messages As List(Of ChatMessage), token As CancellationToken)
        Dim full As New StringBuilder()
        Try
            Using token.Register(Sub() Abort())
                Using resp = PostJson(BuildBody(messages, True)), r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Do
                        Dim line = r.ReadLine()
                        If line Is Nothing OrElse token.IsCancellationRequested Then Exit Do
                        If Not line.StartsWith("data:") Then Continue Do
                        Dim data = line.Substring(5).Trim()
                        If data = "[DONE]" Then Exit Do
                        Dim o = JObject.Parse(data)
                        Dim delta = o.SelectToken("choices[0].delta.content")
                        Dim text = If(delta Is Nothing OrElse delta.Type = JTokenType.Null, String.Empty, delta.ToString())
                        full.Append(text)
                        RaiseEvent StreamChunkReceived(Me, New AIChatService.AIResponseChunkEventArgs(text, False))
                    Loop
                End Using
            End Using
        Catch ex As Exception
            If Not token.IsCancellationRequested Then
                RaiseEvent StreamError(Me, New AIChatService.AIResponseErrorEventArgs(ErrorText(ex)))
                Return
            End If
        End Try
        RaiseEvent StreamChunkReceived(Me, New AIChatService.AIResponseChunkEventArgs(String.Empty, True))
        RaiseEvent StreamCompleted(Me, New StreamCompletedEventArgs(full.ToString()))
    End Sub

    Private Sub Abort()
        Try
            If _request IsNot Nothing Then _request.Abort()
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Abort()
        _request = Nothing
    End Sub

End Class
