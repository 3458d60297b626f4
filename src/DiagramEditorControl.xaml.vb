' Embeds a web diagram editor in WebView2 with a fixed home page. Initialize must run before the
' WebView2 core is created, so that the completion handler is attached; that handler loads the
' home page and subscribes to navigation completion. EnsureReadyAsync creates the core once and
' loads the home page again whenever nothing, or about:blank, is showing.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32

Partial Public Class DiagramEditorControl

    Private Const HomeUrl As String = "https://app.diagrams.net/"

    Private _isInitialized As Boolean = False

    Public Sub Initialize()
        '初始化WebView2
        AddHandler WebViewDiagram.CoreWebView2InitializationCompleted, AddressOf WebViewDiagram_CoreWebView2InitializationCompleted
    End Sub

    ''' <summary>
    ''' 确保WebView2已完全初始化并已加载首页。按钮的Click回调应调用此方法。
    ''' </summary>
    Private Async Function EnsureReadyAsync() As Task
        If Not _isInitialized Then
            Await WebViewDiagram.EnsureCoreWebView2Async()
            ' The flag is set only after the await succeeds, so if creation throws, the next call
            ' tries again.
            _isInitialized = True
        End If
        ' CoreWebView2未创建或处于about:blank/未加载状态时加载首页
        If WebViewDiagram.Source Is Nothing OrElse WebViewDiagram.Source.ToString = "about:blank" Then
            WebViewDiagram.Source = New Uri(HomeUrl)
        End If
    End Function

    Private Sub WebViewDiagram_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
        If WebViewDiagram.CoreWebView2 Is Nothing Then
            Debug.WriteLine($"CoreWebView2 初始化失败: {e.InitializationException}")
            Exit Sub
        End If

        WebViewDiagram.Source = New Uri(HomeUrl)
        If Not e.IsSuccess Then
            Debug.WriteLine($"CoreWebView2 初始化失败: {e.InitializationException}")
        End If
        AddHandler WebViewDiagram.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted
    End Sub

    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If Not e.IsSuccess Then
            Debug.WriteLine($"页面加载失败: {e.WebErrorStatus}")
        End If
    End Sub


End Class
