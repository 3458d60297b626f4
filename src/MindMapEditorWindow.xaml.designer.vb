Option Strict On
Option Explicit On


Partial Public Class MindMapEditorWindow
    Inherits Global.HandyControl.Controls.Window
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''BtnNew 控件。
    '''</summary>
    Friend WithEvents BtnNew As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnOpen 控件。
    '''</summary>
    Friend WithEvents BtnOpen As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnSave 控件。
    '''</summary>
    Friend WithEvents BtnSave As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnExportJson 控件。
    '''</summary>
    Friend WithEvents BtnExportJson As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnExportPng 控件。
    '''</summary>
    Friend WithEvents BtnExportPng As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnExportToSheet 控件。
    '''</summary>
    Friend WithEvents BtnExportToSheet As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''ThemeComboBox 控件。
    '''</summary>
    Friend WithEvents ThemeComboBox As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''BtnAddChild 控件。
    '''</summary>
    Friend WithEvents BtnAddChild As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnAddSibling 控件。
    '''</summary>
    Friend WithEvents BtnAddSibling As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnRemoveNode 控件。
    '''</summary>
    Friend WithEvents BtnRemoveNode As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnGetData 控件。
    '''</summary>
    Friend WithEvents BtnGetData As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''WebViewMindMap 控件。
    '''</summary>
    Friend WithEvents WebViewMindMap As Global.Microsoft.Web.WebView2.Wpf.WebView2
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/LanleDor;component/maintemplate/mindmapeditorwindow.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\MainTemplate\MindMapEditorWindow.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1021:AvoidOutParameters"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        Select Case connectionId
            Case 1
            Me.BtnNew = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 2
            Me.BtnOpen = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 3
            Me.BtnSave = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 4
            Me.BtnExportJson = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 5
            Me.BtnExportPng = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 6
            Me.BtnExportToSheet = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 7
            Me.ThemeComboBox = CType(target,Global.System.Windows.Controls.ComboBox)
            Return
            Case 8
            Me.BtnAddChild = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 9
            Me.BtnAddSibling = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 10
            Me.BtnRemoveNode = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 11
            Me.BtnGetData = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 12
            Me.WebViewMindMap = CType(target,Global.Microsoft.Web.WebView2.Wpf.WebView2)
            Return
        End Select
        Me._contentLoaded = true
    End Sub
End Class
