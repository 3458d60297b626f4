' Tests of the add-in's jobs through its own classes, against the stand-in servers they start.
Imports System.IO
Imports System.Net.Http
Imports System.Threading

Public Module Ports
    ''' <summary>
    ''' The first port is spread by process id: process 4321 gives 18000 + 321 * 5 = 19605, and its
    ''' first server gets 19606. Each process id modulo 1000 starts a block five ports apart, so a
    ''' run that starts more than five servers can reach the block of another process id.
    ''' </summary>
    Private _next As Integer = 18000 + (Process.GetCurrentProcess().Id Mod 1000) * 5
    Public Function StartServer(role As String) As Integer
        ' Interlocked.Increment gives each caller its own port even when test classes start
        ' servers at the same time. It returns the incremented value, so the seed itself is never
        ' used.
        Dim port = Interlocked.Increment(_next)
        ' The role picks the kind of server. These tests use "chat", "auth" and "activation". The
        ' port is returned only after Start comes back.
        StandIn.Servers.Start(role, port)
        Return port
    End Function
    ''' <summary>
    ''' Builds a one-message conversation with role "user", which every chat test sends.
    ''' </summary>
    Public Function UserMessage(text As String) As List(Of WPFTEST.ChatMessage)
        Return New List(Of WPFTEST.ChatMessage) From {New WPFTEST.ChatMessage With {.Role = "user", .Content = text}}
    End Function
End Module

Public Class ChatTests
    ''' <summary>
    ''' A shared read-only initializer runs once for the class, so every chat test talks to the same
    ''' server. The "/v1" suffix is part of the base URL the service is given.
    ''' </summary>
    Private Shared ReadOnly BaseUrl As String = $"http://127.0.0.1:{StartServer("chat")}/v1"

    <Fact>
    Public Async Function PlainReplyRestatesTheQuestion() As Task
        Dim service As New WPFTEST.DeepSeekService(StandIn.Servers.ChatKey, "m", BaseUrl, False)
        Dim response = Await service.ChatCompletionAsync(UserMessage("hello"))
        ' The reply echoes the question with its length, and the prompt token count equals that
        ' length. For "hello" both are 5.
        Assert.Equal("You said: hello (5 characters)", response.Choices(0).Message.Content)
        Assert.Equal(5, response.Usage.PromptTokens)
    End Function

    <Fact>
    Public Async Function StreamRaisesChunksAndUsage() As Task
        Dim service As New WPFTEST.DeepSeekService(StandIn.Servers.ChatKey, "m", BaseUrl, False)
        Dim text As New Text.StringBuilder()
        Dim usage As WPFTEST.UsageEventArgs = Nothing
        ' The last event has IsDone set and is skipped, so only the data pieces are joined into
        ' the reply text.
        AddHandler service.StreamChunkReceived, Sub(s, e) If Not e.IsDone Then text.Append(e.Data)
        AddHandler service.UsageReceived, Sub(s, e) usage = e
        Await service.ChatCompletionStreamAsync(UserMessage("abc"))
        Assert.Equal("You said: abc (3 characters)", text.ToString())
        ' For "abc" the usage event reports 3 cache-miss tokens, the same character count the
        ' reply states.
        Assert.Equal(3, usage.PromptCacheMissTokens)
    End Function

    <Fact>
    Public Async Function StreamKeepsReasoningApart() As Task
        ' The fourth argument is True here and False in the other chat tests. The fifth argument
        ' "max" is given only here.
        Dim service As New WPFTEST.DeepSeekService(StandIn.Servers.ChatKey, "m", BaseUrl, True, "max")
        ' Unlike ChatCompletionStreamAsync, which reports through events, this call returns the
        ' reasoning text and the answer text as separate fields.
        Dim result = Await service.StreamChatCompletionAsync(UserMessage("hi"))
        Assert.Equal("The question has 2 characters.", result.ReasoningContent)
        Assert.Equal("You said: hi (2 characters)", result.Content)
    End Function

    <Fact>
    Public Async Function WrongKeySetsLastErrorAndThrows() As Task
        Dim service As New WPFTEST.DeepSeekService("wrong", "m", BaseUrl, False)
        ' Any exception type is accepted. LastError must still hold the 401 text afterwards, so
        ' the service records the error before it throws.
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() service.ChatCompletionAsync(UserMessage("x")))
        Assert.Contains("401", service.LastError)
    End Function
End Class

