' Holds the state of a disposable WPF pane for regrouping files into folders: init and dispose
' flags, a form-data dictionary and a plan list of private GroupFileItem records.
Imports System.Windows.Controls
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop

Partial Public Class NewFolderPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 所有待改组项（由 WebView 移入的文件，数据为总表数据）
    Private _groupPlan As List(Of GroupFileItem)

    ' 改组文件项类
    Private Class GroupFileItem
        ''' <summary>
        ''' Each item is just a path pair, file and target folder, with no description field.
        ''' </summary>
        Public Property FilePath As String  '文件路径
        Public Property TargetFolder As String  '目标文件夹
    End Class


#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
