' Lets the user choose, add, delete and edit AI service providers kept in the config file, and
' shows the account balance for the siliconflow provider. Each handler loads the config again from
' ConfigManager.DefaultConfigPath instead of keeping it in a field. Add and delete save their
' change to the file at once and bind the copy to the combo box. SaveCurrentProviderUi writes the
' fields into the selected provider, and Closing calls it before copying the active provider into
' the public properties for the caller.
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json

Partial Public Class SettingsWindow
    Inherits Window

    ''' <summary>
    ''' These properties are the window's input and output: Loaded reads them to fill the
    ''' controls, and Closing overwrites them with the active provider's values.
    ''' </summary>
    Public Property ApiKey As String
    Public Property SelectedModel As String
    Public Property BaseUrl As String
    Public Property ProviderId As String

    ''' <summary>
    ''' One client per window, reused by every balance request.
    ''' </summary>
    Private _httpClient As New HttpClient()

    ''' <summary>
    ''' Set while Loaded fills the controls, so the SelectionChanged raised by assigning
    ''' SelectedValue does not reload models and balance halfway through setup.
    ''' </summary>
    Private _loadingProvider As Boolean

    ''' <summary>
    ''' 窗口加载时的初始化事件。
    ''' </summary>
    Private Sub SettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' 如果设置存在，则使用它们来初始化控件
        _loadingProvider = True

        ' 首先加载服务商列表
        ' Adds the siliconflow entry if it is missing and saves it, so there is a default item to
        ' select whose fields the file holds.
        Dim configData = SettingsStore.SaveProvidersAndReturnConfig(ConfigManager.DefaultConfigPath)
        ProviderComboBox.ItemsSource = configData.ApiProviders
        ProviderComboBox.DisplayMemberPath = "Name"
        ' Items show Name, and SelectedValue is matched against Id, so a provider is selected
        ' by assigning its id string.
        ProviderComboBox.SelectedValuePath = "Id"

        ' 再设置选中项
        Dim currentId = If(String.IsNullOrWhiteSpace(ProviderId), "siliconflow", ProviderId)
        ' An empty ProviderId falls back to "siliconflow".
        ProviderComboBox.SelectedValue = currentId

        If String.IsNullOrWhiteSpace(BaseUrl) Then
            BaseUrl = ConfigManager.DefaultBaseUrl
        End If

        ' These first values are replaced by LoadModelsForCurrentProvider below, which writes
        ' the stored address and key of the selected provider.
        BaseUrlTextBox.Text = BaseUrl

        ApiKeyTextBox.Password = ApiKey

        ' 设置模型选择
        LoadModelsForCurrentProvider()

        ' Cleared only after the models are loaded, so user selection changes from now on
        ' trigger reloads.
        _loadingProvider = False

        ' 加载余额
        LoadBalance()
    End Sub

    ''' <summary>
    ''' Saves the UI fields first, then reads the saved config back to fill the public
    ''' properties.
    ''' </summary>
    Private Sub SettingsWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' 在窗口关闭时保存设置
        SaveCurrentProviderUi()
        Dim configData = SettingsStore.SaveProvidersAndReturnConfig(ConfigManager.DefaultConfigPath)
        Dim active = SettingsStore.GetActiveProvider(configData)
        Me.ProviderId = active.Id
        ' Ids starting with "custom", such as "custom-yyyyMMddHHmmss" from the add button, keep
        ' their stored address; any other id, such as "siliconflow", gets
        ' ConfigManager.DefaultBaseUrl.
        Me.BaseUrl = If(active.Id Like "custom*", active.BaseUrl, ConfigManager.DefaultBaseUrl)
        Me.ApiKey = active.ApiKey
        Me.SelectedModel = active.SelectedModel
    End Sub

    ''' <summary>
    ''' Ignored during Loaded; afterwards refreshes fields, models and balance.
    ''' </summary>
    Private Sub ProviderComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _loadingProvider Then Return
        LoadModelsForCurrentProvider()
        LoadBalance()
    End Sub

    Private Sub AddProviderButton_Click(sender As Object, e As RoutedEventArgs)
        ' The id comes from the local time to the second, so two adds within the same second
        ' produce the same id.
        Dim newId = "custom-" & DateTime.Now.ToString("yyyyMMddHHmmss")
        Dim configData = ConfigManager.Load(ConfigManager.DefaultConfigPath)
        Dim provider = New ApiProviderConfig With {
            .Id = newId,
            .Name = "自定义",
            .BaseUrl = "https://api.openai.com",
            .ApiKey = "",
            .SelectedModel = "",
            .Model = New List(Of String)()
        }
        ' Saved at once, so the selection below and the save on closing find it in the file.
        configData.ApiProviders.Add(provider)
        ConfigManager.Save(ConfigManager.DefaultConfigPath, configData)

        ' Reset and then reassigned so the combo box rebuilds its items, including the new
        ' entry.
        ProviderComboBox.ItemsSource = Nothing
        ProviderComboBox.ItemsSource = configData.ApiProviders
        ProviderComboBox.SelectedValue = newId
        LoadModelsForCurrentProvider()
    End Sub

    Private Sub DeleteProviderButton_Click(sender As Object, e As RoutedEventArgs)
        ' SelectedValue holds the provider's Id; with nothing selected the delete does
        ' nothing.
        Dim selectedId = TryCast(ProviderComboBox.SelectedValue, String)
        If String.IsNullOrEmpty(selectedId) Then Return
        Dim configData = ConfigManager.Load(ConfigManager.DefaultConfigPath)
        Dim provider = configData.ApiProviders.FirstOrDefault(Function(p) p.Id = selectedId)
        If provider Is Nothing Then Return
        configData.ApiProviders.Remove(provider)
        ' Run again after removal, so deleting siliconflow itself brings it back; then saved.
        SettingsStore.EnsureProviderExists(configData, "siliconflow", "硅基流动", ConfigManager.DefaultBaseUrl)
        ConfigManager.Save(ConfigManager.DefaultConfigPath, configData)

        ProviderComboBox.ItemsSource = Nothing
        ProviderComboBox.ItemsSource = configData.ApiProviders
        ' After any delete the selection returns to siliconflow.
        ProviderComboBox.SelectedValue = "siliconflow"
        LoadModelsForCurrentProvider()
        LoadBalance()
    End Sub

    ''' <summary>
    ''' Copies the provider selected in the combo box (the first when none is) into the controls
    ''' and the public properties.
    ''' </summary>
    Private Sub LoadModelsForCurrentProvider()
        Dim configData = ConfigManager.Load(ConfigManager.DefaultConfigPath)
        configData.SelectedProviderId = TryCast(ProviderComboBox.SelectedValue, String)
        Dim provider = SettingsStore.GetActiveProvider(configData)
        BaseUrlTextBox.Text = provider.BaseUrl
        ApiKeyTextBox.Password = provider.ApiKey
        ModelComboBox.ItemsSource = Nothing
        ModelComboBox.ItemsSource = provider.Model
        ' A null or empty model list clears the selection; otherwise the stored SelectedModel
        ' is used only if it is in the list, so a list of "a","b" with stored "c" selects "a".
        If provider.Model IsNot Nothing AndAlso provider.Model.Count > 0 Then
            Dim selected = provider.SelectedModel
            If String.IsNullOrWhiteSpace(selected) OrElse Not provider.Model.Contains(selected) Then
                selected = provider.Model(0)
            End If
            ModelComboBox.SelectedItem = selected
        Else
            ModelComboBox.SelectedItem = Nothing
        End If
        ProviderId = provider.Id
        ' Same rule as in Closing: only ids starting with "custom" keep their own address.
        BaseUrl = If(provider.Id Like "custom*", provider.BaseUrl, ConfigManager.DefaultBaseUrl)
        ApiKey = provider.ApiKey
    End Sub

    ''' <summary>
    ''' Writes the three fields into the selected provider in a fresh load, records it as
    ''' selected and saves; an id not found in the file saves nothing.
    ''' </summary>
    Private Sub SaveCurrentProviderUi()
        Dim selectedId = TryCast(ProviderComboBox.SelectedValue, String)
        If String.IsNullOrEmpty(selectedId) Then Return
        Dim configData = ConfigManager.Load(ConfigManager.DefaultConfigPath)
        Dim provider = configData.ApiProviders.FirstOrDefault(Function(p) p.Id = selectedId)
        If provider Is Nothing Then Return
        provider.BaseUrl = BaseUrlTextBox.Text
        provider.ApiKey = ApiKeyTextBox.Password
        ' Nothing is stored when no model is selected.
        provider.SelectedModel = TryCast(ModelComboBox.SelectedItem, String)
        configData.SelectedProviderId = provider.Id
        ConfigManager.Save(ConfigManager.DefaultConfigPath, configData)
    End Sub

    ''' <summary>
    ''' 加载并显示SiliconFlow余额信息。
    ''' </summary>
    Private Async Sub LoadBalance()
        ' Async Sub, so callers continue without waiting; every failure inside the Try is
        ' shown in the window instead of being raised.
        Dim configData = ConfigManager.Load(ConfigManager.DefaultConfigPath)
        configData.SelectedProviderId = TryCast(ProviderComboBox.SelectedValue, String)
        Dim provider = SettingsStore.GetActiveProvider(configData)
        ' Only the siliconflow id, in any letter case, is queried; other providers get a
        ' notice.
        If Not String.Equals(provider.Id, "siliconflow", StringComparison.OrdinalIgnoreCase) Then
            BalanceText.Text = "仅 SiliconFlow 支持查询余额"
            BalanceStatus.Text = ""
            Return
        End If
        Dim currentApiKey = provider.ApiKey
        If String.IsNullOrWhiteSpace(currentApiKey) Then
            BalanceText.Text = "未设置API Key"
            BalanceStatus.Text = ""
            Return
        End If
        BalanceText.Text = "加载中..."
        BalanceStatus.Text = ""
        ' Disabled during the request and re-enabled in Finally on success or failure.
        RefreshBalanceButton.IsEnabled = False

        Try
            ' The address is fixed and does not use the provider's BaseUrl; the key is sent as
            ' a Bearer token.
            Dim request As New HttpRequestMessage(HttpMethod.Get, "https://api.siliconflow.cn/v1/user/info")
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", currentApiKey)

            Dim response = Await _httpClient.SendAsync(request)
            ' The body is read before the status check so the error message can include the
            ' server's reply.
            Dim json = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then
                Throw New Exception($"API 请求失败，状态码: {response.StatusCode}. {json}")
            End If

            ' 解析JSON
            Dim data = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json)
            ' Expects a top-level "data" object; a missing key or another shape throws and
            ' ends in the Catch.
            Dim dataNode = CType(data("data"), Newtonsoft.Json.Linq.JObject)

            ' totalBalance is converted to Decimal and shown with two decimals, e.g. 12.3
            ' becomes "12.30 (CNY)".
            Dim balance = Convert.ToDecimal(dataNode("totalBalance"))

            BalanceText.Text = $"{balance:F2} (CNY)"
            ' Local time in 24-hour form.
            BalanceStatus.Text = "刷新于: " & Date.Now.ToString("HH:mm:ss")

        Catch ex As Exception
            ' Network errors, a non-success status and parse errors all end here.
            BalanceText.Text = "获取失败"
            BalanceStatus.Text = $"错误: {ex.Message}"
        Finally
            RefreshBalanceButton.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' 刷新余额按钮事件
    ''' </summary>
    Private Sub RefreshBalance_Click(sender As Object, e As RoutedEventArgs)
        ' Runs the full check again, including the provider and key tests.
        LoadBalance()
    End Sub


End Class
