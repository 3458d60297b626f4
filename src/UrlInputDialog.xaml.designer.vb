'''<summary>
'''UrlInputDialog
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class UrlInputDialog
    Inherits System.Windows.Window
    
    '''<summary>
    '''_txtName 控件。
    '''</summary>
    Friend WithEvents _txtName As System.Windows.Controls.TextBox
    
    '''<summary>
    '''_txtInput 控件。
    '''</summary>
    Friend WithEvents _txtInput As System.Windows.Controls.TextBox
    
    '''<summary>
    '''_btnConfirm 控件。
    '''</summary>
    Friend WithEvents _btnConfirm As System.Windows.Controls.Button
    
End Class
