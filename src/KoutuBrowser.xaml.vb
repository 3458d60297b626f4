' Shows a fixed background-removal web page in a WebView2 control, with Back, Forward, Refresh and
' Home buttons. Loading the control and pressing Home both navigate to HomeUrl by setting Source.
' The other buttons act only once the browser core is ready.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core

Public Class KoutuBrowser
    Private Const HomeUrl As String = "https://www.koukoutu.com/removebgtool/all"

    ''' <summary>
    ''' Loaded can fire again each time the control is re-added to the visual tree, and each time it
    ''' sends the view back to HomeUrl.
    ''' </summary>
    Private Sub KoutuBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        WebViewKoutu.Source = New Uri(HomeUrl)
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs) Handles BtnBack.Click
        ' Navigation calls need an initialized CoreWebView2, so clicks made before the first page
        ' starts loading are ignored.
        If WebViewKoutu.CoreWebView2 IsNot Nothing AndAlso WebViewKoutu.CanGoBack Then
            WebViewKoutu.GoBack()
        End If
    End Sub

    Private Sub BtnForward_Click(sender As Object, e As RoutedEventArgs) Handles BtnForward.Click
        If WebViewKoutu.CoreWebView2 IsNot Nothing AndAlso WebViewKoutu.CanGoForward Then
            WebViewKoutu.GoForward()
        End If
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefresh.Click
        If WebViewKoutu.CoreWebView2 IsNot Nothing Then
            WebViewKoutu.Reload()
        End If
    End Sub

    Private Sub BtnHome_Click(sender As Object, e As RoutedEventArgs) Handles BtnHome.Click
        ' Assigning Source needs no guard, because WebView2 starts its own initialization when
        ' Source is set.
        WebViewKoutu.Source = New Uri(HomeUrl)
    End Sub
End Class
