Option Strict On
Option Explicit On


Partial Public Class KoutuBrowser
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''BtnBack 控件。
    '''</summary>
    Friend WithEvents BtnBack As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnForward 控件。
    '''</summary>
    Friend WithEvents BtnForward As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnRefresh 控件。
    '''</summary>
    Friend WithEvents BtnRefresh As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BtnHome 控件。
    '''</summary>
    Friend WithEvents BtnHome As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''WebViewKoutu 控件。
    '''</summary>
    Friend WithEvents WebViewKoutu As Global.Microsoft.Web.WebView2.Wpf.WebView2
    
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
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/LanleDor;component/maintemplate/koutubrowser.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\MainTemplate\KoutuBrowser.xaml",1)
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
            Me.BtnBack = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 2
            Me.BtnForward = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 3
            Me.BtnRefresh = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 4
            Me.BtnHome = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 5
            Me.WebViewKoutu = CType(target,Global.Microsoft.Web.WebView2.Wpf.WebView2)
            Return
        End Select
        Me._contentLoaded = true
    End Sub
End Class
