' The API provider settings that the settings window edits and the formula helper's AI reads: a
' JSON file under the add-in's app data folder holding the providers and the selected one's id.
Imports System.IO
Imports Newtonsoft.Json

Public Class ApiProviderConfig
    Public Property Id As String
    Public Property Name As String
    Public Property BaseUrl As String
    Public Property ApiKey As String
    Public Property SelectedModel As String
    Public Property Model As List(Of String)
End Class

Public Class ApiConfigData
    Public Property ApiProviders As New List(Of ApiProviderConfig)
    Public Property SelectedProviderId As String
End Class

Public Module ApplicationInfoService
    ''' <summary>The add-in's folder under the user's application data, created when missing.</summary>
    Public Function GetAppDataPath() As String
        Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName)
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module

Public Module ConfigManager
    Public Const DefaultBaseUrl As String = "https://api.siliconflow.cn"

    Public ReadOnly Property DefaultConfigPath As String
        Get
            Return Path.Combine(GetAppDataPath(), "api_config.json")
        End Get
    End Property

    ''' <summary>A missing or unreadable file gives an empty config.</summary>
    Public Function Load(path As String) As ApiConfigData
        Try
            If File.Exists(path) Then
                Dim data = JsonConvert.DeserializeObject(Of ApiConfigData)(File.ReadAllText(path))
                If data IsNot Nothing Then
                    If data.ApiProviders Is Nothing Then data.ApiProviders = New List(Of ApiProviderConfig)
                    Return data
                End If
            End If
        Catch ex As Exception
            Debug.WriteLine($"读取配置失败: {ex.Message}")
        End Try
        Return New ApiConfigData()
    End Function

    Public Sub Save(path As String, data As ApiConfigData)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, JsonConvert.SerializeObject(data, Formatting.Indented))
    End Sub
End Module

Public Module SettingsStore
    ''' <summary>Adds the provider when no provider has this id.</summary>
    Public Sub EnsureProviderExists(config As ApiConfigData, id As String, name As String, baseUrl As String)
        If config.ApiProviders.Any(Function(p) p.Id = id) Then Return
        config.ApiProviders.Add(New ApiProviderConfig With {.Id = id, .Name = name, .BaseUrl = baseUrl, .ApiKey = "", .SelectedModel = "", .Model = New List(Of String)()})
    End Sub

    ''' <summary>Saves the stored providers, with the default one kept present, and returns them.</summary>
    Public Function SaveProvidersAndReturnConfig(path As String) As ApiConfigData
        Dim config = Load(path)
        EnsureProviderExists(config, "siliconflow", "硅基流动", DefaultBaseUrl)
        Save(path, config)
        Return config
    End Function

    ''' <summary>The provider whose id is SelectedProviderId, else the first.</summary>
    Public Function GetActiveProvider(config As ApiConfigData) As ApiProviderConfig
        Return If(config.ApiProviders.FirstOrDefault(Function(p) p.Id = config.SelectedProviderId), config.ApiProviders.FirstOrDefault())
    End Function
End Module

Public Module ConfigHelper
    ''' <summary>The active provider's key, Nothing when no provider is stored.</summary>
    Public Function GetApiKey() As String
        Return GetActiveProvider(Load(DefaultConfigPath))?.ApiKey
    End Function
End Module

Public Module ChatApiHelper
    ''' <summary>Sends one user message to the active provider and returns the reply's text.</summary>
    Public Async Function AskAiSimpleAsync(question As String) As Task(Of String)
        Dim provider = GetActiveProvider(Load(DefaultConfigPath))
        Using service As New DeepSeekService(provider.ApiKey, provider.SelectedModel, provider.BaseUrl, False)
            Dim response = Await service.ChatCompletionAsync(New List(Of ChatMessage) From {New ChatMessage With {.Role = "user", .Content = question}})
            Return response.Choices(0).Message.Content
        End Using
    End Function
End Module
