' Stand-in for the VSTO runtime (Microsoft.Office.Tools): not to be had here. It plays the part the
' host gives an add-in: AddInBase receives the host's application, raises Startup and holds the
' add-in's custom task panes, each a Windows Forms control shown under a title.
Namespace Microsoft.Office.Tools
    Public MustInherit Class AddInBase
        Public ReadOnly Property CustomTaskPanes As New CustomTaskPaneCollection()
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>The application object the host handed in.</summary>
        Protected Property HostApplication As Object

        ''' <summary>Called by the host once it has loaded the add-in.</summary>
        Public Sub Load(application As Object)
            HostApplication = application
            Initialize()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Called by the host when it unloads the add-in.</summary>
        Public Sub Unload()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub Initialize()
        End Sub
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
    Public Class RibbonBase
    End Class
End Namespace
