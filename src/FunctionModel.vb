' Plain data classes that Newtonsoft.Json maps to and from the chat API's snake_case JSON through
' JsonProperty names, plus the EventArgs carriers the chat client raises and the object a streamed
' call returns.
Imports Newtonsoft.Json

''' <summary>
''' Parameters is typed Object, so whatever schema object is assigned serializes in its own shape.
''' </summary>
Public Class FunctionDefinition
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("parameters")>
    Public Property Parameters As Object
End Class

''' <summary>
''' Deserialized whole from a non-streamed response body; Choices and Usage stay Nothing when the
''' body lacks those keys.
''' </summary>
Public Class ChatResponse

    <JsonProperty("id")>
    Public Property Id As String

    <JsonProperty("object")>
    Public Property [Object] As String

    <JsonProperty("created")>
    Public Property Created As Long

    <JsonProperty("model")>
    Public Property Model As String

    <JsonProperty("choices")>
    Public Property Choices As List(Of ChatChoice)

    <JsonProperty("usage")>
    Public Property Usage As UsageInfo

End Class

Public Class ChatChoice

    <JsonProperty("index")>
    Public Property Index As Integer

    <JsonProperty("message")>
    Public Property Message As ChatMessage

    ''' <summary>
    ''' The piece of text a streamed chunk adds, answer or reasoning.
    ''' </summary>
    <JsonProperty("delta")>
    Public Property Delta As DeepSeekCompletionResponse

    <JsonProperty("finish_reason")>
    Public Property FinishReason As String

End Class

Public Class UsageInfo

    <JsonProperty("prompt_tokens")>
    Public Property PromptTokens As Integer

    <JsonProperty("completion_tokens")>
    Public Property CompletionTokens As Integer

    <JsonProperty("prompt_cache_hit_tokens")>
    Public Property PromptCacheHitTokens As Integer

    <JsonProperty("prompt_cache_miss_tokens")>
    Public Property PromptCacheMissTokens As Integer

    <JsonProperty("total_tokens")>
    Public Property TotalTokens As Integer

End Class

Public Class ToolCall

    <JsonProperty("id")>
    Public Property Id As String

    <JsonProperty("type")>
    Public Property Type As String

    ''' <summary>
    ''' The JSON key is function, a VB keyword, so the property takes another name and the attribute
    ''' maps it.
    ''' </summary>
    <JsonProperty("function")>
    Public Property FunctionCall As FunctionCall

End Class

Public Class FunctionCall

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("arguments")>
    Public Property Arguments As String

End Class

Public Class DeepSeekResponseEventArgs
    Inherits EventArgs
    Public Property Response As ChatResponse
End Class

Public Class StreamChunkEventArgs
    Inherits EventArgs
    Public Property Data As String
    Public Property IsDone As Boolean
End Class

Public Class ToolCallEventArgs
    Inherits EventArgs
    Public Property ToolCalls As List(Of ToolCall)
End Class

Public Class DeepSeekErrorEventArgs
    Inherits EventArgs
    Public Property Exception As Exception
End Class

''' <summary>
''' Filled at the end of a streamed call from the accumulated deltas; either part is an empty
''' string, not Nothing, when no delta of that kind arrived.
''' </summary>
Public Class DeepSeekCompletionResponse
    <JsonProperty("content")>
    Public Property Content As String
    <JsonProperty("reasoning_content")>
    Public Property ReasoningContent As String
End Class
