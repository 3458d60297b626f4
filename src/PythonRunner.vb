' Wraps running a Python interpreter whose path is fixed at construction. Nested types describe
' the outcome of interpreter detection and of a run: exit code, both output streams, a result file
' and image files. Two public marker strings are shared as constants.
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Python 命令行执行封装类 (支持输出表格 + 图片)
''' </summary>
Public Class PythonRunner
    Implements IDisposable
    Private _pythonPath As String

    ''' <summary>Forgets the interpreter; the runner is not used again afterwards.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _pythonPath = Nothing
    End Sub

    Public Sub New(pythonExePath As String)
        _pythonPath = pythonExePath
    End Sub

    Public ReadOnly Property PythonPath As String
        Get
            Return _pythonPath
        End Get
    End Property

    Public Class DetectResult
        Public Property Found As Boolean
        Public Property Path As String
        Public Property Version As String
    End Class

    Public Class ExecResult
        Public Property Success As Boolean
        Public Property StdOut As String
        Public Property StdErr As String
        Public Property ExitCode As Integer
        Public Property OutputFile As String
        Public Property ImageFiles As List(Of String)
        ''' <summary>
        ''' Standard output comes before standard error, each followed by a newline, and empty
        ''' streams are skipped: StdOut "ok" with StdErr "" gives "ok" plus one newline.
        ''' </summary>
        Public ReadOnly Property CombinedOutput As String
            Get
                Dim sb As New StringBuilder
                If Not String.IsNullOrEmpty(StdOut) Then sb.AppendLine(StdOut)
                If Not String.IsNullOrEmpty(StdErr) Then sb.AppendLine(StdErr)
                Return sb.ToString()
            End Get
        End Property
    End Class


    Public Class ResultRow
        Public Property Values As List(Of Object)
    End Class

    ' 常量
    Public Const RESULT_MARKER As String = "###PYTHON_RESULT_FILE###"
    Public Const IMAGE_MARKER As String = "###PYTHON_IMAGE_FILE###"
End Class
