Option Strict Off
Option Explicit On

''' <summary>
''' Base of the IOTSystemPlotEx implementations: the IOTSystemPlot plot methods come from CSystemPlotBase,
''' the rest is supplied by the subclass.
''' </summary>
Public MustInherit Class CSystemPlotExBase
	Inherits CSystemPlotBase
	Implements IOTSystemPlotEx

	''' <summary>
	''' Initialize, DP, Terminate and the other MustOverride members are left wholly to the
	''' subclass. Only the Plot members implemented privately below are forwarded in this class.
	''' </summary>
	Public MustOverride Sub Initialize(ByVal oManager As AlbeTix.IOTGraphManager, ByVal oDP As AlbeTix.IOTDP, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As AlbeTix.enuPlotType, ByVal nPlotarea As AlbeTix.enuPCDChartZone) Implements IOTSystemPlotEx.Initialize
	Public MustOverride Property DP() As AlbeTix.IOTDP Implements IOTSystemPlotEx.DP
	Public MustOverride Sub Terminate(ByVal bGraphsOnly As Boolean) Implements IOTSystemPlotEx.Terminate
	Public MustOverride ReadOnly Property GraphManager() As AlbeTix.IOTGraphManager Implements IOTSystemPlotEx.GraphManager
	Public MustOverride ReadOnly Property Periodicity() As AlbeTix.enuPeriodicity Implements IOTSystemPlotEx.Periodicity
	Public MustOverride ReadOnly Property Compression() As Short Implements IOTSystemPlotEx.Compression
	Public MustOverride Function GetChild() As Object Implements IOTSystemPlotEx.GetChild
	Public MustOverride Sub SetChild(ByVal oVal As Object) Implements IOTSystemPlotEx.SetChild
	Public MustOverride Property ProgID() As String Implements IOTSystemPlotEx.ProgID
	Public MustOverride Property PlotArea() As AlbeTix.enuPCDChartZone Implements IOTSystemPlotEx.PlotArea
	Public MustOverride Property DisablePlotting() As Boolean Implements IOTSystemPlotEx.DisablePlotting
	Public MustOverride Property Selected() As Boolean Implements IOTSystemPlotEx.Selected
	''' <summary>
	''' Declared Default, so an instance can be indexed directly with a palette value to read that
	''' entry. The subclass supplies the value.
	''' </summary>
	Public MustOverride Default ReadOnly Property Palette(ByVal nPalletIndex As AlbeTix.enuPCDPalette) As Integer Implements IOTSystemPlotEx.Palette
	''' <summary>
	''' Unlike PlotVolumeSignals and PlotFullSignals below, this is not forwarded to the base class,
	''' so each subclass has to plot price signals itself.
	''' </summary>
	Public MustOverride Sub PlotPriceSignals(ByVal oSignals As AlbeTix.IOTSignals) Implements IOTSystemPlotEx.PlotPriceSignals
	''' <summary>
	''' The Private implementation binds IOTSystemPlotEx.PlotPriceLine to the base class's
	''' PlotPriceLine without adding a second public member of that name here. The interface
	''' caller's arguments go on unchanged and in the same order. Every Private Sub below follows
	''' this pattern for its own Plot member.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceLine
		PlotPriceLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, lLineWidth)
	End Sub
	''' <summary>
	''' afValues is handed on as the same array object, so the base method reads the caller's values
	''' directly. Anything it writes into the elements is seen by the caller.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceIndicator
		PlotPriceIndicator(lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, lLineWidth)
	End Sub
	''' <summary>
	''' nNumValues travels alongside anRecords and afValues, and this wrapper checks neither array's
	''' length against it. Whatever the base method does with a count larger than the arrays applies
	''' through the interface too.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotPricePolyLine
		PlotPricePolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth)
	End Sub
	''' <summary>
	''' The interface's PlotPriceText has two overloads. Each gets its own private Sub of the same
	''' name, told apart by parameter list, and each calls the base overload with the matching
	''' arguments. This one passes the size, colour, font and format on as given.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat) Implements IOTSystemPlotEx.PlotPriceText
		PlotPriceText(lRecord, fValue, sText, fWidth, fHeight, oColor, ofont, nFormat)
	End Sub
	''' <summary>
	''' The three-argument overload passes no size, colour, font or format, leaving those to the
	''' base method's three-argument PlotPriceText.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlotEx.PlotPriceText
		PlotPriceText(lRecord, fValue, sText)
	End Sub
	''' <summary>
	''' The two-dimensional point arrays and the per-line colour, style and width arrays pass
	''' through untouched. nNumLines is not checked against any of their bounds.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short) Implements IOTSystemPlotEx.PlotPriceMultiPolyLine
		PlotPriceMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth)
	End Sub
	Private Sub IOTSystemPlotEx_PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceVerticalMarker
		PlotPriceVerticalMarker(lRecords, fHigh, fLow, lLineColor, nLineStyle, lLineWidth)
	End Sub
	''' <summary>
	''' The bar positions nStartBarPos and nEndBarPos sit right after their record and value,
	''' matching the order the base method is called with.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As AlbeTix.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As AlbeTix.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceLineEx
		PlotPriceLineEx(lStartRecord, fStartValue, nStartBarPos, lEndRecord, fEndValue, nEndBarPos, lLineColor, nLineStyle, nLineWidth)
	End Sub
	Private Sub IOTSystemPlotEx_PlotVolumeSignals(ByVal oSignal As AlbeTix.IOTSignals) Implements IOTSystemPlotEx.PlotVolumeSignals
		PlotVolumeSignals(oSignal)
	End Sub
	''' <summary>
	''' The volume zone's calls mirror the price ones above, each forwarded with the same arguments
	''' to the base method of the matching name.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumeLine
		PlotVolumeLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, lLineWidth)
	End Sub
	Private Sub IOTSystemPlotEx_PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumeIndicator
		PlotVolumeIndicator(lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, lLineWidth)
	End Sub
	Private Sub IOTSystemPlotEx_PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumePolyLine
		PlotVolumePolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth)
	End Sub
	Private Sub IOTSystemPlotEx_PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat) Implements IOTSystemPlotEx.PlotVolumeText
		PlotVolumeText(lRecord, fValue, sText, fWidth, fHeight, oColor, ofont, nFormat)
	End Sub
	Private Sub IOTSystemPlotEx_PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlotEx.PlotVolumeText
		PlotVolumeText(lRecord, fValue, sText)
	End Sub
	''' <summary>
	''' Every Full call carries afScaleMinValue and afScaleMaxValue. They are passed on as the same
	''' array objects, so values the base method writes into their elements reach the interface
	''' caller.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullSignals(ByVal oSignal As AlbeTix.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullSignals
		PlotFullSignals(oSignal, afScaleMinValue, afScaleMaxValue)
	End Sub
	Private Sub IOTSystemPlotEx_PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullLine
		PlotFullLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, lLineWidth, afScaleMinValue, afScaleMaxValue)
	End Sub
	Private Sub IOTSystemPlotEx_PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullIndicator
		PlotFullIndicator(lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
	End Sub
	Private Sub IOTSystemPlotEx_PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullPolyLine
		PlotFullPolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth, afScaleMinValue, afScaleMaxValue)
	End Sub
	''' <summary>
	''' Here the scale arrays come before width, height, colour, font and format. The call keeps the
	''' interface's own order, so the base overload must take them in that order too.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat) Implements IOTSystemPlotEx.PlotFullText
		PlotFullText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue, fWidth, fHeight, oColor, ofont, nFormat)
	End Sub
	''' <summary>
	''' The short overload forwards only the record, value, text and scale arrays.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullText
		PlotFullText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue)
	End Sub
	''' <summary>
	''' fLevel goes between lEndRecord and afValues, as in the interface signature.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullHistogram
		PlotFullHistogram(lStartRecord, lEndRecord, fLevel, afValues, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
	End Sub
	''' <summary>
	''' Takes nothing but the two scale arrays. Any values the base method writes into them are seen
	''' by the caller.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullScaleAuto
		PlotFullScaleAuto(afScaleMinValue, afScaleMaxValue)
	End Sub
	''' <summary>
	''' nNumTicks, afValues and asText are forwarded together without checking that the arrays hold
	''' nNumTicks entries.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer) Implements IOTSystemPlotEx.PlotFullScaleCustom
		PlotFullScaleCustom(nNumTicks, afValues, asText, afScaleMinValue, afScaleMaxValue, bDefaultLabels, lScaleColor)
	End Sub
	Private Sub IOTSystemPlotEx_PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullMultiPolyLine
		PlotFullMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth, afScaleMinValue, afScaleMaxValue)
	End Sub
	''' <summary>
	''' The last forwarded member; the rectangle's records, high and low values and line look go on
	''' unchanged.
	''' </summary>
	Private Sub IOTSystemPlotEx_PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceEngulfRect
		PlotPriceEngulfRect(lStartRec, lEndRec, fHighValue, fLowValue, lLineColor, nLineStyle, nLineWidth)
	End Sub
	''' <summary>
	''' PlotType, Name and Caption are separate abstract members, so a subclass may give a Caption
	''' that differs from its Name.
	''' </summary>
	Public MustOverride ReadOnly Property PlotType() As AlbeTix.enuPlotType Implements IOTSystemPlotEx.PlotType
	Public MustOverride Property Name() As String Implements IOTSystemPlotEx.Name
	Public MustOverride ReadOnly Property Caption() As String Implements IOTSystemPlotEx.Caption
	Public MustOverride Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements IOTSystemPlotEx.MouseHandled
	''' <summary>
	''' The graph list is kept entirely by the subclass. ContainsGraph, AddGraph, NumGraphs and
	''' GetGraph must agree on it, and AddGraph takes a chart zone for each graph.
	''' </summary>
	Public MustOverride Function ContainsGraph(ByVal oFindGraph As IOTGraph) As Boolean Implements IOTSystemPlotEx.ContainsGraph
	Public MustOverride Sub AddGraph(ByVal oGraphToAdd As IOTGraph, ByVal nZone As AlbeTix.enuPCDChartZone) Implements IOTSystemPlotEx.AddGraph
	''' <summary>
	''' NumGraphs is a function rather than a property. GetGraph's lIndex range is whatever
	''' numbering the subclass gives its graphs.
	''' </summary>
	Public MustOverride Function NumGraphs() As Integer Implements IOTSystemPlotEx.NumGraphs
	Public MustOverride Function GetGraph(ByVal lIndex As Integer) As IOTGraph Implements IOTSystemPlotEx.GetGraph
End Class
