' Holds the state of a disposable WPF pane for sorting files: init and dispose flags, a form-data
' dictionary and a plan list of SortItem records.
Imports System.Windows.Controls
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop

Partial Public Class FileSortPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 所有待转移项（由 WebView 移入的文件，数据为总表数据）
    Private _sortPlan As List(Of SortItem)

    ' 分拣项类（与 WebView 方案表列名一一对应）
    Public Class SortItem
        Public Property FilePath As String      ' 文件路径（关键数据，不显示）
        ''' <summary>
        ''' TargetFolder is a plain string per item, so items bound for the same folder each repeat
        ''' the folder text.
        ''' </summary>
        Public Property TargetFolder As String  ' 目标文件夹
        Public Property Description As String   ' 备注（选填）
    End Class
#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
