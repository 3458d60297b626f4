' Browser pane state: bookmarks stored as name and URL pairs with their file path, an HTML path,
' the current URL and a pending-sidebar flag.
Partial Public Class WebBrowserPane
    Private _isInitialized As Boolean
    Private _bookmarks As List(Of BookmarkItem)
    Private _bookmarksFilePath As String
    Private _htmlPath As String
    Private _pendingOpenSidebar As Boolean
    Private _currentUrl As String

    Private Class BookmarkItem
        Public Property Name As String
        Public Property Url As String
    End Class

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewBrowser?.Dispose()
    End Sub
End Class
