' A dialog for a name and a URL; the confirm button sets DialogResult to True, which closes it
' when shown with ShowDialog.
Imports System.Windows

Partial Public Class UrlInputDialog
    Public Property InputName As String
    Public Property InputUrl As String

    Private Sub _btnConfirm_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
