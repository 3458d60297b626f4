' Keeps one process-wide settings object, loaded lazily from a JSON file in the roaming AppData
' folder and written back by Save. On first load a missing file is copied from one of two older
' locations. A loaded file then gets a non-null provider list, and skills without an id get one,
' which saves at once. An unreadable or invalid file yields defaults instead of an error; they are
' not bound to that file, so Save cannot overwrite it.
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' 可序列化的全局设置，支持 JSON 持久化到固定路径 %AppData%\AIExcelCopilot\excelai-settings.json
''' </summary>
Public Class MySettings

    ''' <summary>
    ''' Filled once by Instance under _lock, double-checked so later reads skip the lock.
    ''' </summary>
    Private Shared _instance As MySettings
    Private Shared _lock As New Object
    ''' <summary>
    ''' Private, so Newtonsoft.Json neither writes nor reads it; Load sets it after deserializing,
    ''' and Save throws if it is Nothing.
    ''' </summary>
    Private _configPath As String

    Private Const ConfigFolderName As String = "AIExcelCopilot"
    Private Const ConfigFileName As String = "excelai-settings.json"
    Private Const LegacyConfigFileName As String = "settings.json"
    Private Const LegacyTempFileName As String = "AIExcelCopilot_settings.json"

    Public Property ApiKey As String
    Public Property SelectedModel As String
    ''' <summary>
    ''' Empty string, not Nothing, when no provider is active or none has that id; with duplicate
    ''' ids the first match wins.
    ''' </summary>
    Public ReadOnly Property ActiveBaseUrl As String
        Get
            Dim id = Me.ActiveProviderId
            If String.IsNullOrEmpty(id) OrElse Me.Providers Is Nothing Then Return ""
            Dim p = Me.Providers.FirstOrDefault(Function(x) x.Id = id)
            Return If(p IsNot Nothing, p.BaseUrl, "")
        End Get
    End Property

    Public Property ActiveProviderId As String
    Public Property Providers As List(Of ApiProviderSetting)

    ' ========== 界面设置 ==========
    Public Property PaneWidth As Integer = 280
    ''' <summary>
    ''' Initializers run before deserialization fills properties, so keys missing from the file keep
    ''' these defaults.
    ''' </summary>
    Public Property PaneSideLeft As Boolean = False
    Public Property HtmlSaveDir As String = ""
    Public Property Skills As List(Of SkillItem) = New List(Of SkillItem)
    Public Property InputAreaHeight As Double = 94

    ''' <summary>
    ''' 配置变更事件，全局任一处修改后自动触发
    ''' </summary>
    Public Shared Event SettingsSaved As EventHandler

    ''' <summary>
    ''' 全局单例属性
    ''' </summary>
    Public Shared ReadOnly Property Instance As MySettings
        Get
            If _instance Is Nothing Then
                SyncLock _lock
                    If _instance Is Nothing Then
                        _instance = Load()
                        ' Raising SettingsSaved therefore writes the singleton to disk.
                        AddHandler SettingsSaved, AddressOf _instance.Save
                    End If
                End SyncLock
            End If
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' 支持的模型列表
    ''' </summary>
    Public Shared ReadOnly SupportedModels As String() = {
        "deepseek-v4-flash",
        "deepseek-v4-pro"
    }

    ''' <summary>
    ''' 从固定路径加载配置，文件不存在时返回默认设置实例
    ''' </summary>
    Private Shared Function Load() As MySettings
        ' 1. 优先使用固定路径
        Dim configPath = GetConfigFilePath()

        ' 2. 如果固定路径不存在，尝试从旧路径迁移
        If Not File.Exists(configPath) Then
            ' Tried only when the new file is absent, so migration never overwrites an existing
            ' file.
            MigrateFromLegacyPath(configPath)
        End If

        ' 3. 加载配置
        If File.Exists(configPath) Then
            Try
                Dim json As String = File.ReadAllText(configPath, System.Text.Encoding.UTF8)
                Dim settings = JsonConvert.DeserializeObject(Of MySettings)(json)
                If settings IsNot Nothing Then
                    ' Set before the fix-ups because EnsureSkillObjects may call Save, which
                    ' writes to this path.
                    settings._configPath = configPath
                    settings.MigrateLegacySettings()
                    settings.EnsureSkillObjects()
                    Return settings
                End If
            Catch
            End Try
        End If
        ' Reached on a missing file, a read or parse failure, or a file holding JSON null; the
        ' first supported model becomes the selection. Only a missing file gets the path.
        Dim defaultSettings = New MySettings With {.SelectedModel = SupportedModels(0)}
        If Not File.Exists(configPath) Then defaultSettings._configPath = configPath
        Return defaultSettings
    End Function

    Private Sub EnsureSkillObjects()
        If Skills Is Nothing Then
            Skills = New List(Of SkillItem)
        End If
        Dim needSave = False
        For Each s In Skills
            If String.IsNullOrWhiteSpace(s.Id) Then
                ' Format N gives 32 hex digits without hyphens.
                s.Id = Guid.NewGuid().ToString("N")
                needSave = True
            End If
        Next
        ' One save covers all assigned ids, so they stay the same on later loads. A failed save
        ' keeps the loaded settings, and the ids are assigned again on the next load.
        If needSave Then
            Try
                Save()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 获取固定的配置文件路径
    ''' </summary>
    Private Shared Function GetConfigFilePath() As String
        Dim appDataDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim configDir As String = Path.Combine(appDataDir, ConfigFolderName)
        Return Path.Combine(configDir, ConfigFileName)
    End Function

    ''' <summary>
    ''' 从旧路径（%TEMP% 或 %AppData%\settings.json）迁移到固定路径
    ''' </summary>
    Private Shared Sub MigrateFromLegacyPath(configPath As String)
        ' 尝试从 %TEMP%\AIExcelCopilot_settings.json 迁移
        Dim legacyPaths As New List(Of String) From {
            Path.Combine(Path.GetTempPath(), LegacyTempFileName),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), LegacyConfigFileName)
        }

        ' The temp copy is tried first; the first successful copy ends the loop, and a failed one
        ' moves on to the next.
        For Each legacyPath In legacyPaths
            If File.Exists(legacyPath) Then
                Try
                    ' 确保目标目录存在
                    Dim targetDir As String = Path.GetDirectoryName(configPath)
                    If Not Directory.Exists(targetDir) Then
                        Directory.CreateDirectory(targetDir)
                    End If

                    ' 复制文件到新路径
                    File.Copy(legacyPath, configPath, True)

                    Exit For
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' 保存配置到固定路径
    ''' </summary>
    Public Sub Save()
        ' 确保配置目录存在
        Dim configDir As String = Path.GetDirectoryName(_configPath)
        ' Creates the folder on first save; IO errors here or in the write reach the caller.
        If Not Directory.Exists(configDir) Then
            Directory.CreateDirectory(configDir)
        End If

        ' 序列化并保存
        Dim json As String = JsonConvert.SerializeObject(Me, Formatting.Indented)
        ' Public get-only properties such as ActiveBaseUrl and ActiveProvider are written too, and
        ' ignored on load because they have no setter.
        File.WriteAllText(_configPath, json, System.Text.Encoding.UTF8)
    End Sub

    Private LicenseKey As String

    Public Class ApiProviderSetting
        Public Property Id As String
        Public Property Name As String
        Public Property BaseUrl As String
        ''' <summary> 余额查询 API，留空表示不查询余额 </summary>
        Public Property BalanceUrl As String
        Public Property ApiKey As String
        Public Property Model As String
        Public Property ModelList As List(Of String)
        Public Property BalanceText As String
        Public Property IsBuiltIn As Boolean
        Public Property IsEnabled As Boolean = True
        ''' <summary>
        ''' Off by default here, while the chat client's constructor defaults to thinking on.
        ''' </summary>
        Public Property ThinkingEnabled As Boolean = False
        Public Property ReasoningEffort As String = "high"
        Public Property SupportsVision As Boolean
    End Class

    ''' <summary>
    ''' 获取当前活跃的 API Provider
    ''' </summary>
    Public ReadOnly Property ActiveProvider As ApiProviderSetting
        Get
            Dim id = ActiveProviderId
            If String.IsNullOrEmpty(id) OrElse Providers Is Nothing Then Return Nothing
            ' Same lookup as ActiveBaseUrl, but gives Nothing instead of an empty string when
            ' nothing matches.
            Return Providers.FirstOrDefault(Function(p) p.Id = id)
        End Get
    End Property

    Private Sub MigrateLegacySettings()
        ' Gives callers a non-null provider list after any successful load.
        If Providers Is Nothing Then Providers = New List(Of ApiProviderSetting)
    End Sub

End Class
