' Stands in for the AI HTTP service the Obo plug-in's assistants talk to: an
' OpenAI-compatible server with GET /v1/models and POST /v1/chat/completions (whole or
' streamed as server-sent events). It has no model: each answer is worked out from the
' request (the last user message, the system prompt, the history length, an attachment).
' Its models are two of its own and the Obo plug-in's default model name.
' Start: AIService.exe [port] (default 18789), listening on http://127.0.0.1:port/.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private ReadOnly Models As String() = {"standin-small", "standin-large", "openai-codex/gpt-5.4"}

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 18789)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("AI service stand-in on http://127.0.0.1:" & port)
        Do
            Dim ctx = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Try
            Dim path = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
            If ctx.Request.HttpMethod = "GET" AndAlso path.EndsWith("/models") Then
                Dim data As New JArray()
                For Each m In Models
                    data.Add(New JObject(New JProperty("id", m), New JProperty("object", "model")))
                Next
                Reply(ctx, 200, New JObject(New JProperty("object", "list"), New JProperty("data", data)))
            ElseIf ctx.Request.HttpMethod = "POST" AndAlso path.EndsWith("/chat/completions") Then
                Dim body As JObject
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = JObject.Parse(r.ReadToEnd())
                End Using
                Dim model = CStr(body("model"))
                If Array.IndexOf(Models, model) < 0 Then
                    Reply(ctx, 404, ErrorBody("The model '" & model & "' does not exist"))
                    Return
                End If
                Dim answer = Compose(CType(body("messages"), JArray))
                If body("max_tokens") IsNot Nothing Then answer = answer.Split(" "c)(0)
                If body("stream") IsNot Nothing AndAlso CBool(body("stream")) Then
                    Stream(ctx, model, answer)
                Else
                    Dim choice As New JObject(New JProperty("index", 0), New JProperty("finish_reason", "stop"),
                                              New JProperty("message", New JObject(New JProperty("role", "assistant"), New JProperty("content", answer))))
                    Reply(ctx, 200, New JObject(New JProperty("object", "chat.completion"), New JProperty("model", model), New JProperty("choices", New JArray(choice))))
                End If
            Else
                Reply(ctx, 404, ErrorBody("Unknown path " & path))
            End If
        Catch ex As Exception
            Try
                Reply(ctx, 400, ErrorBody(ex.Message))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>An answer built from the conversation it was sent.</summary>
    Private Function Compose(messages As JArray) As String
        Dim system As String = Nothing, last As String = "", attachment As String = Nothing
        Dim turns = 0
        For Each m In messages
            Dim role = CStr(m("role"))
            Dim content = m("content")
            Dim text As String
            If content.Type = JTokenType.Array Then
                text = String.Join(" ", content.Where(Function(p) CStr(p("type")) = "text").Select(Function(p) CStr(p("text"))))
                If content.Any(Function(p) CStr(p("type")) = "image_url") Then attachment = "an image"
            Else
                text = CStr(content)
            End If
            If role = "system" Then
                system = text
            ElseIf role = "user" Then
                turns += 1
                Dim i = text.IndexOf("[File: ")
                If i >= 0 Then
                    attachment = "the file " & text.Substring(i + 7, text.IndexOf("]", i) - i - 7)
                    text = text.Substring(0, i).Trim()
                End If
                last = text
            End If
        Next
        Dim sb As New StringBuilder()
        sb.Append("You asked: """ & last & """. ")
        sb.Append("That is " & last.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Length & " words")
        sb.Append(If(turns > 1, ", question " & turns & " of this conversation. ", ". "))
        If attachment IsNot Nothing Then sb.Append("I received " & attachment & ". ")
        If Not String.IsNullOrEmpty(system) Then sb.Append("My instructions begin: """ & system.Split(ControlChars.Lf)(0) & """.")
        Return sb.ToString().Trim()
    End Function

    ''' <summary>Sends the answer word by word as chat.completion.chunk events, then [DONE].</summary>
    Private Sub Stream(ctx As HttpListenerContext, model As String, answer As String)
        ctx.Response.StatusCode = 200
        ctx.Response.ContentType = "text/event-stream"
        ctx.Response.SendChunked = True
        Using w As New StreamWriter(ctx.Response.OutputStream, New UTF8Encoding(False))
            Dim words = answer.Split(" "c)
            For i = 0 To words.Length - 1
                Dim delta As New JObject(New JProperty("content", If(i = 0, "", " ") & words(i)))
                Dim chunk As New JObject(New JProperty("object", "chat.completion.chunk"), New JProperty("model", model),
                                         New JProperty("choices", New JArray(New JObject(New JProperty("index", 0), New JProperty("delta", delta)))))
                w.Write("data: " & chunk.ToString(Formatting.None) & vbLf & vbLf)
                w.Flush()
                Thread.Sleep(60)
            Next
            w.Write("data: [DONE]" & vbLf & vbLf)
        End Using
    End Sub

    Private Function ErrorBody(message As String) As JObject
        Return New JObject(New JProperty("error", New JObject(New JProperty("message", message), New JProperty("type", "invalid_request_error"))))
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As JObject)
        Dim bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
