Option Strict Off
Option Explicit On

''' <summary>
''' The plot a chart gives a system, indicator or filter (IOTSystemPlotEx): what the system plots on
''' the price, volume or its own zone is kept as CSystemPlotObj figures, handed to the chart (graph
''' manager) to draw, and removed again on Terminate.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CSystemPlotClassId)> _
Public Class CSystemPlot
    Inherits CSystemPlotExBase

    ''' <summary>
    ''' The chart's graph manager. While it is Nothing, figures are still kept in moGraphs, but they
    ''' are neither initialized nor handed to a chart.
    ''' </summary>
    Private moManager As AlbeTix.IOTGraphManager
    Private moDP As AlbeTix.IOTDP
    Private mnPeriodicity As AlbeTix.enuPeriodicity
    Private mnCompression As Short
    Private msCaption As String = String.Empty
    Private mnPlotType As AlbeTix.enuPlotType
    ''' <summary>
    ''' The pane that every PlotFull* call draws on. AddScale only draws when this lies between
    ''' Plot1 and Plot16.
    ''' </summary>
    Private mnPlotArea As AlbeTix.enuPCDChartZone = AlbeTix.enuPCDChartZone.enuChartZoneNone
    Private moChild As Object
    Private msProgID As String = String.Empty
    Private mbDisablePlotting As Boolean
    Private mbSelected As Boolean
    Private msName As String = String.Empty
    ''' <summary>
    ''' Every figure this plot has added, in order of addition. ScaleFigures, MouseHandled,
    ''' NumGraphs and GetGraph read it, and Terminate empties it.
    ''' </summary>
    Private ReadOnly moGraphs As New List(Of IOTGraph)
    ''' <summary>
    ''' The range last given to the pane's figures by ScaleFigures. AddScale copies mfRangeMin and
    ''' mfRangeMax onto the scale figure.
    ''' </summary>
    Private mbRange As Boolean
    Private mfRangeMin As Single
    Private mfRangeMax As Single

    ''' <summary>Set by the chart's speed tests.</summary>
    Public Property Testing() As Boolean

    ''' <summary>
    ''' Every figure-making method except AddScale ends here. With plotting disabled, nothing is
    ''' built or recorded. Otherwise the figure gets its text and level, is initialized against the
    ''' chart picture when a manager exists, and is then recorded and handed on through AddGraph. If
    ''' moDP is not a COTDPBase, the TryCast passes Nothing to Initialize.
    ''' </summary>
    Private Sub AddFigure(ByVal nKind As CSystemPlotObj.enuPlotObjKind, ByVal nZone As AlbeTix.enuPCDChartZone, ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, Optional ByVal sText As String = "", Optional ByVal fLevel As Single = 0)
        Dim oFigure As CSystemPlotObj
        ' The check comes before the figure is built, so a disabled plot leaves moGraphs and the
        ' chart unchanged.
        If mbDisablePlotting Then Exit Sub
        oFigure = New CSystemPlotObj(nKind, nZone, anRecords, afValues, nColor, nLineStyle, nLineWidth)
        oFigure.Text = sText
        oFigure.Level = fLevel
        If Not moManager Is Nothing Then oFigure.Initialize(moManager.OTPicture, moManager, TryCast(moDP, COTDPBase))
        AddGraph(oFigure, nZone)
    End Sub

    ''' <summary>
    ''' Clamps the requested records to the array's bounds and turns them into one polyline.
    ''' Example: start -3, end 10 and 5 values give records 0 to 4. When the start lies beyond the
    ''' clamped end, the loop does not run and an empty figure is still added.
    ''' </summary>
    Private Sub AddIndicator(ByVal nZone As AlbeTix.enuPCDChartZone, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal afValues() As Single, ByVal nColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)
        Dim oRecords As New List(Of Integer), oValues As New List(Of Single)
        For nRec As Integer = Math.Max(0, lStartRecord) To Math.Min(lEndRecord, afValues.Length - 1)
            oRecords.Add(nRec) : oValues.Add(afValues(nRec))
        Next
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, nZone, oRecords.ToArray(), oValues.ToArray(), nColor, nLineStyle, nLineWidth)
    End Sub

    ''' <summary>
    ''' Copies only the first nNumValues points into fresh arrays, so the figure does not hold the
    ''' caller's arrays. A count of 0 gives empty arrays. A count larger than either array makes
    ''' Array.Copy throw.
    ''' </summary>
    Private Sub AddPolyLine(ByVal nZone As AlbeTix.enuPCDChartZone, ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nNumValues As Integer, ByVal nColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)
        Dim anRec(nNumValues - 1) As Integer, afVal(nNumValues - 1) As Single
        Array.Copy(anRecords, anRec, nNumValues)
        Array.Copy(afValues, afVal, nNumValues)
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, nZone, anRec, afVal, nColor, nLineStyle, nLineWidth)
    End Sub

    ''' <summary>
    ''' A one-point figure holding the text; the line style is 0 and the width is 1.
    ''' </summary>
    Private Sub AddText(ByVal nZone As AlbeTix.enuPCDChartZone, ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal nColor As Integer)
        AddFigure(CSystemPlotObj.enuPlotObjKind.Text, nZone, New Integer() {lRecord}, New Single() {fValue}, nColor, 0, 1, sText)
    End Sub

    ''' <summary>
    ''' The signals the system kept with AddSignalToPlot, each drawn at its record and value on zone
    ''' nZone (or on the zone it was added for).
    ''' </summary>
    Private Sub AddSignals(ByVal oSignals As Object, ByVal nZone As AlbeTix.enuPCDChartZone)
        ' Signal sets that do not implement IOTSignalsEx add nothing and raise no error.
        Dim oSignalsEx As AlbeTix.IOTSignalsEx = TryCast(oSignals, AlbeTix.IOTSignalsEx)
        If oSignalsEx Is Nothing Then Exit Sub
        For i As Integer = 0 To oSignalsEx.NumberOfSignals - 1
            Dim nSignalZone As AlbeTix.enuPCDChartZone = nZone
            ' A positive per-signal zone overrides nZone. Example: PlotPriceSignals passes the
            ' price zone, but a signal whose ArrZone entry is the volume zone lands on the volume
            ' pane. A missing or short ArrZone keeps nZone.
            If Not oSignalsEx.ArrZone Is Nothing AndAlso i < oSignalsEx.ArrZone.Length AndAlso oSignalsEx.ArrZone(i) > 0 Then nSignalZone = oSignalsEx.ArrZone(i)
            ' The signal code travels in the figure's Level, and the colour is 0.
            AddFigure(CSystemPlotObj.enuPlotObjKind.Signal, nSignalZone, New Integer() {oSignalsEx.ArrRecordNumbers(i)}, New Single() {oSignalsEx.ArrPlotAtValues(i)}, 0, 0, 1, "", CInt(oSignalsEx.ArrSignals(i)))
        Next
    End Sub

    ''' <summary>
    ''' Uses the same record clamping as AddIndicator and passes fLevel on as the figure's Level.
    ''' </summary>
    Private Sub AddHistogram(ByVal nZone As AlbeTix.enuPCDChartZone, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByVal afValues() As Single, ByVal nColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)
        Dim oRecords As New List(Of Integer), oValues As New List(Of Single)
        For nRec As Integer = Math.Max(0, lStartRecord) To Math.Min(lEndRecord, afValues.Length - 1)
            oRecords.Add(nRec) : oValues.Add(afValues(nRec))
        Next
        AddFigure(CSystemPlotObj.enuPlotObjKind.Histogram, nZone, oRecords.ToArray(), oValues.ToArray(), nColor, nLineStyle, nLineWidth, "", fLevel)
    End Sub

    ''' <summary>
    ''' Line i of a multi-polyline: its anNumPoints(i) points (records afX(i, j), values afY(i, j)), closed
    ''' when anBox(i) is set, in the colour, style and width of entry anStyleIndex(i).
    ''' </summary>
    Private Sub AddMultiPolyLine(ByVal nZone As AlbeTix.enuPCDChartZone, ByVal afX(,) As Single, ByVal afY(,) As Single, ByVal anBox() As Integer, ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, ByVal alLineColor() As Integer, ByVal anLineStyle() As AlbeTix.enuLineStyle, ByVal anLineWidth() As Short)
        ' nNumLines drives the loop, so every per-line array must have at least that many entries,
        ' and each afX and afY row must have anNumPoints(i) columns.
        For i As Integer = 0 To nNumLines - 1
            Dim oRecords As New List(Of Integer), oValues As New List(Of Single)
            For j As Integer = 0 To anNumPoints(i) - 1
                ' CInt rounds the X value to a record number, with halves going to the even
                ' number: 2.5 gives 2 and 3.5 gives 4.
                oRecords.Add(CInt(afX(i, j))) : oValues.Add(afY(i, j))
            Next
            ' A nonzero anBox entry repeats the first point at the end. A 3-point line therefore
            ' becomes 4 points and draws as a closed outline. An empty line stays empty.
            If anBox(i) <> 0 And oRecords.Count > 0 Then oRecords.Add(oRecords(0)) : oValues.Add(oValues(0))
            ' The style arrays are indexed by anStyleIndex(i), not by i, so several lines can
            ' share one style entry.
            Dim k As Integer = anStyleIndex(i)
            AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, nZone, oRecords.ToArray(), oValues.ToArray(), alLineColor(k), anLineStyle(k), anLineWidth(k))
        Next
    End Sub

    ''' <summary>Gives the plot's figures in its pane one value range (theirs and afExtra's); False when they have no values.</summary>
    Private Function ScaleFigures(ByRef fMin As Single, ByRef fMax As Single, ByVal afExtra() As Single) As Boolean
        ' Only figures in mnPlotArea that report a value range take part. Other zones, and figures
        ' without values, keep whatever range they had.
        Dim bAny As Boolean
        Dim colFigures As New List(Of CSystemPlotObj)
        For Each oGraph As IOTGraph In moGraphs
            Dim oFigure As CSystemPlotObj = TryCast(oGraph, CSystemPlotObj)
            Dim fLow As Single, fHigh As Single
            If oFigure Is Nothing OrElse oFigure.Zone <> mnPlotArea OrElse Not oFigure.GetValueRange(fLow, fHigh) Then Continue For
            colFigures.Add(oFigure)
            ' The first contributing range seeds fMin and fMax. Otherwise the zero defaults would
            ' leak in: figures spanning 5 to 9 would wrongly give 0 to 9.
            If Not bAny Then fMin = fLow : fMax = fHigh : bAny = True
            fMin = Math.Min(fMin, fLow) : fMax = Math.Max(fMax, fHigh)
        Next
        ' The extra values widen the range. Example: figures spanning 5 to 9 with a tick at -10
        ' give -10 to 9.
        If Not afExtra Is Nothing Then
            For Each fValue As Single In afExtra
                If Not bAny Then fMin = fValue : fMax = fValue : bAny = True
                fMin = Math.Min(fMin, fValue) : fMax = Math.Max(fMax, fValue)
            Next
        End If
        ' With no figure values and no extras, nothing is changed, and the previous range stays in
        ' the fields.
        If Not bAny Then Return False
        ' Every contributing figure gets the same range, so they share one vertical scale in the
        ' pane.
        For Each oFigure As CSystemPlotObj In colFigures
            oFigure.SetRange(fMin, fMax)
        Next
        mbRange = True : mfRangeMin = fMin : mfRangeMax = fMax
        Return True
    End Function

    ''' <summary>The labels of the pane's scale strip (the PlotScale zone of the pane) at afTicks.</summary>
    Private Sub AddScale(ByVal afTicks() As Single, ByVal asLabels() As String, ByVal nColor As Integer)
        ' Scales exist only for the sixteen plot panes. The price and volume zones, and an unset
        ' zone, get none.
        If mnPlotArea < enuPCDChartZone.enuChartZonePlot1 Or mnPlotArea > enuPCDChartZone.enuChartZonePlot16 Or mbDisablePlotting Then Exit Sub
        ' A colour of 0 means the default, which is taken from the text palette entry when the
        ' manager is also a picture.
        If nColor = 0 AndAlso TypeOf moManager Is IOTPicture Then nColor = DirectCast(moManager, IOTPicture).Palette(enuPCDPalette.ePPCDPAL_TEXT)
        ' All records are 0; a scale figure is placed by its tick values alone.
        Dim anRecords(afTicks.Length - 1) As Integer
        ' Maps pane PlotN to its strip by a constant offset, which relies on the PlotScale zones
        ' following the Plot zones in the same order.
        Dim oFigure As New CSystemPlotObj(CSystemPlotObj.enuPlotObjKind.Scale, mnPlotArea + (enuPCDChartZone.enuChartZonePlotScale1 - enuPCDChartZone.enuChartZonePlot1), anRecords, afTicks, nColor, 0, 1)
        oFigure.Labels = asLabels
        ' Uses the range ScaleFigures just stored; both callers only get here after it returned
        ' True.
        oFigure.SetRange(mfRangeMin, mfRangeMax)
        If Not moManager Is Nothing Then oFigure.Initialize(moManager.OTPicture, moManager, TryCast(moDP, COTDPBase))
        ' Goes straight to AddGraph because the disabled check was already made above.
        AddGraph(oFigure, oFigure.Zone)
    End Sub

    ''' <summary>
    ''' A two-point polyline on the price pane.
    ''' </summary>
    Public Overrides Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, enuPCDChartZone.enuChartZonePricePlot, New Integer() {lStartRecord, lEndRecord}, New Single() {fStartValue, fEndValue}, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddIndicator(enuPCDChartZone.enuChartZonePricePlot, lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddPolyLine(enuPCDChartZone.enuChartZonePricePlot, anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth)
    End Sub

    ''' <summary>
    ''' Width, height, font and format are not used; only the colour, converted with CInt, reaches
    ''' the text figure.
    ''' </summary>
    Public Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)
        AddText(enuPCDChartZone.enuChartZonePricePlot, lRecord, fValue, sText, CInt(oColor))
    End Sub

    Public Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
        AddText(enuPCDChartZone.enuChartZonePricePlot, lRecord, fValue, sText, 0)
    End Sub

    Public Overrides Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short)
        AddMultiPolyLine(enuPCDChartZone.enuChartZonePricePlot, afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth)
    End Sub

    ''' <summary>
    ''' One record given twice, with the high and low values, forms the vertical marker.
    ''' </summary>
    Public Overrides Sub PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddFigure(CSystemPlotObj.enuPlotObjKind.VerticalMarker, enuPCDChartZone.enuChartZonePricePlot, New Integer() {lRecords, lRecords}, New Single() {fHigh, fLow}, lLineColor, nLineStyle, lLineWidth)
    End Sub

    ''' <summary>
    ''' The bar positions are not used, so this draws exactly what PlotPriceLine draws.
    ''' </summary>
    Public Overrides Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As AlbeTix.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As AlbeTix.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, enuPCDChartZone.enuChartZonePricePlot, New Integer() {lStartRecord, lEndRecord}, New Single() {fStartValue, fEndValue}, lLineColor, nLineStyle, nLineWidth)
    End Sub

    ''' <summary>
    ''' Signals without their own zone go on the volume pane.
    ''' </summary>
    Public Overrides Sub PlotVolumeSignals(ByVal oSignal As AlbeTix.IOTSignals)
        AddSignals(oSignal, enuPCDChartZone.enuChartZoneVolumePlot)
    End Sub

    Public Overrides Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, enuPCDChartZone.enuChartZoneVolumePlot, New Integer() {lStartRecord, lEndRecord}, New Single() {fStartValue, fEndValue}, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddIndicator(enuPCDChartZone.enuChartZoneVolumePlot, lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short)
        AddPolyLine(enuPCDChartZone.enuChartZoneVolumePlot, anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)
        AddText(enuPCDChartZone.enuChartZoneVolumePlot, lRecord, fValue, sText, CInt(oColor))
    End Sub

    Public Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
        AddText(enuPCDChartZone.enuChartZoneVolumePlot, lRecord, fValue, sText, 0)
    End Sub

    ''' <summary>
    ''' Like every PlotFull* call, this draws on mnPlotArea; only the two scale methods write the
    ''' scale arguments.
    ''' </summary>
    Public Overrides Sub PlotFullSignals(ByVal oSignal As AlbeTix.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddSignals(oSignal, mnPlotArea)
    End Sub

    ''' <summary>
    ''' A two-point polyline in the system's own pane.
    ''' </summary>
    Public Overrides Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddFigure(CSystemPlotObj.enuPlotObjKind.PolyLine, mnPlotArea, New Integer() {lStartRecord, lEndRecord}, New Single() {fStartValue, fEndValue}, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddIndicator(mnPlotArea, lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Public Overrides Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddPolyLine(mnPlotArea, anRecords, afValues, nNumValues, lLineColor, nLineStyle, lLineWidth)
    End Sub

    Public Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As AlbeTix.enuTextFormat)
        AddText(mnPlotArea, lRecord, fValue, sText, CInt(oColor))
    End Sub

    Public Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddText(mnPlotArea, lRecord, fValue, sText, 0)
    End Sub

    ''' <summary>
    ''' A histogram in the system's own pane around fLevel.
    ''' </summary>
    Public Overrides Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddHistogram(mnPlotArea, lStartRecord, lEndRecord, fLevel, afValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    ''' <summary>
    ''' Must follow the figure calls, because ScaleFigures only sees figures already added. Example:
    ''' figures spanning -3 to 8 give ticks -3, 8 and 0, while 2 to 8 gives only 2 and 8. The label
    ''' array is empty.
    ''' </summary>
    Public Overrides Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        ' The pane spans the values of the plot's figures in it; its scale strip shows the lowest, the
        ' highest and zero between them.
        Dim fMin As Single, fMax As Single
        If Not ScaleFigures(fMin, fMax, Nothing) Then Exit Sub
        afScaleMinValue = New Single() {fMin}
        afScaleMaxValue = New Single() {fMax}
        Dim colTicks As New List(Of Single) From {fMin, fMax}
        If fMin < 0 And fMax > 0 Then colTicks.Add(0)
        AddScale(colTicks.ToArray(), New String() {}, 0)
    End Sub

    Public Overrides Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)
        ' The pane spans the plot's figures and the nNumTicks tick values; the strip labels each tick
        ' with its text (or its value with bDefaultLabels).
        Dim nTicks As Integer = Math.Min(nNumTicks, If(afValues Is Nothing, 0, afValues.Length))
        ' nNumTicks is capped by the number of values: a count of 5 with 3 values gives 3 ticks,
        ' and no values give empty arrays.
        Dim afTicks(nTicks - 1) As Single, asLabels(nTicks - 1) As String
        For i As Integer = 0 To nTicks - 1
            afTicks(i) = afValues(i)
            ' A label stays Nothing with bDefaultLabels or when asText has no entry for that tick.
            If Not bDefaultLabels AndAlso Not asText Is Nothing AndAlso i < asText.Length Then asLabels(i) = asText(i)
        Next
        Dim fMin As Single, fMax As Single
        ' The tick values widen the pane's range, so every tick falls inside it. Without ticks or
        ' figures, nothing is drawn and the scale arguments keep their values.
        If Not ScaleFigures(fMin, fMax, afTicks) Then Exit Sub
        afScaleMinValue = New Single() {fMin}
        afScaleMaxValue = New Single() {fMax}
        AddScale(afTicks, asLabels, lScaleColor)
    End Sub

    ''' <summary>
    ''' The multi-polyline goes into the system's own pane.
    ''' </summary>
    Public Overrides Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As AlbeTix.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        AddMultiPolyLine(mnPlotArea, afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth)
    End Sub

    ''' <summary>
    ''' A rectangle spanning the two records between the high and low values.
    ''' </summary>
    Public Overrides Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As AlbeTix.enuLineStyle, ByVal nLineWidth As Short)
        AddFigure(CSystemPlotObj.enuPlotObjKind.Rectangle, enuPCDChartZone.enuChartZonePricePlot, New Integer() {lStartRec, lEndRec}, New Single() {fHighValue, fLowValue}, lLineColor, nLineStyle, nLineWidth)
    End Sub

    ''' <summary>
    ''' Stores the chart context but leaves existing figures alone. Figures added before this call
    ''' stay only in moGraphs and never reach the chart.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oManager As AlbeTix.IOTGraphManager, ByVal oDP As AlbeTix.IOTDP, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As AlbeTix.enuPlotType, ByVal nPlotarea As AlbeTix.enuPCDChartZone)
        moManager = oManager
        moDP = oDP
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        msCaption = sCaption
        mnPlotType = nPlotType
        mnPlotArea = nPlotarea
    End Sub

    ''' <summary>
    ''' A new data source only affects figures added afterwards; existing ones keep the one they
    ''' were initialized with.
    ''' </summary>
    Public Overrides Property DP() As AlbeTix.IOTDP
        Get
            Return moDP
        End Get
        Set(ByVal Value As AlbeTix.IOTDP)
            moDP = Value
        End Set
    End Property

    ''' <summary>
    ''' Removes each figure from the chart first, then terminates it, then forgets it. With
    ''' bGraphsOnly the manager, data source and child are kept, so the plot can draw again.
    ''' </summary>
    Public Overrides Sub Terminate(ByVal bGraphsOnly As Boolean)
        If Not moManager Is Nothing Then
            For Each oGraph As IOTGraph In moGraphs
                moManager.DeleteGraph(oGraph)
            Next
        End If
        For Each oGraph As IOTGraph In moGraphs
            oGraph.Terminate()
        Next
        moGraphs.Clear()
        If Not bGraphsOnly Then
            ' After a full terminate, any new figures stay local until Initialize runs again.
            moManager = Nothing
            moDP = Nothing
            moChild = Nothing
        End If
    End Sub

    Public Overrides ReadOnly Property GraphManager() As AlbeTix.IOTGraphManager
        Get
            Return moManager
        End Get
    End Property

    Public Overrides ReadOnly Property Periodicity() As AlbeTix.enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public Overrides ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property

    Public Overrides Function GetChild() As Object
        Return moChild
    End Function

    Public Overrides Sub SetChild(ByVal oVal As Object)
        moChild = oVal
    End Sub

    Public Overrides Property ProgID() As String
        Get
            Return msProgID
        End Get
        Set(ByVal Value As String)
            msProgID = Value
        End Set
    End Property

    Public Overrides Property PlotArea() As AlbeTix.enuPCDChartZone
        Get
            Return mnPlotArea
        End Get
        Set(ByVal Value As AlbeTix.enuPCDChartZone)
            mnPlotArea = Value
        End Set
    End Property

    Public Overrides Property DisablePlotting() As Boolean
        Get
            Return mbDisablePlotting
        End Get
        Set(ByVal Value As Boolean)
            mbDisablePlotting = Value
        End Set
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 without a manager or picture.
    ''' </summary>
    Public Overrides Default ReadOnly Property Palette(ByVal nPalletIndex As AlbeTix.enuPCDPalette) As Integer
        Get
            If moManager Is Nothing OrElse moManager.OTPicture Is Nothing Then Return 0
            Return moManager.OTPicture.Palette(nPalletIndex)
        End Get
    End Property

    Public Overrides Sub PlotPriceSignals(ByVal oSignals As AlbeTix.IOTSignals)
        AddSignals(oSignals, enuPCDChartZone.enuChartZonePricePlot)
    End Sub

    Public Overrides ReadOnly Property PlotType() As AlbeTix.enuPlotType
        Get
            Return mnPlotType
        End Get
    End Property

    Public Overrides Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return msCaption
        End Get
    End Property

    ''' <summary>
    ''' Offers the point to each figure's Delete in order of addition; the first that returns True
    ''' ends the search, and the later ones are not asked.
    ''' </summary>
    Public Overrides Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        For Each oGraph As IOTGraph In moGraphs
            If oGraph.Delete(fX, fY, fOri_X, fOri_Y, fWidth, fHeight) Then Return True
        Next
        Return False
    End Function

    Public Overrides Function ContainsGraph(ByVal oFindGraph As IOTGraph) As Boolean
        Return moGraphs.Contains(oFindGraph)
    End Function

    ''' <summary>
    ''' Records the graph even without a manager; it then reaches no chart, and Terminate only
    ''' terminates it.
    ''' </summary>
    Public Overrides Sub AddGraph(ByVal oGraphToAdd As IOTGraph, ByVal nZone As AlbeTix.enuPCDChartZone)
        moGraphs.Add(oGraphToAdd)
        If Not moManager Is Nothing Then moManager.AddGraph(oGraphToAdd, nZone)
    End Sub

    Public Overrides Function NumGraphs() As Integer
        Return moGraphs.Count
    End Function

    ''' <summary>
    ''' An index outside 0 to NumGraphs - 1 makes the list indexer throw.
    ''' </summary>
    Public Overrides Function GetGraph(ByVal lIndex As Integer) As IOTGraph
        Return moGraphs(lIndex)
    End Function
End Class
