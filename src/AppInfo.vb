Public Module AppInfo
    Public Const AppName As String = "ExcelAIMind"  '常量定义 AppName，值为 "ExcelAIMind"，Public 表示全局可见。
    Public Const SupabaseBaseUrl As String = "https://backend.appmiaoda.com/projects/YOUR_PROJECT_ID"
    Public Const SupabaseAnonKey As String = "YOUR_SUPABASE_ANON_KEY" '第一套账密
    Public Const ActivationAnonKey As String = "YOUR_ACTIVATION_ANON_KEY" '第二套账密，只有激活密钥独立安全的数据库，不然泄密可直接注册激活码
    Public Const ActivationBaseUrl As String = "https://backend.miaoda.online/projects/YOUR_ACTIVATION_PROJECT_ID"

    ''' <summary>The add-in's own folder, the one its assembly was loaded from.</summary>
    Public ReadOnly Property WpsAddinRoot As String
        Get
            Return System.IO.Path.GetDirectoryName(GetType(AppInfo).Assembly.Location)
        End Get
    End Property
End Module
