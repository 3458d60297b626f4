' Holds one chat session: its id, timestamp, title and message list.
Imports System.Text.Json

Public Class ChatSession
    Property Id As String
    Property Timestamp As DateTime
    Property Title As String
    Property Messages As List(Of ChatMessage)
End Class
