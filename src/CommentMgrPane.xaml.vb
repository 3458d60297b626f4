Imports System.Windows.Controls
Partial Public Class CommentMgrPane
End Class
