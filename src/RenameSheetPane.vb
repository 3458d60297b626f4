' Holds the state of a disposable WPF pane for renaming sheets: init and dispose flags, a
' form-data dictionary and a list of sheet entries.
Imports System.Text.Json
Imports System.Windows.Controls

Partial Public Class RenameSheetPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable


#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False


    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 工作表列表（由面板维护，WebView 通过 CallCSharpHost.GetFormData 读取）
    Private _sheetItems As List(Of SheetItem)

    ' 工作表项类（由 Workbook.Sheets 转换而来，不含 VBA 对象）
    Public Class SheetItem
        ''' <summary>
        ''' Only a name and a selection flag are kept per sheet.
        ''' </summary>
        Public Property Name As String
        Public Property IsSelected As Boolean
    End Class
#End Region


    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
