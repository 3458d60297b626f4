'''<summary>
'''SettingsWindow
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class SettingsWindow
    Inherits System.Windows.Window
    
    '''<summary>
    '''ProviderComboBox 控件。
    '''</summary>
    Friend WithEvents ProviderComboBox As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''AddProviderButton 控件。
    '''</summary>
    Friend WithEvents AddProviderButton As System.Windows.Controls.Button
    
    '''<summary>
    '''DeleteProviderButton 控件。
    '''</summary>
    Friend WithEvents DeleteProviderButton As System.Windows.Controls.Button
    
    '''<summary>
    '''BaseUrlTextBox 控件。
    '''</summary>
    Friend WithEvents BaseUrlTextBox As System.Windows.Controls.TextBox
    
    '''<summary>
    '''ApiKeyTextBox 控件。
    '''</summary>
    Friend WithEvents ApiKeyTextBox As HandyControl.Controls.PasswordBox
    
    '''<summary>
    '''ModelComboBox 控件。
    '''</summary>
    Friend WithEvents ModelComboBox As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''BalanceText 控件。
    '''</summary>
    Friend WithEvents BalanceText As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''BalanceStatus 控件。
    '''</summary>
    Friend WithEvents BalanceStatus As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''RefreshBalanceButton 控件。
    '''</summary>
    Friend WithEvents RefreshBalanceButton As System.Windows.Controls.Button
    
End Class
