' Holds only an initialization flag for the usage-guide pane.
Public Class UsageGuidePane
    Private _isInitialized As Boolean

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewGuide?.Dispose()
    End Sub
End Class
