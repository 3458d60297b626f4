' Hosts a WebView2 control for merging and splitting inside a WPF task-pane control. It also
' declares user32 calls that bring a window to the front and change its Z-order.
Imports System.Windows.Controls

Partial Public Class MergeSplitPane
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Guards against running start-up work twice.
    ''' </summary>
    Private _isInitialized As Boolean

#Region "Window Styling Helpers"

    ''' <summary>
    ''' With SWP_NOSIZE and SWP_NOMOVE combined, SetWindowPos ignores its X, Y, cx and cy arguments
    ''' and changes only the Z-order.
    ''' </summary>
    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOMOVE As UInteger = 2
    Private Const SWP_SHOWWINDOW As UInteger = &H40
    ''' <summary>
    ''' Win32 insert-after handles: -1 puts a window above all non-topmost windows, and -2 moves it
    ''' back behind them.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)

    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean

    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean

#End Region

    Friend WithEvents WebViewMergeSplit As Microsoft.Web.WebView2.Wpf.WebView2

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewMergeSplit?.Dispose()
    End Sub
End Class
