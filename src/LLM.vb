' Wraps the chat-completions HTTP API behind one HttpClient created with the bearer key. Each
' public call clears LastError and builds a ChatRequest from the stored model and thinking
' settings. It then either reads one JSON reply, or reads a server-sent-event stream line by line,
' raising StreamChunkReceived for each text delta and UsageReceived when a chunk carries token
' counts. StreamChatCompletionAsync also accumulates reasoning and answer text and returns both.
' Non-success statuses become exceptions whose text also lands in LastError, except in
' ChatCompletionStreamAsync.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports System.Threading

Public Class DeepSeekService
    Implements IDisposable

    ''' <summary>
    ''' Created once in the constructor with the key in its default headers; every request reuses it
    ''' until Dispose.
    ''' </summary>
    Private _httpClient As HttpClient
    Private _apiKey As String
    Private _model As String
    Private _baseUrl As String
    Private _thinkingEnabled As Boolean
    ''' <summary>
    ''' Always high or max after construction.
    ''' </summary>
    Private _reasoningEffort As String

    ' ========== 常量配置 ==========
    Private ReadOnly Property ChatCompletionsUrl As String
        Get
            ' Trims trailing slashes again, so the joined path never holds a double slash.
            Return _baseUrl.TrimEnd("/"c) & "/chat/completions"
        End Get
    End Property

    Private ReadOnly Property BalanceUrl As String
        Get
            ' Fixed address that does not follow the base URL passed to the constructor.
            Return "https://api.deepseek.com/user/balance"
        End Get
    End Property

    ' ========== 错误信息 ==========
    Private _lastError As String
    ''' <summary>
    ''' Set only for a non-success status in SendRequestAsync, SendStreamRequestAsync or
    ''' GetBalanceAsync; network failures, cancellation and parse errors leave it Nothing after the
    ''' per-call reset.
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            Return _lastError
        End Get
    End Property

    ' ========== 事件 ==========
    Public Event StreamChunkReceived As EventHandler(Of StreamChunkEventArgs)
    ''' <summary>
    ''' Raised by both streaming methods for each chunk that includes a usage object.
    ''' </summary>
    Public Event UsageReceived As EventHandler(Of UsageEventArgs)
    ''' <summary>
    ''' Raised only by ChatCompletionStreamAsync, for a data line that is not valid JSON; reading
    ''' then continues with the next line.
    ''' </summary>
    Public Event ErrorOccurred As EventHandler(Of DeepSeekErrorEventArgs)

    ' ========== 构造函数 ==========
    Public Sub New(apiKey As String, Optional model As String = "deepseek-v4-flash", Optional baseUrl As String = "https://api.deepseek.com", Optional thinkingEnabled As Boolean = True, Optional reasoningEffort As String = "high")
        ' Blank or whitespace keys are rejected too, not just Nothing.
        If String.IsNullOrWhiteSpace(apiKey) Then
            Throw New ArgumentNullException(NameOf(apiKey))
        End If

        _apiKey = apiKey
        ' A blank model or base falls back to the default, and a given base loses its trailing
        ' slashes.
        _model = If(String.IsNullOrWhiteSpace(model), "deepseek-v4-flash", model)
        _baseUrl = If(String.IsNullOrWhiteSpace(baseUrl), "https://api.deepseek.com", baseUrl.TrimEnd("/"c))
        _thinkingEnabled = thinkingEnabled
        ' Effort is lower-cased and then clamped: MAX becomes max, while low, any other word or a
        ' blank value becomes high.
        _reasoningEffort = If(String.IsNullOrWhiteSpace(reasoningEffort), "high", reasoningEffort.ToLower())
        If _reasoningEffort <> "high" AndAlso _reasoningEffort <> "max" Then
            _reasoningEffort = "high"
        End If

        ' Proxy use is switched off, and the client times a request out after 120 seconds.
        _httpClient = New HttpClient(New HttpClientHandler() With {
            .UseProxy = False
        }) With {
            .Timeout = TimeSpan.FromSeconds(120)
        }
        ' These headers are set once, so every request carries them; a different key needs a new
        ' instance.
        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)
        _httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    ' ========== 核心方法：发起对话（非流式） ==========
    Public Async Function ChatCompletionAsync(messages As List(Of ChatMessage),
                                               Optional temperature As Double = 0.7,
                                               Optional maxTokens As Integer? = Nothing,
                                               Optional cancellationToken As CancellationToken = Nothing) As Task(Of ChatResponse)
        ' Cleared first so LastError reflects only this call.
        _lastError = Nothing

        Dim request = New ChatRequest With {
            .Model = _model,
            .Messages = messages,
            .Temperature = temperature,
            .MaxTokens = maxTokens,
            .Stream = False
        }

        ' When disabled, Thinking and ReasoningEffort stay Nothing, and NullValueHandling.Ignore
        ' in SendRequestAsync leaves them out of the JSON.
        If _thinkingEnabled Then
            request.Thinking = New ThinkingOption With {.Type = "enabled"}
            request.ReasoningEffort = _reasoningEffort
        End If

        Return Await SendRequestAsync(request, cancellationToken)
    End Function

    ' ========== 核心方法：发起流式对话 ==========
    Public Async Function ChatCompletionStreamAsync(messages As List(Of ChatMessage),
                                                    Optional temperature As Double = 0.7,
                                                    Optional maxTokens As Integer? = Nothing,
                                                    Optional cancellationToken As CancellationToken = Nothing) As Task
        ' Reset here but never set by this method; a failure status throws without storing its
        ' message.
        _lastError = Nothing

        ' ========== 构建请求 ==========
        Dim request = New ChatRequest With {
            .Model = _model,
            .Messages = messages,
            .Temperature = temperature,
            .MaxTokens = maxTokens,
            .Stream = True
        }
        If _thinkingEnabled Then
            request.Thinking = New ThinkingOption With {.Type = "enabled"}
            request.ReasoningEffort = _reasoningEffort
        End If

        ' Default settings write Nothing members such as Thinking or MaxTokens as JSON nulls,
        ' whereas the other two request paths omit them.
        Dim json = JsonConvert.SerializeObject(request)

        Dim content = New StringContent(json, Encoding.UTF8, "application/json")

        Using httpRequest As New HttpRequestMessage(HttpMethod.Post, ChatCompletionsUrl)
            httpRequest.Content = content

            ' ResponseHeadersRead completes once headers arrive, so the body can be read as it
            ' streams rather than buffered whole.
            Using httpResponse = Await _httpClient.SendAsync(httpRequest, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                If Not httpResponse.IsSuccessStatusCode Then
                    Dim errorBody = Await httpResponse.Content.ReadAsStringAsync()
                    Throw New Exception($"API 请求失败: {httpResponse.StatusCode} - {errorBody}")
                End If

                ' ========== 循环读取流式数据 ==========
                Using stream = Await httpResponse.Content.ReadAsStreamAsync()
                    Using reader = New System.IO.StreamReader(stream)
                        While Not reader.EndOfStream
                            ' Checked before each line read, so cancellation also takes effect
                            ' between events and not only inside SendAsync.
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim line = Await reader.ReadLineAsync()

                            ' ========== 解析 SSE 事件 ==========
                            If line Is Nothing OrElse String.IsNullOrWhiteSpace(line) Then
                                Continue While
                            End If

                            ' DeepSeek 流式数据格式：data: {json}
                            If line.StartsWith("data:") Then
                                ' Trimming lets data: match with or without a following space;
                                ' lines with any other prefix are ignored.
                                Dim payload = line.Substring(5).Trim()

                                ' 结束信号
                                If payload = "[DONE]" Then
                                    ' The only place IsDone is True; Data is Nothing on this
                                    ' event, and reading stops even if more lines follow.
                                    RaiseEvent StreamChunkReceived(Me, New StreamChunkEventArgs With {.IsDone = True})
                                    Exit While
                                End If

                                ' ========== 解析 JSON 块 ==========
                                Dim chunk As ChatResponse = Nothing
                                Try
                                    ' A parse failure is wrapped with the raw payload in its
                                    ' message so subscribers can see what failed.
                                    chunk = JsonConvert.DeserializeObject(Of ChatResponse)(payload)
                                Catch ex As JsonException
                                    RaiseEvent ErrorOccurred(Me, New DeepSeekErrorEventArgs With {
                                        .Exception = New Exception($"流式数据解析失败: {payload}", ex)
                                    })
                                    Continue While
                                End Try

                                ' 包含 usage 的终止块
                                If chunk.Usage IsNot Nothing Then
                                    RaiseEvent UsageReceived(Me, New UsageEventArgs With {
                                        .PromptTokens = chunk.Usage.PromptTokens,
                                        .CompletionTokens = chunk.Usage.CompletionTokens,
                                        .PromptCacheHitTokens = chunk.Usage.PromptCacheHitTokens,
                                        .PromptCacheMissTokens = chunk.Usage.PromptCacheMissTokens
                                    })
                                End If

                                ' ========== 通知上层 ==========
                                If chunk.Choices IsNot Nothing AndAlso chunk.Choices.Count > 0 Then
                                    ' Only the first choice is read, and empty or missing delta
                                    ' content raises nothing.
                                    Dim choice = chunk.Choices(0)
                                    Dim deltaContent = choice.Delta?.Content

                                    If Not String.IsNullOrEmpty(deltaContent) Then
                                        RaiseEvent StreamChunkReceived(Me, New StreamChunkEventArgs With {
                                            .Data = deltaContent,
                                            .IsDone = False
                                        })
                                    End If
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        End Using
    End Function

    ' ========== 核心方法：发起请求（流式+工具+推理） ==========
    Public Async Function StreamChatCompletionAsync(messages As List(Of ChatMessage),
                                                    Optional temperature As Double = 0.7,
                                                    Optional maxTokens As Integer? = Nothing,
                                                    Optional cancellationToken As CancellationToken = Nothing) As Task(Of DeepSeekCompletionResponse)
        ' Same request as ChatCompletionAsync with Stream True; unlike ChatCompletionStreamAsync,
        ' the text is also collected and returned.
        _lastError = Nothing

        Dim request = New ChatRequest With {
            .Model = _model,
            .Messages = messages,
            .Temperature = temperature,
            .MaxTokens = maxTokens,
            .Stream = True
        }

        If _thinkingEnabled Then
            request.Thinking = New ThinkingOption With {.Type = "enabled"}
            request.ReasoningEffort = _reasoningEffort
        End If

        Return Await SendStreamRequestAsync(request, cancellationToken)
    End Function

    Private Async Function SendRequestAsync(request As ChatRequest,
                                            cancellationToken As CancellationToken) As Task(Of ChatResponse)
        ' Ignore drops Nothing members, so no limit is sent when maxTokens is Nothing and no
        ' thinking fields when thinking is off.
        Dim json = JsonConvert.SerializeObject(request, New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore,
            .Formatting = Formatting.None
        })

        Dim httpContent = New StringContent(json, Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Await _httpClient.PostAsync(ChatCompletionsUrl, httpContent, cancellationToken)

        ' The body is read before the status check so the error message can include the server's
        ' text.
        Dim responseJson = Await response.Content.ReadAsStringAsync()

        If Not response.IsSuccessStatusCode Then
            Dim errorMessage = $"API Error ({CInt(response.StatusCode)}): {responseJson}"
            _lastError = errorMessage
            Throw New Exception(errorMessage)
        End If

        ' An unparseable body throws a Newtonsoft.Json exception and leaves LastError untouched.
        Return JsonConvert.DeserializeObject(Of ChatResponse)(responseJson)
    End Function

    Private Async Function SendStreamRequestAsync(request As ChatRequest,
                                                  cancellationToken As CancellationToken) As Task(Of DeepSeekCompletionResponse)
        Dim json = JsonConvert.SerializeObject(request, New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore,
            .Formatting = Formatting.None
        })

        Dim httpContent = New StringContent(json, Encoding.UTF8, "application/json")
        Using httpRequest As New HttpRequestMessage(HttpMethod.Post, ChatCompletionsUrl)
            httpRequest.Content = httpContent

            Using httpResponse = Await _httpClient.SendAsync(httpRequest, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                If Not httpResponse.IsSuccessStatusCode Then
                    Dim responseJson = Await httpResponse.Content.ReadAsStringAsync()
                    Dim errorMessage = $"API Error ({CInt(httpResponse.StatusCode)}): {responseJson}"
                    _lastError = errorMessage
                    Throw New Exception(errorMessage)
                End If

                ' ========== 循环读取流式数据 ==========
                Dim reasoningContent As New StringBuilder()
                ' Reasoning and answer text are kept apart here, although StreamChunkReceived
                ' reports both kinds the same way.
                Dim content As New StringBuilder()

                Using stream = Await httpResponse.Content.ReadAsStreamAsync()
                    Using reader = New System.IO.StreamReader(stream)
                        While Not reader.EndOfStream
                            cancellationToken.ThrowIfCancellationRequested()

                            Dim line = Await reader.ReadLineAsync()
                            If line Is Nothing OrElse String.IsNullOrWhiteSpace(line) Then
                                Continue While
                            End If

                            ' SSE 事件：data: {json}
                            If line.StartsWith("data: ") Then
                                ' Unlike ChatCompletionStreamAsync, a space after data: is
                                ' required, and the following parse has no catch, so a malformed
                                ' payload throws out of the method and the accumulated text is
                                ' lost.
                                Dim payload = line.Substring(6)

                                ' 结束信号
                                If payload = "[DONE]" Then
                                    ' Leaves the loop without an IsDone event; callers learn of
                                    ' completion when the returned task finishes.
                                    Exit While
                                End If

                                ' ========== 解析 JSON 块 ==========
                                Dim chunk As ChatResponse = JsonConvert.DeserializeObject(Of ChatResponse)(payload)

                                ' 包含 usage 的终止块
                                If chunk.Usage IsNot Nothing Then
                                    RaiseEvent UsageReceived(Me, New UsageEventArgs With {
                                        .PromptTokens = chunk.Usage.PromptTokens,
                                        .CompletionTokens = chunk.Usage.CompletionTokens,
                                        .PromptCacheHitTokens = chunk.Usage.PromptCacheHitTokens,
                                        .PromptCacheMissTokens = chunk.Usage.PromptCacheMissTokens
                                    })
                                End If

                                ' ========== 通知上层 ==========
                                If chunk.Choices IsNot Nothing AndAlso chunk.Choices.Count > 0 Then
                                    Dim choice = chunk.Choices(0)
                                    ' The ?. checks below cover choices that carry no delta
                                    ' object.
                                    Dim delta = choice.Delta

                                    ' 推理内容
                                    If Not String.IsNullOrEmpty(delta?.ReasoningContent) Then
                                        reasoningContent.Append(delta.ReasoningContent)
                                        ' Reasoning deltas carry no flag, so a subscriber sees
                                        ' them as plain text, raised before the answer text of the
                                        ' same chunk.
                                        RaiseEvent StreamChunkReceived(Me, New StreamChunkEventArgs With {
                                            .Data = delta.ReasoningContent,
                                            .IsDone = False
                                        })
                                    End If

                                    ' 文本内容
                                    If Not String.IsNullOrEmpty(delta?.Content) Then
                                        content.Append(delta.Content)
                                        RaiseEvent StreamChunkReceived(Me, New StreamChunkEventArgs With {
                                            .Data = delta.Content,
                                            .IsDone = False
                                        })
                                    End If
                                End If

                            End If
                        End While
                    End Using
                End Using
                ' Example: reasoning deltas A then B and a content delta C give ReasoningContent
                ' AB and Content C.
                Return New DeepSeekCompletionResponse With {
                    .Content = content.ToString(),
                    .ReasoningContent = reasoningContent.ToString()
                }
            End Using
        End Using
    End Function

    ' ========== 余额查询 ==========
    Public Async Function GetBalanceAsync(Optional cancellationToken As CancellationToken = Nothing) As Task(Of String)
        _lastError = Nothing
        ' Uses the shared client, so the constructor's bearer key authorizes this request; the
        ' JSON body is returned unparsed.
        Dim response = Await _httpClient.GetAsync(BalanceUrl, cancellationToken)
        Dim responseJson = Await response.Content.ReadAsStringAsync()

        If Not response.IsSuccessStatusCode Then
            Dim errorMessage = $"API Error ({CInt(response.StatusCode)}): {responseJson}"
            _lastError = errorMessage
            Throw New Exception(errorMessage)
        End If

        Return responseJson
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After this every request method fails, because they all use the disposed client.
        _httpClient.Dispose()
    End Sub


End Class

''' <summary>
''' Filled from a stream chunk's usage; the totals below are computed here.
''' </summary>
Public Class UsageEventArgs
    Inherits EventArgs
    Public Property PromptTokens As Integer
    Public Property CompletionTokens As Integer
    Public Property PromptCacheHitTokens As Integer
    Public Property PromptCacheMissTokens As Integer
    Public ReadOnly Property TotalTokens As Integer
        Get
            ' Computed from the two counts: 120 prompt plus 30 completion tokens gives 150.
            Return PromptTokens + CompletionTokens
        End Get
    End Property
    Public ReadOnly Property CacheHitRate As Double
        Get
            Dim total = PromptCacheHitTokens + PromptCacheMissTokens
            ' Percentage of prompt tokens served from cache: 30 hits and 70 misses give 30.0; zero
            ' of both gives 0 instead of dividing by zero.
            Return If(total > 0, PromptCacheHitTokens / total * 100, 0)
        End Get
    End Property
End Class
