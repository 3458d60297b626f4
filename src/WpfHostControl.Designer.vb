<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class WpfHostControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary> 
    ''' 必需的设计器变量。
    ''' </summary>
    Private components As System.ComponentModel.IContainer

End Class
