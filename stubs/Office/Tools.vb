' Stand-in for the VSTO runtime (Microsoft.Office.Tools): not to be had here. It plays the part the
' host gives an add-in: AddInBase receives the host's application, raises Startup, then keeps the
' ribbons the add-in hands over, and holds the add-in's custom task panes, each a Windows Forms
' control shown under a title.
Namespace Microsoft.Office.Tools
    Public MustInherit Class AddInBase
        Public ReadOnly Property CustomTaskPanes As New CustomTaskPaneCollection()
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>The application object the host handed in.</summary>
        Protected Property HostApplication As Object

        ''' <summary>The ribbons the add-in handed over when it loaded.</summary>
        Public Property Ribbons As Ribbon.RibbonBase() = {}

        ''' <summary>Called by the host once it has loaded the add-in.</summary>
        Public Sub Load(application As Object)
            HostApplication = application
            Initialize()
            RaiseEvent Startup(Me, EventArgs.Empty)
            Ribbons = CreateRibbonObjects()
        End Sub

        ''' <summary>Called by the host when it unloads the add-in.</summary>
        Public Sub Unload()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Function CreateRibbonObjects() As Ribbon.RibbonBase()
            Return {}
        End Function
    End Class

    Public Class CustomTaskPane
        Public Property Control As System.Windows.Forms.UserControl
        Public Property Title As String
        Public Property Visible As Boolean
    End Class

    Public Class CustomTaskPaneCollection
        Inherits List(Of CustomTaskPane)
        Public Overloads Function Add(control As System.Windows.Forms.UserControl, title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane With {.Control = control, .Title = title}
            MyBase.Add(pane)
            Return pane
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Excel
    Public Class Worksheet
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    ''' <summary>A ribbon: tabs, each holding groups of buttons.</summary>
    Public Class RibbonBase
        Public ReadOnly Property Tabs As New List(Of RibbonTab)
    End Class

    Public Class RibbonTab
        Public Property Label As String
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Public Property Label As String
        Public ReadOnly Property Items As New List(Of RibbonButton)
    End Class

    Public Class RibbonButton
        Public Property Label As String
        Public Event Click As EventHandler(Of RibbonControlEventArgs)

        ''' <summary>What the host does when the user presses the button.</summary>
        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs())
        End Sub
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class
End Namespace
