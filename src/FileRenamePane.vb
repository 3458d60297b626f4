' Holds the state of a disposable WPF pane that renames files. It keeps a list of imported change
' records, a separate list of preview rows, and a flag for whether the imported changes are in
' use. FileChangeInfo carries both names without extension plus both full paths. PreviewFileInfo
' carries a sequence number, both names and a single full path.
Imports System.Windows.Controls
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop

Partial Public Class FileRenamePane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "生命周期"

    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ' 文件变更映射表（导入的 Excel 方案数据）
    Private _fileChanges As List(Of FileChangeInfo)

    ' 预览用的文件列表（用于 WebView 展示）
    Private _previewFiles As List(Of PreviewFileInfo)

    ' 是否已加载变更映射数据
    Private _useImportedChanges As Boolean = False

    ' 文件变更信息类（从 Excel 导入的方案）
    Public Class FileChangeInfo
        ''' <summary>
        ''' Names here omit the extension while FullPath and NewFullPath are complete, so the
        ''' extension is present only in the path properties.
        ''' </summary>
        Public Property OldName As String       ' 原文件名（不含扩展名）
        Public Property NewName As String       ' 新文件名（不含扩展名）
        Public Property FullPath As String      ' 原文件完整路径
        Public Property NewFullPath As String   ' 新文件完整路径
    End Class

    ' 预览用文件信息类（用于 JSON 序列化）
    Public Class PreviewFileInfo
        ''' <summary>
        ''' Unlike FileChangeInfo, a preview row has no new full path, only the original one.
        ''' </summary>
        Public Property Sequence As Integer     ' 序号
        Public Property OldName As String       ' 原文件名
        Public Property NewName As String       ' 重命名后文件名
        Public Property FullPath As String      ' 完整路径
    End Class

#End Region

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