Public Class SettingsTests
    Private Shared Function TempPath() As String
        ' A GUID name gives a path that does not exist yet, so Load starts from a missing file.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
    End Function

    <Fact>
    Public Sub StoreRoundTripKeepsActiveProvider()
        Dim path = TempPath()
        Dim config = WPFTEST.ConfigManager.Load(path)
        WPFTEST.SettingsStore.EnsureProviderExists(config, "a", "A", "http://a")
        WPFTEST.SettingsStore.EnsureProviderExists(config, "b", "B", "http://b")
        ' Index 1 is provider "b" because providers are appended in the order EnsureProviderExists
        ' is called.
        config.ApiProviders(1).Model = New List(Of String) From {"m1", "m2"}
        config.ApiProviders(1).SelectedModel = "m2"
        config.SelectedProviderId = "b"
        WPFTEST.ConfigManager.Save(path, config)
        ' SaveProvidersAndReturnConfig reads the saved file again. The active provider is chosen
        ' from disk by SelectedProviderId, and its SelectedModel "m2" must survive the round trip.
        Dim active = WPFTEST.SettingsStore.GetActiveProvider(WPFTEST.SettingsStore.SaveProvidersAndReturnConfig(path))
        Assert.Equal("b", active.Id)
        Assert.Equal("m2", active.SelectedModel)
    End Sub

    <Fact>
    Public Sub MissingFileGivesEmptyConfigAndNoDuplicates()
        Dim config = WPFTEST.ConfigManager.Load(TempPath())
        Assert.Empty(config.ApiProviders)
        WPFTEST.SettingsStore.EnsureProviderExists(config, "a", "A", "http://a")
        ' The same id "a" with a different name and URL adds nothing. Whether the existing entry
        ' is updated is not checked.
        WPFTEST.SettingsStore.EnsureProviderExists(config, "a", "A2", "http://a2")
        Assert.Single(config.ApiProviders)
    End Sub

    <Fact>
    Public Async Function AskAiSimpleUsesTheActiveProvider() As Task
        Dim port = StartServer("chat")
        ' ConfigHelper.GetApiKey and AskAiSimpleAsync take no path, so the config is written to
        ' the default location. This replaces whatever is already there.
        Dim path = WPFTEST.ConfigManager.DefaultConfigPath
        Dim config = New WPFTEST.ApiConfigData With {.SelectedProviderId = "local"}
        config.ApiProviders.Add(New WPFTEST.ApiProviderConfig With {.Id = "local", .Name = "L", .BaseUrl = $"http://127.0.0.1:{port}/v1", .ApiKey = StandIn.Servers.ChatKey, .SelectedModel = "m"})
        WPFTEST.ConfigManager.Save(path, config)
        Assert.Equal(StandIn.Servers.ChatKey, WPFTEST.ConfigHelper.GetApiKey())
        ' "SUM?" has 4 characters, which the echoed reply reports.
        Assert.Equal("You said: SUM? (4 characters)", Await WPFTEST.ChatApiHelper.AskAiSimpleAsync("SUM?"))
    End Function
End Class

