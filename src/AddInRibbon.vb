' The add-in's ribbon: one tab whose group holds a button for each window and pane. Windows open on
' every click; a pane is created on its first click and made visible, and later clicks toggle it.
Imports System.Windows
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon

Public Class AddInRibbon
    Inherits RibbonBase

    Public Sub New()
        Dim group As New RibbonGroup With {.Label = "工具"}
        AddButton(group, "登录", Sub() Call New UserAuthWindow().Show())
        ' The settings window opens on the stored active provider.
        AddButton(group, "API 设置", Sub() Call New SettingsWindow With {
                      .ProviderId = SettingsStore.GetActiveProvider(ConfigManager.Load(ConfigManager.DefaultConfigPath))?.Id}.ShowDialog())
        AddButton(group, "图表浏览", AddressOf OpenChartBrowser)
        AddPaneButton(group, "文件预览", Function() New FilePreviewPane())
        AddPaneButton(group, "流程图", Function()
                                        Dim editor As New DiagramEditorControl()
                                        ' Must run before the WebView2 core is created.
                                        editor.Initialize()
                                        Return editor
                                    End Function)
        AddPaneButton(group, "抠图", Function() New KoutuBrowser())
        AddPaneButton(group, "AI 官网", Function() New AiOfficialSitePane())
        Dim tab As New RibbonTab With {.Label = "AI 助手"}
        tab.Groups.Add(group)
        Tabs.Add(tab)
    End Sub

    Private Sub AddButton(group As RibbonGroup, label As String, onClick As Action)
        Dim button As New RibbonButton With {.Label = label}
        AddHandler button.Click, Sub(sender, e) onClick()
        group.Items.Add(button)
    End Sub

    ''' <summary>
    ''' The pane is hosted in a task pane titled with the button's label.
    ''' </summary>
    Private Sub AddPaneButton(group As RibbonGroup, label As String, createPane As Func(Of FrameworkElement))
        Dim pane As CustomTaskPane = Nothing
        AddButton(group, label, Sub()
                                    If pane Is Nothing Then
                                        pane = Globals.ThisAddIn.CustomTaskPanes.Add(New WpfHostControl(createPane()), label)
                                        pane.Visible = True
                                    Else
                                        pane.Visible = Not pane.Visible
                                    End If
                                End Sub)
    End Sub

    ''' <summary>
    ''' Cancelling the file dialog opens nothing.
    ''' </summary>
    Private Sub OpenChartBrowser()
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
            .Title = "选择图表图片",
            .Multiselect = True,
            .Filter = "图片文件 (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
        }
        If dlg.ShowDialog() = True Then
            Call New ChartBrowserWindow(dlg.FileNames.ToList()).ShowDialog()
        End If
    End Sub
End Class
