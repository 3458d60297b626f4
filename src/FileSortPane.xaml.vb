Partial Public Class FileSortPane
End Class
