' Holds the add-in's sign-in state in memory in one shared module: email, expiry, VIP flag, token,
' password and a logged-in flag. It also fixes the paths of the user state file and the logout
' flag file.
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Module AuthState

    Private ReadOnly StatePath As String = Path.Combine(ApplicationInfoService.GetAppDataPath(), "formula_user.json")
    Private ReadOnly LogoutFlagPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "ExcelAI助手", "license.dat")

    Public Property HasLoggedOut As Boolean
    Private ReadOnly _sync As New Object()

    ' ===== 当前内存登录态 =====
    Public Property CurrentEmail As String
    Public Property CurrentValidUntil As String
    Public Property CurrentIsVip As Boolean
    Public Property CurrentToken As String
    Public Property CurrentPassword As String
    Public Property IsLoggedIn As Boolean
    Public ReadOnly Property HasToken As Boolean
        Get
            ' A token only counts while IsLoggedIn is true, so a token left in CurrentToken after
            ' a logout does not count, and neither does a blank one.
            Return IsLoggedIn AndAlso Not String.IsNullOrWhiteSpace(CurrentToken)
        End Get
    End Property


End Module
