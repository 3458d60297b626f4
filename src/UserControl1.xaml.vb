' Declares the state fields of two partial WPF panel classes, whose controls live in separate
' designer partials, plus a plain title-and-code record. UserControl1 holds chat services,
' history, streaming-text, recording and clipboard state, and a user32 keystroke import.
' UserControl2 holds a WinForms WebView2, an observable item list and an Excel application
' reference.
Imports System.Windows.Ink
Imports DocumentFormat.OpenXml
Imports Newtonsoft.Json.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows.Automation.Peers
Imports System.Net.WebRequestMethods
Imports System.Data.SqlTypes
Imports System.Windows.Interop

Partial Public Class UserControl1

    Dim _deepSeekService As DeepSeekService
    Dim _excelService As ExcelService
    Dim _chatHistory As List(Of ChatMessage)
    Dim _isProcessing As Boolean
    Dim _apiKey As String
    Dim _model As String


    ' ========== 流式打字机状态 ==========
    Private _streamFullText As String = ""
    Private _currentStreamTextBox As System.Windows.Controls.TextBox
    Private _currentStreamBorder As System.Windows.Controls.Border
    Private _typingCursorVisible As Boolean = False

    ' ========== 聊天消息上限 ==========
    Private Const MaxChatMessages As Integer = 24

    ''' <summary>
    ''' Win32 import that synthesizes keyboard input, where a key press and its release are
    ''' separate calls and the release passes KEYEVENTF_KEYUP in dwFlags.
    ''' </summary>
    Private Declare Sub keybd_event Lib "user32.dll" (
bVk As Byte,
bScan As Byte,
dwFlags As Integer,
dwExtraInfo As UIntPtr
)

    Private Const KEYEVENTF_KEYUP As Integer = &H2

    Private _isRecording As Boolean
    Private _isHistoryExpanded As Boolean
    Private _chatSessions As List(Of ChatSession)
    Private _skills As List(Of SkillItem)
    Private _clipboardBackup As String
    Private _clipboardCheckTimer As System.Windows.Threading.DispatcherTimer


End Class

Public Class VbaCodeItem
    Public Property Title As String
    Public Property Code As String
End Class

Partial Public Class UserControl2

    Private webView As Microsoft.Web.WebView2.WinForms.WebView2
    ''' <summary>
    ''' ObservableCollection raises change notifications, so a list bound to it refreshes when
    ''' items are added or removed.
    ''' </summary>
    Private VbaItems As System.Collections.ObjectModel.ObservableCollection(Of VbaItem)
    Public NewTitle As String
    Public NewCode As String


    ''' <summary>
    ''' WithEvents lets methods attach to this Excel application's events through Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents xlapp As Microsoft.Office.Interop.Excel.Application
    Public userDataFolder As String
    ' VBA代码文件路径

    Private VbaCodeFilePath As String

    Private jsScript As String

End Class
