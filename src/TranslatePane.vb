' Hosts a WebView2 control for translation inside a WPF task-pane control, with a button for
' opening native settings. It keeps text waiting to be written back to the sheet, along with its
' row and column counts, and holds references to opened settings windows.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class TranslatePane
    Inherits UserControl
    Implements IDisposable

    Private _isInitialized As Boolean
    Private _disposed As Boolean
    ''' <summary>
    ''' Text and its row and column counts are kept together, so a write-back can size the target
    ''' range.
    ''' </summary>
    Private _writeBackText As String
    Private _writeBackRows As Integer
    Private _writeBackCols As Integer
    ''' <summary>
    ''' Keeping these references lets an already open settings window be reused instead of opened
    ''' again.
    ''' </summary>
    Private _settingsWindow As SettingsWindow
    Private _apiSettingsWindow As Window

    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOMOVE As UInteger = 2
    Private Const SWP_SHOWWINDOW As UInteger = &H40
    ''' <summary>
    ''' Only the topmost handle is declared here, so this pane can raise a window above others but
    ''' never clear that state itself.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean

    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean

    Friend WithEvents WebViewTranslate As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents NativeSettingsButton As Button

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        WebViewTranslate?.Dispose()
    End Sub
End Class
