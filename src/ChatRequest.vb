' Maps chat request and message objects to JSON field names through Newtonsoft attributes, for
' example MaxTokens to max_tokens and ToolCallId to tool_call_id. Nullable number and flag
' settings can be left as Nothing. ChatMessage also carries image data and a file name that
' JsonIgnore keeps out of the serialized message.
Imports Newtonsoft.Json

Public Class ChatRequest
    <JsonProperty("model")> Public Property Model As String
    <JsonProperty("messages")> Public Property Messages As List(Of ChatMessage)
    <JsonProperty("max_tokens")> Public Property MaxTokens As Integer?
    <JsonProperty("temperature")> Public Property Temperature As Double?
    <JsonProperty("top_p")> Public Property TopP As Double?
    <JsonProperty("stream")> Public Property Stream As Boolean?
    <JsonProperty("tools")> Public Property Tools As List(Of ToolDefinition)
    <JsonProperty("tool_choice")> Public Property ToolChoice As String
    ''' <summary>
    ''' Typed as Object so any response format shape is serialized as given.
    ''' </summary>
    <JsonProperty("response_format")> Public Property ResponseFormat As Object
    <JsonProperty("thinking")> Public Property Thinking As ThinkingOption
    <JsonProperty("reasoning_effort")> Public Property ReasoningEffort As String
End Class

Public Class ThinkingOption
    <JsonProperty("type")> Public Property Type As String
End Class
Public Class ChatMessage
    <JsonProperty("role")> Public Property Role As String
    <JsonProperty("content")> Public Property Content As String

    ''' <summary>
    ''' Kept out of the message JSON; the image travels only in these properties.
    ''' </summary>
    <JsonIgnore> Public Property ImageDataUrl As String
    <JsonIgnore> Public Property ImageFileName As String
    <JsonProperty("tool_calls")> Public Property ToolCalls As List(Of ToolCall)
    <JsonProperty("tool_call_id")> Public Property ToolCallId As String
    <JsonProperty("name")> Public Property Name As String
End Class

Public Class ToolDefinition
    <JsonProperty("type")> Public Property Type As String
    ''' <summary>
    ''' Function is a reserved word in Visual Basic, so the property takes another name and
    ''' JsonProperty maps it back to "function".
    ''' </summary>
    <JsonProperty("function")> Public Property FunctionDef As FunctionDefinition
End Class
