' Code-behind for the window that shows a QR code image; it declares no members of its own.
Public Class AboutWindow
End Class
