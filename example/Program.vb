' Plays Excel's part: creates the Excel stand-in, hands it to the add-in and runs its startup.
Module Program
    Sub Main()
        Dim app = CreateObject("Excel.Application")
        Console.WriteLine($"Excel stand-in: {app.GetType().FullName}")
        LoadAddIn(app)
    End Sub

    ' Kept apart from Main: ThisAddIn holds a WPF pane, so its type loads only here.
    Private Sub LoadAddIn(app As Object)
        Dim addIn As New WPFTEST.ThisAddIn()
        Console.WriteLine("Loading the add-in into Excel…")
        addIn.Load(app)
        For Each pane In addIn.CustomTaskPanes
            Console.WriteLine($"Task pane: {pane.Title}")
        Next
        For Each button In addIn.Ribbons.SelectMany(Function(r) r.Tabs).SelectMany(Function(t) t.Groups).SelectMany(Function(g) g.Items)
            Console.WriteLine($"Ribbon button: {button.Label}")
        Next
    End Sub
End Module
