' Holds the state of an OCR panel that sends jobs to a fixed cloud job endpoint: an HTTP client, a
' cancellation source for a running job, temporary and save paths, and the last saved token. The
' nested types hold a result (text, raw JSON, table HTML) and one table cell with its spans.
Imports System.Net.Http
Imports System.Threading

Partial Public Class OCR
    Private _httpClient As HttpClient
    Private _cancellationTokenSource As CancellationTokenSource
    Private _tempFilePath As String
    Private Const JOB_URL As String = "https://paddleocr.aistudio-app.com/api/v2/ocr/jobs"
    Private _saveResultPath As String
    Private _lastSavedToken As String

    Private Class OcrResult
        Public Property Text As String
        Public Property RawJson As String
        Public Property TableHtmlList As List(Of String)
    End Class

    Private Class RawCell
        Public Text As String
        Public ColSpan As Integer
        Public RowSpan As Integer
    End Class
End Class
