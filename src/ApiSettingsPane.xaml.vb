' User control that hosts the WebViewSettings WebView2 and creates an HttpClient in its
' constructor, disposed with the pane. The Loaded and Unloaded handlers do no work. ProbeResult
' holds the result of an availability check: a success flag, the status code, a message, detail
' text and a model count.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports Microsoft.Web.WebView2.Core

Public Class ApiSettingsPane
    Implements IDisposable

    Private _initialized As Boolean
    Private ReadOnly _httpClient As HttpClient

    Public Sub New()
        InitializeComponent()
        _httpClient = New HttpClient
    End Sub

    Private Sub ApiSettingsPane_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub ApiSettingsPane_Unloaded(sender As Object, e As RoutedEventArgs)
    End Sub

#Region "IDisposable"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposes the HttpClient once; later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then _httpClient.Dispose()
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Availability probe"
    Private Class ProbeResult
        Public Property Ok As Boolean
        Public Property StatusCode As Integer
        Public Property Message As String
        Public Property Detail As String
        Public Property ModelCount As Integer
    End Class


#End Region


End Class
