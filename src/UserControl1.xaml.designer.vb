Partial Public Class UserControl1
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LoadingOverlay As Global.System.Windows.Controls.Grid
    Friend WithEvents LoadingLogoText As Global.System.Windows.Controls.TextBlock
    Friend WithEvents LoadingText As Global.System.Windows.Controls.TextBlock
    Friend WithEvents LoadingProgressBar As Global.System.Windows.Controls.ProgressBar
    Friend WithEvents StatusDot As Global.System.Windows.Shapes.Ellipse
    Friend WithEvents StatusText As Global.System.Windows.Controls.TextBlock
    Friend WithEvents HistoryButton As Global.System.Windows.Controls.Button
    Friend WithEvents ClearChatButton As Global.System.Windows.Controls.Button
    Friend WithEvents PythonHelperButton As Global.System.Windows.Controls.Button
    Friend WithEvents SettingsButton As Global.System.Windows.Controls.Button
    Friend WithEvents HistoryPanel As Global.System.Windows.Controls.Border
    Friend WithEvents CloseHistoryButton As Global.System.Windows.Controls.Button
    Friend WithEvents HistoryListPanel As Global.System.Windows.Controls.StackPanel
    Friend WithEvents MessageScrollViewer As Global.System.Windows.Controls.ScrollViewer
    Friend WithEvents MessagePanel As Global.System.Windows.Controls.StackPanel
    Friend WithEvents ProgressPanel As Global.System.Windows.Controls.Grid
    Friend WithEvents ProgressTitleText As Global.System.Windows.Controls.TextBlock
    Friend WithEvents GlobalProgressBar As Global.System.Windows.Controls.ProgressBar
    Friend WithEvents CancelProgressButton As Global.System.Windows.Controls.Button
    Friend WithEvents InputSplitter As Global.System.Windows.Controls.GridSplitter
    Friend WithEvents SkillBarBorder As Global.System.Windows.Controls.Border
    Friend WithEvents SkillTagsPanel As Global.System.Windows.Controls.WrapPanel
    Friend WithEvents AddSkillButton As Global.System.Windows.Controls.Button
    Friend WithEvents InputTextBox As Global.System.Windows.Controls.TextBox
    Friend WithEvents VoiceButton As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents RecordingPulse As Global.System.Windows.Shapes.Ellipse
    Friend WithEvents SendButton As Global.System.Windows.Controls.Button


End Class
