' The window that hosts a chat pane on its own; panes inside it hand their title-bar drags to it.
Imports System.Windows
Imports System.Windows.Input

Public Class NativeChatWindow
    Inherits Window

    ''' <summary>Moves the window while the left button stays down on a pane's title bar.</summary>
    Public Sub OnTitleBarMouseLeftDown(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then DragMove()
    End Sub
End Class
