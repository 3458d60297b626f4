' Mail-merge pane state: table data, the Word template path, the output folder and a field mapping
' from name to integer. It also holds Win32 z-order handles and flags for raising a window.
Public Class MailMergePane
    Private _isInitialized As Boolean
    Private _mailMergeData As MailMergeData
    Private _wordTemplatePath As String
    Private _outputFolderPath As String
    Private _fieldMapping As Dictionary(Of String, Integer)

    Private Shared ReadOnly HWND_TOPMOST As IntPtr
    Private Shared ReadOnly HWND_NOTOPMOST As IntPtr
    Private Const SWP_NOSIZE As UInteger = &H1
    ''' <summary>
    ''' With NOSIZE and NOMOVE, SetWindowPos ignores its size and position arguments and changes
    ''' only the z-order.
    ''' </summary>
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_SHOWWINDOW As UInteger = &H40

    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean

    ''' <summary>
    ''' Headers name the columns, and each row is a string array of cell values.
    ''' </summary>
    Private Class MailMergeData
        Public Property Headers As List(Of String)
        Public Property Rows As List(Of String())
        Public Property TemplateContent As String
    End Class

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewMailMerge?.Dispose()
    End Sub
End Class