Public Class AuthTests
    ''' <summary>
    ''' Both auth tests share this server and use different email addresses, so their accounts do
    ''' not collide.
    ''' </summary>
    Private Shared ReadOnly AuthUrl As String = $"http://127.0.0.1:{StartServer("auth")}"

    <Fact>
    Public Async Function SignUpVerifySignIn() As Task
        Dim client As New WPFTEST.SupabaseAuthClient(AuthUrl)
        Assert.True((Await client.SignUpWithEmailAsync("a@b.cn", "secret1")).Success)
        Dim wrong = Await client.VerifySignUpAsync("a@b.cn", "000000x")
        Assert.False(wrong.Success)
        Assert.Contains("invalid", wrong.ErrorMessage)
        ' LastCode returns the code the server issued for this address, which is the only code
        ' that passes verification.
        Assert.True((Await client.VerifySignUpAsync("a@b.cn", StandIn.Servers.LastCode("a@b.cn"))).Success)
        ' A failed login must leave the client unauthenticated.
        Assert.False((Await client.LoginWithEmailAsync("a@b.cn", "bad")).Success)
        Assert.False(client.IsAuthenticated)
        Assert.True((Await client.LoginWithEmailAsync("a@b.cn", "secret1")).Success)
        Assert.True(client.IsAuthenticated)
        Assert.Equal("a@b.cn", client.CurrentUserEmail)
    End Function

    <Fact>
    Public Async Function RecoveryCodeIsSentForKnownUser() As Task
        Dim client As New WPFTEST.SupabaseAuthClient(AuthUrl)
        Await client.SignUpWithEmailAsync("r@b.cn", "secret1")
        ' The requested type "recovery" comes back in the result. An address that was never signed
        ' up fails.
        Dim sent = Await client.SendSignUpOtpAsync("r@b.cn", "recovery")
        Assert.True(sent.Success)
        Assert.Equal("recovery", sent.Type)
        Assert.False((Await client.SendSignUpOtpAsync("nobody@b.cn", "recovery")).Success)
    End Function

    <Fact>
    Public Async Function ActivationQueryIsRefused() As Task
        Dim port = StartServer("activation")
        Using http As New HttpClient()
            ' %40 encodes the @ in the address. Looking up an activation by email must get a
            ' non-success status.
            Dim resp = Await WPFTEST.SecureWrapper.SendSecureRequestAsync(http, HttpMethod.Get, $"http://127.0.0.1:{port}/api/activation?email=a%40b.cn", CancellationToken.None)
            Assert.False(resp.IsSuccessStatusCode)
            Dim redeem = Await WPFTEST.SecureWrapper.SendSecureRequestAsync(http, HttpMethod.Get, $"http://127.0.0.1:{port}/api/redeem?code=ABCD1234EFGH5678", CancellationToken.None)
            ' The check matches the exact JSON text, including the space after the colon.
            Assert.Contains("""success"": false", Await redeem.Content.ReadAsStringAsync())
        End Using
    End Function
End Class

Public Class AddInTests
    <Fact>
    Public Sub PreviewOfTextFileAndMissingFile()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(path, "hello preview")
        ' The test is a Sub, so Wait blocks until the preview is generated before BuildPreviewJson
        ' reads it. The size 13 is the length of "hello preview".
        WPFTEST.PreviewGenerator.GeneratePreviewAsync(path).Wait()
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(WPFTEST.PreviewGenerator.BuildPreviewJson(path))
        Assert.Equal("hello preview", json.Value(Of String)("text"))
        Assert.Equal(13, json.Value(Of Integer)("size"))
        File.Delete(path)
        ' Generating again after the file is deleted must make BuildPreviewJson return Nothing
        ' instead of the earlier preview.
        WPFTEST.PreviewGenerator.GeneratePreviewAsync(path).Wait()
        Assert.Null(WPFTEST.PreviewGenerator.BuildPreviewJson(path))
    End Sub

    <Fact>
    Public Sub SettingsInstanceMovesLegacyFileAndFillsSkillIds()
        Dim fixedPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AIExcelCopilot", "excelai-settings.json")
        ' Deleting the fixed file first means the settings must be created from the legacy file in
        ' the temp folder.
        If File.Exists(fixedPath) Then File.Delete(fixedPath)
        Dim legacyPath = Path.Combine(Path.GetTempPath(), "AIExcelCopilot_settings.json")
        ' The skill is written without an Id, so a value is expected to be generated for it on
        ' load.
        File.WriteAllText(legacyPath, "{""ActiveProviderId"": ""p"", ""Providers"": [{""Id"": ""p"", ""BaseUrl"": ""http://p/v1""}], ""Skills"": [{""Name"": ""s""}]}")
        Dim settings = WPFTEST.MySettings.Instance
        File.Delete(legacyPath)
        Assert.True(File.Exists(fixedPath))
        Assert.Equal("http://p/v1", settings.ActiveBaseUrl)
        Assert.False(String.IsNullOrEmpty(settings.Skills(0).Id))
        ' The generated skill Id must also be written to the fixed file, not only held in memory.
        Assert.Contains(settings.Skills(0).Id, File.ReadAllText(fixedPath))
    End Sub

    <Fact>
    Public Sub SettingsFileSurvivesFailedSaveAndUnreadableFile()
        Dim fixedPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AIExcelCopilot", "excelai-settings.json")
        ' Reflection calls the non-public shared Load with no arguments, so each call reads the
        ' file again instead of going through Instance.
        Dim load = Function() CType(GetType(WPFTEST.MySettings).GetMethod("Load", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing), WPFTEST.MySettings)
        Directory.CreateDirectory(Path.GetDirectoryName(fixedPath))
        File.WriteAllText(fixedPath, "{""ActiveProviderId"": ""p"", ""Providers"": [{""Id"": ""p"", ""BaseUrl"": ""http://p/v1""}], ""Skills"": [{""Name"": ""s""}]}")
        ' Another program reading the file makes the save of the new skill id fail.
        Using reader As New FileStream(fixedPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Opening the file read-only with FileShare.Read blocks writing. Load must still
            ' return the values it read.
            Assert.Equal("http://p/v1", load().ActiveBaseUrl)
        End Using
        ' The next load sees unreadable JSON.
        File.WriteAllText(fixedPath, "{ broken")
        Dim defaults = load()
        ' The object loaded from the unreadable file must fail to save. The file must keep its
        ' broken text, so a failed load never overwrites it.
        Assert.ThrowsAny(Of Exception)(Sub() defaults.Save())
        Assert.Equal("{ broken", File.ReadAllText(fixedPath))
        ' Both settings tests use this same fixed file. xUnit runs tests within one class one
        ' after another.
        File.Delete(fixedPath)
    End Sub
End Class
