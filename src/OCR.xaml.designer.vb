'''<summary>
'''OCR
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class OCR
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''OfficialSiteButton 控件。
    '''</summary>
    Friend WithEvents OfficialSiteButton As System.Windows.Controls.Button
    
    '''<summary>
    '''TokenPasswordBox 控件。
    '''</summary>
    Friend WithEvents TokenPasswordBox As HandyControl.Controls.PasswordBox
    
    '''<summary>
    '''ModelComboBox 控件。
    '''</summary>
    Friend WithEvents ModelComboBox As HandyControl.Controls.ComboBox
    
    '''<summary>
    '''OutputFormatComboBox 控件。
    '''</summary>
    Friend WithEvents OutputFormatComboBox As HandyControl.Controls.ComboBox
    
    '''<summary>
    '''FilePathTextBox 控件。
    '''</summary>
    Friend WithEvents FilePathTextBox As HandyControl.Controls.TextBox
    
    '''<summary>
    '''BrowseFileButton 控件。
    '''</summary>
    Friend WithEvents BrowseFileButton As System.Windows.Controls.Button
    
    '''<summary>
    '''PasteClipboardButton 控件。
    '''</summary>
    Friend WithEvents PasteClipboardButton As System.Windows.Controls.Button
    
    '''<summary>
    '''StartButton 控件。
    '''</summary>
    Friend WithEvents StartButton As System.Windows.Controls.Button
    
    '''<summary>
    '''LogTextBox 控件。
    '''</summary>
    Friend WithEvents LogTextBox As HandyControl.Controls.TextBox
    
    '''<summary>
    '''StatusTextBlock 控件。
    '''</summary>
    Friend WithEvents StatusTextBlock As System.Windows.Controls.TextBlock
    
End Class
