' Builds a catalog of Excel worksheet function entries, groups them under category buttons,
' filters them by category and search text, and shows the selected entry's syntax and arguments in
' a detail panel. The first pane to load builds the catalog on a large-stack background thread and
' publishes it to a shared cache. Panes that open while that build is running poll until the
' shared pending marker clears. Once data is available, InitFormulaCategories, ApplyFormulaFilter
' and InitFirstFormula run in that order on the UI thread. Selecting an item fills the detail
' panel, the insert button writes the entry's syntax into Excel's active cell, and two AI buttons
' send the name and syntax to a chat helper and strip unwanted lines from the reply.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class FormulaHelperPane
    Inherits UserControl

    ''' <summary>
    ''' The list this pane filters and counts. When it is taken from the shared cache it holds
    ''' the same FormulaInfo objects, so edits made to an entry in UpdateDetailPanel are seen by
    ''' every pane using the cache.
    ''' </summary>
    Private _formulas As List(Of FormulaInfo)
    ''' <summary>
    ''' The entry last passed to UpdateDetailPanel. The insert, explain and AI-generate buttons
    ''' read it rather than the list box selection.
    ''' </summary>
    Private _currentFormula As FormulaInfo
    Private _isUpdating As Boolean
    ''' <summary>
    ''' Nothing means "all categories". Otherwise it holds a button Tag and is compared
    ''' case-insensitively against FormulaInfo.Category.
    ''' </summary>
    Private _selectedCategory As String
    Private _dragSourceCategory As String
    ''' <summary>
    ''' Maps a category name to its button glyph. A category without an icon falls back to
    ''' showing its own name as the button content.
    ''' </summary>
    Private ReadOnly _categoryIcons As Dictionary(Of String, String)
    ''' <summary>
    ''' Only these eight categories get a button, in this order. Entries in 数据库, 工程, 时间 and 公式
    ''' are reachable only through 全部 or search.
    ''' </summary>
    Private ReadOnly _categoryOrder As List(Of String)
    ''' <summary>
    ''' Shared by every pane instance. It stays Nothing until a build succeeds and a timer tick
    ''' publishes the list under _formulaCacheLock.
    ''' </summary>
    Private Shared _formulaCache As List(Of FormulaInfo)
    Private Shared ReadOnly _formulaCacheLock As New Object()
    ''' <summary>
    ''' Non-Nothing while a build is in progress. Other panes' timers wait for it to return to
    ''' Nothing before reading _formulaCache.
    ''' </summary>
    Private Shared _pendingFormulas As List(Of FormulaInfo)
    ''' <summary>
    ''' Set by the worker before it signals completion, and reset to Nothing by whichever timer
    ''' tick consumes it.
    ''' </summary>
    Private Shared _pendingFailure As Exception
    ''' <summary>
    ''' 16 MB stack for the catalog-building thread.
    ''' </summary>
    Private Const BIG_STACK_BYTES As Integer = 16 * 1024 * 1024
    Private _isListCollapsed As Boolean
    Private _lastAiError As String

    ''' <summary>
    ''' The theme is applied immediately and again on every ChatThemeChanged. Catalog loading
    ''' waits for Loaded, so the named elements it fills already exist.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf FormulaHelperPane_Loaded
        AddHandler AiChatPane.ChatThemeChanged, AddressOf ApplyThemeFromChat
        ApplyThemeFromChat(Me, EventArgs.Empty)

        _categoryIcons = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"数学", "🔢"},
            {"文本", "📝"},
            {"逻辑", "❓"},
            {"信息", "ℹ️"},
            {"日期", "📅"},
            {"时间", "⏰"},
            {"查找", "🔎"},
            {"统计", "📊"},
            {"财务", "💰"},
            {"公式", "🔬"},
            {"多维数据集", "🧩"},
            {"数据库", "🗄️"},
            {"工程", "⚙️"}
        }
        _categoryOrder = New List(Of String) From {
            "数学",
            "文本",
            "逻辑",
            "信息",
            "财务",
            "日期",
            "统计",
            "查找"
        }
    End Sub

    ''' <summary>
    ''' Copies each theme entry into this control's own Resources, so the DynamicResource
    ''' brushes in the XAML re-resolve to the new values. A Nothing or empty set leaves the
    ''' current resources untouched.
    ''' </summary>
    Private Sub ApplyThemeFromChat(sender As Object, e As EventArgs)
        Dim styles = AiChatPane.GetCurrentThemeResources()
        If styles Is Nothing OrElse styles.Count = 0 Then Return
        For Each key In styles.Keys
            Me.Resources(key) = styles(key)
        Next
    End Sub

    Private Sub FormulaHelperPane_Loaded(sender As Object, e As RoutedEventArgs)
        LoadFormulasAsync()
    End Sub

    ''' <summary>
    ''' Inside a NativeChatWindow, dragging is delegated to that window's handler. Any other
    ''' host uses DragMove, whose exceptions (for example, when the left button is no longer
    ''' down) are swallowed.
    ''' </summary>
    Private Sub OnTitleBarMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim win As Window = Window.GetWindow(Me)
        If win Is Nothing Then Return
        If TypeOf win Is NativeChatWindow Then
            DirectCast(win, NativeChatWindow).OnTitleBarMouseLeftDown(sender, e)
            Return
        End If
        Try
            win.DragMove()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Both header buttons (back "&lt;" and close "✕") are wired here, so both simply close the
    ''' hosting window.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Dim win As Window = Window.GetWindow(Me)
        If win IsNot Nothing Then
            win.Close()
        End If
    End Sub

    ''' <summary>
    ''' One displayed argument row. Name is the label, such as "参数1", and Desc is the raw
    ''' argument text taken from the syntax.
    ''' </summary>
    Public Class FormulaArgInfo
        Public Property Name As String
        Public Property Desc As String
    End Class

    ''' <summary>
    ''' Catalog entry. AddFormulaGroup creates it with Syntax "=NAME()" and empty Args, and
    ''' BuildFormulaSyntaxAndArgs then rewrites both.
    ''' </summary>
    Public Class FormulaInfo
        Public Property Name As String
        Public Property Category As String
        Public Property Desc As String
        Public Property Syntax As String
        Public Property Args As List(Of FormulaArgInfo)
        Public Property Examples As List(Of String)
    End Class

    ''' <summary>
    ''' Three paths: the cache is ready, so bind synchronously; no build is running, so start
    ''' one and poll it; or a build is already running, so poll until another pane's timer
    ''' finishes it. Every path ends with the same three initialisation calls on the UI thread.
    ''' </summary>
    Private Sub LoadFormulasAsync()
        Dim cached = _formulaCache
        If cached Is Nothing Then
            Dim pending = _pendingFormulas
            If pending Is Nothing Then
                ' The local list is published as pending before the worker starts. A second
                ' pane created in the meantime therefore takes the waiting branch instead of
                ' launching another build.
                Dim local As New List(Of FormulaInfo)
                _pendingFormulas = local
                Dim failure As Exception = Nothing
                Dim done As New ManualResetEvent(False)
                ' PopulateFormulas fills only the local list. Any exception is captured rather
                ' than lost on the background thread.
                Dim worker As New Thread(Sub()
                                             Try
                                                 PopulateFormulas(local)
                                             Catch ex As Exception
                                                 failure = ex
                                             Finally
                                                 ' The failure is stored before done.Set, so a timer
                                                 ' that sees the event signalled also sees the
                                                 ' outcome.
                                                 _pendingFailure = failure
                                                 done.Set()
                                             End Try
                                         End Sub, BIG_STACK_BYTES)
                worker.IsBackground = True
                worker.Start()

                ' Polls every 40 ms at Background priority on this pane's Dispatcher, so the
                ' list binding happens on the UI thread. WaitOne(0) tests the event without
                ' blocking.
                Dim timer As New DispatcherTimer(TimeSpan.FromMilliseconds(40), DispatcherPriority.Background,
                    Sub(ts As Object, te As EventArgs)
                        If done.WaitOne(0) Then
                            DirectCast(ts, DispatcherTimer).Stop()
                            ' After a failure the pane shows an empty catalog and
                            ' _formulaCache stays Nothing, so the next load starts a fresh
                            ' build.
                            If _pendingFailure IsNot Nothing Then
                                _formulas = New List(Of FormulaInfo)
                            Else
                                Dim lockTaken As Boolean = False
                                ' A zero timeout never blocks the UI thread. If the lock is
                                ' busy, this pane uses its own local list without publishing
                                ' it.
                                Monitor.TryEnter(_formulaCacheLock, 0, lockTaken)
                                If lockTaken Then
                                    Try
                                        ' Only the first publisher wins. A cache that is
                                        ' already set is kept and reused.
                                        If _formulaCache Is Nothing Then _formulaCache = local
                                        _formulas = _formulaCache
                                    Finally
                                        Monitor.Exit(_formulaCacheLock)
                                    End Try
                                Else
                                    _formulas = local
                                End If
                            End If
                            ' Clearing the pending marker is what releases the timers of panes
                            ' waiting in the branch below.
                            _pendingFailure = Nothing
                            _pendingFormulas = Nothing
                            InitFormulaCategories()
                            ApplyFormulaFilter()
                            InitFirstFormula()
                        End If
                    End Sub, Me.Dispatcher)
                timer.Start()
            Else
                ' This timer never touches the worker's local list. It reads the published
                ' _formulaCache once the pending marker is cleared, or an empty list when none was
                ' published, since the builder's tick may already have cleared a failure.
                Dim waitTimer As New DispatcherTimer(TimeSpan.FromMilliseconds(40), DispatcherPriority.Background,
                    Sub(ts As Object, te As EventArgs)
                        If _pendingFormulas Is Nothing Then
                            DirectCast(ts, DispatcherTimer).Stop()
                            If _pendingFailure Is Nothing Then
                                _formulas = If(_formulaCache, New List(Of FormulaInfo))
                            Else
                                _formulas = New List(Of FormulaInfo)
                            End If
                            _pendingFailure = Nothing
                            InitFormulaCategories()
                            ApplyFormulaFilter()
                            InitFirstFormula()
                        End If
                    End Sub, Me.Dispatcher)
                waitTimer.Start()
            End If
        Else
            ' The cache is already built, so everything binds synchronously with no timer.
            _formulas = cached
            InitFormulaCategories()
            ApplyFormulaFilter()
            InitFirstFormula()
        End If
    End Sub

    ''' <summary>
    ''' Counts entries per category case-insensitively, then adds a button for each ordered
    ''' category that has at least one entry. For example, the 逻辑 group's eleven names give a
    ''' tooltip of "逻辑 11个".
    ''' </summary>
    Private Sub InitFormulaCategories()
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each f In _formulas
            Dim c = f.Category
            If counts.ContainsKey(c) Then
                counts(c) += 1
            Else
                counts(c) = 1
            End If
        Next
        CategoryIconPanel.Children.Clear()
        For Each ordered In _categoryOrder
            ' Takes the key as it is stored in the counts dictionary, so the Tag matches the
            ' entries' own Category text.
            Dim key = counts.Keys.FirstOrDefault(Function(k) String.Equals(k, ordered, StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrEmpty(key) Then
                Dim icon As String = Nothing
                If Not _categoryIcons.TryGetValue(key, icon) Then icon = key
                Dim btn As New Button With {
                    .Content = icon,
                    .Tag = key,
                    .ToolTip = key & " " & counts(key) & "个",
                    .Padding = New Thickness(4, 2, 4, 2),
                    .Margin = New Thickness(2, 0, 2, 0)
                }
                ' Only Buttons are added to CategoryIconPanel, which UpdateCategoryUI's typed
                ' For Each depends on.
                AddHandler btn.Click, AddressOf CategoryIconButton_Click
                CategoryIconPanel.Children.Add(btn)
            End If
        Next
        ' The total counts every entry. Names listed in two groups, such as HOUR in 日期 and 时间,
        ' are counted twice.
        CategoryAllButton.ToolTip = "显示全部函数（" & _formulas.Count & "个）"
        ' A rebuild always returns to the unfiltered view.
        _selectedCategory = Nothing
        UpdateCategoryUI()
    End Sub

    ''' <summary>
    ''' Gives the selected category's button a 1-pixel PrimaryColorBrush border and strips the
    ''' border from all others. If that resource is absent, the brush is Nothing.
    ''' </summary>
    Private Sub UpdateCategoryUI()
        For Each b As Button In CategoryIconPanel.Children
            Dim name As String = TryCast(b.Tag, String)
            If String.Equals(name, _selectedCategory, StringComparison.OrdinalIgnoreCase) Then
                b.BorderBrush = TryCast(Me.TryFindResource("PrimaryColorBrush"), Brush)
                b.BorderThickness = New Thickness(1)
            Else
                b.BorderBrush = Nothing
                b.BorderThickness = New Thickness(0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The button's Tag holds the category name that InitFormulaCategories set. A click selects
    ''' that category and refilters the list.
    ''' </summary>
    Private Sub CategoryIconButton_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing Then Return
        Dim name As String = TryCast(btn.Tag, String)
        If String.IsNullOrWhiteSpace(name) Then Return
        _selectedCategory = name
        UpdateCategoryUI()
        ApplyFormulaFilter()
    End Sub

    Private Sub SearchTextBox_TextChanged(sender As Object, e As RoutedEventArgs)
        ApplyFormulaFilter()
    End Sub

    ''' <summary>
    ''' Clears the category filter while keeping the current search text.
    ''' </summary>
    Private Sub CategoryAllButton_Click(sender As Object, e As RoutedEventArgs)
        _selectedCategory = Nothing
        UpdateCategoryUI()
        ApplyFormulaFilter()
    End Sub

    ''' <summary>
    ''' Replacing ItemsSource drops the current list selection. The detail panel keeps showing
    ''' the last entry until another item is selected.
    ''' </summary>
    Private Sub ApplyFormulaFilter()
        FormulaListBox.ItemsSource = GetFilteredFormulas()
        UpdateListCount()
    End Sub

    ''' <summary>
    ''' Keeps entries whose category matches (or no category is selected) and whose Name or Desc
    ''' contains the trimmed search text, ignoring case. It then sorts by category and then name
    ''' using ordinal comparison, so Chinese category names sort by code point, not in
    ''' _categoryOrder order. For example, "sum" also matches DSUM in 数据库.
    ''' </summary>
    Private Function GetFilteredFormulas() As IEnumerable
        Dim txt As String = SearchTextBox.Text
        Dim key As String = If(String.IsNullOrWhiteSpace(txt), Nothing, txt.Trim())
        Dim cat As String = _selectedCategory
        Dim res As List(Of FormulaInfo) = If(_formulas, New List(Of FormulaInfo))
        res = res.Where(Function(f)
                            Dim okCat As Boolean = String.IsNullOrWhiteSpace(cat) OrElse String.Equals(f.Category, cat, StringComparison.OrdinalIgnoreCase)
                            Dim okKey As Boolean = String.IsNullOrWhiteSpace(key) OrElse f.Name.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 OrElse (If(f.Desc, String.Empty)).IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0
                            Return okCat AndAlso okKey
                        End Function).OrderBy(Function(f) f.Category, StringComparer.OrdinalIgnoreCase).ThenBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToList()
        Return If(res, New List(Of FormulaInfo))
    End Function

    ''' <summary>
    ''' Runs the filter again to count it. The cast relies on GetFilteredFormulas returning a
    ''' List.
    ''' </summary>
    Private Sub UpdateListCount()
        Dim enumerable = GetFilteredFormulas()
        Dim cnt = If(enumerable Is Nothing, 0, CType(enumerable, List(Of FormulaInfo)).Count)
        ListCountText.Text = $"共 {cnt} 个函数"
    End Sub

    ''' <summary>
    ''' Asks the chat helper for a short description and example of the current entry and puts
    ''' the cleaned reply in AiDescTextBox. The API key is only checked for presence here and is
    ''' not passed along.
    ''' </summary>
    Private Async Sub AiGenerateButton_Click(sender As Object, e As RoutedEventArgs)
        If _currentFormula Is Nothing Then Return
        ClearAiError()
        ' A placeholder shown while waiting. It is cleared on both error paths.
        AiDescTextBox.Text = "AI正在生成…"
        Dim key As String = ConfigHelper.GetApiKey()
        If String.IsNullOrEmpty(key) Then
            ShowAiError("未检测到API Key，请参考管理后台配置: https://app.vendor.example/ExcelAi/console")
            AiDescTextBox.Text = String.Empty
            Return
        End If
        Try
            Dim last As String = "请生成该函数的简要说明和示例"
            Dim reply = Await AskAiAsync(last & vbCrLf & "函数：" & _currentFormula.Name & vbCrLf & "语法：" & _currentFormula.Syntax)
            Dim s = SanitizePlainText(If(String.IsNullOrWhiteSpace(reply), String.Empty, reply.Trim()), _currentFormula)
            AiDescTextBox.Text = s
        Catch ex As Exception
            ShowAiError("生成失败：" & ex.Message)
            AiDescTextBox.Text = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex to 0 raises SelectionChanged, which fills the detail panel through
    ''' UpdateDetailPanel. An empty filter result hides the detail panel, and an empty catalog
    ''' changes nothing.
    ''' </summary>
    Private Sub InitFirstFormula()
        If _formulas IsNot Nothing AndAlso _formulas.Count > 0 Then
            Dim items As IEnumerable = GetFilteredFormulas()
            If items IsNot Nothing AndAlso items.GetEnumerator().MoveNext() Then
                FormulaListBox.ItemsSource = items
                FormulaListBox.SelectedIndex = 0
                UpdateListCount()
            Else
                DetailPanel.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and touches only the list passed in plus shared helpers. The
    ''' group order here sets only the raw list order, because display order comes from
    ''' GetFilteredFormulas.
    ''' </summary>
    Private Sub PopulateFormulas(list As List(Of FormulaInfo))
        AddFormulaGroup(list, "数学", "ABS, ACOS, ASIN, ATAN, ATAN2, CEILING, COS, COSH, EXP, FACT, FACTDOUBLE, FLOOR, GCD, INT, LCM, LN, LOG, LOG10, MDETERM, MINVERSE, MMULT, MOD, MROUND, MULTINOMIAL, ODD, PI, POWER, PRODUCT, QUOTIENT, RADIANS, RAND, RANDBETWEEN, ROMAN, ROUND, ROUNDDOWN, ROUNDUP, SERIESSUM, SIGN, SIN, SINH, SQRT, SQRTPI, SUBTOTAL, SUM, SUMIF, SUMIFS, SUMPRODUCT, SUMSQ, SUMX2MY2, SUMX2PY2, SUMXMY2, TAN, TANH, TRUNC")
        AddFormulaGroup(list, "文本", "ASC, BAHTTEXT, CHAR, CLEAN, CODE, CONCATENATE, DOLLAR, EXACT, FIND, FINDB, FIXED, LEFT, LEFTB, LEN, LENB, LOWER, MID, MIDB, NUMBERSTRING, NUMBERVALUE, PROPER, REPLACE, REPLACEB, REPT, RIGHT, RIGHTB, SEARCH, SEARCHB, SUBSTITUTE, T, TEXT, TEXTJOIN, TRIM, UNICHAR, UNICODE, UPPER, VALUE")
        AddFormulaGroup(list, "逻辑", "AND, FALSE, IF, IFERROR, IFNA, IFS, NOT, OR, SWITCH, TRUE, XOR")
        ' "IS*" is stored as a single literal entry name.
        AddFormulaGroup(list, "信息", "CELL, ERROR_TYPE, INFO, IS*, NA, N, TYPE")
        AddFormulaGroup(list, "查找", "ADDRESS, AREAS, CHOOSE, COLUMN, COLUMNS, COMPLEX, FILTER, FORMULATEXT, HLOOKUP, HYPERLINK, INDEX, INDIRECT, LOOKUP, MATCH, NOW, OFFSET, ROW, ROWS, RTD, SORT, SORTBY, TRANSPOSE, UNIQUE, VLOOKUP, XLOOKUP, XMATCH")
        AddFormulaGroup(list, "统计", "AVERAGE, AVERAGEA, AVERAGEIF, AVERAGEIFS, AGGREGATE, BINOM.DIST, BINOM.DIST.RANGE, BINOM.INV, CHISQ.DIST, CHISQ.DIST.RT, CHISQ.INV, CHISQ.INV.RT, COUNT, COUNTA, COUNTBLANK, COUNTIF, COUNTIFS, CORREL, COVARIANCE.P, COVARIANCE.S, DEVSQ, EXPON.DIST, F.DIST, F.DIST.RT, F.INV, F.INV.RT, FREQUENCY, GAMMA, GAMMALN.PRECISE, GAMMA.DIST, GAMMA.INV, GROWTH, HARMEAN, KURT, LARGE, LINEST, LN, LOGEST, MAX, MAXA, MAXIFS, MEDIAN, MIN, MINA, MINIFS, MODE.SNGL, NEGBINOM.DIST, NORM.DIST, NORM.INV, NORM.S.DIST, NORM.S.INV, PERCENTILE.EXC, PERCENTILE.INC, PERCENTRANK.EXC, PERCENTRANK.INC, PERMUT, PERMUTATIONA, PHI, POISSON.DIST, PROB, QUARTILE.EXC, QUARTILE.INC, RANK.AVG, RANK.EQ, RSQ, SKEW, SKEW.P, SLOPE, SMALL, STDEV.P, STDEV.S, STDEVA, STDEVPA, STEYX, T.DIST, T.DIST.2T, T.DIST.RT, T.INV, T.INV.2T, T.TEST, TREND, TRIMMEAN, VAR.P, VAR.S, VARA, VARPA, WEIBULL.DIST, WEIBULL.DST, Z.TEST")
        AddFormulaGroup(list, "数据库", "DAVERAGE, DCOUNT, DCOUNTA, DGET, DMAX, DMIN, DPRODUCT, DSTDEV, DSTDEVP, DSUM, DVAR, DVARP")
        AddFormulaGroup(list, "日期", "DATE, DATEDIF, DATEVALUE, DAY, DAYS, DAYS360, EDATE, EOMONTH, HOUR, ISOWEEKNUM, MINUTE, MONTH, NETWORKDAYS, NETWORKDAYS.INTL, SECOND, TIME, TIMEVALUE, TODAY, WEEKDAY, WEEKNUM, WORKDAY, WORKDAY.INTL, YEAR, YEARFRAC")
        AddFormulaGroup(list, "时间", "HOUR, MINUTE, SECOND, TIME, TIMEVALUE")
        AddFormulaGroup(list, "工程", "BIN2DEC, BIN2HEX, BIN2OCT, BITAND, BITLSHIFT, BITOR, BITRSHIFT, BITXOR, CONVERT, DEC2BIN, DEC2HEX, DEC2OCT, DEGREES, DELTA, ERF, ERF.PRECISE, ERFC, ERFC.PRECISE, GESTEP, HEX2BIN, HEX2DEC, HEX2OCT, IMABS, IMAGINARY, IMARGUMENT, IMCONJUGATE, IMCOS, IMCOSH, IMCOT, IMCSC, IMCSCH, IMDIV, IMEXP, IMLN, IMLOG10, IMLOG2, IMPOWER, IMPRODUCT, IMREAL, IMSEC, IMSECH, IMSIN, IMSINH, IMSQRT, IMSUB, IMSUM, IMTAN, OCT2BIN, OCT2DEC, OCT2HEX, RADIANS")
        AddFormulaGroup(list, "财务", "ACCRINT, AMORDEGRC, AMORLINC, COUPDAYBS, COUPDAYS, COUPDAYSNC, COUPNCD, COUPNUM, COUPPCD, CUMIPMT, CUMPRINC, DB, DDB, DISC, DOLLARDE, DOLLARFR, DURATION, EFFECT, FV, FVSCHEDULE, INTRATE, IPMT, IRR, ISPMT, MDURATION, MIRR, NOMINAL, NPER, NPV, PDURATION, RATE, RECEIVED, SLN, SYD, TBILLEQ, TBILLPRICE, TBILLYIELD, XNPV, XIRR")
        AddFormulaGroup(list, "公式", "REGEXEXTRACT, REGEXREPLACE, REGEXTEST, TEXTSPLIT, WRAPROWS, WRAPCOLS")
        ' Must run after every group is added, because it rewrites each entry's Syntax and
        ' Args.
        BuildFormulaSyntaxAndArgs(list)
    End Sub

    ''' <summary>
    ''' Trace for SUM: Syntax "=SUM()" parses to no arguments. Since SUM is not NOW or TODAY,
    ''' the syntax is reset to "=SUM()" and parsed again, still with no arguments. EnsureArgs
    ''' then returns False, so Args becomes a single "参数" row with empty Desc. NOW and TODAY
    ''' keep an empty Args list.
    ''' </summary>
    Private Sub BuildFormulaSyntaxAndArgs(list As List(Of FormulaInfo))
        list.ForEach(Sub(f)
                         Dim syntax = f.Syntax
                         If String.IsNullOrWhiteSpace(syntax) Then syntax = $"={f.Name}()"
                         Dim args = ParseArgs(syntax)
                         If (args Is Nothing OrElse args.Count = 0) AndAlso Not String.Equals(f.Name, "NOW", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(f.Name, "TODAY", StringComparison.OrdinalIgnoreCase) Then
                             syntax = $"={f.Name}()"
                             args = ParseArgs(syntax)
                         End If
                         f.Syntax = syntax
                         f.Args = If(EnsureArgs(args, f.Name), args, New List(Of FormulaArgInfo) From {New FormulaArgInfo With {.Name = "参数", .Desc = ""}})
                     End Sub)
    End Sub

    ''' <summary>
    ''' True when at least one argument was parsed, or the name is NOW or TODAY, which are
    ''' accepted with no arguments.
    ''' </summary>
    Private Shared Function EnsureArgs(args As List(Of FormulaArgInfo), name As String) As Boolean
        Return (args IsNot Nothing AndAlso args.Count > 0) OrElse String.Equals(name, "NOW", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, "TODAY", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Splits the text between the first "(" and the last ")" on commas that are not nested
    ''' inside (), [] or {}. For example, "=IF(a, (b,c), [d])" gives 参数1 "a", 参数2 "(b,c)" and
    ''' 参数3 "[d]".
    ''' </summary>
    Private Shared Function ParseArgs(syntax As String) As List(Of FormulaArgInfo)
        Dim res As New List(Of FormulaArgInfo)
        Dim t = If(syntax, "").Trim()
        If t.StartsWith("=") Then t = t.Substring(1)
        Dim i = t.IndexOf("(")
        Dim j = t.LastIndexOf(")")
        ' Text with no parentheses, or with ")" before "(" such as "=SUM(", yields an empty
        ' list.
        If i >= 0 AndAlso j > i Then
            Dim inner = t.Substring(i + 1, j - i - 1)
            If inner.Trim() = "" Then Return res
            ' Full-width commas are treated like ASCII commas.
            Dim normalized = inner.Replace("，", ",")
            Dim k As Integer = 0
            Dim depth As Integer = 0
            Dim cur As New StringBuilder()
            For Each ch In normalized
                If ch = "," AndAlso depth = 0 Then
                    Dim s = cur.ToString().Trim()
                    ' Empty segments are skipped without using up a number, so "a,,b" yields
                    ' 参数1 "a" and 参数2 "b".
                    If s.Length > 0 Then
                        k += 1
                        res.Add(New FormulaArgInfo With {.Name = $"参数{k}", .Desc = s})
                    End If
                    cur = New StringBuilder()
                Else
                    If ch = "(" OrElse ch = "[" OrElse ch = "{" Then depth += 1
                    ' A stray closer drives the depth below zero. From then on, no later comma
                    ' splits at top level.
                    If ch = ")" OrElse ch = "]" OrElse ch = "}" Then depth -= 1
                    cur.Append(ch)
                End If
            Next
            Dim tail = cur.ToString().Trim()
            If tail.Length > 0 Then
                k += 1
                res.Add(New FormulaArgInfo With {.Name = $"参数{k}", .Desc = tail})
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' A Nothing selection, as happens when ItemsSource is replaced, leaves the detail panel as
    ''' it was.
    ''' </summary>
    Private Sub FormulaListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isUpdating Then
            Return
        End If

        Dim formula = TryCast(FormulaListBox.SelectedItem, FormulaInfo)
        If formula Is Nothing Then
            Return
        End If

        UpdateDetailPanel(formula)
    End Sub

    ''' <summary>
    ''' Records the entry as current and fills every detail control from it. Passing Nothing
    ''' hides the whole detail area.
    ''' </summary>
    Private Sub UpdateDetailPanel(formula As FormulaInfo)
        _currentFormula = formula

        If formula Is Nothing Then
            DetailPanel.Visibility = Visibility.Collapsed

            Return
        End If
        ' A refill is needed when the catalog is empty or the entry is NOW or TODAY, and only
        ' if the entry has no Args. In that case Syntax, Args, Desc and Examples are copied
        ' from the first cache entry with the same name.
        Dim needsRequery As Boolean = _formulas Is Nothing OrElse _formulas.Count = 0 OrElse String.Equals(formula.Name, "NOW", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(formula.Name, "TODAY", StringComparison.OrdinalIgnoreCase)
        If needsRequery AndAlso (formula.Args Is Nothing OrElse formula.Args.Count = 0) Then
            Dim cachedFormula = LoadFormulasArray.FirstOrDefault(Function(x) String.Equals(x.Name, formula.Name, StringComparison.OrdinalIgnoreCase))
            If cachedFormula IsNot Nothing Then
                formula.Syntax = cachedFormula.Syntax
                formula.Args = If(cachedFormula.Args, New List(Of FormulaArgInfo))
                formula.Desc = cachedFormula.Desc
                formula.Examples = cachedFormula.Examples
            End If
        End If
        FormulaNameText.Text = formula.Name
        FormulaCategoryText.Text = formula.Category
        FormulaDescText.Text = If(String.IsNullOrWhiteSpace(formula.Desc), "暂无说明", formula.Desc)
        ' Blank syntax is shown as "=NAME()", and the same text seeds the preview box.
        Dim syntaxText = If(String.IsNullOrWhiteSpace(formula.Syntax), $"={formula.Name}()", formula.Syntax)
        FormulaSyntaxText.Text = syntaxText

        ' 构建参数列表
        Dim paramList As New List(Of FormulaArgInfo)
        ' An entry with no Args still shows one "参数" row with an empty description.
        If formula.Args IsNot Nothing AndAlso formula.Args.Count > 0 Then
            paramList = formula.Args
        Else
            paramList.Add(New FormulaArgInfo With {.Name = "参数", .Desc = ""})
        End If
        ParamPanel.ItemsSource = paramList
        ParamPanel.Visibility = Visibility.Visible
        NoParamHint.Visibility = Visibility.Collapsed

        ' 预览框：默认显示函数语法示例
        PreviewTextBox.Text = syntaxText

        ' 初始化区域
        ExplainBorder.Visibility = Visibility.Collapsed


        ExampleList.ItemsSource = formula.Examples
        ' The example header appears only when the entry has at least one example.
        ExampleHeader.Visibility = If(formula.Examples IsNot Nothing AndAlso formula.Examples.Count > 0, Visibility.Visible, Visibility.Collapsed)

        ' 注意事项初始化
        TipsBorder.Visibility = Visibility.Collapsed
        TipsText.Visibility = Visibility.Collapsed
        TipsText.Text = String.Empty

        ' Inside DetailPanel, ContentPanel starts collapsed and the placeholder visible. Only
        ' SetListCollapsed(True) swaps them.
        DetailPanel.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Writes the current entry's syntax, trimmed, as the active cell's Value. Any failure from
    ''' Excel, including rejection of the text, is reported in the status line rather than
    ''' thrown.
    ''' </summary>
    Private Sub InsertButton_Click(sender As Object, e As RoutedEventArgs)
        Dim formula = If(_currentFormula, TryCast(FormulaListBox.SelectedItem, FormulaInfo))
        Dim syntaxText As String = Nothing
        If formula IsNot Nothing Then syntaxText = formula.Syntax
        If String.IsNullOrWhiteSpace(syntaxText) Then
            StatusText.Text = "请先在列表中选择一个函数。"
            Return
        End If
        Try
            ' The null-conditional operator turns a missing add-in instance into Nothing,
            ' which is then reported as "no active cell".
            Dim app = Globals.ThisAddIn?.Application
            If app Is Nothing OrElse app.ActiveCell Is Nothing Then
                StatusText.Text = "当前没有活动单元格。"
                Return
            End If

            ' 插入到活动单元格
            app.ActiveCell.Value = syntaxText.Trim()
            StatusText.Text = "公式已插入当前单元格（已放入示例语法）。"
        Catch ex As System.Exception
            StatusText.Text = "插入失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the shared cache reference itself, which is Nothing until a build has been
    ''' published.
    ''' </summary>
    Private Shared Function LoadFormulasArray() As List(Of FormulaInfo)
        Return _formulaCache
    End Function

    ''' <summary>
    ''' 一次性为公式添加一组常用函数
    ''' </summary>
    Private Shared Sub AddFormulaGroup(list As List(Of FormulaInfo), category As String, namesChunk As String)
        ' A blank chunk adds nothing.
        If String.IsNullOrWhiteSpace(namesChunk) Then Return
        ' A token is dropped only if it is exactly one of these single characters, so
        ' one-letter function names such as T and N are kept.
        Dim exceptWords = New HashSet(Of String) From {"再", "与", "的"}
        Dim names = namesChunk.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).Where(Function(s)
                                                                                                                                          If String.IsNullOrWhiteSpace(s) Then
                                                                                                                                              Return False
                                                                                                                                          End If
                                                                                                                                          If s.Length = 1 AndAlso exceptWords.Contains(s) Then
                                                                                                                                              Return False
                                                                                                                                          End If
                                                                                                                                          Return True
                                                                                                                                      End Function)
        ' Duplicate names within a chunk are not removed. Each name gets the placeholder
        ' syntax "=NAME()" and empty Args, to be replaced by BuildFormulaSyntaxAndArgs.
        For Each name As String In names
            list.Add(New FormulaInfo With {
                         .Name = name,
                         .Category = category,
                         .Desc = GetFunctionDesc(name),
                         .Syntax = "=" & name & "()",
                         .Args = New List(Of FormulaArgInfo)
                     })
        Next
    End Sub

    ''' <summary>
    ''' Looks up the trimmed, upper-cased name. Only the eight names below get a description;
    ''' every other name returns empty, which the detail panel shows as "暂无说明".
    ''' </summary>
    Private Shared Function GetFunctionDesc(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return String.Empty

        Dim key = name.Trim().ToUpperInvariant()
        Select Case key
            Case "MINIFS"
                Return "返回满足多个条件的区域中的最小值。"
            Case "MAXIFS"
                Return "返回满足多个条件的区域中的最大值。"
            Case "SUMIF"
                Return "对区域中满足条件的值求和。"
            Case "SUMIFS"
                Return "对区域中满足多个条件的值求和。"
            Case "AVERAGEIF"
                Return "返回满足条件的值的平均值。"
            Case "AVERAGEIFS"
                Return "返回满足多个条件的值的平均值。"
            Case "COUNTIF"
                Return "统计区域中满足条件的单元格数量。"
            Case "COUNTIFS"
                Return "统计区域中满足多个条件的单元格数量。"
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Sub CollapseButton_Click(sender As Object, e As RoutedEventArgs)
        SetListCollapsed(Not Me._isListCollapsed)
    End Sub

    ''' <summary>
    ''' Does nothing if the state is unchanged. Collapsing pins the list row to 36 pixels and
    ''' hides the list; expanding returns the row to Auto height, still capped at 220 by the
    ''' XAML.
    ''' </summary>
    Private Sub SetListCollapsed(ByVal collapsed As Boolean)
        If collapsed = Me._isListCollapsed Then Return
        Me._isListCollapsed = collapsed
        FunctionListRow.Height = If(collapsed, New GridLength(36), New GridLength(1, GridUnitType.Auto))
        FunctionListRow.MinHeight = If(collapsed, 36, 0)
        ListArea.Visibility = If(collapsed, Visibility.Collapsed, Visibility.Visible)
        CollapseButton.Content = If(collapsed, "展开键", "折叠键")
        ' Only collapsing swaps the placeholder for the content panel. Expanding leaves the
        ' content panel showing.
        If collapsed Then
            DetailPanel.Visibility = Visibility.Visible
            ContentPanel.Visibility = Visibility.Visible
            PlaceholderPanel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CollapseList()
        SetListCollapsed(True)
    End Sub

    ''' <summary>
    ''' Collapses the list first so the content panel is visible, then shows the loading line
    ''' and asks the chat helper to explain the current entry. The cleaned reply goes into
    ''' ExplainText.
    ''' </summary>
    Private Async Sub ExplainFormulaButton_Click(sender As Object, e As RoutedEventArgs)
        If _currentFormula Is Nothing Then
            SetStatus("请先选择一个函数。")
            Return
        End If

        EnsureDetailSelection()
        CollapseList()
        ClearAiError()
        ExplainBorder.Visibility = Visibility.Visible
        ExplainLoadingText.Visibility = Visibility.Visible
        ExplainText.Visibility = Visibility.Collapsed
        ExplainText.Text = String.Empty


        ' With no API key, the error replaces the loading line and no request is sent.
        Dim key As String = ConfigHelper.GetApiKey()
        If String.IsNullOrEmpty(key) Then
            ShowAiError("未检测到API Key，请参考管理后台配置: https://app.vendor.example/ExcelAi/console")
            ExplainLoadingText.Visibility = Visibility.Collapsed
            Return
        End If

        Try
            Dim reply = Await AskAiAsync("请解释以下Excel函数的语法和参数含义，并说明典型使用场景，不要输出与该函数无关的内容。" & vbCrLf & "函数：" & _currentFormula.Name & vbCrLf & "语法：" & _currentFormula.Syntax)
            Dim sanitized = SanitizeExplain(If(reply IsNot Nothing, reply.Trim(), String.Empty), _currentFormula)

            ExplainLoadingText.Visibility = Visibility.Collapsed
            ' An empty cleaned reply leaves the explain box showing no text.
            If Not String.IsNullOrWhiteSpace(sanitized) Then
                ExplainText.Text = sanitized
                ExplainText.Visibility = Visibility.Visible
            End If
        Catch ex As System.Net.WebException
            ShowAiError("AI 解读失败：" & ex.Message)
        Catch ex As Exception
            ShowAiError("AI 解读失败：" & ex.Message)

            ExplainLoadingText.Visibility = Visibility.Collapsed
        End Try
    End Sub

    ''' <summary>
    ''' Both AI buttons report errors through the explain box and the status line, so an
    ''' AI-generate failure also makes the explain box visible.
    ''' </summary>
    Private Sub ShowAiError(message As String)
        _lastAiError = message
        ExplainLoadingText.Visibility = Visibility.Collapsed
        ExplainText.Text = message
        ExplainText.Visibility = Visibility.Visible
        ExplainBorder.Visibility = Visibility.Visible
        SetStatus(message)
    End Sub

    ''' <summary>
    ''' Resets only the stored message. The error text on screen stays until it is replaced.
    ''' </summary>
    Private Sub ClearAiError()
        _lastAiError = Nothing
    End Sub

    Private Sub SetStatus(msg As String)
        StatusText.Text = msg
    End Sub


    ' 所有错误和示例说明改为调用大模型，不在这里写死
    Private Sub EnsureDetailSelection()

    End Sub

    ''' <summary>
    ''' Removes markdown bold markers, then blanks every line matching the patterns below. Lines
    ''' are emptied rather than deleted, so blank lines can remain in the middle, and only the
    ''' ends are trimmed.
    ''' </summary>
    Private Function SanitizePlainText(reply As String, formula As FormulaInfo) As String
        If String.IsNullOrWhiteSpace(reply) Then Return String.Empty
        Dim s = reply
        s = s.Replace("**", "")
        s = Regex.Replace(s, "^有什么函数问题我可以帮您.*", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "^(计算优先级|运算顺序|优先级):.*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        ' The dot is escaped, so only lines containing the literal text "1.2" are blanked, for
        ' example a sub-heading "1.2 参数".
        s = Regex.Replace(s, "^.*1\.2.*$", "", RegexOptions.Multiline)
        ' With no end anchor, only the part of the line up to and including "计算2 +" is
        ' removed; the rest of the line stays.
        s = Regex.Replace(s, "^.*计算2\s+\+\s*", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "^.*(先算|即先计算).*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        ' Any line containing a plus sign is blanked, so a line such as "=A1+B1" disappears
        ' from the reply.
        s = Regex.Replace(s, "^.*(运算顺序|优先级|计算2|\+).*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Return s.Trim()
    End Function

    ''' <summary>
    ''' Cleans explain replies with the same rules as SanitizePlainText.
    ''' </summary>
    Private Function SanitizeExplain(reply As String, formula As FormulaInfo) As String
        If String.IsNullOrWhiteSpace(reply) Then Return String.Empty
        Return SanitizePlainText(reply, formula)
    End Function

    Private Async Function AskAiAsync(question As String) As Task(Of String)
        Return Await ChatApiHelper.AskAiSimpleAsync(question)
    End Function

    ''' <summary>
    ''' With Ctrl held, each wheel notch changes the syntax font size by 1, clamped to 10–20
    ''' (for example, 15 becomes 16 on a notch up). Marking the event handled stops the
    ''' ScrollViewer from scrolling; without Ctrl, the wheel scrolls as usual.
    ''' </summary>
    Private Sub FormulaSyntaxText_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If Keyboard.Modifiers = ModifierKeys.Control Then
            Dim [step] = If(e.Delta > 0, 1.0, -1.0)
            Dim newSize = FormulaSyntaxText.FontSize + [step]
            If newSize < 10.0 Then newSize = 10.0
            If newSize > 20.0 Then newSize = 20.0
            FormulaSyntaxText.FontSize = newSize
            e.Handled = True
        End If
    End Sub
End Class
