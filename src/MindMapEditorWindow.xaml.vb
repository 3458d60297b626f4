' Declares state for several classes: an initialization flag for the mind-map editor, a SkillInfo
' record read from JSON, and the AI chat pane's fields for services, messages, selections,
' streamed reply text, token totals, balance refresh and captured blocks. It also imports the
' Win32 keybd_event call and the virtual-key codes it is used with.
Imports Newtonsoft.Json

Partial Public Class MindMapEditorWindow
    Private _isInitialized As Boolean
End Class

''' <summary>
''' Newtonsoft.Json maps the lower-case JSON keys id, name and content onto these properties.
''' </summary>
Public Class SkillInfo
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("content")>
    Public Property Content As String
End Class

Partial Public Class AiChatPane
    Private _isInitialized As Boolean
    Private _deepSeek As DeepSeekService
    Private _messages As List(Of ChatMessage)
    Private _selectedRegions As List(Of SelectionInfo)
    Private _currentAssistantContent As System.Text.StringBuilder
    Private _currentAssistantThinking As System.Text.StringBuilder
    Private _isVoiceRecording As Boolean
    ''' <summary>
    ''' ReadOnly instance fields like this can be assigned only in a constructor or initializer.
    ''' </summary>
    Private ReadOnly _skillsFolder As String
    Private _skillsWatcher As System.IO.FileSystemWatcher
    Private _skillsRefreshTimer As System.Timers.Timer
    Private _tokenCounter As TokenCounter
    ''' <summary>
    ''' Running totals for the whole conversation, kept apart from the per-turn values below.
    ''' </summary>
    Private _conversationPromptTokens As Integer
    Private _conversationCompletionTokens As Integer
    Private _conversationCacheHitTokens As Integer
    Private _conversationCacheMissTokens As Integer
    Private _lastPromptTokens As Integer
    Private _lastTurnTokens As Integer
    Private _usageCallCount As Integer
    Private _turnStartedAt As DateTime
    Private _lastElapsedMs As Long
    Private _currentBalance As String
    Private _balanceRefreshTimer As System.Timers.Timer
    Private ReadOnly _excelService As ExcelService
    Private ReadOnly _streamRaw As System.Text.StringBuilder
    Private _emittedLen As Integer
    Private _inWriteBlock As Boolean
    Private _blockStart As Integer
    Private _blockMarker As String
    Private ReadOnly _capturedBlocks As List(Of String)
    Private ReadOnly _capturedDashboardBlocks As List(Of String)
    ''' <summary>
    ''' Shared ReadOnly members can be assigned only in a Shared constructor or their initializer.
    ''' </summary>
    Private Shared ReadOnly DirectiveMarkers As String()
    Private Shared ReadOnly MaxMarkerLength As Integer
    Private Shared ReadOnly InlineLibraryMap As String(,)
    Private Shared ReadOnly InlineLibraryCache As Dictionary(Of String, String)

#Region "P/Invoke"

    ''' <summary>
    ''' Sends a synthetic key event to the input stream. The flags argument selects key down or key
    ''' up, so a key combination needs a press and a release for each key.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Sub keybd_event(bVk As Byte, bScan As Byte, dwFlags As UInteger, dwExtraInfo As UIntPtr)
    End Sub

    ''' <summary>
    ''' Standard Windows virtual-key codes for left Windows, Ctrl, Shift, Alt and Z.
    ''' </summary>
    Private Enum VirtualKeyCode As UInteger
        VK_LWIN = &H5B
        VK_CONTROL = &H11
        VK_SHIFT = &H10
        VK_MENU = &H12
        VK_Z = &H5A
    End Enum

#End Region

End Class
