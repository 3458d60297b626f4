' Stand-in for the Word and VBA-editor interop assemblies: Office is not to be had here. The add-in
' only imports these namespaces, so they hold nothing beyond a marker type each.
Namespace Microsoft.Office.Interop.Word
    Public Class Application
    End Class
End Namespace

Namespace Microsoft.Vbe.Interop
    Public Class VBE
    End Class
End Namespace
