' Handles the chart's redraw of graph objects, the pane captions, the setup and teardown of plots,
' and how template settings and template plots are applied. Initialize and Terminate both run
' TerminatePlots first, which tears down every plot tied to the current msChartID; then they
' rebind or release the data provider and other references. UpdateChartSettings copies template
' values into the chart's fields, and AddAllPlots creates plots from the template entries.
' DrawGraphs redraws only while mbDirtyGraphs is set; ClearEmptyGraphs and other code raise it.
' All of them share mcolGraphs, matScales, matPlotInfo and mlGraphScale.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTProcess2008
Imports OTUtility2008
Imports OTVOTINGENGINE2008
Imports OTREPORTINGENGINE2008

'================= Class that Draws Charts (Class Module CChart) ============

Partial Public Class CChart
    Implements INSChart, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, _
        IOTGraphNotify, IDisposable

    ''' <summary>
    ''' Redraws every valid graph into the graph buffer, but only when mbDirtyGraphs is set. The
    ''' records drawn run from the one at the left TBO date to the one at the right TBO date. A
    ''' negative left index is clamped to 0. A negative right index exits before the buffer is
    ''' cleared, so the dirty flag stays set and a later call tries again.
    ''' </summary>
    Private Sub DrawGraphs()
        Dim lEnd As Int32
        Dim lStart As Int32
        Dim nArea As enuPCDChartZone
        Dim lLabel As Int32
        Dim oGraph As IOTGraph
        Dim tScale As tScale
        Dim dStart As DateTime

        Try
            If moDP Is Nothing Then
                Exit Sub
            End If

            If mbDirtyGraphs Then
                ' lLabel marks the stage reached so the catch block can log where the failure
                ' happened.
                lLabel = 1

                ' Calculate limits
                lStart = moDP.FindRecordByTBO(mlTBOLeftDate)

                If lStart < 0 Then
                    lStart = 0
                End If

                lEnd = moDP.FindRecordByTBO(mlTBORightDate)

                If lEnd < 0 Then
                    Exit Sub
                End If

                moPicture.ClearBuffer(mlGraphBuffer)
                moPicture.EnableBuffer(mlGraphBuffer, True)

                lLabel = 2
                ' The active graph is drawn first, and only when it is not also in mcolGraphs, so
                ' it is never drawn twice in one pass.
                If moActiveGraph IsNot Nothing AndAlso IsPCValidGraph(moActiveGraph) _
                AndAlso Not mcolGraphs.Contains(moActiveGraph) Then
                    ' matScales is indexed by the graph's scale area. MakeScreenScale is applied
                    ' to a local copy of the device scale, and its origin and size are then passed
                    ' to Draw.
                    tScale = matScales(moActiveGraph.GraphScale).tDevScale
                    Call MakeScreenScale(tScale)

                    mlGraphScale = CType(moActiveGraph.GraphScale, enuChartArea)
                    moActiveGraph.Draw(tScale.fOriginX, tScale.fOriginY, tScale.fWidth, tScale.fHeight, lStart, lEnd)
                    ' The buffer is enabled again after every Draw so it is on for whatever draws
                    ' next.
                    moPicture.EnableBuffer(mlGraphBuffer, True)
                End If

                lLabel = 3
                ' Plot the graphs
                dStart = Now
                ' mlGraphScale records the area of the graph now being drawn. It is reset to
                ' enuChartAreaZMin once the pass ends.
                For Each oGraph In mcolGraphs
                    If IsPCValidGraph(oGraph) Then
                        mlGraphScale = CType(oGraph.GraphScale, enuChartArea)
                        tScale = matScales(oGraph.GraphScale).tDevScale
                        Call MakeScreenScale(tScale)
                        oGraph.Draw(tScale.fOriginX, tScale.fOriginY, tScale.fWidth, tScale.fHeight, lStart, lEnd)
                        moPicture.EnableBuffer(mlGraphBuffer, True)
                    End If
                Next

                lLabel = 4
                Call DrawFullPaneCaption(enuChartArea.enuChartAreaPrice)
                Call DrawFullPaneCaption(enuChartArea.enuChartAreaVolume)

                ' Plot the groups of indicators
                For nArea = enuPCDChartZone.enuPCDZoneOsc1 To enuPCDChartZone.enuPCDZoneOsc6
                    ' The oscillator zone is cast straight to enuChartArea, so the two
                    ' enumerations must share numeric values for the oscillator panes.
                    If matPlotInfo(nArea).bVisible Then ' But we should not be here unless it is visible!
                        Call DrawFullPaneCaption(CType(nArea, enuChartArea))
                    End If
                Next

                lLabel = 5
                If mbDebug Or gbDebug Then
                    ' Counts only the scales allocated beyond the fixed areas up to Osc6. For
                    ' example, mlNumScales = enuChartAreaOsc6 + 4 shows 3.
                    Call moPicture.Text("Number of allocated scales: " & (mlNumScales - enuChartArea.enuChartAreaOsc6 - 1),
                        300, 100, 0, 0, mlColorText, moFont)
                    Call moPicture.Text("Number of graphs: " & mcolGraphs.Count, 300, 120, 0, 0, mlColorText, moFont)
                    ' The elapsed time is converted from milliseconds to seconds with two
                    ' decimals, so 1234 ms shows as "1.23 sec".
                    Call moPicture.Text("PlotTime: " & Format((Now - dStart).TotalMilliseconds / 1000, "0.00") & " sec",
                        300, 140, 0, 0, mlColorText, moFont)
                End If
                ' The flag is cleared only after a complete pass. Any exception leaves it set.
                mbDirtyGraphs = False
            End If

            lLabel = 6
            mlGraphScale = enuChartArea.enuChartAreaZMin

        Catch ex As Exception
            Call Log("DrawGraphs Label: " & lLabel)
            ' oGraph holds the graph of the current or last loop iteration, and is Nothing if the
            ' failure came before stage 3.
            If oGraph IsNot Nothing Then
                Call Log("DrawGraphs oGraph: " & oGraph.Name)
            End If
            Throw ex
        End Try
    End Sub

    ' Here we plot the caption used in the full pane mode
    Private Sub DrawFullPaneCaption(ByVal nArea As enuChartArea)
        Dim bAnything As Boolean
        Dim fX As Single, fW As Single, sText As String
        Dim tScale As tScale
        Dim nClr As Int32
        Dim oPlottable As INSPlottable

        ' Lays the pane's captions out from left to right, starting 2 units inside the origin,
        ' with a 15-pixel gap between them. An entry is drawn only if its text plus a trailing
        ' space ends before the right edge. fX still advances for skipped entries, so once the
        ' text overflows, all later entries are skipped too.
        tScale = matScales(nArea).tDevScale
        Call MakeScreenScale(tScale)

        fX = tScale.fOriginX + 2

        For Each oPlottable In matPlotInfo(nArea).colPlottable
            sText = oPlottable.ShortNameParam
            If Len(oPlottable.Symbol) > 0 Then
                sText = sText & "(" & oPlottable.Symbol & ")"
            End If
            fW = moPicture.TextWidth(sText & " ")
            If fX + fW < tScale.fOriginX + tScale.fWidth Then
                If oPlottable.NumLines >= 1 Then
                    ' The first line's color is masked to its RGB bits and then combined with
                    ' mlEXITCOLOR. For example, &H80FF0000 becomes &HFF0000 before the OR.
                    ' Plottables with no lines use the text color.
                    nClr = oPlottable.LineColor(0) And &HFFFFFF
                    nClr = nClr Or mlEXITCOLOR
                Else
                    nClr = mlColorText
                End If
                Call moPicture.Text(sText, fX, tScale.fOriginY,,,
                    nClr, moFont)
            End If
            fX = fX + fW + 15 * mfOnePixelSizeX
            ' bAnything is set even for entries too wide to draw, so the pane's fallback caption
            ' appears only when it has no plottables at all.
            bAnything = True
        Next

        If (Not bAnything) And (matPlotInfo(nArea).sCaption <> "") Then
            fW = moPicture.TextWidth(matPlotInfo(nArea).sCaption & " ")
            If fX + fW < tScale.fOriginX + tScale.fWidth Then
                Call moPicture.Text(matPlotInfo(nArea).sCaption, fX, tScale.fOriginY,,,
                    mlColorText, moFont)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty graphs are gathered first and removed afterwards, because removing items from
    ''' mcolGraphs inside its own For Each would invalidate the enumerator. GraphDeleted is notified
    ''' after each removal.
    ''' </summary>
    Private Sub ClearEmptyGraphs()
        Dim oGraph As IOTGraph
        Dim oEmpty As IOTGraph
        Dim colEmpty As New SortedList(Of IOTGraph, IOTGraph)

        If mcolGraphs.Count = 0 Then
            Exit Sub
        End If

        For Each oGraph In mcolGraphs
            If oGraph.IsEmpty Then
                colEmpty.Add(oGraph, oGraph)
            End If
        Next
        For Each oEmpty In colEmpty.Values
            mcolGraphs.Remove(oEmpty)
            Call GraphDeleted(oEmpty)
        Next
        ' Sets the flag when something is removed and keeps a dirty flag set earlier.
        mbDirtyGraphs = mbDirtyGraphs Or (colEmpty.Count > 0)
    End Sub

    'Converts Adjusted Offset to TBO
    Public Function DateOffsetPixelToTBO() As Int32
        ' Turns the pixel date offset into a record offset by multiplying it by records per pixel
        ' and negating it. For example, 50 pixels with 1000 records over a width of 500 gives
        ' -100. The Double result is converted implicitly to Int32 under Option Strict Off. The
        ' result stays 0 when the width is not positive.
        Dim sSource As String = String.Empty
        Dim lOffsetTBO As Int32

        Try
            If matScales(0).tDevScale.fWidth > 0 Then
                lOffsetTBO = -1 * mnAdjustDateOffsetPixels * (mlNumRec / matScales(0).tDevScale.fWidth)
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

        Return lOffsetTBO
    End Function

    ''' <summary>
    ''' Zeroes the date and/or price adjustments. mbLockAutoScale is set only when all four
    ''' adjustments are zero afterwards, whether they were reset here or were already zero. When the
    ''' price is reset, SetDirty is called twice with different reasons.
    ''' </summary>
    Public Sub ResetAdjustedScales(ByVal bResetDateScale As Boolean, ByVal bResetPrice As Boolean)
        Const sPROC As String = "ResetAdjustedScales"
        Dim sSource As String = String.Empty

        Try
            If bResetDateScale Then
                mfAdjustDateScale = 0
                mfAdjustDateOffset = 0
            End If

            If bResetPrice Then
                mfAdjustPriceScale = 0
                mfAdjustPriceOffset = 0
                Call SetDirty("Price scale adjusted")
            End If

            If (mfAdjustDateScale = 0) And (mfAdjustDateOffset = 0) And (mfAdjustPriceScale = 0) And (mfAdjustPriceOffset = 0) Then
                mbLockAutoScale = True
            End If

            Call SetDirty(sPROC)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub Initialize(ByVal oRTData As CRTData, ByVal oDP As IOTDP, ByVal oAnalyze As CAnalyze, _
        ByRef tSymbolInfo As tSymbol, ByRef tPureSymbolInfo As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16)
        Const sPROC As String = "Initialize"
        Dim sSource As String = String.Empty

        Try
            ' The manual price offset is kept when the chart is reinitialized with the same
            ' symbol, compared case-insensitively, and is zeroed when the symbol changes.
            If StrComp(mtSymbolInfo.sSymbol, tSymbolInfo.sSymbol, vbTextCompare) <> 0 Then mfAdjustPriceOffset = 0

            ' TerminatePlots runs before the ID is rebuilt, so goBrokerManager.DestroyPlot
            ' receives the old chart ID.
            Call TerminatePlots()

            ' The cast requires the provider to be a COTDPBase. Any other IOTDP raises an
            ' InvalidCastException.
            moDP = CType(oDP, COTDPBase)
            moRTData = oRTData
            moAnalyze = oAnalyze

            mtSymbolInfo = tSymbolInfo
            mtSymbolInfoPure = tPureSymbolInfo
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

            glChartCounter = glChartCounter + 1
            ' Builds the ID from symbol, country, exchange, numeric symbol type and a global
            ' counter, for example "ABC;US;X;1:7". The counter makes each initialization's ID
            ' distinct.
            msChartID = tSymbolInfo.sSymbol & ";" & tSymbolInfo.sCountry & ";" & tSymbolInfo.sExchange & ";" & CInt(tSymbolInfo.nSymbolType) & ":" & CStr(glChartCounter)

            Call ReLoadGraphs()
            Call SetDirty(sPROC)
            ' The graph mode is set after the graphs are reloaded and the chart is marked dirty.
            GraphMode = enuPCDGraphMode.enuPCDModeDaily  'Default to daily
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub


    Public Sub Terminate()
        Dim sSource As String = String.Empty

        Try
            ' Plots are terminated while msChartID is still set, so their broker registration can
            ' be destroyed before the provider, data and picture references are released.
            mnFieldInterestHandle = 0

            Call TerminatePlots()

            moDP = Nothing
            moRTData = Nothing
            moPicture = Nothing
            moActiveGraph = Nothing
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub


    Private Sub TerminatePlots()
        Dim oPlot As IOTSystemPlotEx
        Dim nInd As Int32

        ' Clears the active graph and terminates every plot in the three plot collections. The
        ' system and filter lists are replaced with new instances, and mcolPlots is cleared in
        ' place.
        moActiveGraph = Nothing
        For Each oPlot In mcolPlots
            Call oPlot.Terminate(False)
        Next
        mcolPlots.Clear()

        ' Now the info arrays are obsolete
        For nInd = 1 To enuNamedLines.enuNamedLinesEnd
            ' Plot info entries from index 1 through enuNamedLinesEnd are marked hidden with zero
            ' plots. Index 0 is not touched.
            matPlotInfo(nInd).bVisible = False
            matPlotInfo(nInd).nNumPlots = 0
        Next

        For Each oPlot In mcolSystemPlots.Values()
            Call oPlot.Terminate(False)
        Next
        mcolSystemPlots = New SortedList(Of String, IOTSystemPlotEx)

        For Each oPlot In mcolFilterPlots.Values()
            Call oPlot.Terminate(False)
        Next
        mcolFilterPlots = New SortedList(Of String, IOTSystemPlotEx)
        goBrokerManager.DestroyPlot(msChartID)
    End Sub

    Private Sub SaveTemplate(ByVal bApplyToAllCharts As Boolean)
        ' The busy cursor brackets the save. With bApplyToAllCharts, the template is refreshed
        ' after saving.
        goMouse.Busy()

        moTemplate.Save()

        If bApplyToAllCharts Then
            moTemplate.Refresh()
        End If

        goMouse.Done()
    End Sub

    Public Sub UpdateTemplateOpaqueness(ByVal fOpaqueness As Single)
        Dim sSource As String = String.Empty

        Try
            ' Only the template value changes here. The background alpha derived from it is
            ' recomputed in UpdateChartSettings.
            moTemplate.Opaqueness = fOpaqueness
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub UpdateCOTData(ByVal oComdty As CCOTCommodityData)
        Dim sSource As String = String.Empty

        Try
            ' Passes straight through to the data provider bound in Initialize.
            moDP.UpdateCOTData(oComdty)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    'Update Chart specific settings, if flag is set
    Private Sub UpdateChartSettings(ByVal nUpdateFlags As CChartTemplate.enuTemplateUpdate)

        'check to see if settings should be updated
        If nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuChartSettings Then
            ' Runs only when the enuChartSettings bit is set in nUpdateFlags. Under Option Strict
            ' Off, the non-zero And result converts to True.
            moFont = moTemplate.Font
            'StrategyBuilder Enhancement: ChartType is toggleable in other modes. Always Web by default.
            If goGlobals.Mode = enuMode.SBuilder1 Or goGlobals.Mode = enuMode.SBuilder2 Then
                ' Strategy builder modes always use the Web chart type and ignore the template's
                ' chart type.
                mnChartType = enuChartType.enuChartTypeWeb
            Else
                mnChartType = moTemplate.ChartType
            End If
            If goGlobals.Mode = enuMode.Quote Then
                ' Outside Quote mode the pixel date offset is forced to 0, which makes
                ' DateOffsetPixelToTBO return 0.
                mnAdjustDateOffsetPixels = moTemplate.DateScalePixelOffset
            Else
                mnAdjustDateOffsetPixels = 0
            End If

            mbShowGrid = moTemplate.ShowGrid
            mbShowBidAsk = moTemplate.ShowBidAsk
            ' The chart is marked dirty only when the log-scale setting actually changes.
            If mbLogScale <> moTemplate.LogScale Then
                mbLogScale = moTemplate.LogScale
                Call SetDirty("LogScale")
            End If
            If goGlobals.Mode = enuMode.PrintCenter Then  'Override setting for print center
                mbScaleAtLeft = False
            Else
                mbScaleAtLeft = moTemplate.ScaleAtLeft
            End If
            mbSignalsVisible = moTemplate.SignalsVisible
            mbShowReinforcedSignals = moTemplate.ShowReinforcedSignals
            mbBacktestMarksVisible = moTemplate.BacktestMarksVisible
            mbForwardTestMarksVisible = moTemplate.ForwardTestMarksVisible
            mbHistoryBarVisible = moTemplate.HistoryBarVisible

            'Template colors in Ole is stored in Vb6 OLE_COLOR format.  In .NET, however, it is now an ARGB
            'UInt value.  The Reverse function that is called on each is to convert from the former to the latter
            'when retrieving color values from the template settings.
            If moPicture IsNot Nothing Then
                If Not moPicture.API Then ' OLE IMPORTANT
                    ' For a non-API picture, the background is converted, masked to RGB and given
                    ' an alpha of 255 × Opaqueness, so 0.5 gives CByte(127.5) = 128. Opaqueness
                    ' must stay within 0 to 1, or CByte overflows.
                    mlColorBackground = CUtility.ReverseColor(moTemplate.ColorBackground) And &HFFFFFF
                    mlColorBackground = System.Drawing.Color.FromArgb(CByte(255 * moTemplate.Opaqueness), System.Drawing.Color.FromArgb(mlColorBackground)).ToArgb
                    mlColorDataValuesBackground = CUtility.ReverseColor(moTemplate.ColorDataValuesBackground) And &HFFFFFF
                    ' The data-values background alpha is 255 × (0.6 + 0.4 × Opaqueness). This
                    ' ranges from 153 at opacity 0 to 255 at opacity 1, so the box stays mostly
                    ' opaque.
                    mlColorDataValuesBackground = System.Drawing.Color.FromArgb(CByte(255 * (0.6 + moTemplate.Opaqueness * 0.4)), System.Drawing.Color.FromArgb(mlColorDataValuesBackground)).ToArgb
                    ' The crosshair color is derived from the ARGB background just computed. API
                    ' pictures, and charts with no picture, use 0 instead.
                    mlColorCrossHairs = CUtility.ReverseColor(mlColorBackground)
                Else
                    mlColorBackground = CUtility.ReverseColor(moTemplate.ColorBackground)
                    mlColorDataValuesBackground = CUtility.ReverseColor(moTemplate.ColorDataValuesBackground)
                    mlColorCrossHairs = 0
                End If
            Else
                mlColorBackground = CUtility.ReverseColor(moTemplate.ColorBackground)
                mlColorDataValuesBackground = CUtility.ReverseColor(moTemplate.ColorDataValuesBackground)
                mlColorCrossHairs = 0
            End If
            ' The remaining colors are converted the same way whatever the picture type is.
            mlColorRTStatsBackground = CUtility.ReverseColor(moTemplate.ColorRTStatsBackground)
            mlColorTitle = CUtility.ReverseColor(moTemplate.ColorTitle)
            mlColorText = CUtility.ReverseColor(moTemplate.ColorText)
            mlColorDataValuesText = CUtility.ReverseColor(moTemplate.ColorDataValuesText)
            mlColorRTStatsText = CUtility.ReverseColor(moTemplate.ColorRTStatsText)
            mlColorPriceUpBar = CUtility.ReverseColor(moTemplate.ColorPriceUpBar)
            mlColorPriceDownBar = CUtility.ReverseColor(moTemplate.ColorPriceDownBar)
            mlColorPriceBarEdgeUp = CUtility.ReverseColor(moTemplate.ColorPriceBarEdgeUp)
            mlColorPriceBarEdgeDown = CUtility.ReverseColor(moTemplate.ColorPriceBarEdgeDown)
            mlColorVolumeUp = CUtility.ReverseColor(moTemplate.ColorVolumeUp)
            mlColorVolumeDown = CUtility.ReverseColor(moTemplate.ColorVolumeDown)
            mlColorDivider = CUtility.ReverseColor(moTemplate.ColorDivider)
            mlColorGrid = CUtility.ReverseColor(moTemplate.ColorGrid)
            mlColorBTMarks = CUtility.ReverseColor(moTemplate.ColorBTMarks)
            mlColorHistoryMarker = CUtility.ReverseColor(moTemplate.ColorHistoryMarker)
        End If

    End Sub

    'Add all plots from template
    Private Sub AddAllPlots(ByVal nUpdateFlags As CChartTemplate.enuTemplateUpdate, ByVal bSignalPlots As Boolean, ByVal sSelected As String)
        ' Reads the template's plot list into a temporary collection and handles each entry by
        ' type. The indicator, measurement, system and filter entries are passed through
        ' ClonePlottable, not used as the template's plottable itself.
        Dim bAdd As Boolean
        Dim oPT As CPlotTemplateCollectionCore
        Dim oPlot As IOTSystemPlotEx
        Dim oPB As CPlottableBase
        Dim dStart As DateTime = Now

        oPT = New CPlotTemplateCollectionCore()

        moTemplate.GetPlots(oPT)
        For nIdx As Int32 = 0 To oPT.Count - 1
            Select Case oPT(nIdx).Type
                Case enuPlotType.ptPrice
                    'Nothing to add
                Case enuPlotType.ptArea
                    'Add area plots
                    bAdd = (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuIndicatorPlots) <> 0 _
                        And (bSignalPlots Or Not oPT(nIdx).Plottable.SignalsBased)
                    oPB = CChartTemplate.ClonePlottable(oPT(nIdx).Plottable, oPT(nIdx).ProgID)
                    oPlot = AddPlottable2(oPB, oPT(nIdx).ProgID, oPT(nIdx).SubProgId, False, oPT(nIdx).PlotArea, bAdd)
                    ' The selected plot is matched case-insensitively on Name & "_" &
                    ' ShortNameParam. For example, Name "X" with ShortNameParam "X(5)" matches
                    ' sSelected "x_x(5)".
                    If StrComp(sSelected, oPT(nIdx).Plottable.Name & "_" & oPT(nIdx).Plottable.ShortNameParam, vbTextCompare) = 0 Then
                        oPlot.Selected = True
                    End If
                Case enuPlotType.ptMeasurement
                    'Add custom measurement plots
                    bAdd = (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuMeasurementPlots) <> 0 _
                        And (bSignalPlots Or Not oPT(nIdx).Plottable.SignalsBased)
                    oPB = CChartTemplate.ClonePlottable(oPT(nIdx).Plottable, oPT(nIdx).ProgID)
                    oPlot = AddPlottable2(oPB, oPT(nIdx).ProgID, oPT(nIdx).SubProgId, False, oPT(nIdx).PlotArea, bAdd)
                    If StrComp(sSelected, oPT(nIdx).Plottable.Name & "_" & oPT(nIdx).Plottable.ShortNameParam, vbTextCompare) = 0 Then
                        oPlot.Selected = True
                    End If
                Case enuPlotType.ptSystem
                    'Add system plots
                    bAdd = (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuSystemPlots) <> 0 _
                        And (bSignalPlots Or Not oPT(nIdx).Plottable.SignalsBased)
                    oPB = CChartTemplate.ClonePlottable(oPT(nIdx).Plottable, oPT(nIdx).ProgID)
                    oPlot = AddPlottable2(oPB, oPT(nIdx).ProgID, oPT(nIdx).SubProgId, False, oPT(nIdx).PlotArea, bAdd)
                    If StrComp(sSelected, oPT(nIdx).Plottable.Name & "_" & oPT(nIdx).Plottable.ShortNameParam, vbTextCompare) = 0 Then
                        oPlot.Selected = True
                    End If
                Case enuPlotType.ptFilter
                    'Add filter plots
                    If Not oPT(nIdx).Plottable Is Nothing Then
                        ' Filter plots are gated by the system-plots flag, not by a flag of their
                        ' own, and entries without a plottable are skipped.
                        bAdd = (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuSystemPlots) <> 0 _
                            And (bSignalPlots Or Not oPT(nIdx).Plottable.SignalsBased)
                        oPB = CChartTemplate.ClonePlottable(oPT(nIdx).Plottable, oPT(nIdx).ProgID)
                        oPlot = AddPlottable2(oPB, oPT(nIdx).ProgID, oPT(nIdx).SubProgId, False, oPT(nIdx).PlotArea, bAdd)
                        If StrComp(sSelected, oPT(nIdx).Plottable.Name & "_" & oPT(nIdx).Plottable.ShortNameParam, vbTextCompare) = 0 Then
                            oPlot.Selected = True
                        End If
                    End If

                Case enuPlotType.ptPattern
                    'Add pattern plots
                    bAdd = bSignalPlots And ((nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuPatternPlots) <> 0)
                    DrawPatterns(False, bAdd)
                Case enuPlotType.ptStop
                    'Add stop plots
                    bAdd = bSignalPlots And ((nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuStopPlots) <> 0)
                    DrawStops(False, bAdd)
                Case enuPlotType.ptTradePlan
                    'Add trade plan plots
                    bAdd = (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuTradePlanPlots) <> 0
                    DrawTradePlans(False, bAdd)
                Case Else
                    ' An entry of any other type ends the method at once, and the entries after it
                    ' are not processed.
                    Exit Sub
            End Select
        Next

        oPT.Dispose()

    End Sub

End Class
