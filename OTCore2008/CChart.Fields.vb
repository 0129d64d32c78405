Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTProcess2008

' CChart's fields, constants and types that no piece of the class declares, named and typed as its code uses them.
Partial Public Class CChart

    ''' <summary>Device and user scale of a chart area (matScales, indexed by enuChartArea).</summary>
    Private Structure TypeChartScale
        Dim tDevScale As tScale
        Dim tUserScale As tScale
        Dim bLogScale As Boolean
    End Structure

    ''' <summary>A pane of the chart (matPlotInfo, indexed by enuChartArea): its plots and its share of the height.</summary>
    Private Structure TypePlotInfo
        ''' <summary>
        ''' ApplyTemplate deletes every graph in panes 17 to 32 whose entry has this flag False, so
        ''' clearing it discards those graphs rather than only hiding them.
        ''' </summary>
        Dim bVisible As Boolean
        ''' <summary>
        ''' When a template update rebuilds all plots, ApplyTemplate gives entries 1 to 32 a new
        ''' empty list before AddAllPlots refills them.
        ''' </summary>
        Dim colPlottable As List(Of INSPlottable)
        ''' <summary>
        ''' Held as a fraction of the height, not a whole percent: compact mode sets zone 3 to 0.05
        ''' to give it 5%, and mini chart mode sets it to 0.
        ''' </summary>
        Dim fHeightPercent As Single
        Dim nHeight As Integer
        Dim nNumPlots As Integer
        Dim sCaption As String
    End Structure

    ''' <summary>The crosshair: off, following the mouse, or held in place.</summary>
    Private Enum enuCrosshairsStates
        enuCrosshairsOff = 0
        enuCrosshairsOn
        enuCrosshairsHold
    End Enum

    ''' <summary>The chart's named panes (entries 1 .. enuNamedLinesEnd of matPlotInfo).</summary>
    Private Enum enuNamedLines
        enuNamedLinesEnd = enuChartArea.enuChartAreaFull16
    End Enum

    ''' <summary>Pending-signal bits of a signal (AlbeTix.enuSignals' names under the chart's names).</summary>
    Private Enum enuPendingSignals
        enuPendingLong = AlbeTix.enuSignals.enuSignalsPendingLong
        enuPendingShort = AlbeTix.enuSignals.enuSignalsPendingShort
    End Enum

    ''' <summary>What modSignals.GetThePendingSignalType returns: 1 long, -1 short, 0 none.</summary>
    Private Enum enuPendingSigs
        enuPendingShortSignal = -1
        enuNoPendingSignal = 0
        enuPendingLongSignal = 1
    End Enum

    ''' <summary>The graph property ids (AlbeTix.enuGraphProp) under the names the chart uses.</summary>
    Private NotInheritable Class modPropertyIDs
        Public Const mnPOSTPeriodType As Short = AlbeTix.enuGraphProp.enuGraphPropDataPeriod
        Public Const mnPOSTTimeFrameCompression As Short = AlbeTix.enuGraphProp.enuGraphPropDataCompression
    End Class

    Private mbDebug As Boolean

    ''' <summary>
    ''' Both limits sit just inside the range of Single, whose largest finite magnitude is about
    ''' 3.4028E+38, so they stay ordinary finite values.
    ''' </summary>
    Private Const FLT_CEIL As Single = 3.4E+38F
    Private Const FLT_FLOOR As Single = -3.4E+38F
    ''' <summary>
    ''' These three ids double as graph property numbers: AddAlertGraph and UpdateAlertGraph read
    ''' 101 as an alert's start date, 103 as its start price and 102 as its end date, with property
    ''' 106 as the end price.
    ''' </summary>
    Friend Const IDC_CHART_ADDSIGNAL As Short = 101
    Friend Const IDC_CHART_DELETE As Short = 102
    Friend Const IDC_CHART_MOVECURSOR As Short = 103
    Private Const INI_SECT_DEF_GRAPH_SETTINGS As String = "Default Graph Settings"
    Private Const TEXTURESIZE As Integer = &H10000
    Private Const enuMode_TransactionEntry As Integer = -2
    Private Const enuMode_Window As Integer = -1
    Private malSignalLines() As Integer
    Private malSignalVertices() As Integer
    ''' <summary>
    ''' Filled together with mnNumRTFields by moTemplate.GetRTStats, and only when the template
    ''' update flags include the real-time stats bit.
    ''' </summary>
    Private manRTFields() As Integer
    ''' <summary>
    ''' The upper bound is enuChartAreaZMin, and ApplyTemplate indexes entries 1 to 32, so those
    ''' must lie within it. The template's pane heights fill the entries from 17 upward: pane 0 goes
    ''' to 17, pane 1 to 18, and so on.
    ''' </summary>
    Private matPlotInfo(enuChartArea.enuChartAreaZMin) As TypePlotInfo
    ''' <summary>
    ''' Shares its bound with matPlotInfo, so both arrays are indexed by the same chart area
    ''' numbers.
    ''' </summary>
    Private matScales(enuChartArea.enuChartAreaZMin) As TypeChartScale
    Private mbAddNewGraphStart As Boolean
    Private mbAutoAdjustMargin As Boolean
    Private mbBacktestMarksVisible As Boolean
    Private mbCrosshairs As Boolean
    Private mbCrosshairsPrevVisible As Boolean
    Private mbDeletingAllGraphs As Boolean
    Private mbDirty As Boolean
    Private mbDirtyGraphs As Boolean
    Private mbDirtyScale As Boolean
    Private mbForwardTestMarksVisible As Boolean
    Private mbGroupLockVisible As Boolean
    Private mbHasFocus As Boolean
    Private mbHistoryBarVisible As Boolean
    Private mbLockAutoScale As Boolean
    Private mbLockTimeFrame As Boolean
    Private mbLocksVisible As Boolean
    Private mbLogScale As Boolean
    Private mbMouseDown As Boolean
    Private mbMouseDragging As Boolean
    Private mbNeedToUpdatePlots As Boolean
    Private mbRender As Boolean
    Private mbScaleAtLeft As Boolean
    Private mbShowBidAsk As Boolean
    Private mbShowEntryDelays As Boolean
    Private mbShowExitDelays As Boolean
    Private mbShowGrid As Boolean
    Private mbShowReinforcedSignals As Boolean
    Private mbSignalsVisible As Boolean
    Private mbSizingPanes As Boolean
    ''' <summary>
    ''' The title bar starts visible, while every other Boolean flag declared here starts False.
    ''' </summary>
    Private mbTitlebarVisible As Boolean = True
    Private mbWasDeleteGraph As Boolean
    ''' <summary>
    ''' Add on a SortedList throws ArgumentException for a key that is already present, and entries
    ''' are kept ordered by key.
    ''' </summary>
    Private mcolFilterPlots As New SortedList(Of String, IOTSystemPlotEx)
    ''' <summary>
    ''' LoadGraphs replaces this with a new list on every call, before it checks for data. It then
    ''' adds only stored graphs that are neither empty nor outdated. GetGOsBBlob serializes the
    ''' persistent ones back out together with their chart area.
    ''' </summary>
    Private mcolGraphs As New List(Of IOTGraph)
    ''' <summary>
    ''' ApplyTemplate terminates every plot, then clears and replaces the list before rebuilding it.
    ''' AddNewGraph deselects all of them so that only the new graph ends up selected.
    ''' </summary>
    Private mcolPlots As New List(Of IOTSystemPlotEx)
    ''' <summary>
    ''' Same duplicate-key and ordering behaviour as mcolFilterPlots.
    ''' </summary>
    Private mcolSystemPlots As New SortedList(Of String, IOTSystemPlotEx)
    Private mdBacktestEnd As Date
    Private mdBacktestStart As Date
    Private mdForwardTestEnd As Date
    Private mdForwardTestStart As Date
    Private mdLastDate As Date
    Private mdPatterStartDate As Date
    Private mdPatternBreakDate As Date
    Private mdRightDate As Date
    Private mfAdjustDateOffset As Single
    Private mfAdjustDateScale As Single
    Private mfAdjustPriceOffset As Single
    Private mfAdjustPriceScale As Single
    Private mfCrosshairsX As Single
    Private mfCrosshairsY As Single
    Private mfLastBarWidth As Single
    Private mfLeftMargin As Single
    Private mfMouseDownX As Single
    Private mfMouseDownY As Single
    Private mfMouseX As Single
    Private mfMouseY As Single
    Private mfOnePixelSizeX As Single
    Private mfOnePixelSizeY As Single
    Private mfRightMargin As Single
    Private Const mfSMALLESTWIDTH As Single = 75
    Private mfTotalUsableHeight As Single
    Private Const mfVOLUMESLACK As Single = 1.1F
    Private mhCLOSE As Single
    Private mlBackBuffer As Integer
    Private mlBarBuffer As Integer
    Private mlBarBuffer2 As Integer
    Private mlBarScale As Integer
    Private mlBidAskBuffer As Integer
    Private mlCLOSE As Single
    Private mlColorBTMarks As Integer
    Private mlColorBackground As Integer
    Private mlColorCrossHairs As Integer
    Private mlColorDataValuesBackground As Integer
    Private mlColorDataValuesText As Integer
    Private mlColorDivider As Integer
    Private mlColorGrid As Integer
    Private mlColorHistoryMarker As Integer
    Private mlColorPriceBarEdgeDown As Integer
    Private mlColorPriceBarEdgeUp As Integer
    Private mlColorPriceDownBar As Integer
    Private mlColorPriceUpBar As Integer
    Private mlColorRTStatsBackground As Integer
    Private mlColorRTStatsText As Integer
    Private mlColorText As Integer
    Private mlColorTitle As Integer
    Private mlColorVolumeDown As Integer
    Private mlColorVolumeUp As Integer
    Private mlDataValuesBuffer As Integer
    Private mlDrawScale As enuChartArea
    Private Const mlEXITCOLOR As Integer = &H1000000
    Private mlFibonacciBuffer As Integer
    Private mlFrontBuffer As Integer
    Private mlGraphBuffer As Integer
    Private mlGraphScale As Integer
    Private Const mlLONGCOLOR As Integer = &HFF00
    Private mlLocksBuffer As Integer
    Private mlNumRec As Integer
    Private mlNumScales As Integer
    Private mlPlotScale As Integer
    Private mlPriceGridBuffer As Integer
    Private mlPriceGridScale As Integer
    Private mlPriceScale As Integer
    Private mlPriceScaleBuffer As Integer
    Private mlPriceScaleBuffer2 As Integer
    Private Const mlSHORTCOLOR As Integer = &HFF
    Private mlSignalsBuffer As Integer
    Private mlSignalsScale As Integer
    Private mlTBOLeftDate As Integer
    Private mlTBORightDate As Integer
    Private mlVOLUME As Single
    Private mlVolumeBuffer As Integer
    Private mlVolumeBuffer2 As Integer
    Private mlVolumeScale As Integer
    Private mnChartAreaDragStart As enuChartArea
    Private mnChartType As enuChartType
    ''' <summary>
    ''' AddAlertGraph passes mnPeriodicity and mnCompression to AddTrendlineAlert. UpdateAlertGraph
    ''' uses them in its property-108 branch but reads the data provider's own periodicity and
    ''' compression in its other trendline branch.
    ''' </summary>
    Private mnCompression As Short
    ''' <summary>
    ''' Starts as enuCrosshairsOff because that member has the value 0, the default of the field.
    ''' </summary>
    Private mnCrosshairsState As enuCrosshairsStates
    Private Const mnFIBAREAWIDTHPX As Integer = 60
    Private mnFibAreaPixelWidth As Integer
    Private mnFieldInterestHandle As Integer
    Private mnGraphMode As AlbeTix.enuPCDGraphMode
    Private mnLineStyle As AlbeTix.enuLineStyle
    Private mnLineWidth As Integer
    Private mnLockType As AlbeTix.enuLockType
    Private mnMinPriceAreaPixelOffset As Integer
    Private mnMouseClickAbove As enuChartArea
    Private mnMouseClickArea As enuChartArea
    Private mnMouseClickBelow As enuChartArea
    Private mnMouseClickLeft As enuChartArea
    Private mnMouseClickRight As enuChartArea
    Private mnNumFullPlots As Integer
    Private mnNumRTFields As Integer
    Private mnPeriodicity As AlbeTix.enuPeriodicity
    Private mnPriceAreaPixelOffset As Integer
    Private mnUseDataValuesWinPos As Integer
    Private mnUserPriceAreaPixelOffset As Integer
    Private mnWindowState As System.Windows.Forms.FormWindowState
    ''' <summary>
    ''' AddNewGraph deselects it before activating the new graph. GraphDeleted sets it to Nothing
    ''' when the graph being deleted is the active one.
    ''' </summary>
    Private moActiveGraph As IOTGraph
    Private moAnalyze As CAnalyze
    ''' <summary>
    ''' Cast to CNSDPBase for its record count, dates and price arrays. With a NumRec of 0,
    ''' AddNewGraph and LoadGraphs return before initializing any graph.
    ''' </summary>
    Private moDP As COTDPBase
    ''' <summary>
    ''' Typed Object, so Name, Size, Bold and Italic are resolved late. ApplyTemplate compares these
    ''' four with the template's font, and any difference raises ScaleWidthChanged and
    ''' ScaleAdjusted.
    ''' </summary>
    Private moFont As Object = New stdole.StdFont
    Private moGraphFont As Object
    ''' <summary>
    ''' Its Symbol, Country, Exchange and SymbolType are the key for every load, add, change and
    ''' delete of stored graphical objects.
    ''' </summary>
    Private moRTData As CRTData
    Private msChartID As String
    Private msPatterName As String
    Private msPatternKey As String
    Private mtSymbolInfo As tSymbol
    Private mtSymbolInfoPure As tSymbol
    Private Const nFULLPLOT As Integer = enuChartArea.enuChartAreaFull01
    Private Const nFULLPLOT15 As Integer = enuChartArea.enuChartAreaFull16
    Private Const nFULLPLOTSCALE As Integer = enuChartArea.enuChartAreaPlot16 + 1
    Private Const nPRICEPLOT As Integer = enuChartArea.enuChartAreaPrice
    Private Const nVOLUMEPLOT As Integer = enuChartArea.enuChartAreaVolume

End Class
