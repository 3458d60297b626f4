Public Class WpfHostControl
    ' 辅助类：使用引用比较器来区分逻辑值相等的WPF控件  
    Private Class ReferenceComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceComparer()
    End Class

    Private _wpfControl As System.Windows.FrameworkElement

End Class
