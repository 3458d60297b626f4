' Builds the file preview pane's preview of a file: its name, type and size, and for a text file
' its first characters, as the JSON message the pane's page shows.
Imports System.Collections.Concurrent
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Module PreviewGenerator
    Private Const MaxPreviewChars As Integer = 20000
    Private ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".txt", ".csv", ".log", ".md", ".json", ".xml", ".html", ".htm", ".vb", ".cs", ".py", ".js", ".css", ".ini", ".sql", ".bas"
    }
    Private ReadOnly _previews As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Reads the file and keeps its preview; a missing file leaves none.</summary>
    Public Function GeneratePreviewAsync(path As String) As Task
        Return Task.Run(
            Sub()
                Dim preview As String = Nothing
                If File.Exists(path) Then
                    Dim info As New FileInfo(path)
                    Dim json As New JObject From {
                        {"type", "preview"}, {"name", info.Name}, {"path", info.FullName},
                        {"fileType", info.Extension.TrimStart("."c).ToLower()}, {"size", info.Length}
                    }
                    If TextTypes.Contains(info.Extension) Then
                        Using reader As New StreamReader(path, Text.Encoding.UTF8, True)
                            Dim buffer(MaxPreviewChars - 1) As Char
                            json("text") = New String(buffer, 0, reader.ReadBlock(buffer, 0, MaxPreviewChars))
                        End Using
                    End If
                    preview = json.ToString(Newtonsoft.Json.Formatting.None)
                End If
                If preview Is Nothing Then
                    _previews.TryRemove(path, Nothing)
                Else
                    _previews(path) = preview
                End If
            End Sub)
    End Function

    ''' <summary>The preview JSON that GeneratePreviewAsync made for the path, Nothing when there is none.</summary>
    Public Function BuildPreviewJson(path As String) As String
        Dim preview As String = Nothing
        Return If(_previews.TryGetValue(path, preview), preview, Nothing)
    End Function
End Module
