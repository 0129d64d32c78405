' Declares a drawing contract that chart code calls to put lines, indicator series, polylines,
' text, markers, rectangles and signals onto a chart, in three groups named Price, Volume and
' Full. Every Full member also takes a pair of ByRef Single arrays, afScaleMinValue and
' afScaleMaxValue, and no Price or Volume member takes them. Positions are given as a record
' number paired with a Single value. Line colours travel as Integer, while text colour and font
' travel as late-bound Object.
Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices

''' <summary>
''' The GuidAttribute fixes the interface ID that COM clients bind to, so changing it leaves
''' already-built clients unable to find this interface.
''' </summary>
<Guid("6D3C8B04-9C8E-4720-A2D6-5863452916C0")> _
Public Interface IOTSystemPlot
    ''' <summary>
    ''' A straight segment is described by two endpoints, each a record number paired with a Single
    ''' value, plus an Integer colour, an enuLineStyle and a Short width.
    ''' </summary>
    Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    ''' <summary>
    ''' The values come as one Single array next to a start and end record, instead of the two
    ''' endpoint values PlotPriceLine takes.
    ''' </summary>
    Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    ''' <summary>
    ''' anRecords and afValues pair record numbers with values, and nNumValues passes their count
    ''' separately from the arrays' own bounds.
    ''' </summary>
    Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    ''' <summary>
    ''' This is the full text overload: it adds width and height, a colour and a ByRef font as
    ''' Object, and an enuTextFormat. The three-argument overload below keeps only position and
    ''' text.
    ''' </summary>
    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)

    ''' <summary>
    ''' Several polylines go in one call. afX and afY are two-dimensional Single arrays, nNumLines
    ''' is the line count, and colour, style and width come as arrays rather than single values.
    ''' </summary>
    Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short)

    ''' <summary>
    ''' Marks one record with a span from fHigh to fLow.
    ''' </summary>
    Sub PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    ''' <summary>
    ''' Same as PlotPriceLine, except that each endpoint also carries an enuBarPos and the width
    ''' parameter is named nLineWidth.
    ''' </summary>
    Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As AlbeTix.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As AlbeTix.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)

    ''' <summary>
    ''' Volume signals arrive as a single IOTSignals object rather than as coordinates.
    ''' </summary>
    Sub PlotVolumeSignals(ByVal oSignal As AlbeTix.IOTSignals)
    Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)

    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)

    ''' <summary>
    ''' From here each Full member carries the ByRef scale pair. PlotFullText and
    ''' PlotFullScaleCustom place the pair before their trailing arguments rather than last.
    ''' </summary>
    Sub PlotFullSignals(ByVal oSignal As AlbeTix.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)

    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    ''' <summary>
    ''' Takes a Single fLevel alongside the record range and the afValues array.
    ''' </summary>
    Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    ''' <summary>
    ''' Takes nothing but the two scale arrays. Because both are ByRef, an implementation may
    ''' replace the caller's array references, not only their elements.
    ''' </summary>
    Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    ''' <summary>
    ''' nNumTicks goes with the per-tick afValues and asText arrays, and bDefaultLabels and
    ''' lScaleColor follow the scale pair.
    ''' </summary>
    Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)

    Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

    ''' <summary>
    ''' A rectangle bounded by lStartRec to lEndRec across and fLowValue to fHighValue up and down.
    ''' It sits last although its name places it in the Price group.
    ''' </summary>
    Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)

End Interface
