' Code-behind for a sign-in window with three modes, chosen by showing and hiding controls under
' _isLoginTab and _forgotPasswordMode: login, two-step registration (send sign-up, then verify an
' emailed code) and password recovery by code. All sign-in calls go through the shared
' SupabaseAuthClient. Its PropertyChanged event drives UpdateProfilePanel, which swaps the form
' for the profile panel and starts an activation query. That query uses its own HttpClient, parses
' the JSON with Newtonsoft and fills the Valid, Days and status texts. The last email that logged
' in is kept in one file under roaming AppData and reloaded at construction. A one-second
' DispatcherTimer holds code resends to a 60-second countdown, and closing the window unhooks the
' client event, stops the timer, cancels a pending login and disposes the activation client.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports HandyControl.Controls
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

Partial Public Class UserAuthWindow
    Inherits HandyControl.Controls.Window

    ''' <summary>
    ''' The instance is shared, so the PropertyChanged handler added in the constructor is removed
    ''' again in OnClosing.
    ''' </summary>
    Private ReadOnly _client As SupabaseAuthClient
    Private _isLoginTab As Boolean = True  ' Default to login tab
    ''' <summary>
    ''' Owned by ExecuteWithTimeoutAsync: it holds the token source of the login in flight, is
    ''' replaced on each call and is cleared when that call finishes; CancelRegistrationFlow cancels
    ''' it.
    ''' </summary>
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' Token source of the current activation query; each new query cancels the previous one, and
    ''' ResetActivationUI cancels and drops it.
    ''' </summary>
    Private _activationCts As CancellationTokenSource
    ''' <summary>
    ''' Together with _activationEmail, this records that a query was started for that address, so
    ''' repeated StartActivationValidation calls for the same email (compared case-insensitively) do
    ''' nothing; RefreshBtn_Click and ResetActivationUI clear it.
    ''' </summary>
    Private _activationMode As Boolean
    Private _activationEmail As String
    ''' <summary>
    ''' Seconds left on the resend countdown: StartVerificationTimer sets it to 60 and each tick
    ''' subtracts one.
    ''' </summary>
    Private _verificationSeconds As Integer
    Private ReadOnly _verificationTimer As DispatcherTimer
    Private Shared ReadOnly EmailHistoryPath As String
    Private Shared ReadOnly CommonDomains As String()
    ''' <summary>
    ''' Raw, untrimmed EmailTextBox text as last seen by TextChanged; a successful login writes this
    ''' value, not the trimmed email, to the history file.
    ''' </summary>
    Private _lastEmailText As String
    ''' <summary>
    ''' One-shot flag: CloseEmailSuggestion sets it when it closes an open popup, and the next
    ''' TextChanged skips building suggestions and clears it.
    ''' </summary>
    Private _isClosingPopup As Boolean
    ''' <summary>
    ''' Guards the two-way copy between the masked and plain password boxes so that neither change
    ''' handler triggers the other.
    ''' </summary>
    Private _isSyncingPassword As Boolean
    ''' <summary>
    ''' Selects the box that GetPasswordInput and FocusPasswordInput use: the plain text box when
    ''' True, the PasswordBox otherwise.
    ''' </summary>
    Private _passwordVisible As Boolean
    ''' <summary>
    ''' ForgotPasswordBtn_Click and EnsureForgotPasswordMode set it, and RegisterTabBtn_Click sets it
    ''' back to False; while it is True, login sends a "recovery" code and ValidateCredentials skips
    ''' the password checks.
    ''' </summary>
    Private _forgotPasswordMode As Boolean
    ''' <summary>
    ''' Used only for activation queries, apart from the auth client; OnClosing disposes it.
    ''' </summary>
    Private ReadOnly _activationHttpClient As HttpClient
    Property AppName As String

    ''' <summary>
    ''' History is one file, &lt;roaming AppData&gt;\ExcelAIAssistant\email.txt. The order of the
    ''' domains matters because suggestions keep the first five matches in this order.
    ''' </summary>
    Shared Sub New()
        ' 邮箱历史记录路径
        EmailHistoryPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "ExcelAIAssistant",
            "email.txt")
        ' 常见邮箱后缀
        CommonDomains = {"@qq.com", "@gmail.com", "@outlook.com", "@163.com", "@126.com", "@yahoo.com", "@hotmail.com"}
    End Sub

    Public Sub New()
        InitializeComponent()
        _client = SupabaseAuthClient.Instance  ' 使用单例客户端
        _verificationTimer = New DispatcherTimer()
        _verificationTimer.Interval = TimeSpan.FromSeconds(1)
        _verificationTimer.Stop()

        ' The countdown runs only between StartVerificationTimer and StopVerificationTimer.
        AddHandler _verificationTimer.Tick, AddressOf OnVerificationTimerTick
        AddHandler _client.PropertyChanged, AddressOf OnClientPropertyChanged
        AddHandler Closing, AddressOf OnClosing

        ' 创建激活接口专用的 HTTP 客户端
        _activationHttpClient = New HttpClient()
        ' Adds an ExcelAIAssistant product token to the User-Agent unless one whose product name
        ' contains that text is already there.
        If Not _activationHttpClient.DefaultRequestHeaders.UserAgent.Any(Function(ua) If(ua.Product?.Name?.Contains("ExcelAIAssistant"), False)) Then
            _activationHttpClient.DefaultRequestHeaders.UserAgent.ParseAdd("ExcelAIAssistant/1.0")
        End If

        ' Setting EmailTextBox.Text raises TextChanged, which records the prefilled address in
        ' _lastEmailText, so logging in without retyping it still saves it.
        LoadEmailHistory()
    End Sub

    Private Sub OnClientPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Moves the work onto the window's dispatcher so UI updates run on the UI thread whatever
        ' thread raises the event. Every property change refreshes the panel; the extra validation
        ' call on IsAuthenticated returns early when UpdateProfilePanel has already started a
        ' query for the same email.
        Dispatcher.InvokeAsync(Sub()
                                   UpdateProfilePanel()
                                   ' 用户已认证，开始激活校验
                                   If e.PropertyName = NameOf(SupabaseAuthClient.IsAuthenticated) AndAlso _client.IsAuthenticated Then
                                       StartActivationValidation(_client.CurrentUserEmail)
                                   End If
                               End Sub)
    End Sub

    ''' <summary>
    ''' After this runs, client property changes no longer reach the window, the countdown stops and
    ''' a login waiting in ExecuteWithTimeoutAsync is cancelled through _cts.
    ''' </summary>
    Private Sub OnClosing(sender As Object, e As CancelEventArgs)
        RemoveHandler _client.PropertyChanged, AddressOf OnClientPropertyChanged
        _verificationTimer.Stop()
        CancelRegistrationFlow()
        _activationHttpClient?.Dispose()
    End Sub

    Private Sub UpdateProfilePanel()
        ProfileEmail.Text = If(String.IsNullOrEmpty(_client.CurrentUserEmail), "未登录", _client.CurrentUserEmail)

        Dim hasUser = _client.IsAuthenticated
        ' The form and the profile panel never show together; IsAuthenticated alone decides which
        ' one is visible.
        AuthPanel.Visibility = If(hasUser, Visibility.Collapsed, Visibility.Visible)
        ProfilePanel.Visibility = If(hasUser, Visibility.Visible, Visibility.Collapsed)

        If hasUser Then
            ' 检查激活状态
            StartActivationValidation(_client.CurrentUserEmail)
        Else
            ' 未登录状态，重置激活相关UI
            ResetActivationUI()
        End If
    End Sub

    ''' <summary>
    ''' Login handler. A click while the register tab is shown only switches tabs. In recovery mode
    ''' it sends a recovery code instead of logging in. Otherwise login runs under a 20-second
    ''' timeout, a failed result shows its message, and any exception shows the network message. The
    ''' Finally block restores the button even after early returns.
    ''' </summary>
    Private Async Sub LoginBtn_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' 如果不是登录tab,则切换到登录tab
            If Not _isLoginTab Then
                LoginTabBtn_Click(sender, e)
                Return
            End If

            Dim email = EmailTextBox.Text?.Trim()
            ' Untrimmed, so leading and trailing spaces count toward the six-character minimum and
            ' are sent as typed.
            Dim password = GetPasswordInput(False)
            If Not ValidateCredentials(email, password) Then Return

            MessageText.Visibility = Visibility.Collapsed

            If _forgotPasswordMode Then
                EnsureForgotPasswordMode()
                Await SendVerificationCodeAsync(email, "recovery")
                StartVerificationTimer()
                Return
            End If
            SetLoadingState(LoginBtn, True)


            ' The timeout reaches LoginWithEmailAsync through the token it receives; an exception
            ' thrown on cancellation lands in the Catch below.
            Dim loginResult = Await ExecuteWithTimeoutAsync(Async Function(ct) Await _client.LoginWithEmailAsync(email, password, ct), TimeSpan.FromSeconds(20))

            If Not loginResult.Success Then
                ShowError(MessageText, If(loginResult.ErrorMessage, "登录失败"))
                Return
            Else
                ' 登录成功，保存邮箱历史
                SaveSuccessfulEmail(_lastEmailText)
            End If


        Catch
            ShowError(MessageText, "登录失败，请检查网络或邮箱")
        Finally
            SetLoadingState(LoginBtn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Two-step registration. The first click from the login tab only switches tabs. Then a sign-up
    ''' request sends the emailed code and starts the resend countdown. A later click with a code
    ''' entered verifies it for the same email, and both steps re-validate email and password first.
    ''' </summary>
    Private Async Sub RegisterBtn_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' 如果不是注册tab,则切换到注册tab
            If _isLoginTab Then
                RegisterTabBtn_Click(sender, e)
                Return
            End If
            Dim email = EmailTextBox.Text?.Trim()
            Dim password = GetPasswordInput(False)
            If Not ValidateCredentials(email, password) Then Return

            ' Sign-up runs when the code panel is hidden or the code box is empty.
            ' RegisterTabBtn_Click shows the panel, so on this tab each click with an empty code
            ' box sends the sign-up again.
            If VerificationCodePanel.Visibility <> Visibility.Visible OrElse String.IsNullOrWhiteSpace(VerificationCodeTextBox.Text) Then
                SetLoadingState(RegisterBtn, True)
                Dim signUpResult = Await _client.SignUpWithEmailAsync(email, password)
                SetLoadingState(RegisterBtn, False)

                If Not signUpResult.Success Then
                    ShowError(MessageText, If(signUpResult.ErrorMessage, "注册失败"))
                    Return
                End If

                ' A five-second curtain message asks the user to return with the code, then the
                ' code input and the 60-second resend countdown follow.
                CurtainDialog.Show(MessageText, signUpResult.Message + vbCrLf + "接收完验证码请回到此处填写", 5000, $"您的邮箱{email}")

                ShowVerificationCodeInput()
                StartVerificationTimer()
                Return
            End If

            Dim verificationCode = VerificationCodeTextBox.Text?.Trim()
            If String.IsNullOrWhiteSpace(verificationCode) Then
                ShowError(MessageText, "请先输入验证码")
                VerificationCodeTextBox.Focus()
                Return
            End If

            SetLoadingState(RegisterBtn, True)
            Dim verifyResult = Await _client.VerifySignUpAsync(email, verificationCode)
            SetLoadingState(RegisterBtn, False)

            If Not verifyResult.Success Then
                ShowError(MessageText, If(verifyResult.ErrorMessage, "验证码校验失败"))
                Return
            End If

            CurtainDialog.Show(MessageText,
                                If(String.IsNullOrWhiteSpace(verifyResult.Message),
                                    "注册成功，您可以继续登录。",
                                    verifyResult.Message), 4000, "注册成功")


        Catch
            ShowError(MessageText, "注册失败，请检查网络或邮箱")
        Finally
            SetLoadingState(RegisterBtn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Login-tab layout. The recovery controls stay visible while _forgotPasswordMode is True,
    ''' because this handler leaves that flag unchanged.
    ''' </summary>
    Private Sub LoginTabBtn_Click(sender As Object, e As RoutedEventArgs)
        _isLoginTab = True
        LoginTabBtn.IsEnabled = False
        RegisterTabBtn.IsEnabled = True
        LoginBtn.Visibility = Visibility.Visible
        RegisterBtn.Visibility = Visibility.Collapsed
        LoginTabBtn.Background = TryFindResource("MainColorBrush")
        RegisterTabBtn.Background = TryFindResource("SecondaryTextBrush")
        PasswordLabel.Text = "密码："
        ForgotPasswordBtn.Visibility = If(_forgotPasswordMode, Visibility.Visible, Visibility.Collapsed)
        VerificationCodePanel.Visibility = If(_forgotPasswordMode, Visibility.Visible, Visibility.Collapsed)
        SendVerificationCodeBtn.Visibility = If(_forgotPasswordMode, Visibility.Visible, Visibility.Collapsed)
        MessageText.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Register-tab layout: recovery mode ends and the password panel shows again, the code panel
    ''' is always visible here and the forgot-password button is hidden.
    ''' </summary>
    Private Sub RegisterTabBtn_Click(sender As Object, e As RoutedEventArgs)
        _isLoginTab = False
        _forgotPasswordMode = False
        RegisterPasswordPanel.Visibility = Visibility.Visible
        LoginTabBtn.IsEnabled = True
        RegisterTabBtn.IsEnabled = False
        LoginBtn.Visibility = Visibility.Collapsed
        RegisterBtn.Visibility = Visibility.Visible
        LoginTabBtn.Background = TryFindResource("SecondaryTextBrush")
        RegisterTabBtn.Background = TryFindResource("MainColorBrush")
        PasswordLabel.Text = "设置密码："
        VerificationCodePanel.Visibility = Visibility.Visible
        SendVerificationCodeBtn.Visibility = Visibility.Collapsed
        ForgotPasswordBtn.Visibility = Visibility.Collapsed
        MessageText.Visibility = Visibility.Collapsed
    End Sub

    Private Function ValidateCredentials(email As String, password As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then
            ShowError(MessageText, "请输入邮箱")
            EmailTextBox.Focus()
            Return False
        End If

        If Not IsValidEmail(email) Then
            ShowError(MessageText, "请输入有效的邮箱地址")
            EmailTextBox.Focus()
            Return False
        End If

        If _forgotPasswordMode Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(password) Then
            ShowError(MessageText, "请输入密码")
            FocusPasswordInput(False)
            Return False
        End If

        If password.Length < 6 Then
            ShowError(MessageText, "密码长度至少6位")
            FocusPasswordInput(False)
            Return False
        End If

        Return True
    End Function

    Private Sub OnEmailCompletionTextChanged(sender As Object, e As RoutedEventArgs)
        Dim raw = EmailTextBox.Text
        _lastEmailText = raw

        If _isClosingPopup Then
            _isClosingPopup = False
            Return
        End If

        If String.IsNullOrWhiteSpace(raw) Then
            CloseEmailSuggestion()
            Return
        End If

        ' Suggestions start only after an "@"; everything from the "@" onward is matched as a
        ' domain prefix, ignoring case.
        Dim atIndex = raw.IndexOf("@"c)
        If atIndex = -1 Then
            CloseEmailSuggestion()
            Return
        End If

        Dim prefix = raw.Substring(0, atIndex)
        Dim inputDomainPart = If(raw.Length > atIndex, raw.Substring(atIndex), "")

        ' 构建候选列表（用于弹窗显示）
        Dim candidates = CommonDomains.
            Where(Function(d) d.StartsWith(inputDomainPart, StringComparison.OrdinalIgnoreCase)).
            Take(5).
            Select(Function(d) $"{prefix}{d}").
            ToList()

        If candidates.Count > 0 Then
            EmailSuggestionList.ItemsSource = candidates
            EmailSuggestionPopup.IsOpen = True
        Else
            CloseEmailSuggestion()
        End If
    End Sub

    ''' <summary>
    ''' Enter commits the selected suggestion and marks the key handled; Escape closes the popup and
    ''' leaves the text unchanged.
    ''' </summary>
    Private Sub EmailSuggestionList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            If EmailSuggestionList.SelectedItem IsNot Nothing Then
                CompleteEmailFromList()
                e.Handled = True
            End If
        End If

        If e.Key = Key.Escape Then
            CloseEmailSuggestion()
        End If
    End Sub

    ''' <summary>
    ''' Down moves into the open suggestion list; Enter there takes its selected address.
    ''' </summary>
    Private Sub EmailTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If Not EmailSuggestionPopup.IsOpen Then Return
        If e.Key = Key.Down Then
            If EmailSuggestionList.SelectedIndex < 0 Then EmailSuggestionList.SelectedIndex = 0
            EmailSuggestionList.Focus()
            e.Handled = True
        ElseIf e.Key = Key.Enter AndAlso EmailSuggestionList.SelectedItem IsNot Nothing Then
            CompleteEmailFromList()
            e.Handled = True
        End If
    End Sub

    ''' <summary>A click in the email box offers the suggestions for its text again.</summary>
    Private Sub EmailTextBox_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        OnEmailCompletionTextChanged(sender, e)
    End Sub

    Private Sub EmailSuggestionList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        CompleteEmailFromList()
    End Sub

    Private Sub FocusPasswordInput(Optional selectAll As Boolean = False)
        If _passwordVisible Then
            RegisterPasswordVisibleBox.Focus()
            If selectAll Then
                RegisterPasswordVisibleBox.SelectAll()
            End If
        Else
            RegisterPasswordBox.Focus()
            If selectAll Then
                RegisterPasswordBox.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads whichever box is visible; the sync handlers keep both boxes equal. Trimming is the
    ''' default, but every caller here passes False.
    ''' </summary>
    Private Function GetPasswordInput(Optional forceTrim As Boolean = True) As String
        Dim value = If(_passwordVisible, RegisterPasswordVisibleBox.Text, RegisterPasswordBox.Password)
        If forceTrim AndAlso value IsNot Nothing Then
            Return value.Trim()
        End If
        Return value
    End Function

    ''' <summary>
    ''' The whole file is treated as one email; trimming removes the newline that
    ''' SaveSuccessfulEmail writes. A missing or blank file leaves the box empty; otherwise the
    ''' caret goes to the end.
    ''' </summary>
    Private Sub LoadEmailHistory()
        If IO.File.Exists(EmailHistoryPath) Then
            Dim historyContent = IO.File.ReadAllText(EmailHistoryPath)
            If Not String.IsNullOrWhiteSpace(historyContent) Then
                EmailTextBox.Text = historyContent.Trim()

                EmailTextBox.Focus()
                EmailTextBox.Select(EmailTextBox.Text.Length, 0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Overwrites the file (append is False), so only the latest email is kept; the folder is
    ''' created first if it is missing. WriteLine adds the trailing newline.
    ''' </summary>
    Private Sub SaveSuccessfulEmail(email As String)
        Dim dir = IO.Path.GetDirectoryName(EmailHistoryPath)
        If Not String.IsNullOrWhiteSpace(dir) AndAlso Not IO.Directory.Exists(dir) Then
            IO.Directory.CreateDirectory(dir)
        End If

        ' 保存邮箱历史
        Using writer As New IO.StreamWriter(EmailHistoryPath, False, Encoding.UTF8)
            writer.WriteLine(email)
        End Using
    End Sub

    ''' <summary>
    ''' Re-applies the current tab's layout through its click handler; those handlers never read
    ''' sender or e, so passing Nothing works.
    ''' </summary>
    Private Sub EnsureTabSelection()
        If _isLoginTab Then
            LoginTabBtn_Click(Nothing, Nothing)
        Else
            RegisterTabBtn_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if recovery mode is already on; otherwise it makes the same layout changes as
    ''' ForgotPasswordBtn_Click but starts no countdown.
    ''' </summary>
    Private Sub EnsureForgotPasswordMode()
        If _forgotPasswordMode Then
            Return
        End If

        _forgotPasswordMode = True
        VerificationCodePanel.Visibility = Visibility.Visible
        RegisterPasswordPanel.Visibility = Visibility.Collapsed
        ForgotPasswordBtn.Visibility = Visibility.Collapsed
        LoginBtn.Visibility = Visibility.Collapsed
        RegisterBtn.Visibility = Visibility.Collapsed
        SendVerificationCodeBtn.Visibility = Visibility.Visible

        ClearReadOnlyEmailHint()
    End Sub


    ''' <summary>
    ''' Returns early when the code panel is already visible, which is always true after
    ''' RegisterTabBtn_Click. The email lock-down (read-only, no border, out of tab order) therefore
    ''' runs only when the panel was hidden.
    ''' </summary>
    Private Sub ShowVerificationCodeInput()
        If VerificationCodePanel.Visibility = Visibility.Visible Then
            Return
        End If

        VerificationCodePanel.Visibility = Visibility.Visible
        RegisterPasswordPanel.Visibility = Visibility.Collapsed
        ForgotPasswordBtn.Visibility = Visibility.Collapsed
        EmailTextBox.IsReadOnly = True
        EmailTextBox.BorderThickness = New Thickness(0)
        EmailTextBox.IsTabStop = False


        EmailTextBox.Foreground = TryCast(TryFindResource("PrimaryTextBrush"), Media.Brush)

        SendVerificationCodeBtn.Visibility = Visibility.Visible

        VerificationCodeTextBox.Focus()

    End Sub

    ''' <summary>
    ''' Undoes the email lock-down from ShowVerificationCodeInput and closes any suggestion popup;
    ''' it does nothing when the box is already editable.
    ''' </summary>
    Private Sub ClearReadOnlyEmailHint()
        If Not EmailTextBox.IsReadOnly Then
            Return
        End If

        EmailTextBox.IsReadOnly = False
        EmailTextBox.IsTabStop = True
        EmailTextBox.BorderThickness = New Thickness(1)

        EmailTextBox.Foreground = TryCast(TryFindResource("PrimaryTextBrush"), Media.Brush)

        CloseEmailSuggestion()
    End Sub

    ''' <summary>
    ''' SendVerificationCodeAsync also returns normally after showing a validation or send error, so
    ''' the countdown starts in those cases too.
    ''' </summary>
    Private Async Sub SendVerificationCodeBtn_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim emailText = EmailTextBox.Text?.Trim()
            Dim type = If(_forgotPasswordMode, "recovery", "signup")
            Await SendVerificationCodeAsync(emailText, type)
            StartVerificationTimer()
        Catch
            ShowError(MessageText, "发送验证码失败，请稍后再试")
        End Try
    End Sub

    ''' <summary>
    ''' Validation failures return before the button enters its loading state. The success dialog
    ''' appears only for results of type "recovery". The loading state is cleared before the
    ''' result's error is checked, and before a failed send's exception reaches the caller.
    ''' </summary>
    Private Async Function SendVerificationCodeAsync(emailText As String, type As String) As Task
        If String.IsNullOrWhiteSpace(emailText) Then
            ShowError(MessageText, "请先输入邮箱地址")
            EmailTextBox.Focus()
            Return
        End If

        If Not IsValidEmail(emailText) Then
            ShowError(MessageText, "邮箱格式不正确")
            EmailTextBox.Focus()
            Return
        End If

        If _forgotPasswordMode Then
            ClearReadOnlyEmailHint()
        End If

        SetLoadingState(SendVerificationCodeBtn, True)

        Dim sendResult As AuthResult
        Try
            sendResult = Await _client.SendSignUpOtpAsync(emailText, type)
        Catch
            SetLoadingState(SendVerificationCodeBtn, False)
            Throw
        End Try

        If sendResult.Success AndAlso sendResult.Type = "recovery" Then
            CurtainDialog.Show(MessageText, sendResult.Message, 10000, "验证码发送成功")
        End If

        SetLoadingState(SendVerificationCodeBtn, False)

        If Not sendResult.Success Then
            ShowError(MessageText, sendResult.ErrorMessage)
            Return
        End If
    End Function

    ''' <summary>
    ''' Cancels the login token source and swallows any exception, such as the one Cancel throws on
    ''' a disposed source.
    ''' </summary>
    Private Sub CancelRegistrationFlow()
        Try
            _cts?.Cancel()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' SetEmailText sets the text first. TextChanged then runs with the full address, which
    ''' still matches its domain, before CloseEmailSuggestion closes the popup and arms
    ''' _isClosingPopup.
    ''' </summary>
    Private Sub CompleteEmailFromList()
        If EmailSuggestionList.SelectedItem Is Nothing Then Return

        Dim suggestion = EmailSuggestionList.SelectedItem.ToString()
        SetEmailText(suggestion)
        CloseEmailSuggestion()
        EmailTextBox.Focus()
    End Sub

    Private Sub SetEmailText(suggestion As String)
        EmailTextBox.Text = suggestion
        EmailTextBox.Select(suggestion.Length, 0)
    End Sub

    ''' <summary>
    ''' The flag is armed only when the popup was actually open, so closing an already closed popup
    ''' does not swallow the next text change.
    ''' </summary>
    Private Sub CloseEmailSuggestion()
        If Not EmailSuggestionPopup.IsOpen Then
            Return
        End If

        _isClosingPopup = True
        EmailSuggestionPopup.IsOpen = False
    End Sub

    Private Shared Function IsValidEmail(email As String) As Boolean
        Try
            ' 简单的正则表达式验证
            Return Regex.IsMatch(email, "^[^@]+@[^@]+\.[^@]+$")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loading moves the current content into Tag; finishing puts it back only if Tag holds a
    ''' string. A button never put into loading keeps its content. Finishing twice does nothing
    ''' more, because Tag still holds the saved text.
    ''' </summary>
    Private Sub SetLoadingState(button As Button, isLoading As Boolean)
        If button Is Nothing Then
            Return
        End If

        If isLoading Then
            button.Tag = button.Content
            button.Content = "处理中..."
            button.IsEnabled = False
        Else
            If TypeOf button.Tag Is String Then
                button.Content = button.Tag
            End If
            button.IsEnabled = True
        End If
    End Sub

    Private Shared Sub ShowError(textBlock As TextBlock, message As String)
        If textBlock Is Nothing Then
            Return
        End If

        textBlock.Text = message
        ' If there is no Application.Current or no "DengerBrush" resource, Foreground is set to
        ' Nothing.
        textBlock.Foreground = TryCast(Application.Current?.TryFindResource("DengerBrush"), Media.Brush)
        textBlock.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Countdown example: the first text is "60s 后重试", the ticks show "59秒后重试" down to "1秒后重试", and
    ''' the 60th tick re-enables the button.
    ''' </summary>
    Private Sub StartVerificationTimer()
        _verificationSeconds = 60
        SendVerificationCodeBtn.IsEnabled = False
        SendVerificationCodeBtn.Content = $"{_verificationSeconds}s 后重试"
        _verificationTimer.Start()
    End Sub

    Private Sub StopVerificationTimer()
        _verificationTimer.Stop()
        SendVerificationCodeBtn.IsEnabled = True
        ' Restores the label that SetLoadingState saved in Tag, falling back to the default label.
        SendVerificationCodeBtn.Content = If(SendVerificationCodeBtn.Tag?.ToString(), "发送验证码")
    End Sub

    Private Sub OnVerificationTimerTick(sender As Object, e As EventArgs)
        _verificationSeconds -= 1
        If _verificationSeconds > 0 Then
            SendVerificationCodeBtn.Content = $"{_verificationSeconds}秒后重试"
        Else
            StopVerificationTimer()
        End If
    End Sub


    Private Sub RegisterPasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isSyncingPassword Then
            Return
        End If

        _isSyncingPassword = True
        ' The flag stops the plain box's TextChanged from copying the value back.
        RegisterPasswordVisibleBox.Text = RegisterPasswordBox.Password
        _isSyncingPassword = False
    End Sub

    Private Sub RegisterPasswordVisibleBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isSyncingPassword Then
            Return
        End If

        _isSyncingPassword = True
        RegisterPasswordBox.Password = RegisterPasswordVisibleBox.Text
        _isSyncingPassword = False
    End Sub

    ''' <summary>
    ''' Reads the value from the box shown now before flipping the flag, writes it into the other
    ''' box under the sync guard, swaps their visibility and focuses the new one.
    ''' </summary>
    Private Sub RegisterPasswordVisibilityButton_Click(sender As Object, e As RoutedEventArgs)
        Dim currentPassword = GetPasswordInput(False)
        _passwordVisible = Not _passwordVisible

        If _passwordVisible Then
            _isSyncingPassword = True
            RegisterPasswordVisibleBox.Text = currentPassword
            _isSyncingPassword = False

            RegisterPasswordBox.Visibility = Visibility.Collapsed
            RegisterPasswordVisibleBox.Visibility = Visibility.Visible
            FocusPasswordInput()
        Else
            _isSyncingPassword = True
            RegisterPasswordBox.Password = currentPassword
            _isSyncingPassword = False

            RegisterPasswordVisibleBox.Visibility = Visibility.Collapsed
            RegisterPasswordBox.Visibility = Visibility.Visible
            FocusPasswordInput()
        End If
    End Sub
    ''' <summary>
    ''' Switches to the recovery layout and unlocks the email field. The send button is ready at
    ''' once; the countdown starts when a code has been sent.
    ''' </summary>
    Private Sub ForgotPasswordBtn_Click(sender As Object, e As RoutedEventArgs)
        _forgotPasswordMode = True
        VerificationCodePanel.Visibility = Visibility.Visible
        RegisterPasswordPanel.Visibility = Visibility.Collapsed
        ForgotPasswordBtn.Visibility = Visibility.Collapsed
        LoginBtn.Visibility = Visibility.Collapsed
        RegisterBtn.Visibility = Visibility.Collapsed
        SendVerificationCodeBtn.Visibility = Visibility.Visible

        ClearReadOnlyEmailHint()
        StopVerificationTimer()
    End Sub

    ''' <summary>
    ''' A blank email resets the activation UI. Otherwise a query starts unless one is already
    ''' recorded for this address. The query is not awaited, and its own Try shows any failure in
    ''' the status text.
    ''' </summary>
    Private Sub StartActivationValidation(userEmail As String)
        If String.IsNullOrWhiteSpace(userEmail) Then
            ResetActivationUI()
            Return
        End If

        If _activationMode AndAlso String.Equals(_activationEmail, userEmail, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _activationMode = True
        _activationEmail = userEmail

        ' VIP徽章默认隐藏
        VipBadge.Visibility = Visibility.Collapsed

        ' 重置所有 UI 到初始状态
        ProfileValid.Text = "-"
        ProfileDays.Text = "-"
        ProfileVip.Text = ""

        ' 开始加载
        ProfileLoadingLine.Visibility = Visibility.Visible
        ProfileStatusText.Visibility = Visibility.Visible
        ProfileStatusText.Text = "正在更新激活码状态..."


        ' 直接调用激活接口
        QueryActivationInfoAsync(userEmail)
    End Sub

    ''' <summary>
    ''' Clears the dedupe state so the next StartActivationValidation queries again, blanks the
    ''' profile figures and cancels any running query.
    ''' </summary>
    Private Sub ResetActivationUI()
        _activationMode = False
        _activationEmail = Nothing

        ' VIP徽章默认隐藏
        VipBadge.Visibility = Visibility.Collapsed

        ProfileLoadingLine.Visibility = Visibility.Collapsed
        ProfileStatusText.Visibility = Visibility.Collapsed

        ' 重置Valid和Days
        ProfileValid.Text = "-"
        ProfileDays.Text = "-"
        ProfileVip.Text = ""

        CancelActivationFlow()
    End Sub

    Private Async Function QueryActivationInfoAsync(userEmail As String) As Task
        ProfileLoadingLine.Visibility = Visibility.Visible
        ProfileStatusText.Visibility = Visibility.Visible
        ProfileStatusText.Text = "正在更新激活码状态..."

        ' Cancels the previous query's token before the new request, so older requests are told to
        ' stop.
        _activationCts?.Cancel()
        _activationCts = New CancellationTokenSource()

        Try
            Dim requestUri As String
            ' 检查是否为兑换码格式（16位大写字母和数字）使用兑换码接口
            If Regex.IsMatch(userEmail, "^[A-Z0-9]{16}$") Then
                ' 兑换码格式，使用兑换码接口
                requestUri = $"https://service.example/api/redeem?code={userEmail}"
            Else
                ' 普通邮箱，使用邮箱检索接口
                requestUri = $"https://service.example/api/activation?email={Uri.EscapeDataString(userEmail)}"
            End If

            ' A value of exactly 16 uppercase letters or digits, such as "ABCD1234EFGH5678", goes
            ' to the redeem query unescaped; anything else, such as an email, is URI-escaped into
            ' the activation query.
            Dim resp As HttpResponseMessage = Await SecureWrapper.SendSecureRequestAsync(_activationHttpClient, HttpMethod.Get, requestUri, _activationCts.Token)
            ' Non-success statuses become exceptions, and the Catch shows their message as the
            ' status text; 429 gets the throttling message.
            If Not resp.IsSuccessStatusCode Then
                Dim code = CType(resp.StatusCode, Integer)
                If code = 429 Then
                    Throw New ApplicationException("请求过于频繁，请稍后再试")
                Else
                    Throw New ApplicationException($"查到0个有效激活码(0days)")
                End If
            End If
            Dim html = Await resp.Content.ReadAsStringAsync()
            Dim json = JObject.Parse(html)

            ' A "success" key marks the redeem response shape; without it the body is read as an
            ' email lookup.
            Dim success = json.Value(Of Boolean?)("success")
            If success.HasValue Then
                If success.Value Then
                    ' 兑换码接口成功返回，有积分返回
                    Dim credits = json.Value(Of Integer?)("credits")
                    ' Credits go into the Valid and Vip texts, and Days is left blank.
                    If credits.HasValue Then
                        ProfileValid.Text = credits.Value.ToString()
                        ProfileDays.Text = ""
                        ProfileVip.Text = credits.Value.ToString()
                        ProfileStatusText.Text = $"+{credits.Value}积分，当前用途不明🤔，建议快速在常用模型中体验！"
                    Else
                        ' 兑换失败，积分为null
                        Dim errorMessage = json.Value(Of String)("error") ' 错误信息在"error"字段
                        Throw New ApplicationException(If(String.IsNullOrWhiteSpace(errorMessage), "兑换失败，未返回积分信息", errorMessage))
                    End If

                Else
                    ' 兑换码不存在或其他失败情况
                    Throw New ApplicationException(If(json.Value(Of String)("revoked_reason"), "兑换码无效"))
                End If
            Else
                ' 普通邮箱接口处理
                Dim validTimes = New List(Of Double)()

                ' Each top-level property value is read as one activation record with a numeric
                ' valid_time in seconds.
                For Each item In json.PropertyValues()
                    validTimes.Add(item.Value(Of Double)("valid_time"))
                Next
                ' 计算最小的valid_time和对应的day_num
                If validTimes.Any() Then
                    ' Example: records with valid_time 200000 and 90000 give a minimum of 90000,
                    ' so Valid shows "90000s" and Days shows 90000 \ 86400 = 1, as "1d". CInt
                    ' rounds fractional seconds. The count in the status text is the number of
                    ' top-level properties.
                    Dim minValidTime = CInt(validTimes.Min())
                    Dim minDayNum = minValidTime \ 86400 ' 86400秒=1天
                    ProfileValid.Text = $"{minValidTime}s"
                    ProfileDays.Text = $"{minDayNum}d"

                    ProfileVip.Text = "VIP"
                    ProfileStatusText.Text = $"查到{json.Count}个有效激活码({minDayNum}days)。"
                End If
            End If

            ' Reached after any parse that succeeds; with no records, Valid and Days stay "-" and
            ' the status keeps its loading text.
            ProfileLoadingLine.Visibility = Visibility.Collapsed
        Catch ex As TaskCanceledException
            ProfileLoadingLine.Visibility = Visibility.Collapsed
            ProfileStatusText.Visibility = Visibility.Visible
            ProfileStatusText.Text = "自动更新超时..."
        Catch ex As Exception
            ProfileLoadingLine.Visibility = Visibility.Collapsed
            Dim msg = ex.Message
            ' Throttling is detected by message text, which matches the exception thrown for
            ' status 429 above.
            If msg.Contains("429") OrElse msg.Contains("请求过于频繁") Then
                ProfileStatusText.Text = "请求过于频繁！"
            ElseIf String.IsNullOrWhiteSpace(msg) Then
                ProfileStatusText.Text = "未知错误！"
            Else
                ProfileStatusText.Text = msg
            End If
        End Try
    End Function


    Private Sub CancelActivationFlow()
        Try
            ' Exceptions from cancelling are ignored, and the source is dropped so the next query
            ' creates a fresh one.
            _activationCts?.Cancel()
            _activationCts = Nothing
            ProfileLoadingLine.Visibility = Visibility.Collapsed
        Catch
            ' ignore
        End Try
    End Sub


    Private Sub RefreshBtn_Click(sender As Object, e As RoutedEventArgs)
        ' Clearing the flag defeats the same-email guard, so the current email is queried again.
        _activationMode = False
        StartActivationValidation(_client.CurrentUserEmail)
    End Sub

    ''' <summary>
    ''' Each call atomically puts a fresh source into _cts, then cancels and disposes the previous
    ''' one, so a newer login replaces one still in flight. CancelAfter sets the timeout, which is
    ''' 20 seconds for login. In Finally, the call clears and disposes _cts only if it still holds
    ''' this call's source; otherwise it disposes just its own. ConfigureAwait(False) lets Finally
    ''' run off the UI thread, while the caller's own Await resumes on its context.
    ''' </summary>
    Private Async Function ExecuteWithTimeoutAsync(Of T)(operation As Func(Of CancellationToken, Task(Of T)), timeout As TimeSpan) As Task(Of T)
        Dim oldCts = Interlocked.Exchange(_cts, New CancellationTokenSource)
        oldCts?.Cancel()
        oldCts?.Dispose()

        Dim tokenSource = _cts
        tokenSource.CancelAfter(timeout)

        Try
            Return Await operation(tokenSource.Token).ConfigureAwait(False)
        Finally
            If ReferenceEquals(_cts, tokenSource) Then
                Dim current = Interlocked.Exchange(_cts, Nothing)
                current?.Dispose()
            Else
                tokenSource.Dispose()
            End If
        End Try
    End Function

#Region "邮箱按钮样式"
    ''' <summary>
    ''' Empty handlers wired in the XAML to the tab buttons' Loaded events.
    ''' </summary>
    Private Sub LoginTabBtn_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub RegisterTabBtn_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

#End Region
End Class
