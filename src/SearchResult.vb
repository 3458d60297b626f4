' One file found by the file preview pane's search.
Public Class SearchResult
    Public Property FileName As String
    Public Property FilePath As String
    Public Property FileType As String
    ''' <summary>Where the hit came from, or its size text once the file is resolved.</summary>
    Public Property SourceFolder As String
End Class
