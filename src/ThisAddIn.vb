' The class Excel loads. The host hands in its application and raises Startup; startup creates the
' task panes that the add-in has hosts for: the chart pane and the formula helper. The host then
' asks for the ribbon, whose buttons open the other windows and panes.
Imports Excel = Microsoft.Office.Interop.Excel

Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    ''' <summary>The Excel application the host handed in.</summary>
    Friend Application As Excel.Application

    ''' <summary>The chart pane that pictures are inserted through.</summary>
    Public Property ActiveTaskPane As ChartPane

    Protected Overrides Sub Initialize()
        Application = CType(HostApplication, Excel.Application)
        Globals.ThisAddIn = Me
    End Sub

    Private Sub ThisAddIn_Startup(sender As Object, e As EventArgs) Handles Me.Startup
        ActiveTaskPane = New ChartPane()
        CustomTaskPanes.Add(New WpfHostControl(ActiveTaskPane), "图表")
        CustomTaskPanes.Add(New FormulaHelperTaskPaneHost(), "公式助手")
    End Sub

    Protected Overrides Function CreateRibbonObjects() As Microsoft.Office.Tools.Ribbon.RibbonBase()
        Return {New AddInRibbon()}
    End Function
End Class

Friend Module Globals
    Friend ThisAddIn As ThisAddIn
End Module
