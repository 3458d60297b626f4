' Modal viewer for a list of chart image files, one image at a time, with a position counter.
' Every move goes through LoadImage, which clamps the index, stores it in _currentIndex and
' updates the image, counter and Prev/Next buttons. Save and Insert act on the file at
' _currentIndex. Save All copies every existing file into a folder the user picks.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class ChartBrowserWindow
    ''' <summary>
    ''' Paths of the images, in the order they are shown; the caller owns the list and it is not
    ''' copied.
    ''' </summary>
    Private _imageFiles As List(Of String)
    Private _currentIndex As Integer

    ''' <summary>
    ''' InitializeComponent must run first, because LoadImage writes to ChartImage, CountText and
    ''' the buttons. An out-of-range startIndex is clamped, so 7 with three files opens on the
    ''' third.
    ''' </summary>
    Public Sub New(imageFiles As List(Of String), Optional startIndex As Integer = 0)
        InitializeComponent()
        _imageFiles = imageFiles
        _currentIndex = startIndex
        LoadImage(_currentIndex)
    End Sub

    Private Sub LoadImage(index As Integer)
        ' With a null or empty list, nothing is shown and the controls keep their markup defaults.
        If _imageFiles Is Nothing OrElse _imageFiles.Count = 0 Then Return
        If index < 0 Then index = 0
        ' Example: with 3 files, index 5 becomes 2, the counter reads "3 / 3" and Next is
        ' disabled.
        If index >= _imageFiles.Count Then index = _imageFiles.Count - 1
        _currentIndex = index

        Dim imagePath = _imageFiles(index)
        ' If the file is missing, the previous image stays on screen, but the counter and buttons
        ' still move to the new index.
        If File.Exists(imagePath) Then
            Dim bmp = New BitmapImage()
            bmp.BeginInit()
            ' OnLoad reads the whole file at EndInit and releases it, so the source file can later
            ' be copied or replaced.
            bmp.CacheOption = BitmapCacheOption.OnLoad
            ' New Uri needs an absolute path here; a relative path throws.
            bmp.UriSource = New Uri(imagePath)
            bmp.EndInit()
            ChartImage.Source = bmp
        End If

        CountText.Text = $"{_currentIndex + 1} / {_imageFiles.Count}"
        PrevButton.IsEnabled = _currentIndex > 0
        NextButton.IsEnabled = _currentIndex < _imageFiles.Count - 1
    End Sub

    Private Sub PrevButton_Click(sender As Object, e As RoutedEventArgs) Handles PrevButton.Click
        LoadImage(_currentIndex - 1)
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        LoadImage(_currentIndex + 1)
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        If _imageFiles Is Nothing OrElse _currentIndex >= _imageFiles.Count Then Return
        Dim imagePath = _imageFiles(_currentIndex)
        If Not File.Exists(imagePath) Then Return
        Dim dlg = New Microsoft.Win32.SaveFileDialog()
        dlg.Title = "保存当前图片"
        dlg.Filter = "PNG 文件 (*.png)|*.png"
        dlg.FileName = Path.GetFileName(imagePath)
        If dlg.ShowDialog() = True Then
            Try
                ' Overwrite is on, because the dialog has already let the user confirm replacing
                ' an existing file.
                File.Copy(imagePath, dlg.FileName, True)
                MessageBox.Show("保存成功", "提示", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("保存失败: " & ex.Message, "错误", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub InsertButton_Click(sender As Object, e As RoutedEventArgs) Handles InsertButton.Click
        If _imageFiles Is Nothing OrElse _currentIndex >= _imageFiles.Count Then Return
        Dim imagePath = _imageFiles(_currentIndex)
        If Not File.Exists(imagePath) Then Return
        Dim pane = Globals.ThisAddIn.ActiveTaskPane
        If pane IsNot Nothing Then
            ' The full path is passed on. If no task pane is active, the click does nothing.
            pane.InsertImageFile(Path.GetFullPath(imagePath))
        End If
    End Sub

    Private Sub SaveAllButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveAllButton.Click
        If _imageFiles Is Nothing OrElse _imageFiles.Count = 0 Then Return

        Dim dlg = New System.Windows.Forms.FolderBrowserDialog()
        dlg.Description = "选择保存图表的文件夹"
        dlg.ShowNewFolderButton = True

        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim targetDir = dlg.SelectedPath
            Dim successCount As Integer = 0
            Dim failCount As Integer = 0

            ' Files that don't exist count toward neither total. Two sources with the same file
            ' name go to the same target, so the later one overwrites the earlier one and both
            ' count as successes.
            For Each imageFile In _imageFiles
                If File.Exists(imageFile) Then
                    Try
                        Dim fileName = Path.GetFileName(imageFile)
                        Dim targetPath = Path.Combine(targetDir, fileName)
                        File.Copy(imageFile, targetPath, True)
                        successCount += 1
                    Catch ex As Exception
                        failCount += 1
                    End Try
                End If
            Next

            ' Example: 5 files with 1 missing and 1 failed copy reports 3 successes and 1 failure.
            Dim msg = $"保存完成：成功 {successCount} 个，失败 {failCount} 个"
            MessageBox.Show(msg, "保存结果", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub
End Class
