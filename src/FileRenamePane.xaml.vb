Partial Public Class FileRenamePane
End Class
