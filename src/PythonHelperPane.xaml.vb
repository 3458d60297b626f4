' Defines the JSON-shaped settings for the Python helper pane (interpreter path, package mirror,
' theme, version and saved snippets) and the pane's setup and teardown. The constructor places the
' settings file in the local application data folder and creates that folder if it is missing.
' Dispose releases the Python runner and then the WebView2; each release is tried on its own and
' the reference set to Nothing even if cleanup throws.
Imports System.IO
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json
Imports System.Windows
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32

Public Class PythonHelperConfig
    Public Property PythonPath As String
    Public Property Mirror As String       ' 添加镜像地址配置
    Public Property Theme As String        ' 主题 "dark" 或 "light"
    Public Property Version As String     ' 版本选择
    ''' <summary>
    ''' Saved snippets, each identified by its Id.
    ''' </summary>
    Public Property Snippets As List(Of PythonSnippet) ' 收藏的代码片段
End Class

Public Class PythonSnippet
    Public Property Id As String
    Public Property Name As String
    Public Property Code As String
    ''' <summary>
    ''' Save time is stored as text, not as a date type.
    ''' </summary>
    Public Property SaveTime As String

End Class

Partial Public Class PythonHelperPane
    Implements IDisposable

    Private _isInitialized As Boolean = False
    Private _config As PythonHelperConfig
    Private _runner As PythonRunner
    Private ReadOnly _configDir As String
    Private ReadOnly _configFile As String
    Private _currentContext As String
    Private _currentContextData As String

    ' 常量定义 - 防止超大数据
    Private Const MAX_CELL_CHARS As Integer = 30000
    ''' <summary>
    ''' Upper limits that keep very large selections from being passed on whole.
    ''' </summary>
    Private Const MAX_COLUMNS As Integer = 50

    ' 颜色常量定义 (RGB格式)
    Private Shared ReadOnly COLOR_TITLE_BG As Integer = RGB(47, 84, 150)
    ''' <summary>
    ''' RGB packs red into the low byte: RGB(47, 84, 150) = 47 + 84*256 + 150*65536 = 9851951.
    ''' </summary>
    Private Shared ReadOnly COLOR_SECTION_BG As Integer = RGB(217, 225, 242)
    Private Shared ReadOnly COLOR_TABLE_HEADER_BG As Integer = RGB(68, 114, 196)
    Private Shared ReadOnly COLOR_TABLE_ALT_BG As Integer = RGB(249, 251, 253)
    Private Shared ReadOnly COLOR_BORDER As Integer = RGB(180, 180, 180)
    Private Shared ReadOnly COLOR_WHITE As Integer = RGB(255, 255, 255)
    Private Shared ReadOnly COLOR_KV_LABEL As Integer = RGB(245, 247, 250)

    Public Sub New()
        InitializeComponent()
        _configDir = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "ExcelAi助手")
        _configFile = Path.Combine(_configDir, "PythonHelper.json")
        ' Creating the folder here means later writes to _configFile do not fail for lack of a
        ' directory.
        If Not Directory.Exists(_configDir) Then
            Directory.CreateDirectory(_configDir)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)

        ' 清理运行器状态
        If _runner IsNot Nothing Then
            ' The empty catch lets WebView2 teardown still run when the runner fails to dispose.
            Try
                _runner.Dispose()
            Catch ex As Exception
            Finally
                _runner = Nothing
            End Try
        End If

        ' 清理 WebView2（最后清理）
        If WebViewPython IsNot Nothing Then
            Try
                ' The page is replaced with an empty document before disposal, inside the same try
                ' so a failure here is also swallowed.
                WebViewPython.NavigateToString("")
                WebViewPython.Dispose()
            Catch ex As Exception
            Finally
                WebViewPython = Nothing
            End Try
        End If
    End Sub

End Class
