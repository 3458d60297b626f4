Option Strict On
Option Explicit On


Partial Public Class ChartBrowserWindow
    Inherits Global.HandyControl.Controls.Window
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''CountText 控件。
    '''</summary>
    Friend WithEvents CountText As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''PrevButton 控件。
    '''</summary>
    Friend WithEvents PrevButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''NextButton 控件。
    '''</summary>
    Friend WithEvents NextButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SaveButton 控件。
    '''</summary>
    Friend WithEvents SaveButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SaveAllButton 控件。
    '''</summary>
    Friend WithEvents SaveAllButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''InsertButton 控件。
    '''</summary>
    Friend WithEvents InsertButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''ChartImage 控件。
    '''</summary>
    Friend WithEvents ChartImage As Global.System.Windows.Controls.Image
    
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
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/LanleDor;component/maintemplate/chartbrowserwindow.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\MainTemplate\ChartBrowserWindow.xaml",1)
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
            Me.CountText = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
            Case 2
            Me.PrevButton = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 3
            Me.NextButton = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 4
            Me.SaveButton = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 5
            Me.SaveAllButton = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 6
            Me.InsertButton = CType(target,Global.System.Windows.Controls.Button)
            Return
            Case 7
            Me.ChartImage = CType(target,Global.System.Windows.Controls.Image)
            Return
        End Select
        Me._contentLoaded = true
    End Sub
End Class
