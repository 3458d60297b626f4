' Holds the state of a WPF user control that implements IDisposable and hosts a WebView2 declared
' WithEvents, so its events can be handled by Handles clauses. The state is a list of scanned
' picture records, a list of temporary file paths, and maps keyed by integer or string. Those maps
' tie custom names and Excel ranges to cells, rows or match-column values. Each ImageInfo record
' bundles a live Excel Shape with its name, index, size, position, anchoring row, column and
' address, and a DataUrl string.
Imports System.Windows.Controls
Imports VBIDE = Microsoft.Vbe.Interop
Imports System.Net.Http
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports stdole
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Excel

Partial Public Class ImageIOPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "字段与构造"

    ''' <summary>
    ''' Both flags start False and are the only fields given initial values; the lists and
    ''' dictionaries stay Nothing until assigned.
    ''' </summary>
    Private _isInitialized As Boolean = False
    Private _disposed As Boolean = False
    Private _imagesDir As String
    Private _scanResults As List(Of ImageInfo)
    Private _tempFiles As List(Of String)

    ' 导出图片自定义命名（单元格位置 → 自定义名称，不含扩展名）
    Private _exportCustomNames As Dictionary(Of Integer, String)

    ' 匹配列相关
    Private _matchColumnAddress As String
    ''' <summary>
    ''' Values are live Excel COM Range objects, so this map holds references into the open workbook
    ''' rather than copied cell text.
    ''' </summary>
    Private _matchColumnValues As Dictionary(Of String, Microsoft.Office.Interop.Excel.Range)

    Private _exportNameColumn As Dictionary(Of Integer, String) ' 行索引 -> 自定义名称
    Private _exportNameColumnAddress As String ' 导出命名列的地址

    Private WithEvents _webView As Microsoft.Web.WebView2.Wpf.WebView2

#End Region

    ' 图片信息类
    Private Class ImageInfo
        Public Property Name As String
        Public Property Index As Integer
        Public Property Width As Double
        Public Property Height As Double
        Public Property DataUrl As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property CellAddress As String
        Public Property Top As Double
        Public Property Left As Double
        ''' <summary>
        ''' Shape is a COM reference into the sheet, unlike the plain size, position and address
        ''' values above it.
        ''' </summary>
        Public Property Shape As Microsoft.Office.Interop.Excel.Shape
    End Class

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        _webView?.Dispose()
    End Sub
End Class
