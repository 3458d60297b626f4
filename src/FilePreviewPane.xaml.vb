' Shows, in a WebView2 page, a file found with the Everything SDK and a preview of it. A search
' runs off the UI thread. SearchWithEverything queries the 64-bit or 32-bit SDK DLL under the
' given folder. SearchAllFiles checks the first hit against the root folder, using
' SanitizeShortSegments to repair paths that contain ~N~ segments. It then formats the file size,
' passes the result to the caller's callback and posts preview JSON to the page through the
' dispatcher. Generation counters are captured when work starts and compared in the continuations,
' so results from an older root, search or preview are dropped.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class FilePreviewPane

    ''' <summary>
    ''' The search continuation checks this flag and drops its result while it is False.
    ''' </summary>
    Private _isInit As Boolean = False
    Private _rootPath As String = ""
    Private _pageReady As Boolean = False
    Private _searchCancellation As CancellationTokenSource
    ' 代际计数器：每次切换根目录/搜索词递增，回调中比对以丢弃过期结果。
    Private _treeGeneration As Integer = 0
    ''' <summary>
    ''' Read when a preview starts and compared when it finishes; a change in between means a newer
    ''' preview was asked for, so the older JSON is not posted.
    ''' </summary>
    Private _previewGeneration As Integer = 0
    ' 聊天消息菜单「预览」产生的本地 Office 应急副本（id → 临时文件路径），
    ' 经 previewLocalFile 自定义通道映射到 Console Host 虚拟域名。
    Private ReadOnly _localPreviewFiles As New Dictionary(Of Integer, String)
    Private _nextLocalPreviewFileId As Integer = 0

#Region "Everything SDK Interop"

    ' 通过 64位 SDK
    <DllImport("Everything64.dll", EntryPoint:="Everything_SetSearchW", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything64SetSearch(search As String)
    End Sub

    ''' <summary>
    ''' Each 64-bit import has a 32-bit twin with the same entry point below; SearchWithEverything
    ''' calls only one set, chosen at run time.
    ''' </summary>
    <DllImport("Everything64.dll", EntryPoint:="Everything_QueryW", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything64Query(wait As Boolean) As Boolean
    End Function

    <DllImport("Everything64.dll", EntryPoint:="Everything_GetNumResults", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything64GetNumResults() As UInteger
    End Function

    <DllImport("Everything64.dll", EntryPoint:="Everything_GetResultFullPathNameW", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything64GetResultFullPathName(index As UInteger, buffer As System.Text.StringBuilder, length As UInteger) As UInteger
    End Function

    <DllImport("Everything64.dll", EntryPoint:="Everything_SetMax", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything64SetMax(maxResults As UInteger)
    End Sub

    <DllImport("Everything64.dll", EntryPoint:="Everything_SetRequestFlags", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything64SetRequestFlags(flags As UInteger)
    End Sub

    <DllImport("Everything64.dll", EntryPoint:="Everything_GetResultAttributes", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything64GetResultAttributes(index As UInteger) As UInteger
    End Function

    ' 通过 32位 SDK
    <DllImport("Everything32.dll", EntryPoint:="Everything_SetSearchW", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything32SetSearch(search As String)
    End Sub

    <DllImport("Everything32.dll", EntryPoint:="Everything_QueryW", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything32Query(wait As Boolean) As Boolean
    End Function

    <DllImport("Everything32.dll", EntryPoint:="Everything_GetNumResults", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything32GetNumResults() As UInteger
    End Function

    <DllImport("Everything32.dll", EntryPoint:="Everything_GetResultFullPathNameW", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything32GetResultFullPathName(index As UInteger, buffer As System.Text.StringBuilder, length As UInteger) As UInteger
    End Function

    <DllImport("Everything32.dll", EntryPoint:="Everything_SetMax", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything32SetMax(maxResults As UInteger)
    End Sub

    <DllImport("Everything32.dll", EntryPoint:="Everything_SetRequestFlags", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Sub Everything32SetRequestFlags(flags As UInteger)
    End Sub

    <DllImport("Everything32.dll", EntryPoint:="Everything_GetResultAttributes", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function Everything32GetResultAttributes(index As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Adds a DLL search directory so the bare Everything DLL names in the imports above resolve
    ''' from the add-in folder when they are first called.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetDllDirectory", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetDllDirectory(pathName As String) As Boolean
    End Function

    ''' <summary>
    ''' 使用 Everything SDK 搜索文件
    ''' </summary>
    Private Function SearchWithEverything(searchText As String, folderPath As String) As List(Of SearchResult)
        ' Ends up empty, or only partly filled, when the SDK is missing or throws, because the
        ' catch below only logs.
        Dim results As New List(Of SearchResult)
        Try
            ' Falls back to the add-in root when there is no Tools folder; this has to run before
            ' the first SDK call because DllImport loads the DLL lazily on that call.
            Dim sdkDir As String = Path.Combine(WpsAddinRoot, "Tools")
            If Not Directory.Exists(sdkDir) Then sdkDir = WpsAddinRoot
            SetDllDirectory(sdkDir)
            ' 构建搜索查询：限定子目录、排除隐藏/系统/回收站内容（不显示已删除等不可见目录）
            Dim query As String = $"p:""{folderPath}"" !attrib:H !attrib:S !path:$RECYCLE.BIN *{searchText}*"
            Dim proc = Process.GetCurrentProcess()
            ' Uses the 64-bit DLL when the host product name mentions x64 or AMD64 or the process
            ' itself is 64-bit, since a process can load only a DLL of its own bitness.
            Dim is64Bit As Boolean = proc.MainModule.FileVersionInfo.ProductName.Contains("x64") _
                OrElse proc.MainModule.FileVersionInfo.ProductName.Contains("AMD64") _
                OrElse Environment.Is64BitProcess
            ' 使用 SDK 进行搜索
            If is64Bit Then
                ' Caps the query at 200 hits and requests a fixed set of result fields; both calls
                ' set SDK state that the following query uses.
                Everything64SetMax(200)
                Everything64SetRequestFlags(&H1UI Or &H2UI _
                    Or &H10UI Or &H40UI)

                ' 设置搜索词
                Everything64SetSearch(query)

                ' 执行查询
                If Everything64Query(True) Then
                    Dim numResults As UInteger = Everything64GetNumResults()
                    ' One 1024-character buffer is reused for every hit, and its capacity is
                    ' passed as the length the SDK may write.
                    Dim sb As New System.Text.StringBuilder(1024)

                    For i As UInteger = 0 To numResults - 1
                        ' 获取结果路径
                        sb.Clear()
                        Everything64GetResultFullPathName(i, sb, CUInt(sb.Capacity))
                        Dim fullpath As String = sb.ToString()


                        ' Hits with an empty path are skipped; SourceFolder is tagged with the DLL
                        ' bitness and the full path.
                        If Not String.IsNullOrEmpty(fullpath) Then
                            Dim fileName As String = Path.GetFileName(fullpath)

                            results.Add(New SearchResult With {
                                .FileName = fileName,
                                .FilePath = fullpath,
                                .SourceFolder = $"DLL64 {fullpath}"
                            })
                        End If
                    Next
                End If
            Else
                ' Same sequence as the 64-bit branch, against the 32-bit DLL.
                Everything32SetMax(200)
                Everything32SetRequestFlags(&H1UI Or &H2UI _
                    Or &H10UI Or &H40UI)

                ' 设置搜索词
                Everything32SetSearch(query)

                ' 执行查询
                If Everything32Query(True) Then
                    Dim numResults As UInteger = Everything32GetNumResults()
                    Dim sb As New System.Text.StringBuilder(1024)

                    For i As UInteger = 0 To numResults - 1
                        ' 获取结果路径
                        sb.Clear()
                        Everything32GetResultFullPathName(i, sb, CUInt(sb.Capacity))
                        Dim fullpath As String = sb.ToString()


                        If Not String.IsNullOrEmpty(fullpath) Then
                            Dim fileName As String = Path.GetFileName(fullpath)

                            results.Add(New SearchResult With {
                                .FileName = fileName,
                                .FilePath = fullpath,
                                .SourceFolder = $"DLL32 {fullpath}"
                            })
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any failure, a missing DLL included, is logged, and the hits gathered so far are
            ' returned.
            Debug.WriteLine($"Everything SDK 搜索失败: {ex.Message}")
        End Try

        Return results
    End Function

#End Region


    ''' <summary>
    ''' 从 Everything 返回的原始路径中提取短格式 ~N~ 段，
    ''' 返回 (用于 File.Exists 的规范化路径, 用于显示和回调的路径)。
    ''' Everything 偶尔返回含混合 8.3 短段的无效格式
    ''' （如 C:\Users\...\~16~NCM\...\Downloads）；规范化到 %USERPROFILE%
    ''' 从而匹配实际文件位置。
    ''' </summary>
    Private Shared Function SanitizeShortSegments(raw As String, rootPath As String) As (String, String)
        ' Null or empty input comes back unchanged in both slots.
        If String.IsNullOrEmpty(raw) Then Return (raw, raw)
        ' Only paths that contain a ~digits~ segment are rewritten; all others come back as (raw,
        ' raw).
        If Not System.Text.RegularExpressions.Regex.IsMatch(raw, "~\d+~") Then
            Return (raw, raw)
        End If
        Dim firstIdx As Integer = raw.IndexOf(rootPath, StringComparison.OrdinalIgnoreCase)
        ' A match at index 0 (the path already starts with the root) or no match (-1) leaves the
        ' path unchanged.
        If firstIdx > 0 Then
            ' Skips the root and the separator after it, whether or not rootPath ends in a
            ' backslash: raw "X\~2~Y\C:\Data\a.xlsx" with root "C:\Data" gives firstIdx 7, skips
            ' 7+7+1 = 15 characters and yields "C:\Data\a.xlsx".
            Dim sanitized As String = Path.Combine(rootPath, raw.Substring(firstIdx + rootPath.TrimEnd("\"c).Length + 1))
            Return (sanitized, raw)
        End If
        Return (raw, raw)
    End Function

    ''' <summary>
    ''' Runs the Everything query off the UI thread and chains a continuation that resolves the
    ''' first hit against rootPath; gen must be the _treeGeneration value when the search was
    ''' requested, and callback gets a one-item list when a file is found.
    ''' </summary>
    Private Function SearchAllFiles(searchText As String, token As CancellationToken, rootPath As String, gen As Integer, callback As Action(Of List(Of SearchResult))) As Task
        Return Task.Run(
        Sub()
            Try
                Dim onSearched As Action(Of Task(Of List(Of SearchResult))) =
                    Sub(prevTask)
                        ' Ends stale work here: a cancelled token or a changed _treeGeneration
                        ' means a newer root or search has replaced this one.
                        If token.IsCancellationRequested OrElse gen <> _treeGeneration Then Return
                        If Not _isInit Then Return
                        ' No hit, or no SDK, gives the caller an empty list.
                        If prevTask.Result.Count = 0 Then
                            callback(New List(Of SearchResult))
                            Return
                        End If
                        ' The first hit's full path as Everything reported it, so a hit in a
                        ' subfolder of the root is found where it lies.
                        Dim rawPath As String = prevTask.Result(0).FilePath
                        Dim segments = SanitizeShortSegments(rawPath, rootPath)
                        Dim filePath As String = segments.Item1          ' 规范化路径，用于 File.Exists / 预览
                        Dim displayPath As String = segments.Item2       ' 原始路径，用于回调 / 规范化前的 WebView 数据
                        If File.Exists(filePath) Then
                            Dim info As New FileInfo(filePath)
                            Dim sizeText = ""
                            ' Sizes are rounded up to one decimal, for example 1500 bytes is
                            ' 1.4648 KB, times 10 is 14.648, ceiling 15, so "1.5KB"; 3,000,000
                            ' bytes gives 2.861 MB and "2.9MB".
                            If info.Length < 1024 Then
                                sizeText = info.Length & "B"
                            ElseIf info.Length < 1024 * 1024 Then
                                sizeText = Math.Ceiling(info.Length / 1024 * 10) / 10 & "KB"
                            Else
                                sizeText = Math.Ceiling(info.Length / (1024 * 1024) * 10) / 10 & "MB"
                            End If
                            ' SourceFolder holds the size text here, and FilePath holds the
                            ' unsanitized path, so callers see the path as Everything reported it.
                            Dim result As New SearchResult With {
                                    .FileName = info.Name,
                                    .FilePath = displayPath,
                                    .FileType = info.Extension.TrimStart("."c).ToLower(),
                                    .SourceFolder = sizeText
                                }
                            ' 生成并通过 WebView 发送预览
                            Dim startPreview As Action = Sub()
                                                   ' Captured before generation starts so that a
                                                   ' preview requested in the meantime can be detected
                                                   ' when this one completes.
                                                   Dim previewGeneration As Integer = _previewGeneration
                                                   Dim generateTask As Task = PreviewGenerator.GeneratePreviewAsync(filePath)
                                                   generateTask.ContinueWith(
                                                       Sub(t)
                                                           ' Posts only if no newer preview was asked for and
                                                           ' the sanitized path equals the displayed path.
                                                           If previewGeneration <> _previewGeneration OrElse filePath <> result.FilePath Then Return
                                                           Dim json = PreviewGenerator.BuildPreviewJson(filePath)
                                                           If json IsNot Nothing Then
                                                               ' The continuation runs on a pool thread, so the
                                                               ' post to WebView2 is marshalled onto the UI thread.
                                                               Dispatcher.Invoke(Sub() WebViewPane.CoreWebView2.PostWebMessageAsJson(json))
                                                           End If
                                                       End Sub)
                                               End Sub
                            ' The preview is generated in the background while the callback is
                            ' invoked right away with the single result.
                            startPreview()
                            callback(New List(Of SearchResult) From {result})
                            Return
                        End If
                        ' When the reported file does not exist, searches again with the
                        ' first hit's name joined to the search text; it keeps the same token,
                        ' root and generation, so newer work still cancels the retry.
                        SearchAllFiles(Path.Combine(prevTask.Result(0).FileName, searchText), token, rootPath, gen, callback)
                    End Sub
                ' SearchWithEverything blocks on the SDK query, so it runs in its own task and the
                ' continuation is attached to that task.
                Task.Run(Function() As List(Of SearchResult)
                             Return SearchWithEverything(searchText, rootPath)
                         End Function).ContinueWith(onSearched)

            Catch ex As Exception
                ' Errors raised while scheduling the search are logged; the token passed to
                ' Task.Run also stops the task from starting if it is already cancelled.
                Debug.WriteLine($"搜索出错: {ex.Message}")
                Return
            End Try
        End Sub, token)
    End Function


    ''' <summary>
    ''' Starts the page once: the pane's WebView2 shows FilePreview.html from the add-in's folder
    ''' and takes its messages.
    ''' </summary>
    Private Async Sub FilePreviewControl_Loaded(sender As Object, e As RoutedEventArgs)
        If _isInit Then Return
        _isInit = True
        Await WebViewPane.EnsureCoreWebView2Async()
        AddHandler WebViewPane.CoreWebView2.WebMessageReceived, AddressOf OnPageMessage
        WebViewPane.CoreWebView2.Navigate(New Uri(Path.Combine(WpsAddinRoot, "Pages", "FilePreview.html")).AbsoluteUri)
    End Sub

    ''' <summary>A hidden pane drops the search still running.</summary>
    Private Sub FilePreviewControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Not CBool(e.NewValue) Then _searchCancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' "ready" marks the page as loaded; "search" starts a search of its root folder for its text,
    ''' ending the one before, and the results go back to the page as a "results" message.
    ''' </summary>
    Private Sub OnPageMessage(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        Dim msg = JObject.Parse(e.WebMessageAsJson)
        Select Case msg.Value(Of String)("type")
            Case "ready"
                _pageReady = True
            Case "search"
                _rootPath = msg.Value(Of String)("root")
                _searchCancellation?.Cancel()
                _searchCancellation = New CancellationTokenSource()
                _treeGeneration += 1
                _previewGeneration += 1
                SearchAllFiles(msg.Value(Of String)("text"), _searchCancellation.Token, _rootPath, _treeGeneration,
                               Sub(results) Dispatcher.Invoke(Sub() WebViewPane.CoreWebView2.PostWebMessageAsJson(
                                   JsonConvert.SerializeObject(New With {.type = "results", .items = results}))))
        End Select
    End Sub

    Public Sub New()
        ' Loading and visibility changes reach the pane through these handlers.
        AddHandler Me.Loaded, AddressOf FilePreviewControl_Loaded
        AddHandler Me.IsVisibleChanged, AddressOf FilePreviewControl_IsVisibleChanged
        InitializeComponent()
    End Sub

End Class
