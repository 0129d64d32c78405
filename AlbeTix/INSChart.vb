' Declares a chart. It exposes its record count, right-edge date and backtest date range, and its
' own data provider as well as providers for other timeframes. It also covers periodicity and
' compression changes, autoscale flags, template and handle, right-click menu events, and adding
' plottables, systems and filters.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("9C984899-1B00-4B37-8651-AECC7226D4E7")> _
Public Interface INSChart

    Property NumRec() As Integer
    Property RightDate() As Date
    Property BTStartDate() As Date
    Property BTEndDate() As Date
    ReadOnly Property DP() As IOTDP
    ''' <summary>
    ''' As the Default property, chart(periodicity, compression) reads the same as
    ''' chart.DPEx(periodicity, compression) and yields an IOTDP for that timeframe, alongside DP
    ''' for the chart's own.
    ''' </summary>
    Default ReadOnly Property DPEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
    ''' <summary>
    ''' Takes a reason string rather than a plain flag.
    ''' </summary>
    Sub SetDirty(ByVal sReason As String)

    Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    ''' <summary>
    ''' Registers an INSChartMenuEvents receiver, whose RightClick takes the menu kind and the click
    ''' coordinates.
    ''' </summary>
    Sub SetMenuEvent(ByVal oEvent As INSChartMenuEvents)
    Property AutoScale() As Boolean
    Property AutoScaleLockVisible() As Boolean

    Property Template() As Object

    ReadOnly Property ChartHandle() As Integer

    ' Members the implementers in the tree hold (aligned with them).
    Function AddPlottable(ByVal oPlottable As INSPlottable, ByVal sProgID As String, ByVal bSetDefaults As Boolean, ByVal nChartZone As enuPCDChartZone, ByVal bDraw As Boolean) As IOTSystemPlotEx
    ''' <summary>
    ''' AddPlottable2 differs from AddPlottable above only by nSubProgID, and both return an
    ''' IOTSystemPlotEx.
    ''' </summary>
    Function AddPlottable2(ByVal oPlottable As INSPlottable, ByVal sProgID As String, ByVal nSubProgID As Integer, ByVal bSetDefaults As Boolean, ByVal nChartZone As enuPCDChartZone, ByVal bDraw As Boolean) As IOTSystemPlotEx
    ''' <summary>
    ''' PlotSystem and PlotFilter name the item by strategy, block, name and unique ID for a
    ''' periodicity and compression, and report through Boolean; PlotFilter also takes a caption.
    ''' </summary>
    Function PlotSystem(ByVal sStrategy As String, ByVal sBlock As String, ByVal sSystemName As String, ByVal sUniqueID As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    Function PlotFilter(ByVal sStrategy As String, ByVal sBlock As String, ByVal sFilterName As String, ByVal sUniqueID As String, ByVal sFilterCaption As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    Sub SetGraphAlert()
End Interface
