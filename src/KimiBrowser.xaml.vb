' Hosts the WebViewKimi WebView2 and declares fields for initialization state, a selected image,
' cancellation, a provider id and a model.
Imports Microsoft.Web.WebView2.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Public Class KimiBrowser
    Inherits System.Windows.Controls.UserControl

    Private _isInitialized As Boolean
    Private _selectedImageDataUrl As String
    Private _selectedImageName As String
    Private _cancellationTokenSource As System.Threading.CancellationTokenSource

    Private _providerId As String
    Private _model As String

End Class
