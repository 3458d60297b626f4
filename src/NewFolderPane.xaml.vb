Partial Public Class NewFolderPane
End Class
