Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Excel

Namespace WPFTEST
Partial Public Class ImageIOPane
    Inherits System.Windows.Controls.UserControl

End Class
End Namespace
