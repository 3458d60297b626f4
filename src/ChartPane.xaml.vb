' Inserts an image file into the active sheet at the active cell, shrinking it to fit within 800
' by 600 while keeping its aspect ratio. Excel is reached through late-bound Object calls.
Imports System.IO

Partial Public Class ChartPane
    Implements IDisposable
    Private _isInitialized As Boolean
    Private _currentData As String
    Private _chartsDir As String

    Public Sub InsertImageFile(filePath As String)
        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return

        Dim addIn = Globals.ThisAddIn
        Dim app As Object = addIn.Application
        Dim sheet As Object = app.ActiveSheet

        Dim left As Double = CDbl(app.ActiveCell.Left)
        Dim top As Double = CDbl(app.ActiveCell.Top)

        Dim pic As Object = sheet.Pictures.Insert(filePath)
        pic.Left = left
        pic.Top = top

        Dim maxWidth As Double = 800
        Dim maxHeight As Double = 600
        Dim scaleW = maxWidth / pic.Width
        Dim scaleH = maxHeight / pic.Height
        ' Example: a 1600x900 picture gives 0.5 and about 0.67, so it becomes 800x450. Capping at
        ' 1 means smaller images are never enlarged. Both targets are taken before either is set,
        ' since with the aspect ratio locked setting the width already scales the height.
        Dim scale = Math.Min(1, Math.Min(scaleW, scaleH))
        Dim newWidth As Double = pic.Width * scale
        Dim newHeight As Double = pic.Height * scale
        pic.Width = newWidth
        pic.Height = newHeight
    End Sub

    ''' <summary>Releases the pane's resources once; later calls do nothing.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebViewChart?.Dispose()
    End Sub
End Class
