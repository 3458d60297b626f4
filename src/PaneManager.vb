' Keeps module-wide state for the task panes: a flag and lock for one-time setup, a separate lock
' for pane work, the one key kept when logging out, and a timer with a busy flag for creating the
' formula helper pane.
Imports Microsoft.Office.Tools.Excel
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Office.Tools
Imports Microsoft.Web.WebView2.Core
Imports System.Management
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Security

Module PaneManager
    Private _initDone As Boolean = False
    Private _initLock As New Object()

    ''' <summary>
    ''' SetFocus gives keyboard focus to the window with this handle and returns the handle that had
    ''' focus before.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function SetFocus(hWnd As IntPtr) As IntPtr
    End Function

    Private ReadOnly _paneLock As New Object()

    ' 写入 wizard 时只保留这些 key，其他 key 全删
    Private ReadOnly LogoutKeepKeys As String() = {
        "ExcelBoxId"
    }

    Private _formulaHelperCreateTimer As System.Windows.Forms.Timer
    Private _formulaHelperCreating As Boolean = False
End Module
