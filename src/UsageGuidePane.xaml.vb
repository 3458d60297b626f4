' Holds only an initialization flag for the usage-guide pane.
Public Class UsageGuidePane
    Private _isInitialized As Boolean

End Class
