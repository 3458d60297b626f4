Partial Public Class UserControl2
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents aiChatButton As Global.System.Windows.Controls.Button
    Friend WithEvents codeBoxButton As Global.System.Windows.Controls.Button
    Friend WithEvents webPageComboBox As Global.HandyControl.Controls.ComboBox
    Friend WithEvents windowsFormsHost As Global.System.Windows.Forms.Integration.WindowsFormsHost
    Friend WithEvents codeBoxList As Global.System.Windows.Controls.ListBox


End Class
