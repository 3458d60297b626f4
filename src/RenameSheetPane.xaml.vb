Imports System.Windows.Controls

Partial Public Class RenameSheetPane
End Class
