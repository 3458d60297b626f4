' Holds the state of a disposable WPF pane for cell comments. The state is init and dispose flags,
' a form-data dictionary, a list of picture paths, a source range address kept as a string, and a
' CommentInfo type pairing a location with text.
Imports System.Windows.Controls
Imports Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json

Partial Public Class CommentMgrPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 图片路径列表
    Private _imagePaths As List(Of String)

    ' 源数据区域地址
    Private _sourceRangeSpec As String

    ' 批注数据类
    Public Class CommentInfo
        Public Property Location As String
        Public Property Text As String
    End Class
#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
