' Declares a handler that keeps an Excel service and raises ToolExecuted, and the event data it
' passes: the tool's name, its result text and whether it succeeded.
Imports Microsoft.Office.Tools.Ribbon
Imports HandyControl
Imports System.Runtime.CompilerServices
Imports System.Text.Json

Public Class ToolCallHandler
    Private ReadOnly _excelService As ExcelService
    Public Event ToolExecuted As EventHandler(Of ToolExecutionEventArgs)
End Class

Public Class ToolExecutionEventArgs
    Inherits EventArgs
    Public Property ToolName As String
    Public Property Result As String
    Public Property Success As Boolean
End Class
