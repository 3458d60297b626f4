' Carries one user's account and membership details, including email, VIP status, expiry, and
' devices bound against the allowed maximum.
Public Class UserInfo
    ''' <summary>当前 License 所属用户 ID</summary>
    Public Property Id As String
    ''' <summary>用户登录邮箱</summary>
    Public Property Email As String
    ''' <summary>会员到期时间</summary>
    Public Property ValidUntil As String
    ''' <summary>是否为 VIP 用户</summary>
    Public Property IsVip As Boolean
    ''' <summary>已绑定设备数</summary>
    Public Property DeviceCount As Integer
    ''' <summary>最大设备数</summary>
    Public Property MaxDevices As Integer
    ''' <summary>License 所属应用名称</summary>
    Public Property AppName As String
End Class
