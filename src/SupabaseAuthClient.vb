' Sends each auth request as a JSON POST through one HttpClient and maps the reply to an
' AuthResult. Only a successful password sign-in changes state, setting the email and then the
' authenticated flag, and each raises PropertyChanged. Sign-up is SignUpWithEmailAsync followed by
' VerifySignUpAsync with the emailed code. SecureWrapper sends activation-service requests on a
' caller's client with that service's own key.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Headers
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' The sign-in service's REST client: email sign-in, sign-up confirmed by an emailed code, and
''' codes for recovery. The base address is SupabaseBaseUrl unless the AUTH_BASE_URL environment
''' setting names another.
''' </summary>
Public Class SupabaseAuthClient
    Implements INotifyPropertyChanged

    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _baseUrl As String

    Public Shared ReadOnly Property Instance As New SupabaseAuthClient()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _isAuthenticated As Boolean
    Private _currentUserEmail As String

    ''' <summary>
    ''' The base address is the argument, else AUTH_BASE_URL, else SupabaseBaseUrl. Trailing slashes
    ''' are trimmed, so a base ending in "/" joined with "/auth/v1/signup" has no double slash. The
    ''' anon key becomes a default apikey header for each request.
    ''' </summary>
    Public Sub New(Optional baseUrl As String = Nothing)
        _baseUrl = If(baseUrl, If(Environment.GetEnvironmentVariable("AUTH_BASE_URL"), SupabaseBaseUrl)).TrimEnd("/"c)
        _httpClient = New HttpClient()
        _httpClient.DefaultRequestHeaders.Add("apikey", SupabaseAnonKey)
    End Sub

    Public Property IsAuthenticated As Boolean
        Get
            Return _isAuthenticated
        End Get
        Private Set(value As Boolean)
            ' Raises PropertyChanged on every set, even when the value does not change.
            _isAuthenticated = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsAuthenticated)))
        End Set
    End Property

    Public Property CurrentUserEmail As String
        Get
            Return _currentUserEmail
        End Get
        Private Set(value As String)
            _currentUserEmail = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentUserEmail)))
        End Set
    End Property

    ''' <summary>
    ''' The email is set before the flag, so a listener on IsAuthenticated already sees the new
    ''' email. A failure leaves both as they were.
    ''' </summary>
    Public Async Function LoginWithEmailAsync(email As String, password As String, Optional ct As CancellationToken = Nothing) As Task(Of AuthResult)
        Dim result = Await PostAsync("/auth/v1/token?grant_type=password", New JObject From {{"email", email}, {"password", password}}, ct)
        If result.Success Then
            CurrentUserEmail = email
            IsAuthenticated = True
        End If
        Return result
    End Function

    Public Async Function SignUpWithEmailAsync(email As String, password As String) As Task(Of AuthResult)
        Dim result = Await PostAsync("/auth/v1/signup", New JObject From {{"email", email}, {"password", password}}, CancellationToken.None)
        If result.Success Then result.Message = "验证码已发送到您的邮箱"
        Return result
    End Function

    Public Async Function VerifySignUpAsync(email As String, code As String) As Task(Of AuthResult)
        Dim result = Await PostAsync("/auth/v1/verify", New JObject From {{"type", "signup"}, {"email", email}, {"token", code}}, CancellationToken.None)
        If result.Success Then result.Message = "注册成功，您可以继续登录。"
        Return result
    End Function

    ''' <summary>Sends a code for the given type: "recovery" for a password reset, else sign-up.</summary>
    Public Async Function SendSignUpOtpAsync(email As String, type As String) As Task(Of AuthResult)
        ' Recovery posts only the email to the recover endpoint, and any other type goes to resend
        ' unchanged. Type is copied onto the result either way, failure included.
        Dim result = If(type = "recovery",
            Await PostAsync("/auth/v1/recover", New JObject From {{"email", email}}, CancellationToken.None),
            Await PostAsync("/auth/v1/resend", New JObject From {{"type", type}, {"email", email}}, CancellationToken.None))
        result.Type = type
        If result.Success Then result.Message = $"验证码已发送到 {email}"
        Return result
    End Function

    ''' <summary>Posts JSON; a failure status gives the service's own error text.</summary>
    Private Async Function PostAsync(path As String, body As JObject, ct As CancellationToken) As Task(Of AuthResult)
        Dim content = New StringContent(body.ToString(), Text.Encoding.UTF8, "application/json")
        Using response = Await _httpClient.PostAsync(_baseUrl & path, content, ct)
            Dim text = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then Return New AuthResult With {.Success = True}
            Dim message As String = Nothing
            Try
                Dim json = JObject.Parse(text)
                ' Takes the first non-null of error_description, msg and error. A body that is not
                ' a JSON object makes Parse throw, which is swallowed so the status fallback
                ' applies.
                message = If(json.Value(Of String)("error_description"), If(json.Value(Of String)("msg"), json.Value(Of String)("error")))
            Catch
            End Try
            ' For example, a 429 reply with no readable error text gives 请求失败：429.
            Return New AuthResult With {.Success = False, .ErrorMessage = If(message, $"请求失败：{CInt(response.StatusCode)}")}
        End Using
    End Function
End Class

''' <summary>
''' ErrorMessage is set only on failure. Message is set on success by sign-up, verify and code
''' sending, and Type only by SendSignUpOtpAsync.
''' </summary>
Public Class AuthResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property Message As String
    Public Property Type As String
End Class

Public Module SecureWrapper
    ''' <summary>Sends a request carrying the activation service's key and returns its response.</summary>
    Public Async Function SendSecureRequestAsync(client As HttpClient, method As HttpMethod, uri As String, ct As CancellationToken) As Task(Of HttpResponseMessage)
        ' The activation key goes in both the apikey header and the Bearer token. The caller owns
        ' the returned response.
        Dim request As New HttpRequestMessage(method, uri)
        request.Headers.Add("apikey", ActivationAnonKey)
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", ActivationAnonKey)
        Return Await client.SendAsync(request, ct)
    End Function
End Module
