' Defines the data shapes and fixed layout figures for building a native Excel dashboard. The
' public option, plan, KPI and chart-choice classes carry what is offered to and picked by the
' user. The private spec, palette, profile and box classes hold what is worked out for drawing.
' The theme, chart-key and colour tables are Shared ReadOnly, so they can be set only when the
' class is first initialised. The palette and the options Opts are Shared but writable, so every
' instance reads and overwrites the same values; only _excel belongs to a single instance.
Imports Microsoft.Office.Interop.Excel

Public NotInheritable Class NativeDashboardService

    ''' <summary>
    ''' Pairs a theme key with its shown label and its list of colour strings.
    ''' </summary>
    Public NotInheritable Class ThemeInfo
        Public Property Key As String
        Public Property Label As String
        Public Property Colors As String()
    End Class
    ''' <summary>
    ''' Active palette; every instance sees a replacement at once.
    ''' </summary>
    Private Shared Palette As DashboardPalette
    Public Shared ReadOnly ThemeKeys As String()
    Public Shared ReadOnly ThemeLabels As String()
    ''' <summary>
    ''' Fixed colours kept as Integer, the form Excel interop colour properties take; ReadOnly
    ''' Shared fields are set only in their initializers or the shared constructor.
    ''' </summary>
    Private Shared ReadOnly TextStrong As Integer
    Private Shared ReadOnly TextMuted As Integer
    Private Shared ReadOnly AxisText As Integer
    Private Shared ReadOnly GridLine As Integer
    Private Shared ReadOnly CardBorder As Integer
    Private Shared ReadOnly PageBg As Integer
    Private Shared ReadOnly CardBg As Integer
    ''' <summary>
    ''' Horizontal metrics for one dashboard: card count and column span per card, total columns,
    ''' left edge, width and gap in points, plus the bottom edges of the banner and card areas.
    ''' </summary>
    Private NotInheritable Class DashboardLayout
        Public CardCount As Integer
        Public CardSpan As Integer
        Public TotalColumns As Integer
        Public Left As Single
        Public Width As Single
        Public Gap As Single
        Public BannerBottom As Single
        Public CardsBottom As Single
    End Class
    ''' <summary>
    ''' Width targets and gap in points; GapColumnWidth is the only Double here, kept apart from the
    ''' Single point values.
    ''' </summary>
    Private Const ContentWidthTarget As Single = 1187.25F
    Private Const CardColumnTarget As Single = 71.25F
    Private Const GapColumnWidth As Double = 2.33
    Private Const GapPt As Single = 15.75F
    ''' <summary>
    ''' MaxCards caps the KPI card row at four, and at most two derived KPIs are allowed.
    ''' </summary>
    Private Const MaxCards As Integer = 4
    Private Const MaxDerivedKpis As Integer = 2
    ''' <summary>
    ''' Rank values given to derived KPIs; the count-based kind gets 2 and the id-based kind gets 3.
    ''' </summary>
    Private Const DerivedRankPerCount As Integer = 2
    Private Const DerivedRankPerId As Integer = 3
    Private Const CjkFont As String = "Microsoft YaHei"
    Private Const NumberFont As String = "Arial"
    ''' <summary>
    ''' At 20 pt a row, the three banner rows (2 to 4) take 60 pt.
    ''' </summary>
    Private Const RowHeightPt As Single = 20.0F
    Private Const BannerRowFirst As Integer = 2
    Private Const BannerRowLast As Integer = BannerRowFirst + 2
    ''' <summary>
    ''' Rows chain from the banner: banner 2 to 4, card labels 11 to 12, card values 13 to 15. Rows
    ''' 5 to 10 are left between banner and labels, which is six rows or 120 pt at RowHeightPt.
    ''' </summary>
    Private Const CardLabelRowFirst As Integer = BannerRowLast + 7
    Private Const CardLabelRowLast As Integer = CardLabelRowFirst + 1
    Private Const CardValueRowFirst As Integer = CardLabelRowLast + 1
    Private Const CardValueRowLast As Integer = CardValueRowFirst + 2
    ''' <summary>
    ''' Charts go two to a row; the second chart row is 16 pt taller than the first, and the slicer
    ''' band is 92 pt high.
    ''' </summary>
    Private Const ChartsPerRow As Integer = 2
    Private Const ChartRowOneHeight As Single = 272.0F
    Private Const ChartRowTwoHeight As Single = 288.0F
    Private Const SlicerBandHeight As Single = 92.0F
    ''' <summary>
    ''' ReadOnly, so it can be assigned only in a constructor.
    ''' </summary>
    Private ReadOnly _excel As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Settings picked in the pane; the two dictionaries are keyed by string and carry no order.
    ''' </summary>
    Public NotInheritable Class DashboardOptions
        Public Property Theme As String
        Public Property ChartTypes As Dictionary(Of String, String)
        Public Property Kpis As List(Of KpiChoice)
        Public Property ChartMeasures As Dictionary(Of String, String)
        Public Property ShowKpi As Boolean
        Public Property ShowSlicers As Boolean
    End Class
    ''' <summary>
    ''' Shared, so options from one build stay visible until overwritten.
    ''' </summary>
    Private Shared Opts As DashboardOptions

    ''' <summary>
    ''' A simple KPI uses Field with Agg; the Num and Den pairs give a numerator and a denominator
    ''' field, each with its own aggregation.
    ''' </summary>
    Public NotInheritable Class KpiChoice
        Public Property Field As String
        Public Property Agg As String
        Public Property Kind As String
        Public Property Label As String
        Public Property NumberFormat As String
        Public Property NumField As String
        Public Property NumAgg As String
        Public Property DenField As String
        Public Property DenAgg As String
    End Class

    ''' <summary>
    ''' TypeKeys sit beside TypeLabels and MeasureOptions beside MeasureLabels; code that pairs them
    ''' by position relies on equal lengths.
    ''' </summary>
    Public NotInheritable Class DashboardChartOption
        Public Property Key As String
        Public Property Title As String
        Public Property Role As String
        Public Property DefaultType As String
        Public Property TypeKeys As String()
        Public Property TypeLabels As String()
        Public Property TitleByMeasure As Dictionary(Of String, String)
        Public Property MeasureOptions As List(Of String)
        Public Property MeasureLabels As List(Of String)
    End Class

    ''' <summary>
    ''' When Ok is False, ErrorMessage carries the reason and the other fields may be unset.
    ''' </summary>
    Public NotInheritable Class DashboardPlan
        Public Property Ok As Boolean
        Public Property ErrorMessage As String
        Public Property SheetName As String
        Public Property RangeAddress As String
        Public Property Title As String
        Public Property Headers As List(Of String)
        Public Property Charts As List(Of DashboardChartOption)
        Public Property KpiCount As Integer
        Public Property Measures As List(Of String)
        Public Property DefaultMeasure As String
        Public Property KpiCandidates As List(Of KpiCandidate)
    End Class

    ''' <summary>
    ''' Selected marks a preselected choice and Rank orders candidates; the Num/Den fields mirror
    ''' KpiChoice, with labels for each side.
    ''' </summary>
    Public NotInheritable Class KpiCandidate
        Public Property Field As String
        Public Property Agg As String
        Public Property Kind As String
        Public Property Label As String
        Public Property Selected As Boolean
        Public Property Rank As Integer
        Public Property NumField As String
        Public Property NumAgg As String
        Public Property DenField As String
        Public Property DenAgg As String

        Public Property NumeratorLabel As String
        Public Property DenominatorLabel As String
    End Class

    ''' <summary>
    ''' ChartKeys lists the chart slots; AllChartTypeKeys lists every chart type key offered.
    ''' </summary>
    Public Shared ReadOnly ChartKeys As String()
    Public Shared ReadOnly AllChartTypeKeys As String()

    ''' <summary>
    ''' Resolved drawing settings for one chart. TypeKey keeps the string key next to the interop
    ''' ChartType, and Combo marks a chart drawn with more than one series type.
    ''' </summary>
    Private NotInheritable Class ChartSpec
        Public Title As String
        Public ChartType As XlChartType
        Public Role As String
        Public ValueFormat As String
        Public ValueTitle As String
        Public SecondaryFormat As String
        Public SecondaryTitle As String
        Public ShowLegend As Boolean
        Public LegendPosition As String
        Public LabelMode As String
        Public Categorical As Boolean
        Public SingleColor As Integer
        Public Combo As Boolean
        Public TypeKey As String
    End Class

    ''' <summary>
    ''' Named colour slots as Excel Integer colours; the Deep variants sit alongside the Sky, Teal
    ''' and Amber base colours.
    ''' </summary>
    Private NotInheritable Class DashboardPalette
        Public Primary As Integer
        Public Deep As Integer
        Public Sky As Integer
        Public Teal As Integer
        Public Amber As Integer
        Public Rose As Integer
        Public Violet As Integer
        Public Emerald As Integer
        Public Orange As Integer
        Public SkyDeep As Integer
        Public TealDeep As Integer
        Public AmberDeep As Integer
    End Class

    ''' <summary>
    ''' Per-column statistics. UniqueRatio and DateRatio are Doubles, and Kind holds the resulting
    ''' classification as a string.
    ''' </summary>
    Private NotInheritable Class FieldProfile
        Public Name As String
        Public IsNumeric As Boolean
        Public IsInteger As Boolean
        Public UniqueRatio As Double
        Public MinValue As Double
        Public MaxValue As Double
        Public HasNegative As Boolean
        Public DateRatio As Double
        Public Kind As String
    End Class

    ''' <summary>
    ''' Header names mapped to roles; a role is Nothing when no column fits it, and Notes collects
    ''' text gathered while assigning them.
    ''' </summary>
    Private NotInheritable Class FieldSet
        Public Headers As List(Of String)
        Public DateField As String
        Public RegionField As String
        Public CategoryField As String
        Public ProductField As String
        Public AmountField As String
        Public QuantityField As String
        Public OrderField As String
        Public Notes As List(Of String)
        Public Profiles As List(Of FieldProfile)
    End Class

    ''' <summary>
    ''' Source links a built card back to the KpiChoice it came from.
    ''' </summary>
    Private NotInheritable Class KpiSpec
        Public Label As String
        Public Kind As String
        Public Link As String
        Public NumberFormat As String
        Public Accent As Integer
        Public Source As KpiChoice
    End Class

    Private NotInheritable Class ShapeBox
        Public Left As Single
        Public Top As Single
        Public Width As Single
        Public Height As Single
    End Class

    ''' <summary>
    ''' Stride is the step between successive slicers.
    ''' </summary>
    Private NotInheritable Class SlicerLayout
        Public Left As Single
        Public Top As Single
        Public Width As Single
        Public Height As Single
        Public Stride As Single
    End Class

End Class
