' Shows a fixed site in a WebView2 control. The first Loaded event navigates to it. Later Loaded
' events only make the view visible again, so the page isn't reloaded when the pane is shown
' again.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core

Public Class AiOfficialSitePane

    Private Const SiteUrl As String = "https://officialsite.example/"

    Private _isInitialized As Boolean = False
    Private _showingFallback As Boolean = False

    Private Sub AiOfficialSitePane_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If _isInitialized Then
            WebViewSite.Visibility = Visibility.Visible
            Return
        End If
        InitializeSite()
    End Sub

    Private Sub InitializeSite()
        ' Clears the fallback state so a fresh start always shows the live site.
        _showingFallback = False
        WebViewSite.Visibility = Visibility.Visible
        WebViewSite.Source = New Uri(SiteUrl)
        _isInitialized = True
    End Sub

End Class
