' Extends the plotting contract with lifecycle, identity and graph-list members. Initialize
' receives a graph manager, an IOTDP, periodicity, compression, caption, plot type and chart zone,
' and properties of the same names and types expose those values. Every plotting member of
' IOTSystemPlot is repeated here with the same signature rather than inherited, and
' PlotPriceSignals is added. A class implementing both interfaces can therefore bind one method to
' both through its Implements clause. Graphs are kept as IOTGraph items reachable by count and
' Integer index.
Imports System.Runtime.InteropServices

''' <summary>
''' This ID is separate from IOTSystemPlot's, so COM treats the two interfaces as unrelated types.
''' </summary>
<Guid("CB50E6B4-2A37-480A-A37A-4ECCE8CA0CD1")> _
Public Interface IOTSystemPlotEx

    ''' <summary>
    ''' DP and PlotArea are read-write and can change after this call. GraphManager, Periodicity,
    ''' Compression, Caption and PlotType have no setter here, so through this interface their
    ''' values can only be read.
    ''' </summary>
    Sub Initialize(ByVal oManager As AlbeTix.IOTGraphManager, ByVal oDP As AlbeTix.IOTDP, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As AlbeTix.enuPlotType, ByVal nPlotarea As AlbeTix.enuPCDChartZone)

    Property DP() As AlbeTix.IOTDP

    Sub Terminate(ByVal bGraphsOnly As Boolean)

    ReadOnly Property GraphManager() As AlbeTix.IOTGraphManager

    ReadOnly Property Periodicity() As AlbeTix.enuPeriodicity

    ReadOnly Property Compression() As Short

    ''' <summary>
    ''' GetChild and SetChild pass the child as a late-bound Object, so nothing here constrains its
    ''' type. Callers compiling under Option Strict must cast what GetChild returns.
    ''' </summary>
    Function GetChild() As Object

    Sub SetChild(ByVal oVal As Object)

    Property ProgID() As String

    Property PlotArea() As AlbeTix.enuPCDChartZone

    Property DisablePlotting() As Boolean

    Property Selected() As Boolean

    ''' <summary>
    ''' As the default indexed property, Palette can be read as p(index) without naming it. It is
    ''' keyed by enuPCDPalette and yields an Integer, the same type the Plot members use for line
    ''' colours.
    ''' </summary>
    Default ReadOnly Property Palette(ByVal nPalletIndex As AlbeTix.enuPCDPalette) As Integer

    ''' <summary>
    ''' This member appears here but not in IOTSystemPlot, and its parameter is the plural oSignals
    ''' where the Volume and Full versions use oSignal.
    ''' </summary>
    Sub PlotPriceSignals(ByVal oSignals As AlbeTix.IOTSignals)

    ''' <summary>
    ''' From here through PlotPriceEngulfRect the signatures mirror IOTSystemPlot. A change to one
    ''' of them must be made in both interfaces, or a method implementing both stops matching one of
    ''' them.
    ''' </summary>
    Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)

    Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short)

    Sub PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As AlbeTix.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As AlbeTix.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)

    Sub PlotVolumeSignals(ByVal oSignal As AlbeTix.IOTSignals)

    Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)

    Sub PlotFullSignals(ByVal oSignal As AlbeTix.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)

    Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)

    ''' <summary>
    ''' Read-only here, so the plot type is set only through Initialize's nPlotType as far as this
    ''' interface goes.
    ''' </summary>
    ReadOnly Property PlotType() As AlbeTix.enuPlotType

    ''' <summary>
    ''' Name is read-write, unlike Caption, which has only a getter.
    ''' </summary>
    Property Name() As String

    ReadOnly Property Caption() As String

    ''' <summary>
    ''' Receives a point and a rectangle given as origin and size, all as Single, and answers with a
    ''' Boolean.
    ''' </summary>
    Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

    ''' <summary>
    ''' AddGraph also takes an enuPCDChartZone, the same type as PlotArea, so each added graph
    ''' carries a zone argument of its own. NumGraphs and GetGraph then give count and indexed
    ''' access.
    ''' </summary>
    Function ContainsGraph(ByVal oFindGraph As IOTGraph) As Boolean
    Sub AddGraph(ByVal oGraphToAdd As IOTGraph, ByVal nZone As AlbeTix.enuPCDChartZone)
    Function NumGraphs() As Integer
    Function GetGraph(ByVal lIndex As Integer) As IOTGraph

End Interface
