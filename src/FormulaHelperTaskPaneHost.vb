' Wraps a new FormulaHelperPane in a Windows Forms user control, through an ElementHost that fills
' the control, so the WPF pane can sit where Forms controls are expected.
Imports System.Windows.Forms.Integration
Imports Microsoft.Office.Tools

Public Class FormulaHelperTaskPaneHost
    Inherits System.Windows.Forms.UserControl
    Private _elementHost As ElementHost
    Private _formulaPane As FormulaHelperPane ' 复用已有的WPF控件

    Public Sub New()
        _formulaPane = New FormulaHelperPane()
        _elementHost = New ElementHost With {.Dock = System.Windows.Forms.DockStyle.Fill, .Child = _formulaPane}
        Controls.Add(_elementHost)
    End Sub
End Class
