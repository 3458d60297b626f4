Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Headers

Public Class SupabaseAuthClient
    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _baseUrl As String

End Class
