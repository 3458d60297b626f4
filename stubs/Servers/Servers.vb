' Stand-in servers for services that cannot be had here, each started by one command:
'   mono Servers.exe chat <port>        an OpenAI-compatible chat-completions server (key "test-key")
'   mono Servers.exe auth <port>        a sign-in service keeping users in memory; codes go to the console
'   mono Servers.exe activation <port>  an activation service that always refuses
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Start chooses a handler by role. Any role other than chat or auth gets the refusing activation
''' handler. Each request is served on its own task: Serve reads the body and writes the status and
''' JSON the handler returns, or writes nothing when the handler returns Nothing because it has
''' already streamed and closed the response. An exception becomes a 500 reply. The auth handlers
''' share three dictionaries, so sign-up issues a code, verify confirms the address, and a token
''' login succeeds only for a confirmed user with a matching password.
''' </summary>
Public Module Servers
    Public Const ChatKey As String = "test-key"

    Public Sub Main(args As String())
        Dim listener = Start(args(0), CInt(args(1)))
        Console.WriteLine($"{args(0)} stand-in on http://127.0.0.1:{args(1)}/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts the named stand-in on the port and serves each request on its own task.</summary>
    Public Function Start(role As String, port As Integer) As HttpListener
        Dim handler As Func(Of HttpListenerContext, String, Tuple(Of Integer, String)) = AddressOf Activation
        If role = "chat" Then handler = AddressOf Chat
        If role = "auth" Then handler = AddressOf Auth
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Task.Run(Sub()
                     While listener.IsListening
                         Dim ctx = listener.GetContext()
                         Task.Run(Sub() Serve(ctx, handler))
                     End While
                 End Sub)
        Return listener
    End Function

    Private Sub Serve(ctx As HttpListenerContext, handler As Func(Of HttpListenerContext, String, Tuple(Of Integer, String)))
        Dim body = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim answer As Tuple(Of Integer, String)
        Try
            answer = handler(ctx, body)
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            answer = Reply(500, New JObject From {{"error", ex.Message}})
        End Try
        If answer Is Nothing Then Return
        Dim bytes = Encoding.UTF8.GetBytes(answer.Item2)
        ctx.Response.StatusCode = answer.Item1
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Function Reply(status As Integer, json As JObject) As Tuple(Of Integer, String)
        Return Tuple.Create(status, json.ToString())
    End Function

    ' ---------- chat ----------
    Private Function Chat(ctx As HttpListenerContext, body As String) As Tuple(Of Integer, String)
        If Not ctx.Request.Url.AbsolutePath.EndsWith("/chat/completions") Then Return Reply(404, New JObject From {{"error", New JObject From {{"message", "not found"}}}})
        If ctx.Request.Headers("Authorization") <> "Bearer " & ChatKey Then
            Return Reply(401, New JObject From {{"error", New JObject From {{"message", "Authentication Fails, invalid api key"}, {"type", "authentication_error"}}}})
        End If
        Dim request = JObject.Parse(body)
        Dim messages = CType(request("messages"), JArray)
        Dim last = messages.Where(Function(m) m.Value(Of String)("role") = "user").Select(Function(m) m.Value(Of String)("content")).LastOrDefault()
        Dim promptChars = messages.Sum(Function(m) If(m.Value(Of String)("content"), "").Length)
        Dim reasoning = $"The question has {last.Length} characters."
        Dim answer = $"You said: {last} ({last.Length} characters)"
        ' The usage figures count characters as tokens, unlike a real chat-completions server,
        ' which counts model tokens. For a single user message "hi", prompt_tokens is 2 and
        ' completion_tokens is the length of the echo answer.
        Dim usage As New JObject From {{"prompt_tokens", promptChars}, {"completion_tokens", answer.Length},
            {"total_tokens", promptChars + answer.Length}, {"prompt_cache_hit_tokens", 0}, {"prompt_cache_miss_tokens", promptChars}}
        If Not request.Value(Of Boolean?)("stream").GetValueOrDefault() Then
            Return Reply(200, New JObject From {{"id", "chat-1"}, {"object", "chat.completion"}, {"model", request("model")},
                {"choices", New JArray(New JObject From {{"index", 0}, {"message", New JObject From {{"role", "assistant"}, {"content", answer}}}, {"finish_reason", "stop"}})},
                {"usage", usage}})
        End If
        ctx.Response.ContentType = "text/event-stream"
        Dim w As New StreamWriter(ctx.Response.OutputStream, New UTF8Encoding(False))
        Dim send = Sub(chunk As JObject)
                       w.Write("data: " & chunk.ToString(Newtonsoft.Json.Formatting.None) & vbLf & vbLf)
                       w.Flush()
                   End Sub
        Dim sendDelta = Sub(delta As JObject) send(New JObject From {{"choices", New JArray(New JObject From {{"index", 0}, {"delta", delta}})}})
        sendDelta(New JObject From {{"reasoning_content", reasoning}})
        For Each piece In answer.Split(" "c).Select(Function(t, i) If(i = 0, t, " " & t))
            sendDelta(New JObject From {{"content", piece}})
        Next
        send(New JObject From {{"choices", New JArray()}, {"usage", usage}})
        w.Write("data: [DONE]" & vbLf & vbLf)
        w.Flush()
        ctx.Response.Close()
        Return Nothing
    End Function

    ' ---------- auth ----------
    Private ReadOnly Users As New Concurrent.ConcurrentDictionary(Of String, String)
    Private ReadOnly Confirmed As New Concurrent.ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly Codes As New Concurrent.ConcurrentDictionary(Of String, String)
    Private ReadOnly Rng As New Random()

    Private Sub IssueCode(email As String)
        Dim code = Rng.Next(100000, 1000000).ToString()
        Codes(email) = code
        Console.WriteLine($"[mail to {email}] code {code}")
    End Sub

    ''' <summary>The last code sent to the address, as its mailbox would show it.</summary>
    Public Function LastCode(email As String) As String
        Dim code As String = Nothing
        Codes.TryGetValue(email, code)
        Return code
    End Function

    Private Function AuthError(status As Integer, message As String) As Tuple(Of Integer, String)
        Return Reply(status, New JObject From {{"error", "invalid_request"}, {"error_description", message}})
    End Function

    Private Function Auth(ctx As HttpListenerContext, body As String) As Tuple(Of Integer, String)
        Dim req = If(body = "", New JObject(), JObject.Parse(body))
        Dim email = req.Value(Of String)("email")
        Dim password = req.Value(Of String)("password")
        Select Case ctx.Request.Url.AbsolutePath
            Case "/auth/v1/signup"
                If Confirmed.ContainsKey(email) Then Return AuthError(422, "User already registered")
                Users(email) = password
                IssueCode(email)
                Return Reply(200, New JObject From {{"email", email}})
            Case "/auth/v1/resend", "/auth/v1/recover"
                If Not Users.ContainsKey(email) Then Return AuthError(400, "User not found")
                IssueCode(email)
                Return Reply(200, New JObject())
            Case "/auth/v1/verify"
                If LastCode(email) Is Nothing OrElse LastCode(email) <> req.Value(Of String)("token") Then Return AuthError(403, "Token has expired or is invalid")
                Confirmed(email) = True
                Codes.TryRemove(email, Nothing)
                Return Reply(200, New JObject From {{"access_token", Guid.NewGuid().ToString()}, {"user", New JObject From {{"email", email}}}})
            Case "/auth/v1/token"
                Dim stored As String = Nothing
                If Not Users.TryGetValue(email, stored) OrElse stored <> password Then Return AuthError(400, "Invalid login credentials")
                If Not Confirmed.ContainsKey(email) Then Return AuthError(400, "Email not confirmed")
                Return Reply(200, New JObject From {{"access_token", Guid.NewGuid().ToString()}, {"user", New JObject From {{"email", email}}}})
        End Select
        Return AuthError(404, "not found")
    End Function

    ' ---------- activation: always refuses ----------
    Private Function Activation(ctx As HttpListenerContext, body As String) As Tuple(Of Integer, String)
        If ctx.Request.Url.AbsolutePath.EndsWith("/api/redeem") Then
            Return Reply(200, New JObject From {{"success", False}, {"revoked_reason", "兑换码无效"}})
        End If
        Return Reply(404, New JObject From {{"error", "no activation for " & ctx.Request.QueryString("email")}})
    End Function
End Module
