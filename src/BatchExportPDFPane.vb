' Holds the state of a disposable WPF pane for exporting sheets. The state is init and dispose
' flags, a form-data dictionary, a list of sheet entries and the workbook last observed.
Imports System.Text.Json
Imports System.Windows.Controls
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop

Partial Public Class BatchExportPDFPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 工作表列表（由面板维护，WebView 通过 CallCSharpHost.GetFormData 读取）
    Private _sheetItems As List(Of SheetItem)

    ''' <summary>
    ''' SheetItem holds only a name and a Boolean, so the sheet list keeps no Excel COM objects.
    ''' </summary>
    Public Class SheetItem
        Public Property Name As String
        Public Property IsSelected As Boolean
    End Class
    ' 用于检测活动工作簿切换的记录
    Private _observedWorkbook As Excel.Workbook

#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
