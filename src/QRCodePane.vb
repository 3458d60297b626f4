' Holds the state of a disposable WPF pane for placing QR codes. Besides the flags and form-data
' dictionary, it keeps parameters saved while waiting for a script reply.
Imports System.Windows.Controls
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop

Partial Public Class QRCodePane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

#Region "字段"
    ' 保存JS返回后待处理的参数
    Private _pendingSheetName As String
    ''' <summary>
    ''' All pending values except the sheet name and placement are Integer, so until assigned they
    ''' read as zero, while the two strings read as Nothing.
    ''' </summary>
    Private _pendingStartRow As Integer
    Private _pendingStartCol As Integer
    Private _pendingTemplateWidth As Integer
    Private _pendingRowOffset As Integer
    Private _pendingColOffset As Integer
    Private _pendingQrSize As Integer
    Private _pendingPlacement As String
#End Region

#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
