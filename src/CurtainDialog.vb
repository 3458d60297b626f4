' A short-lived notice shown under an element of a window, closed by itself after a while.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

''' <summary>
''' Builds a bordered popup holding a bold title above the message, which wraps at 360 pixels,
''' centres it on the owner element and opens it at once. A DispatcherTimer then closes it after the
''' given number of milliseconds.
''' </summary>
Public Module CurtainDialog
    Public Sub Show(owner As FrameworkElement, message As String, milliseconds As Integer, title As String)
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(New TextBlock With {.Text = title, .FontWeight = FontWeights.Bold})
        panel.Children.Add(New TextBlock With {.Text = message, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 360})
        Dim popup As New Popup With {
            .PlacementTarget = owner, .Placement = PlacementMode.Center, .AllowsTransparency = True,
            .Child = New Border With {.Background = SystemColors.InfoBrush, .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4), .Child = panel},
            .IsOpen = True
        }
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(milliseconds)}
        AddHandler timer.Tick, Sub()
                                   ' Stopping the timer first makes the tick run only once. With
                                   ' milliseconds = 1500, the notice closes about 1.5 s after Show
                                   ' returns, and the timer does not tick again.
                                   timer.Stop()
                                   popup.IsOpen = False
                               End Sub
        timer.Start()
    End Sub
End Module
