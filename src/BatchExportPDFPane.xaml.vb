Partial Public Class BatchExportPDFPane
End Class
