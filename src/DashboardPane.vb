' Hosts a WebView2 control for the dashboard page inside a WPF task-pane control. It declares the
' same user32 calls for raising a window and setting its Z-order.
Imports System.Windows.Controls

Partial Public Class DashboardPane
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' The two flags track whether the view was set up and whether Dispose already ran, so teardown
    ''' happens once.
    ''' </summary>
    Private _isInitialized As Boolean
    Private _disposed As Boolean


    ''' <summary>
    ''' Together SWP_NOSIZE and SWP_NOMOVE make SetWindowPos keep size and position; SWP_SHOWWINDOW
    ''' also shows the window.
    ''' </summary>
    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOMOVE As UInteger = 2
    Private Const SWP_SHOWWINDOW As UInteger = &H40
    ''' <summary>
    ''' -1 and -2 are the Win32 topmost and not-topmost insert-after handles.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)

    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean

    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean

    Friend WithEvents WebViewDashboard As Microsoft.Web.WebView2.Wpf.WebView2

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        WebViewDashboard?.Dispose()
    End Sub
End Class
