' Result shapes for workbook operations: a sheet's cells as rows of strings with counts or an
' error text, a success flag with a message, and a formula check's outcome.
Public Class SheetData
    Public Property SheetName As String
    Public Property Data As List(Of List(Of String))
    Public Property RowCount As Integer
    Public Property ColumnCount As Integer
    Public Property [Error] As String
End Class

Public Class OperationResult
    Public Property Success As Boolean
    Public Property Message As String
End Class

Public Class FormulaCheckResult
    Public Property Ok As Boolean
    Public Property Verified As Boolean
    Public Property ErrorValue As String
    Public Property DisplayValue As String
    Public Property IsFormula As Boolean
    Public Property Message As String
End Class
