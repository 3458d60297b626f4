Partial Public Class QRCodePane
End Class
