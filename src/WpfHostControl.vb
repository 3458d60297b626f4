''' <summary>
''' Hosts a given WPF element inside a Windows Forms control by adding an ElementHost that fills it,
''' and keeps a reference to the element. Its nested comparer treats two objects as equal only when
''' they are the same instance and hashes by identity, so elements whose own Equals would match
''' still stay distinct as keys.
''' </summary>
Public Class WpfHostControl
    ' 辅助类：使用引用比较器来区分逻辑值相等的WPF控件  
    Private Class ReferenceComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceComparer()
        Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return ReferenceEquals(x, y)
        End Function
        Public Shadows Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

    Private _wpfControl As System.Windows.FrameworkElement

    ''' <summary>Hosts a WPF control so that it can sit in a task pane.</summary>
    Public Sub New(wpfControl As System.Windows.FrameworkElement)
        _wpfControl = wpfControl
        Controls.Add(New System.Windows.Forms.Integration.ElementHost With {.Dock = System.Windows.Forms.DockStyle.Fill, .Child = wpfControl})
    End Sub

End Class
