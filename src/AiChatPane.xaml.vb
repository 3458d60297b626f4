' The chat pane's theme, shared with the panes that follow it, and its release.
Partial Public Class AiChatPane

    ''' <summary>Raised when the chat theme changes; panes re-read GetCurrentThemeResources.</summary>
    Public Shared Event ChatThemeChanged As EventHandler

    Private Shared _currentThemeResources As Dictionary(Of Object, Object)

    ''' <summary>The current theme's resources by key, Nothing while no theme is set.</summary>
    Public Shared Function GetCurrentThemeResources() As Dictionary(Of Object, Object)
        Return _currentThemeResources
    End Function

    ''' <summary>Releases the pane's page.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewChat?.Dispose()
    End Sub
End Class
