Option Strict Off
Option Explicit On

Imports AlbeTix

' CChartTemplate's constructors, settings (the fields CopyTo copies, each with its property), their INI load and save,
' its plots and panes, and the colour chart's events passed on to the options form.
Partial Public Class CChartTemplate

    ''' <summary>
    ''' Section for every chart setting, the pane heights, the real-time fields and the fonts.
    ''' LoadColorPanes reads the colour chart from its own sections (ColorChart, ColorPane_i and
    ''' deeper), not from this one.
    ''' </summary>
    Private Const INI_SECT_CHART As String = "Chart"
    ''' <summary>
    ''' This section holds only NumPlots. Plot n keeps its ProgID, sub id, type, area and plottable
    ''' settings in section Plots_n, so three plots use Plots_0, Plots_1 and Plots_2, in the order
    ''' of mcolPlots.
    ''' </summary>
    Private Const INI_SECT_PLOTS As String = "Plots"

    ''' <summary>
    ''' The store this template is kept in. The parameterless constructor gives the template a new
    ''' store of its own; the other constructor takes the caller's store.
    ''' </summary>
    Private moIni As OTUtility2008.CIni
    ''' <summary>
    ''' Name of the template. It is returned as the script-notify name, and GetColorArray uses it to
    ''' find the folder that holds the compiled colour-rule functions.
    ''' </summary>
    Private msName As String = ""
    Private msPath As String = ""
    Private msTable As String = ""
    Private mnID As Integer
    ''' <summary>
    ''' Every property setter and every plot or pane change sets this flag. Reset, Load and the end
    ''' of SaveEx clear it, and the script-change final call sets it again after plottables were
    ''' replaced.
    ''' </summary>
    Private mbDirty As Boolean
    Private mbInMemory As Boolean
    ''' <summary>
    ''' The template's plots, by index. The index order is the save order (Plots_0, Plots_1, ...).
    ''' Loops that remove plots walk from the last index down, so a removal never shifts an index
    ''' still to be visited.
    ''' </summary>
    Private mcolPlots As New CPlotTemplateCollectionCore
    ''' <summary>
    ''' Count of real-time fields. After Load, manRTStats always has at least one element even when
    ''' this count is 0, so loops are bounded by this count and never by the array length.
    ''' </summary>
    Private mnNumRTStats As Integer
    Private manRTStats() As AlbeTix.enuChartField = New AlbeTix.enuChartField() {}
    ''' <summary>
    ''' Fractions of the chart height for the price and volume areas. Reset gives 0.6 and 0.2, and
    ''' SetPaneHeights takes whatever the caller gives.
    ''' </summary>
    Private mfPricePercHeight As Single
    Private mfVolumePercHeight As Single
    ''' <summary>
    ''' Number of further panes. SaveEx writes mafHeightPerc(0) to mafHeightPerc(mnNumPanes - 1), so
    ''' the array must hold at least this many entries. After Load it can hold one more than the
    ''' count when the count is 0.
    ''' </summary>
    Private mnNumPanes As Integer
    Private mafHeightPerc() As Single = New Single() {}
    Private mnPatternPower As AlbeTix.enuPatternPower
    ''' <summary>
    ''' Pattern power chosen on the toolbar. Setting it to any value but off also gives the template
    ''' its pattern plot through DisplayPatterns.
    ''' </summary>
    Private mnPatternPowerToolbar As AlbeTix.enuPatternPower
    ''' <summary>
    ''' Fonts of the chart and of the chevrons. Reset sets both to a new standard font. The
    ''' ChevronFont setter accepts Nothing, and SaveEx then writes no ChevronFont key.
    ''' </summary>
    Private moFont As stdole.Font
    Private moChevronFont As stdole.Font
    Private mnChartType As AlbeTix.enuChartType
    Private mbShowGrid As Boolean
    Private mbShowBidAsk As Boolean
    Private mbLogScale As Boolean
    Private mbScaleAtLeft As Boolean
    Private mnDateScalePixelOffset As Integer
    Private mbHistoryBarVisible As Boolean
    Private mbLocksVisible As Boolean
    Private mbBacktestMarksVisible As Boolean
    Private mbForwardTestMarksVisible As Boolean
    Private mbSignalsVisible As Boolean
    Private mbPlotVotedSignals As Boolean
    Private mbShowStops As Boolean
    Private mbShowReinforcedSignals As Boolean
    Private mbShowEntryDelays As Boolean
    Private mbShowExitDelays As Boolean
    Private mbShowExitCodes As Boolean
    ''' <summary>
    ''' Colour scheme of the chart. Reset sets it through SetColorScheme with the normal scheme, and
    ''' SaveEx and Load keep it as its Integer value.
    ''' </summary>
    Private mnChartColorScheme As AlbeTix.enuChartColorScheme
    ''' <summary>
    ''' Colours are kept as Integer values and are written and read back unchanged under the key
    ''' named after the property. Each colour has a property that marks the template dirty.
    ''' </summary>
    Private mnColorBackground As Integer
    Private mnColorTitle As Integer
    Private mnColorText As Integer
    Private mnColorDivider As Integer
    Private mnColorGrid As Integer
    Private mnColorPriceBarEdgeUp As Integer
    Private mnColorPriceBarEdgeDown As Integer
    Private mnColorPriceUpBar As Integer
    Private mnColorPriceDownBar As Integer
    Private mnColorVolumeUp As Integer
    Private mnColorVolumeDown As Integer
    Private mnColorHistoryMarker As Integer
    Private mnColorRTStatsBackground As Integer
    Private mnColorRTStatsText As Integer
    Private mnColorDataValuesBackground As Integer
    Private mnColorDataValuesText As Integer
    Private mnColorBTMarks As Integer
    Private mnColorTPMarkersBrokerage As Integer
    Private mnColorTPMarkersStrategies As Integer
    ''' <summary>
    ''' Opaqueness of the chart. Reset sets it to 1.0.
    ''' </summary>
    Private mfOpaqueness As Single
    Private mdColorChartLastModified As Date
    ''' <summary>
    ''' A second set of the same colours, saved and loaded under the same keys with the suffix
    ''' Custom. None of them has a property; only Load and SaveEx touch them.
    ''' </summary>
    Private mnColorBackgroundCustom As Integer
    Private mnColorTitleCustom As Integer
    Private mnColorTextCustom As Integer
    Private mnColorDividerCustom As Integer
    Private mnColorGridCustom As Integer
    Private mnColorPriceBarEdgeUpCustom As Integer
    Private mnColorPriceBarEdgeDownCustom As Integer
    Private mnColorPriceUpBarCustom As Integer
    Private mnColorPriceDownBarCustom As Integer
    Private mnColorVolumeUpCustom As Integer
    Private mnColorVolumeDownCustom As Integer
    Private mnColorHistoryMarkerCustom As Integer
    Private mnColorRTStatsBackgroundCustom As Integer
    Private mnColorRTStatsTextCustom As Integer
    Private mnColorDataValuesBackgroundCustom As Integer
    Private mnColorDataValuesTextCustom As Integer
    Private mnColorBTMarksCustom As Integer
    Private mnColorTPMarkersBrokerageCustom As Integer
    Private mnColorTPMarkersStrategiesCustom As Integer

    ''' <summary>
    ''' The store and the colour chart are created before Reset. Reset then gives every setting its
    ''' default value and leaves the template not dirty.
    ''' </summary>
    Public Sub New()
        moIni = New OTUtility2008.CIni
        moColorChart = New CColorChart
        Call Reset()
    End Sub

    ''' <summary>A template kept in oIni's store (Clone passes its own).</summary>
    Public Sub New(ByVal oIni As OTUtility2008.CIni)
        ' The caller's store is kept as it is, not copied, so this template and the caller share
        ' it.
        moIni = oIni
        moColorChart = New CColorChart
        Call Reset()
    End Sub

    ''' <summary>
    ''' Like every setter in this class, this one marks the template dirty even when the value does
    ''' not change. It redraws nothing.
    ''' </summary>
    Public Property PatternPower() As AlbeTix.enuPatternPower
        Get
            Return mnPatternPower
        End Get
        Set(ByVal Value As AlbeTix.enuPatternPower)
            mnPatternPower = Value
            mbDirty = True
        End Set
    End Property

    Public Property PatternPowerToolbar() As AlbeTix.enuPatternPower
        Get
            Return mnPatternPowerToolbar
        End Get
        Set(ByVal Value As AlbeTix.enuPatternPower)
            mnPatternPowerToolbar = Value
            ' A power to draw gives the template its pattern plot (charts draw the patterns of this power).
            If Value <> AlbeTix.enuPatternPower.enuPatternPowerOff Then DisplayPatterns()
            mbDirty = True
        End Set
    End Property

    ''' <summary>The chart's font; a template that has none chosen (Reset) draws in the standard font.</summary>
    Public Property Font() As stdole.Font
        Get
            ' With no font set, each call returns a new StdFont. Changes made to that returned
            ' font are therefore not kept in the template; assign a font to keep it.
            If moFont Is Nothing Then Return New stdole.StdFont
            Return moFont
        End Get
        Set(ByVal Value As stdole.Font)
            moFont = Value
            mbDirty = True
        End Set
    End Property

    Public Property ChevronFont() As stdole.Font
        Get
            ' Unlike Font, this getter returns Nothing when no chevron font is set.
            Return moChevronFont
        End Get
        Set(ByVal Value As stdole.Font)
            moChevronFont = Value
            mbDirty = True
        End Set
    End Property

    Public Property ChartType() As AlbeTix.enuChartType
        Get
            Return mnChartType
        End Get
        Set(ByVal Value As AlbeTix.enuChartType)
            mnChartType = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowGrid() As Boolean
        Get
            Return mbShowGrid
        End Get
        Set(ByVal Value As Boolean)
            mbShowGrid = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowBidAsk() As Boolean
        Get
            Return mbShowBidAsk
        End Get
        Set(ByVal Value As Boolean)
            mbShowBidAsk = Value
            mbDirty = True
        End Set
    End Property

    Public Property LogScale() As Boolean
        Get
            Return mbLogScale
        End Get
        Set(ByVal Value As Boolean)
            mbLogScale = Value
            mbDirty = True
        End Set
    End Property

    Public Property ScaleAtLeft() As Boolean
        Get
            Return mbScaleAtLeft
        End Get
        Set(ByVal Value As Boolean)
            mbScaleAtLeft = Value
            mbDirty = True
        End Set
    End Property

    Public Property DateScalePixelOffset() As Integer
        Get
            Return mnDateScalePixelOffset
        End Get
        Set(ByVal Value As Integer)
            mnDateScalePixelOffset = Value
            mbDirty = True
        End Set
    End Property

    Public Property HistoryBarVisible() As Boolean
        Get
            Return mbHistoryBarVisible
        End Get
        Set(ByVal Value As Boolean)
            mbHistoryBarVisible = Value
            mbDirty = True
        End Set
    End Property

    Public Property LocksVisible() As Boolean
        Get
            Return mbLocksVisible
        End Get
        Set(ByVal Value As Boolean)
            mbLocksVisible = Value
            mbDirty = True
        End Set
    End Property

    Public Property BacktestMarksVisible() As Boolean
        Get
            Return mbBacktestMarksVisible
        End Get
        Set(ByVal Value As Boolean)
            mbBacktestMarksVisible = Value
            mbDirty = True
        End Set
    End Property

    Public Property ForwardTestMarksVisible() As Boolean
        Get
            Return mbForwardTestMarksVisible
        End Get
        Set(ByVal Value As Boolean)
            mbForwardTestMarksVisible = Value
            mbDirty = True
        End Set
    End Property

    Public Property SignalsVisible() As Boolean
        Get
            Return mbSignalsVisible
        End Get
        Set(ByVal Value As Boolean)
            mbSignalsVisible = Value
            mbDirty = True
        End Set
    End Property

    Public Property PlotVotedSignals() As Boolean
        Get
            Return mbPlotVotedSignals
        End Get
        Set(ByVal Value As Boolean)
            mbPlotVotedSignals = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowStops() As Boolean
        Get
            Return mbShowStops
        End Get
        Set(ByVal Value As Boolean)
            mbShowStops = Value
            ' The field is set first, so DisplayStops, called next, runs with the new value.
            Call DisplayStops()
            mbDirty = True
        End Set
    End Property

    Public Property ShowReinforcedSignals() As Boolean
        Get
            Return mbShowReinforcedSignals
        End Get
        Set(ByVal Value As Boolean)
            mbShowReinforcedSignals = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowEntryDelays() As Boolean
        Get
            Return mbShowEntryDelays
        End Get
        Set(ByVal Value As Boolean)
            mbShowEntryDelays = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowExitDelays() As Boolean
        Get
            Return mbShowExitDelays
        End Get
        Set(ByVal Value As Boolean)
            mbShowExitDelays = Value
            mbDirty = True
        End Set
    End Property

    Public Property ShowExitCodes() As Boolean
        Get
            Return mbShowExitCodes
        End Get
        Set(ByVal Value As Boolean)
            mbShowExitCodes = Value
            mbDirty = True
        End Set
    End Property

    Public Property ChartColorScheme() As AlbeTix.enuChartColorScheme
        Get
            Return mnChartColorScheme
        End Get
        Set(ByVal Value As AlbeTix.enuChartColorScheme)
            mnChartColorScheme = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorBackground() As Integer
        Get
            Return mnColorBackground
        End Get
        Set(ByVal Value As Integer)
            mnColorBackground = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorTitle() As Integer
        Get
            Return mnColorTitle
        End Get
        Set(ByVal Value As Integer)
            mnColorTitle = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorText() As Integer
        Get
            Return mnColorText
        End Get
        Set(ByVal Value As Integer)
            mnColorText = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorDivider() As Integer
        Get
            Return mnColorDivider
        End Get
        Set(ByVal Value As Integer)
            mnColorDivider = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorGrid() As Integer
        Get
            Return mnColorGrid
        End Get
        Set(ByVal Value As Integer)
            mnColorGrid = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorPriceBarEdgeUp() As Integer
        Get
            Return mnColorPriceBarEdgeUp
        End Get
        Set(ByVal Value As Integer)
            mnColorPriceBarEdgeUp = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorPriceBarEdgeDown() As Integer
        Get
            Return mnColorPriceBarEdgeDown
        End Get
        Set(ByVal Value As Integer)
            mnColorPriceBarEdgeDown = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorPriceUpBar() As Integer
        Get
            Return mnColorPriceUpBar
        End Get
        Set(ByVal Value As Integer)
            mnColorPriceUpBar = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorPriceDownBar() As Integer
        Get
            Return mnColorPriceDownBar
        End Get
        Set(ByVal Value As Integer)
            mnColorPriceDownBar = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorVolumeUp() As Integer
        Get
            Return mnColorVolumeUp
        End Get
        Set(ByVal Value As Integer)
            mnColorVolumeUp = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorVolumeDown() As Integer
        Get
            Return mnColorVolumeDown
        End Get
        Set(ByVal Value As Integer)
            mnColorVolumeDown = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorHistoryMarker() As Integer
        Get
            Return mnColorHistoryMarker
        End Get
        Set(ByVal Value As Integer)
            mnColorHistoryMarker = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorRTStatsBackground() As Integer
        Get
            Return mnColorRTStatsBackground
        End Get
        Set(ByVal Value As Integer)
            mnColorRTStatsBackground = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorRTStatsText() As Integer
        Get
            Return mnColorRTStatsText
        End Get
        Set(ByVal Value As Integer)
            mnColorRTStatsText = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorDataValuesBackground() As Integer
        Get
            Return mnColorDataValuesBackground
        End Get
        Set(ByVal Value As Integer)
            mnColorDataValuesBackground = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorDataValuesText() As Integer
        Get
            Return mnColorDataValuesText
        End Get
        Set(ByVal Value As Integer)
            mnColorDataValuesText = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorBTMarks() As Integer
        Get
            Return mnColorBTMarks
        End Get
        Set(ByVal Value As Integer)
            mnColorBTMarks = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorTPMarkersBrokerage() As Integer
        Get
            Return mnColorTPMarkersBrokerage
        End Get
        Set(ByVal Value As Integer)
            mnColorTPMarkersBrokerage = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorTPMarkersStrategies() As Integer
        Get
            Return mnColorTPMarkersStrategies
        End Get
        Set(ByVal Value As Integer)
            mnColorTPMarkersStrategies = Value
            mbDirty = True
        End Set
    End Property

    Public Property Opaqueness() As Single
        Get
            Return mfOpaqueness
        End Get
        Set(ByVal Value As Single)
            mfOpaqueness = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorChartLastModified() As Date
        Get
            Return mdColorChartLastModified
        End Get
        Set(ByVal Value As Date)
            mdColorChartLastModified = Value
            mbDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; msName is assigned outside these properties.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property

    ''' <summary>
    ''' The template's own colour chart, not a copy. Rule changes made through it raise the handlers
    ''' at the end of this class, and those handlers mark the template dirty.
    ''' </summary>
    Public ReadOnly Property ColorChart() As CColorChart
        Get
            Return moColorChart
        End Get
    End Property

    ''' <summary>The settings of a new template: the normal colour scheme, price 60 % and volume 20 % of the height, the trade-plan plot and (stops shown) the stop plot.</summary>
    Public Sub Reset()
        ' The plots are cleared first, so the trade-plan plot and the stop plot added below go
        ' into an empty collection.
        mcolPlots.Clear()
        ' Every chart draws the trade plans of its symbol (their chevrons) through this plot.
        Call DisplayTradePlans()
        ' No real-time fields and no extra panes. The empty arrays match the zero counts, so
        ' SaveEx writes no PaneHeight or RTStat keys.
        mnNumRTStats = 0
        manRTStats = New AlbeTix.enuChartField() {}
        ' Price gets 60 % and volume 20 % of the chart height. A template with no extra panes
        ' keeps these until SetPaneHeights or Load changes them.
        mfPricePercHeight = 0.6F
        mfVolumePercHeight = 0.2F
        mnNumPanes = 0
        mafHeightPerc = New Single() {}
        ' Default display: a bar chart with a grid, locks, test marks and signals shown, and
        ' delays and exit codes hidden.
        mnChartType = AlbeTix.enuChartType.enuChartTypeBar
        mbShowGrid = True
        mbShowBidAsk = False
        mbLogScale = False
        mbScaleAtLeft = False
        mnDateScalePixelOffset = 0
        mbHistoryBarVisible = False
        mbLocksVisible = True
        mbBacktestMarksVisible = True
        mbForwardTestMarksVisible = True
        mbSignalsVisible = True
        mbPlotVotedSignals = True
        ' mbShowStops is set before DisplayStops is called, which the stop plot mentioned in the
        ' summary depends on.
        mbShowStops = True
        Call DisplayStops()
        mbShowReinforcedSignals = True
        mbShowEntryDelays = False
        mbShowExitDelays = False
        mbShowExitCodes = False
        ' 1.0 is fully opaque, the value a new template starts with.
        mfOpaqueness = 1.0F
        ' A template starts with the standard fonts, which Load takes as the defaults of a template that saved none.
        moFont = New stdole.StdFont
        moChevronFont = New stdole.StdFont
        ' The normal scheme supplies the colour fields that SaveEx later writes.
        Call SetColorScheme(AlbeTix.enuChartColorScheme.enuChartColorSchemeNormal)
        ' Cleared last, whatever the calls above did to the flag, so a reset template counts as
        ' unchanged.
        mbDirty = False
    End Sub

    ''' <summary>Writes the template into oIni: settings (section Chart), real-time fields, pane heights, colour chart and plots.</summary>
    Private Sub SaveEx(ByVal oIni As OTUtility2008.CIni)
        ' Enumerations are written as Integer, and Load reads them back with CType, so the store
        ' keeps their numbers, not their names.
        oIni.SaveData(INI_SECT_CHART, "PatternPower", CInt(mnPatternPower))
        oIni.SaveData(INI_SECT_CHART, "PatternPowerToolbar", CInt(mnPatternPowerToolbar))
        oIni.SaveData(INI_SECT_CHART, "ChartType", CInt(mnChartType))
        oIni.SaveData(INI_SECT_CHART, "ShowGrid", mbShowGrid)
        oIni.SaveData(INI_SECT_CHART, "ShowBidAsk", mbShowBidAsk)
        oIni.SaveData(INI_SECT_CHART, "LogScale", mbLogScale)
        oIni.SaveData(INI_SECT_CHART, "ScaleAtLeft", mbScaleAtLeft)
        oIni.SaveData(INI_SECT_CHART, "DateScalePixelOffset", mnDateScalePixelOffset)
        oIni.SaveData(INI_SECT_CHART, "HistoryBarVisible", mbHistoryBarVisible)
        oIni.SaveData(INI_SECT_CHART, "LocksVisible", mbLocksVisible)
        oIni.SaveData(INI_SECT_CHART, "BacktestMarksVisible", mbBacktestMarksVisible)
        oIni.SaveData(INI_SECT_CHART, "ForwardTestMarksVisible", mbForwardTestMarksVisible)
        oIni.SaveData(INI_SECT_CHART, "SignalsVisible", mbSignalsVisible)
        oIni.SaveData(INI_SECT_CHART, "PlotVotedSignals", mbPlotVotedSignals)
        oIni.SaveData(INI_SECT_CHART, "ShowStops", mbShowStops)
        oIni.SaveData(INI_SECT_CHART, "ShowReinforcedSignals", mbShowReinforcedSignals)
        oIni.SaveData(INI_SECT_CHART, "ShowEntryDelays", mbShowEntryDelays)
        oIni.SaveData(INI_SECT_CHART, "ShowExitDelays", mbShowExitDelays)
        oIni.SaveData(INI_SECT_CHART, "ShowExitCodes", mbShowExitCodes)
        oIni.SaveData(INI_SECT_CHART, "ChartColorScheme", CInt(mnChartColorScheme))
        oIni.SaveData(INI_SECT_CHART, "ColorBackground", mnColorBackground)
        oIni.SaveData(INI_SECT_CHART, "ColorTitle", mnColorTitle)
        oIni.SaveData(INI_SECT_CHART, "ColorText", mnColorText)
        oIni.SaveData(INI_SECT_CHART, "ColorDivider", mnColorDivider)
        oIni.SaveData(INI_SECT_CHART, "ColorGrid", mnColorGrid)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceBarEdgeUp", mnColorPriceBarEdgeUp)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceBarEdgeDown", mnColorPriceBarEdgeDown)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceUpBar", mnColorPriceUpBar)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceDownBar", mnColorPriceDownBar)
        oIni.SaveData(INI_SECT_CHART, "ColorVolumeUp", mnColorVolumeUp)
        oIni.SaveData(INI_SECT_CHART, "ColorVolumeDown", mnColorVolumeDown)
        oIni.SaveData(INI_SECT_CHART, "ColorHistoryMarker", mnColorHistoryMarker)
        oIni.SaveData(INI_SECT_CHART, "ColorRTStatsBackground", mnColorRTStatsBackground)
        oIni.SaveData(INI_SECT_CHART, "ColorRTStatsText", mnColorRTStatsText)
        oIni.SaveData(INI_SECT_CHART, "ColorDataValuesBackground", mnColorDataValuesBackground)
        oIni.SaveData(INI_SECT_CHART, "ColorDataValuesText", mnColorDataValuesText)
        oIni.SaveData(INI_SECT_CHART, "ColorBTMarks", mnColorBTMarks)
        oIni.SaveData(INI_SECT_CHART, "ColorTPMarkersBrokerage", mnColorTPMarkersBrokerage)
        oIni.SaveData(INI_SECT_CHART, "ColorTPMarkersStrategies", mnColorTPMarkersStrategies)
        oIni.SaveData(INI_SECT_CHART, "Opaqueness", mfOpaqueness)
        oIni.SaveData(INI_SECT_CHART, "ColorChartLastModified", mdColorChartLastModified)
        oIni.SaveData(INI_SECT_CHART, "ColorBackgroundCustom", mnColorBackgroundCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorTitleCustom", mnColorTitleCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorTextCustom", mnColorTextCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorDividerCustom", mnColorDividerCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorGridCustom", mnColorGridCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceBarEdgeUpCustom", mnColorPriceBarEdgeUpCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceBarEdgeDownCustom", mnColorPriceBarEdgeDownCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceUpBarCustom", mnColorPriceUpBarCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorPriceDownBarCustom", mnColorPriceDownBarCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorVolumeUpCustom", mnColorVolumeUpCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorVolumeDownCustom", mnColorVolumeDownCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorHistoryMarkerCustom", mnColorHistoryMarkerCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorRTStatsBackgroundCustom", mnColorRTStatsBackgroundCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorRTStatsTextCustom", mnColorRTStatsTextCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorDataValuesBackgroundCustom", mnColorDataValuesBackgroundCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorDataValuesTextCustom", mnColorDataValuesTextCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorBTMarksCustom", mnColorBTMarksCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorTPMarkersBrokerageCustom", mnColorTPMarkersBrokerageCustom)
        oIni.SaveData(INI_SECT_CHART, "ColorTPMarkersStrategiesCustom", mnColorTPMarkersStrategiesCustom)
        ' The heights are written as fractions; the defaults 0.6 and 0.2 are stored as such, not
        ' as percentages.
        oIni.SaveData(INI_SECT_CHART, "PricePercHeight", mfPricePercHeight)
        oIni.SaveData(INI_SECT_CHART, "VolumePercHeight", mfVolumePercHeight)
        oIni.SaveData(INI_SECT_CHART, "NumPanes", mnNumPanes)
        ' Only the first mnNumPanes heights are written, under PaneHeight0, PaneHeight1 and so on.
        ' Two panes give two keys, whatever the array's length.
        For nPane As Integer = 0 To mnNumPanes - 1
            oIni.SaveData(INI_SECT_CHART, "PaneHeight" & nPane, mafHeightPerc(nPane))
        Next nPane
        oIni.SaveData(INI_SECT_CHART, "NumRTStats", mnNumRTStats)
        ' The keys are RTStat0 to RTStat(n-1), each holding the field's Integer value.
        For nStat As Integer = 0 To mnNumRTStats - 1
            oIni.SaveData(INI_SECT_CHART, "RTStat" & nStat, CInt(manRTStats(nStat)))
        Next nStat
        ' A font that is Nothing is not written, so Load then keeps the font already in the
        ' template.
        If Not moFont Is Nothing Then oIni.SaveData(INI_SECT_CHART, "Font", moFont)
        If Not moChevronFont Is Nothing Then oIni.SaveData(INI_SECT_CHART, "ChevronFont", moChevronFont)
        ' The colour chart writes its own sections, which LoadColorPanes reads back.
        Call SaveColorPanes(oIni, moColorChart)
        ' Every plot gets its section, including plots with no plottable, so Load restores the
        ' same count and order.
        oIni.SaveData(INI_SECT_PLOTS, "NumPlots", mcolPlots.Count)
        For nPlot As Integer = 0 To mcolPlots.Count - 1
            oIni.SaveData(INI_SECT_PLOTS & "_" & nPlot, "ProgID", mcolPlots.Item(nPlot).ProgID)
            oIni.SaveData(INI_SECT_PLOTS & "_" & nPlot, "SubProgID", mcolPlots.Item(nPlot).SubProgId)
            oIni.SaveData(INI_SECT_PLOTS & "_" & nPlot, "Type", CInt(mcolPlots.Item(nPlot).Type))
            oIni.SaveData(INI_SECT_PLOTS & "_" & nPlot, "PlotArea", CInt(mcolPlots.Item(nPlot).PlotArea))
            ' Plots without a CPlottableBase plottable (the stop, pattern, trade-plan and invalid
            ' plots) keep only their ProgID, sub id, type and area.
            If TypeOf mcolPlots.Item(nPlot).Plottable Is CPlottableBase Then
                CPlottableUtil.SavePlottable(CType(mcolPlots.Item(nPlot).Plottable, CPlottableBase), True, True, oIni, INI_SECT_PLOTS & "_" & nPlot)
            End If
        Next nPlot
        ' Cleared only at the very end. If any SaveData call throws, the template stays dirty.
        mbDirty = False
    End Sub

    ''' <summary>Reads what SaveEx wrote; a value not in oIni keeps the Reset value.</summary>
    Private Sub Load(ByVal oIni As OTUtility2008.CIni)
        ' Each field's current value is passed as the default, so a key absent from oIni leaves
        ' the field unchanged. This is why Load relies on the Reset values being in place.
        mnPatternPower = CType(oIni.LoadData(INI_SECT_CHART, "PatternPower", CInt(mnPatternPower)), AlbeTix.enuPatternPower)
        mnPatternPowerToolbar = CType(oIni.LoadData(INI_SECT_CHART, "PatternPowerToolbar", CInt(mnPatternPowerToolbar)), AlbeTix.enuPatternPower)
        mnChartType = CType(oIni.LoadData(INI_SECT_CHART, "ChartType", CInt(mnChartType)), AlbeTix.enuChartType)
        mbShowGrid = oIni.LoadData(INI_SECT_CHART, "ShowGrid", mbShowGrid)
        mbShowBidAsk = oIni.LoadData(INI_SECT_CHART, "ShowBidAsk", mbShowBidAsk)
        mbLogScale = oIni.LoadData(INI_SECT_CHART, "LogScale", mbLogScale)
        mbScaleAtLeft = oIni.LoadData(INI_SECT_CHART, "ScaleAtLeft", mbScaleAtLeft)
        mnDateScalePixelOffset = oIni.LoadData(INI_SECT_CHART, "DateScalePixelOffset", mnDateScalePixelOffset)
        mbHistoryBarVisible = oIni.LoadData(INI_SECT_CHART, "HistoryBarVisible", mbHistoryBarVisible)
        mbLocksVisible = oIni.LoadData(INI_SECT_CHART, "LocksVisible", mbLocksVisible)
        mbBacktestMarksVisible = oIni.LoadData(INI_SECT_CHART, "BacktestMarksVisible", mbBacktestMarksVisible)
        mbForwardTestMarksVisible = oIni.LoadData(INI_SECT_CHART, "ForwardTestMarksVisible", mbForwardTestMarksVisible)
        mbSignalsVisible = oIni.LoadData(INI_SECT_CHART, "SignalsVisible", mbSignalsVisible)
        mbPlotVotedSignals = oIni.LoadData(INI_SECT_CHART, "PlotVotedSignals", mbPlotVotedSignals)
        mbShowStops = oIni.LoadData(INI_SECT_CHART, "ShowStops", mbShowStops)
        mbShowReinforcedSignals = oIni.LoadData(INI_SECT_CHART, "ShowReinforcedSignals", mbShowReinforcedSignals)
        mbShowEntryDelays = oIni.LoadData(INI_SECT_CHART, "ShowEntryDelays", mbShowEntryDelays)
        mbShowExitDelays = oIni.LoadData(INI_SECT_CHART, "ShowExitDelays", mbShowExitDelays)
        mbShowExitCodes = oIni.LoadData(INI_SECT_CHART, "ShowExitCodes", mbShowExitCodes)
        mnChartColorScheme = CType(oIni.LoadData(INI_SECT_CHART, "ChartColorScheme", CInt(mnChartColorScheme)), AlbeTix.enuChartColorScheme)
        mnColorBackground = oIni.LoadData(INI_SECT_CHART, "ColorBackground", mnColorBackground)
        mnColorTitle = oIni.LoadData(INI_SECT_CHART, "ColorTitle", mnColorTitle)
        mnColorText = oIni.LoadData(INI_SECT_CHART, "ColorText", mnColorText)
        mnColorDivider = oIni.LoadData(INI_SECT_CHART, "ColorDivider", mnColorDivider)
        mnColorGrid = oIni.LoadData(INI_SECT_CHART, "ColorGrid", mnColorGrid)
        mnColorPriceBarEdgeUp = oIni.LoadData(INI_SECT_CHART, "ColorPriceBarEdgeUp", mnColorPriceBarEdgeUp)
        mnColorPriceBarEdgeDown = oIni.LoadData(INI_SECT_CHART, "ColorPriceBarEdgeDown", mnColorPriceBarEdgeDown)
        mnColorPriceUpBar = oIni.LoadData(INI_SECT_CHART, "ColorPriceUpBar", mnColorPriceUpBar)
        mnColorPriceDownBar = oIni.LoadData(INI_SECT_CHART, "ColorPriceDownBar", mnColorPriceDownBar)
        mnColorVolumeUp = oIni.LoadData(INI_SECT_CHART, "ColorVolumeUp", mnColorVolumeUp)
        mnColorVolumeDown = oIni.LoadData(INI_SECT_CHART, "ColorVolumeDown", mnColorVolumeDown)
        mnColorHistoryMarker = oIni.LoadData(INI_SECT_CHART, "ColorHistoryMarker", mnColorHistoryMarker)
        mnColorRTStatsBackground = oIni.LoadData(INI_SECT_CHART, "ColorRTStatsBackground", mnColorRTStatsBackground)
        mnColorRTStatsText = oIni.LoadData(INI_SECT_CHART, "ColorRTStatsText", mnColorRTStatsText)
        mnColorDataValuesBackground = oIni.LoadData(INI_SECT_CHART, "ColorDataValuesBackground", mnColorDataValuesBackground)
        mnColorDataValuesText = oIni.LoadData(INI_SECT_CHART, "ColorDataValuesText", mnColorDataValuesText)
        mnColorBTMarks = oIni.LoadData(INI_SECT_CHART, "ColorBTMarks", mnColorBTMarks)
        mnColorTPMarkersBrokerage = oIni.LoadData(INI_SECT_CHART, "ColorTPMarkersBrokerage", mnColorTPMarkersBrokerage)
        mnColorTPMarkersStrategies = oIni.LoadData(INI_SECT_CHART, "ColorTPMarkersStrategies", mnColorTPMarkersStrategies)
        mfOpaqueness = oIni.LoadData(INI_SECT_CHART, "Opaqueness", mfOpaqueness)
        mdColorChartLastModified = oIni.LoadData(INI_SECT_CHART, "ColorChartLastModified", mdColorChartLastModified)
        mnColorBackgroundCustom = oIni.LoadData(INI_SECT_CHART, "ColorBackgroundCustom", mnColorBackgroundCustom)
        mnColorTitleCustom = oIni.LoadData(INI_SECT_CHART, "ColorTitleCustom", mnColorTitleCustom)
        mnColorTextCustom = oIni.LoadData(INI_SECT_CHART, "ColorTextCustom", mnColorTextCustom)
        mnColorDividerCustom = oIni.LoadData(INI_SECT_CHART, "ColorDividerCustom", mnColorDividerCustom)
        mnColorGridCustom = oIni.LoadData(INI_SECT_CHART, "ColorGridCustom", mnColorGridCustom)
        mnColorPriceBarEdgeUpCustom = oIni.LoadData(INI_SECT_CHART, "ColorPriceBarEdgeUpCustom", mnColorPriceBarEdgeUpCustom)
        mnColorPriceBarEdgeDownCustom = oIni.LoadData(INI_SECT_CHART, "ColorPriceBarEdgeDownCustom", mnColorPriceBarEdgeDownCustom)
        mnColorPriceUpBarCustom = oIni.LoadData(INI_SECT_CHART, "ColorPriceUpBarCustom", mnColorPriceUpBarCustom)
        mnColorPriceDownBarCustom = oIni.LoadData(INI_SECT_CHART, "ColorPriceDownBarCustom", mnColorPriceDownBarCustom)
        mnColorVolumeUpCustom = oIni.LoadData(INI_SECT_CHART, "ColorVolumeUpCustom", mnColorVolumeUpCustom)
        mnColorVolumeDownCustom = oIni.LoadData(INI_SECT_CHART, "ColorVolumeDownCustom", mnColorVolumeDownCustom)
        mnColorHistoryMarkerCustom = oIni.LoadData(INI_SECT_CHART, "ColorHistoryMarkerCustom", mnColorHistoryMarkerCustom)
        mnColorRTStatsBackgroundCustom = oIni.LoadData(INI_SECT_CHART, "ColorRTStatsBackgroundCustom", mnColorRTStatsBackgroundCustom)
        mnColorRTStatsTextCustom = oIni.LoadData(INI_SECT_CHART, "ColorRTStatsTextCustom", mnColorRTStatsTextCustom)
        mnColorDataValuesBackgroundCustom = oIni.LoadData(INI_SECT_CHART, "ColorDataValuesBackgroundCustom", mnColorDataValuesBackgroundCustom)
        mnColorDataValuesTextCustom = oIni.LoadData(INI_SECT_CHART, "ColorDataValuesTextCustom", mnColorDataValuesTextCustom)
        mnColorBTMarksCustom = oIni.LoadData(INI_SECT_CHART, "ColorBTMarksCustom", mnColorBTMarksCustom)
        mnColorTPMarkersBrokerageCustom = oIni.LoadData(INI_SECT_CHART, "ColorTPMarkersBrokerageCustom", mnColorTPMarkersBrokerageCustom)
        mnColorTPMarkersStrategiesCustom = oIni.LoadData(INI_SECT_CHART, "ColorTPMarkersStrategiesCustom", mnColorTPMarkersStrategiesCustom)
        mfPricePercHeight = oIni.LoadData(INI_SECT_CHART, "PricePercHeight", mfPricePercHeight)
        mfVolumePercHeight = oIni.LoadData(INI_SECT_CHART, "VolumePercHeight", mfVolumePercHeight)
        ' The default is 0, not the current count, so a store without NumPanes gives no extra
        ' panes.
        mnNumPanes = oIni.LoadData(INI_SECT_CHART, "NumPanes", 0)
        ' The array always has at least one element. For example, 0 panes gives length 1 and 3
        ' panes give length 3, so the loops use mnNumPanes, not the array length.
        ReDim mafHeightPerc(Math.Max(mnNumPanes - 1, 0))
        For nPane As Integer = 0 To mnNumPanes - 1
            ' A missing height reads as 0.
            mafHeightPerc(nPane) = oIni.LoadData(INI_SECT_CHART, "PaneHeight" & nPane, 0.0F)
        Next nPane
        ' This works like the panes: a missing count gives 0, and a missing RTStat key reads as
        ' field value 0.
        mnNumRTStats = oIni.LoadData(INI_SECT_CHART, "NumRTStats", 0)
        ReDim manRTStats(Math.Max(mnNumRTStats - 1, 0))
        For nStat As Integer = 0 To mnNumRTStats - 1
            manRTStats(nStat) = CType(oIni.LoadData(INI_SECT_CHART, "RTStat" & nStat, 0), AlbeTix.enuChartField)
        Next nStat
        ' A template without a font of its own (Reset) reads the standard font as its default.
        moFont = oIni.LoadData(INI_SECT_CHART, "Font", If(moFont, New stdole.StdFont))
        ' Same as the chart font: the current chevron font, or a new standard font, is the
        ' default.
        moChevronFont = oIni.LoadData(INI_SECT_CHART, "ChevronFont", If(moChevronFont, New stdole.StdFont))
        ' The colour chart is rebuilt before the plots are read.
        Call LoadColorPanes(oIni)
        ' Clear drops the plots Reset made. When NumPlots is 0 or missing, LoadPlots is skipped
        ' and the template is left with no saved plots.
        mcolPlots.Clear()
        If oIni.LoadData(INI_SECT_PLOTS, "NumPlots", 0) > 0 Then Call LoadPlots(oIni)
        ' These run after the saved plots and mbShowStops are in place. As in Reset, they give the
        ' template its trade-plan plot and, when stops are shown, its stop plot.
        Call DisplayTradePlans()
        Call DisplayStops()
        ' Loading is not a change, so the template starts clean.
        mbDirty = False
    End Sub

    ''' <summary>Reads the colour chart's panes, areas and rules (as SaveColorPanes wrote them).</summary>
    Private Sub LoadColorPanes(ByVal oIni As OTUtility2008.CIni)
        Dim oPane As CColorPane
        Dim oArea As CColorPaneArea
        Dim abRule() As Byte
        Dim sSection As String
        ' The existing colour chart is disposed, and the saved panes are then added to it.
        moColorChart.Dispose()
        ' Section layout: ColorChart holds NumColorPanes; ColorPane_i holds the zone and the area
        ' count; ColorPane_i_j holds the area name and the rule count; ColorPane_i_j_k holds one
        ' rule. For example, the second rule of pane 0, area 0 is in ColorPane_0_0_1.
        For i As Integer = 0 To oIni.LoadData("ColorChart", "NumColorPanes", 0) - 1
            moColorChart.AddPane(CType(oIni.LoadData("ColorPane_" & i, "PlotZone", 0), AlbeTix.enuPCDChartZone))
            ' The pane just added is taken as the last one, so this line depends on AddPane
            ' appending.
            oPane = moColorChart.Item(moColorChart.NumColorPanes - 1)
            For j As Integer = 0 To oIni.LoadData("ColorPane_" & i, "NumColorPaneAreas", 0) - 1
                ' The area is looked up by its saved name, not by its position j.
                oArea = oPane.Item(oPane.GetAreaIndex(oIni.LoadData("ColorPane_" & i & "_" & j, "ColorPaneArea", "")))
                For k As Integer = 0 To oIni.LoadData("ColorPane_" & i & "_" & j, "NumColorPaneCriteria", 0) - 1
                    sSection = "ColorPane_" & i & "_" & j & "_" & k
                    ' The rule was written with a BinaryWriter (SaveColorPanes); the colour as an OLE colour.
                    abRule = oIni.LoadData(sSection, "CriteriaRule", New Byte() {})
                    ' Rules are added in k order. GetColorArray treats rule index 0 as the highest
                    ' priority, so this order keeps each rule's saved priority.
                    oArea.AddRule(IIf(abRule.Length = 0, "", New System.IO.BinaryReader(New System.IO.MemoryStream(abRule)).ReadString()), _
                                  oIni.LoadData(sSection, "CriteriaRuleSymbol", ""), _
                                  System.Drawing.ColorTranslator.FromOle(oIni.LoadData(sSection, "CriteriaRuleColor", 0)), _
                                  oIni.LoadData(sSection, "CriteriaRuleFunction", ""))
                Next k
            Next j
        Next i
        ' Called after the saved panes are in, and also when the store has none.
        moColorChart.AddDefaultPanes()
    End Sub

    ''' <summary>Creates the template's plottables from their ProgIDs and reads their settings.</summary>
    Private Sub LoadPlots(ByVal oIni As OTUtility2008.CIni)
        Dim sSection As String
        Dim sProgID As String
        Dim nType As AlbeTix.enuPlotType
        Dim oPlottable As AlbeTix.CPlottableBase
        ' NumPlots is read again here, so the loop matches the count Load checked.
        For nPlot As Integer = 0 To oIni.LoadData(INI_SECT_PLOTS, "NumPlots", 0) - 1
            sSection = INI_SECT_PLOTS & "_" & nPlot
            sProgID = oIni.LoadData(sSection, "ProgID", "")
            ' A plot with no Type key reads as invalid.
            nType = CType(oIni.LoadData(sSection, "Type", CInt(AlbeTix.enuPlotType.enuPlotType_Invalid)), AlbeTix.enuPlotType)
            ' A plot whose ProgID no library makes any more stays in the template as an invalid plot; the stop, pattern
            ' and trade-plan plots (DisplayPatterns) have no ProgID and no plottable.
            oPlottable = Nothing
            If Len(sProgID) > 0 Then
                ' Both creating the plottable and loading its settings are inside the Try. A
                ' ProgID that can't be created, or settings that fail to load, both make the plot
                ' invalid, but the plot is still kept so its ProgID, sub id and area survive the
                ' next save.
                Try
                    oPlottable = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)
                    CPlottableUtil.LoadPlottable(oPlottable, True, True, oIni, sSection)
                Catch ex As Exception
                    oPlottable = Nothing
                    nType = AlbeTix.enuPlotType.enuPlotType_Invalid
                End Try
            End If
            ' The area defaults to zone 0 and the sub id to 0 when their keys are missing.
            mcolPlots.Add(CType(oIni.LoadData(sSection, "PlotArea", 0), AlbeTix.enuPCDChartZone), nType, oPlottable, sProgID, oIni.LoadData(sSection, "SubProgID", 0))
        Next nPlot
    End Sub

    ''' <summary>The template's plots become a copy of colPlots.</summary>
    Public Sub SetPlots(ByVal colPlots As CPlotTemplateCollectionCore)
        ' CopyPlots runs before Clear, so it still reads colPlots even when colPlots is the
        ' template's own collection.
        Dim colCopy As CPlotTemplateCollectionCore = CopyPlots(colPlots)
        mcolPlots.Clear()
        For nPlot As Integer = 0 To colCopy.Count - 1
            mcolPlots.Add(colCopy.Item(nPlot))
        Next nPlot
        mbDirty = True
    End Sub

    ''' <summary>Moves the plot sProgID / nSubProgID to another chart area.</summary>
    Public Sub UpdatePlotArea(ByVal sProgID As String, ByVal nSubProgID As Integer, ByVal nPlotArea As AlbeTix.enuPCDChartZone)
        ' Every plot with that ProgID (case-insensitive) and sub id moves, not only the first one.
        ' When none matches, the template stays clean.
        For nPlot As Integer = 0 To mcolPlots.Count - 1
            If StrComp(mcolPlots.Item(nPlot).ProgID, sProgID, CompareMethod.Text) = 0 AndAlso mcolPlots.Item(nPlot).SubProgId = nSubProgID Then
                mcolPlots.Item(nPlot).PlotArea = nPlotArea
                mbDirty = True
            End If
        Next nPlot
    End Sub

    ''' <summary>The next free sub id for another plot of sProgID in colPlots (1 for the first).</summary>
    Public Function GetNextSubProgId(ByVal sProgID As String, ByVal colPlots As CPlotTemplateCollectionCore) As Integer
        ' The result is the largest sub id plus 1, not the first gap. Sub ids 1 and 3 give 4; no
        ' plot with that ProgID, or only sub ids of 0 or below, gives 1.
        Dim nMax As Integer = 0
        For nPlot As Integer = 0 To colPlots.Count - 1
            If StrComp(colPlots.Item(nPlot).ProgID, sProgID, CompareMethod.Text) = 0 Then nMax = Math.Max(nMax, colPlots.Item(nPlot).SubProgId)
        Next nPlot
        Return nMax + 1
    End Function

    Private Sub RemovePlot(ByVal nIndex As Integer)
        ' Callers that remove several plots walk mcolPlots from the end, so this removal never
        ' shifts an index they have yet to visit.
        mcolPlots.Remove(nIndex)
        mbDirty = True
    End Sub

    ''' <summary>Removes the template's plot that the chart's system plot oPlot shows (same ProgID and chart area); bRemoved tells whether one did.</summary>
    Public Sub RemovePlot(ByVal oPlot As AlbeTix.IOTSystemPlotEx, ByRef bRemoved As Boolean)
        bRemoved = False
        ' The search runs from the last index, and Exit For stops after the first match. Only the
        ' highest-indexed matching plot is removed, even when several share the ProgID and area.
        For nPlot As Integer = mcolPlots.Count - 1 To 0 Step -1
            If StrComp(mcolPlots.Item(nPlot).ProgID, oPlot.ProgID, CompareMethod.Text) = 0 AndAlso mcolPlots.Item(nPlot).PlotArea = oPlot.PlotArea Then
                Call RemovePlot(nPlot)
                bRemoved = True
                Exit For
            End If
        Next nPlot
    End Sub

    ''' <summary>A copy of a plottable with its parameters and line styles (a new object of its ProgID).</summary>
    Public Shared Function ClonePlottable(ByVal oPlottable As AlbeTix.CPlottableBase, ByVal sProgID As String) As AlbeTix.CPlottableBase
        ' Settings travel through a temporary store: they are saved into section sProgID and
        ' loaded into a new object of sProgID.
        If oPlottable Is Nothing Then Return Nothing
        ' The clone is created from sProgID, not from the source's class. After a script
        ' recompile, this gives the plot an object of the new class with the old settings.
        Dim oClone As AlbeTix.CPlottableBase = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)
        Dim oIni As New OTUtility2008.CIni
        CPlottableUtil.SavePlottable(oPlottable, True, True, oIni, sProgID)
        CPlottableUtil.LoadPlottable(oClone, True, True, oIni, sProgID)
        ' Enabled is copied by hand because SavePlottable writes only parameters and line styles.
        oClone.Enabled = oPlottable.Enabled
        Return oClone
    End Function

    ''' <summary>The colours the colour chart's rules give the bars lStartRec..lEndRec of an area; False when no rule applies.</summary>
    ''' <summary>
    ''' The colours the colour chart's rules give the records lStartRec..lEndRec of the zone's area (-1:
    ''' none); False when no rule colours that area, so the chart's own colours hold.
    ''' </summary>
    Public Function GetColorArray(ByVal oDP As Object, ByVal nChartZone As AlbeTix.enuPCDChartZone, ByVal sArea As String, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef alColor() As Integer) As Boolean
        Dim nPane As Integer = moColorChart.GetPaneIndex(nChartZone)
        ' When no pane matches the zone or the area has no rules, the function returns False and
        ' leaves alColor as the caller passed it.
        If nPane < 0 Then Return False
        Dim nArea As Integer = moColorChart.Item(nPane).GetAreaIndex(sArea)
        If nArea < 0 OrElse moColorChart.Item(nPane).Item(nArea).NumCriteriaRules = 0 Then Return False
        Dim oArea As CColorPaneArea = moColorChart.Item(nPane).Item(nArea)
        Dim abValues() As Boolean
        Dim nColor As Integer
        Dim bColor As Boolean = False
        ' alColor is indexed by record from 0, not from lStartRec. lEndRec 99 gives 100 entries,
        ' and a negative lEndRec still gives one.
        ReDim alColor(Math.Max(lEndRec, 0))
        For nRec As Integer = 0 To alColor.Length - 1
            ' -1 marks a record no rule has coloured.
            alColor(nRec) = -1
        Next nRec
        ' The lowest priority first, so that a rule of higher priority colours over it.
        For nRule As Integer = oArea.NumCriteriaRules - 1 To 0 Step -1
            ' Each rule's function is a compiled script in the template's script folder. Calculate
            ' runs it over oDP and returns flags indexed by record, as alColor is, or Nothing.
            abValues = New OTVBA2008.CVBAFuncBool(frmColorChartRule.ScriptFolder(msName) & "\" & oArea.Function(nRule)).Calculate(CType(oDP, AlbeTix.CNSDPBase), New OTIndi2008.CIndicatorLib)
            ' A rule that returns Nothing colours nothing, and the other rules still run.
            If abValues Is Nothing Then Continue For
            ' Colours are stored as OLE colours, the form alColor uses.
            nColor = System.Drawing.ColorTranslator.ToOle(oArea.Color(nRule))
            ' The loop is clamped to the requested records and to the flags returned. For example,
            ' lStartRec 50, lEndRec 99 and 80 flags colour records 50 to 79 at most; records 80 to
            ' 99 stay -1.
            For nRec As Integer = Math.Max(lStartRec, 0) To Math.Min(lEndRec, abValues.Length - 1)
                If abValues(nRec) Then
                    alColor(nRec) = nColor
                    bColor = True
                End If
            Next nRec
        Next nRule
        ' True as soon as any rule has coloured any record.
        Return bColor
    End Function

    Public Sub GetPaneHeights(ByRef fPricePercHeight As Single, ByRef fVolumePercHeight As Single, ByRef nNumPanes As Integer, ByRef afHeightPerc() As Single)
        fPricePercHeight = mfPricePercHeight
        fVolumePercHeight = mfVolumePercHeight
        nNumPanes = mnNumPanes
        ' The caller gets a copy, so editing it leaves the template unchanged. After Load, the
        ' copy can be longer than nNumPanes.
        afHeightPerc = CType(mafHeightPerc.Clone(), Single())
    End Sub

    Public Sub SetPaneHeights(ByVal fPricePercHeight As Single, ByVal fVolumePercHeight As Single, ByVal nNumPanes As Integer, ByVal afHeightPerc() As Single)
        mfPricePercHeight = fPricePercHeight
        mfVolumePercHeight = fVolumePercHeight
        mnNumPanes = nNumPanes
        ' Nothing becomes an empty array. nNumPanes is taken as given, so the caller must keep it
        ' within the array's length for SaveEx.
        If afHeightPerc Is Nothing Then
            mafHeightPerc = New Single() {}
        Else
            mafHeightPerc = CType(afHeightPerc.Clone(), Single())
        End If
        mbDirty = True
    End Sub

    Public Sub AddColorChartPane(ByVal nChartZone As AlbeTix.enuPCDChartZone)
        ' Changes the live colour chart directly and marks the template dirty; SaveEx writes the
        ' change with the colour panes.
        moColorChart.AddPane(nChartZone)
        mbDirty = True
    End Sub

    Public Sub RemoveColorChartPane(ByVal nChartZone As AlbeTix.enuPCDChartZone)
        moColorChart.RemovePane(nChartZone)
        mbDirty = True
    End Sub

    ' The colour chart's changes, passed on with this template (frmChartOptions' moTemplate_ColorChart* handlers).

    Private Sub moColorChart_RuleAdded(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer) Handles moColorChart.RuleAdded
        ' Each handler marks the template dirty before raising its event, so a listener that reads
        ' Dirty already sees True.
        mbDirty = True
        RaiseEvent ColorChartRuleAdded(Me, nPaneIndex, nAreaIndex, nRuleIndex)
    End Sub

    Private Sub moColorChart_RuleChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String) Handles moColorChart.RuleChanged
        mbDirty = True
        RaiseEvent ColorChartRuleChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, sOldRule)
    End Sub

    Private Sub moColorChart_ColorChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldColor As Integer) Handles moColorChart.ColorChanged
        mbDirty = True
        RaiseEvent ColorChartColorChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, nOldColor)
    End Sub

    Private Sub moColorChart_SymbolChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String) Handles moColorChart.SymbolChanged
        mbDirty = True
        RaiseEvent ColorChartSymbolChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, sOldSymbol)
    End Sub

    Private Sub moColorChart_PriorityChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer) Handles moColorChart.PriorityChanged
        mbDirty = True
        RaiseEvent ColorChartPriorityChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, nNewRuleIndex)
    End Sub

    Private Sub moColorChart_RuleDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal nOldColor As Integer) Handles moColorChart.RuleDeleted
        mbDirty = True
        RaiseEvent ColorChartRuleDeleted(Me, nPaneIndex, nAreaIndex, nRuleIndex, nOldPriority, sOldRule, nOldColor)
    End Sub

End Class

''' <summary>Loads and saves a plottable's parameters and line styles in a section of a template's store.</summary>
Friend NotInheritable Class CPlottableUtil

    Public Shared Sub LoadPlottable(ByVal oPlottable As AlbeTix.CPlottableBase, ByVal bLoadParameters As Boolean, ByVal bLoadLineStyles As Boolean, ByVal oIni As OTUtility2008.CIni, ByVal sSection As String)
        If bLoadParameters Then
            ' The saved count defaults to the current one. A different count resizes the plottable
            ' before reading, so parameter n then reads key Parameter n.
            Dim nNumParameters As Integer = oIni.LoadData(sSection, "NumParameters", oPlottable.NumParameters)
            If nNumParameters <> oPlottable.NumParameters Then oPlottable.NumParameters = nNumParameters
            For nParam As Integer = 0 To oPlottable.NumParameters - 1
                ' The parameter type chooses the reader: string parameters use
                ' ParameterValueString, and the others use ParameterValue. A missing key keeps the
                ' current value.
                If oPlottable.ParameterType(nParam) = AlbeTix.enuParamType.enuParamTypeString Then
                    oPlottable.ParameterValueString(nParam) = oIni.LoadData(sSection, "Parameter" & nParam, oPlottable.ParameterValueString(nParam))
                Else
                    oPlottable.ParameterValue(nParam) = oIni.LoadData(sSection, "Parameter" & nParam, oPlottable.ParameterValue(nParam))
                End If
            Next nParam
        End If
        If bLoadLineStyles Then
            ' Only the lines the plottable still has take the saved styles.
            For nLine As Integer = 0 To Math.Min(oPlottable.NumLines, oIni.LoadData(sSection, "NumLines", oPlottable.NumLines)) - 1
                oPlottable.LineColor(nLine) = oIni.LoadData(sSection, "LineColor" & nLine, oPlottable.LineColor(nLine))
                oPlottable.LineStyle(nLine) = CType(oIni.LoadData(sSection, "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine))), AlbeTix.enuLineStyle)
                oPlottable.LineWidth(nLine) = oIni.LoadData(sSection, "LineWidth" & nLine, oPlottable.LineWidth(nLine))
            Next nLine
        End If
    End Sub

    Public Shared Sub SavePlottable(ByVal oPlottable As AlbeTix.CPlottableBase, ByVal bSaveParameters As Boolean, ByVal bSaveLineStyles As Boolean, ByVal oIni As OTUtility2008.CIni, ByVal sSection As String)
        If bSaveParameters Then
            ' The counts are written first, so LoadPlottable can resize the parameters and limit
            ' the lines it reads.
            oIni.SaveData(sSection, "NumParameters", oPlottable.NumParameters)
            For nParam As Integer = 0 To oPlottable.NumParameters - 1
                If oPlottable.ParameterType(nParam) = AlbeTix.enuParamType.enuParamTypeString Then
                    oIni.SaveData(sSection, "Parameter" & nParam, oPlottable.ParameterValueString(nParam))
                Else
                    oIni.SaveData(sSection, "Parameter" & nParam, oPlottable.ParameterValue(nParam))
                End If
            Next nParam
        End If
        If bSaveLineStyles Then
            oIni.SaveData(sSection, "NumLines", oPlottable.NumLines)
            For nLine As Integer = 0 To oPlottable.NumLines - 1
                oIni.SaveData(sSection, "LineColor" & nLine, oPlottable.LineColor(nLine))
                ' Style and width are written as Integer. LoadPlottable reads the style back
                ' through CType and the width with the current width as its default.
                oIni.SaveData(sSection, "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine)))
                oIni.SaveData(sSection, "LineWidth" & nLine, CInt(oPlottable.LineWidth(nLine)))
            Next nLine
        End If
    End Sub

End Class
