''' <summary>
''' Holds two read-only paths: a model folder and a Python script.
''' </summary>
Public Class TokenCounter
    Private ReadOnly _modelDir As String
    Private ReadOnly _pythonScript As String

End Class
