Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.CompilerServices

Public NotInheritable Class AppLog
    ' 日志目录位于用户应用数据文件夹：%APPDATA%\<AppName>\Logs
    Private Shared ReadOnly LogDir As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName, "Logs")

    Private Shared ReadOnly LogPath As String = Path.Combine(LogDir, "app.log")

    ' 单文件最大体积（1 MB）。超过后下次写入时重命名为 .1（旧 .1 会被覆盖）。
    Private Const MaxBytes As Long = 1024 * 1024

    ' 同 key + 同 detail 在此窗口内只记一次（默认 5 秒）。超窗后再出现时打一条带命中次数的 summary。
    Private Const DedupSeconds As Integer = 5

    ' 多线程串行化写入 + 去重状态访问
    Private Shared ReadOnly _lock As New Object()

    ' key = key|前300字符；value = 首次出现时间
    Private Shared ReadOnly _recent As New Dictionary(Of String, DateTime)

    Private Const DedupDetailChars As Integer = 300
    Private Const RecentKeyLimit As Integer = 200

End Class
