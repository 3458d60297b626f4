' Names the crash log file and the folder under local application data where it is written. It
' also holds the size limit, the tail-line count and the hook flags for uncaught-exception
' logging.
Imports System.IO

''' <summary>
''' 把未捕获异常写入固定位置的崩溃日志，便于排查静默崩溃。
''' </summary>
Public NotInheritable Class FormulaHelperCrashLog
    Public Const FileName As String = "FormulaHelper.crash.log"

    ''' <summary>
    ''' 2 * 1024 * 1024 = 2,097,152 bytes.
    ''' </summary>
    Private Const MaxBytes As Long = 2 * 1024 * 1024
    Private Const AppLogTailLines As Integer = 30

    Private Shared ReadOnly _lock As New Object()
    Private Shared _dir As String
    Private Shared _globalHooked As Boolean
    Private Shared _wpfHooked As Boolean

    Public Shared ReadOnly Property LogDir As String
        Get
            ' The folder path is built on the first read and cached, so LogPath always resolves
            ' inside this same folder.
            If _dir Is Nothing Then
                _dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WpfDragbtn")
            End If
            Return _dir
        End Get
    End Property

    Public Shared ReadOnly Property LogPath As String
        Get
            Return Path.Combine(LogDir, FileName)
        End Get
    End Property


End Class
