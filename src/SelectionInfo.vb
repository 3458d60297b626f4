' Holds a snapshot of the Excel selection: sheet, address, size and a CSV preview of the leading
' rows.
Imports System.Management

Public Class SelectionInfo
    Public Property SheetName As String      ' 工作表名
    Public Property RangeAddress As String      ' "A1:D10"
    Public Property RowCount As Integer      ' 行数 (背景AI有用)
    Public Property ColumnCount As Integer   ' 列数 (背景AI有用)
    Public Property DataPreview As String    ' CSV格式前N行 (三个模块都需要)
End Class
