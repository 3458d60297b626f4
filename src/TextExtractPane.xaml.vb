' Holds the data models and state of a disposable WPF pane for extracting text and JSON.
' JsonTreeNode describes one node of a tree flattened into records, each linked to its parent by
' ParentId and carrying a level, key, value, node type and child flag. JsonTableRow pairs a cell
' address with a dictionary of values. ExtractItem pairs an address with a text value.
Imports System.Text.Json
Imports System.Windows.Controls

Partial Public Class TextExtractPane
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    ' JSON 树节点模型
    Private Class JsonTreeNode
        ''' <summary>
        ''' These JsonProperty attributes give the lower camel-case JSON keys used by
        ''' Newtonsoft.Json. System.Text.Json, imported above, ignores these attributes.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("id")>
        Public Property Id As String

        ''' <summary>
        ''' ParentId refers to another node's Id, which is how the hierarchy is held without nesting
        ''' objects.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("parentId")>
        Public Property ParentId As String

        <Newtonsoft.Json.JsonProperty("address")>
        Public Property Address As String

        <Newtonsoft.Json.JsonProperty("level")>
        Public Property Level As Integer

        <Newtonsoft.Json.JsonProperty("key")>
        Public Property Key As String

        <Newtonsoft.Json.JsonProperty("value")>
        Public Property Value As String

        <Newtonsoft.Json.JsonProperty("nodeType")>
        Public Property NodeType As String

        <Newtonsoft.Json.JsonProperty("hasChildren")>
        Public Property HasChildren As Boolean
    End Class

    ' 表格行数据模型
    Private Class JsonTableRow
        Public Property Address As String
        ''' <summary>
        ''' Each row carries its own string-to-string dictionary, so rows need not share the same
        ''' set of keys.
        ''' </summary>
        Public Property Values As Dictionary(Of String, String)
    End Class

    ' 提取项数据模型
    Private Class ExtractItem
        Public Property Address As String
        Public Property Text As String
    End Class

    ' ====== 窗体生命周期 ======
    Private _disposed As Boolean = False
    Private _isInit As Boolean = False

    ' 窗体数据（打开时从控件取出，关闭时回写）
    Private _formData As Dictionary(Of String, Object)

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
    End Sub
End Class
