Option Strict On
Option Explicit On

Imports OTPatternEngine2008.Interfaces
Imports OTPatternEngine2008

Imports OTGraphs2008
Imports OTReportingEngine2008.Interfaces
Imports OTUtility2008
Imports AlbeTix
Imports OTProcess2008
Imports OTPatternEngine2008.Enums
Partial Public Class CChart
    Implements AlbeTix.INSChart, AlbeTix.IOTGraph, AlbeTix.IOTDataNotify, AlbeTix.IOTAnalyzeNotify, AlbeTix.IOTPicture, AlbeTix.IOTGraphManager, AlbeTix.IOTGraphNotify, System.IDisposable

#Region " Interface: INSChart "
    Public Function AddPlottable(ByVal oPlottable As AlbeTix.INSPlottable, ByVal sProgID As String, ByVal bSetDefaults As Boolean, ByVal nChartZone As AlbeTix.enuPCDChartZone, ByVal bDraw As Boolean) As AlbeTix.IOTSystemPlotEx Implements AlbeTix.INSChart.AddPlottable
        Dim sMsg As String = String.Empty
        Try

            Dim oSystemPlot As AlbeTix.IOTSystemPlotEx
            Dim bIsIndicatorProgID As Boolean
            Dim nLine As Integer
            Dim eArea As enuChartArea
            Dim nSubProgID As Integer

            'Create a new IOTSystemPlotEx to represent this
            oSystemPlot = Me.SetupSystemPlot(oPlottable, sProgID, oPlottable.ShortNameParam, oPlottable.PlotType, "AddPlottable: " & sProgID & " (" & mtSymbolInfo.sSymbol & ")", nChartZone)
            oSystemPlot.Name = oPlottable.ShortNameParam

            'Stick default settings into the plottable
            'Copy in all Plot line defaults:
            If bSetDefaults Then
                For nLine = 0 To oPlottable.NumLines - 1
                    oPlottable.LineColor(nLine) = TIIf(bIsIndicatorProgID, 0, oPlottable.LineColorDefault(nLine))
                    ' Every line's width goes back to 1 when defaults are applied; a plottable
                    ' with no lines is left as it is.
                    oPlottable.LineWidth(nLine) = 1
                Next nLine
            End If

            'MAXIMUM SIZE functionality for testing!!!!!
            If goGlobals.AutoTesting Then
                If (oSystemPlot.PlotType = CType(2, AlbeTix.enuPlotType)) AndAlso (oSystemPlot.PlotArea = AlbeTix.enuPCDChartZone.enuPCDP8) AndAlso oPlottable.NumLines > 1 Then
                    ' Reached only under AutoTesting; the DirectCast requires the plot to be a
                    ' CSystemPlot.
                    Dim oSystemPlotEx As OTGraphs2008.CSystemPlot = DirectCast(oSystemPlot, OTGraphs2008.CSystemPlot)
                    oSystemPlotEx.Testing = True
                End If
            End If

            ' With bDraw False this method only builds and returns the plot. It is not drawn, and
            ' it is not added to mcolPlots, the template or matPlotInfo. AddPlottable2 always
            ' registers the plot and only skips the drawing.
            If bDraw Then
                'Now plot the new plotobject if we are drawing
                Me.PlotPlotObject(oSystemPlot)

                'Update the template
                moTemplate.UpdateTemplate(CType(oSystemPlot.GetChild, AlbeTix.INSPlottable))

                'Remove the old plottable from the collection
                mcolPlots.Remove(TryCast(oPlottable, AlbeTix.IOTSystemPlotEx))

                'Now add the new oSystemPlot
                mcolPlots.Add(oSystemPlot)

                ' Same mapping as in AddPlottable2: a plot area of -1 becomes area 1 so
                ' matPlotInfo is not indexed with -1. Unlike AddPlottable2, the plot keeps its -1
                ' here.
                eArea = CType(TIIf(oSystemPlot.PlotArea = CType(-1, AlbeTix.enuPCDChartZone), 1, CInt(oSystemPlot.PlotArea)), enuChartArea)

                'First add this plottable to the default template
                Me.moTemplate.UpdatePlotArea(oSystemPlot.ProgID, nSubProgID, CType(eArea, AlbeTix.enuPCDChartZone))

                'Always add to matPlotInfo() so that...uhm...if we are switching back...yeah.
                'Also, this keeps the plot order.
                If oPlottable.PlotType = AlbeTix.enuPlotType.enuPlotTypeFilter Then
                    ' Filter plots register the child created by the system plot rather than the
                    ' passed plottable. Every other type registers the plottable the caller
                    ' passed.
                    matPlotInfo(CInt(eArea)).colPlottable.Add(CType(oSystemPlot.GetChild, AlbeTix.INSPlottable))
                Else
                    matPlotInfo(CInt(eArea)).colPlottable.Add(oPlottable)
                End If
            End If

            'Make sure soemthing is selected
            Dim oSelect As AlbeTix.IOTSystemPlotEx
            ' This clears Selected on every plot, the new one included, so the plot returned is
            ' never selected.
            For Each oSelect In mcolPlots
                oSelect.Selected = False
            Next oSelect

            mbDirty = True

            Return oSystemPlot

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            ' Reached only when FilterNativeException returns True for this exception; otherwise
            ' it propagates to the caller. After logging, the function returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Function AddPlottable2(ByVal oPlottable As AlbeTix.INSPlottable, ByVal sProgID As String, ByVal nSubProgID As Integer, ByVal bSetDefaults As Boolean, ByVal nChartZone As AlbeTix.enuPCDChartZone, ByVal bDraw As Boolean) As AlbeTix.IOTSystemPlotEx Implements AlbeTix.INSChart.AddPlottable2
        Dim sMsg As String = String.Empty
        Try
            Dim oSystemPlot As AlbeTix.IOTSystemPlotEx
            Dim bIsIndicatorProgID As Boolean
            Dim nLine As Integer
            Dim eArea As enuChartArea


            ' A plot of no pane (the options form adds its plots so) is drawn in the price plot, area 1, where it is
            ' kept below; in no pane its figures would have no scale.
            If nChartZone = AlbeTix.enuPCDChartZone.enuChartZoneNone Then nChartZone = AlbeTix.enuPCDChartZone.enuChartZonePricePlot

            'Create a new IOTSystemPlotEx to represent this
            oSystemPlot = Me.SetupSystemPlot(oPlottable, sProgID, oPlottable.ShortNameParam, oPlottable.PlotType, "AddPlottable2: " & sProgID & " (" & mtSymbolInfo.sSymbol & ")", nChartZone)
            oSystemPlot.Name = oPlottable.ShortNameParam

            'Stick default settings into the plottable
            'Copy in all Plot line defaults:
            If bSetDefaults Then
                For nLine = 0 To oPlottable.NumLines - 1
                    oPlottable.LineColor(nLine) = TIIf(bIsIndicatorProgID, 0, oPlottable.LineColorDefault(nLine))
                    oPlottable.LineWidth(nLine) = 1
                Next nLine
            End If

            'MAXIMUM SIZE functionality for testing!!!!!
            If goGlobals.AutoTesting Then
                If (oSystemPlot.PlotType = CType(2, AlbeTix.enuPlotType)) AndAlso (oSystemPlot.PlotArea = AlbeTix.enuPCDChartZone.enuPCDP8) AndAlso oPlottable.NumLines > 1 Then
                    Dim oSystemPlotEx As OTGraphs2008.CSystemPlot = DirectCast(oSystemPlot, OTGraphs2008.CSystemPlot)
                    oSystemPlotEx.Testing = True
                End If
            End If

            If bDraw Then
                'Now plot the new plotobject
                Me.PlotPlotObject(oSystemPlot)
            End If

            ' A plot area of -1 becomes area 1; any other zone value is used as the matPlotInfo
            ' index as is. For example, -1 gives index 1 and 3 gives index 3.
            eArea = CType(TIIf(oSystemPlot.PlotArea = CType(-1, AlbeTix.enuPCDChartZone), 1, CInt(oSystemPlot.PlotArea)), enuChartArea)

            ' The mapped area is written back, so later readers of PlotArea see 1 rather than -1
            ' and agree with the matPlotInfo slot chosen below.
            oSystemPlot.PlotArea = CType(eArea, AlbeTix.enuPCDChartZone)

            'Update the template
            moTemplate.UpdateTemplate(CType(oSystemPlot.GetChild, AlbeTix.INSPlottable))

            'next, already done in CreateOTPlot: add them to the main plotcollection
            mcolPlots.Remove(oSystemPlot)
            mcolPlots.Add(oSystemPlot)

            'Now add the new oSystemPlot to the template
            Me.moTemplate.UpdatePlotArea(oSystemPlot.ProgID, nSubProgID, CType(eArea, AlbeTix.enuPCDChartZone))

            'Then put them in the array as well
            'Always add to matPlotInfo() so that...uhm...if we are switching back...yeah.
            'Also, this keeps the plot order.
            If oPlottable.PlotType = AlbeTix.enuPlotType.enuPlotTypeFilter Then
                ' Same rule as AddPlottable: filter plots store the system plot's child, other
                ' types the caller's plottable.
                matPlotInfo(CInt(eArea)).colPlottable.Add(CType(oSystemPlot.GetChild, AlbeTix.INSPlottable))
            Else
                matPlotInfo(CInt(eArea)).colPlottable.Add(oPlottable)
            End If

            'Make sure soemthing is selected
            Dim oSelect As AlbeTix.IOTSystemPlotEx
            ' As in AddPlottable, every plot is deselected, including the one being returned.
            For Each oSelect In mcolPlots
                oSelect.Selected = False
            Next oSelect

            mbDirty = True

            Return oSystemPlot

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Function PlotSystem(ByVal sStrategy As String, ByVal sBlock As String, ByVal sSystemName As String, ByVal sUniqueID As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As Boolean Implements AlbeTix.INSChart.PlotSystem
        Dim sMsg As String = String.Empty
        Try

            Dim oPeriod As OTUtility2008.CPeriod = goVote.Period(nPeriodicity, nCompression)

            'Try to find the signal tracks by starting with the system
            Dim oSystemSource As AlbeTix.INSVotingSignals

            ' A missing period entry is treated like an analyzed one: signals are looked up at the
            ' requested periodicity and compression.
            If oPeriod Is Nothing Then
                oSystemSource = Me.moAnalyze.SignalsPC(sStrategy, nPeriodicity, nCompression)
            ElseIf oPeriod.Analyze Then
                'AUTOMATIC Invocation: Find the voting signals in the hierarchy for the current periodicity
                oSystemSource = Me.moAnalyze.SignalsPC(sStrategy, nPeriodicity, nCompression)
            Else
                'If this period is not analyzing, find the lowest analyzed periodicity
                'SignalsPC() overload that goes below 0 because MinPeriodicity/Compression was passed
                oSystemSource = Me.moAnalyze.SignalsPC(sStrategy, Me.moAnalyze.MinPeriodicity, Me.moAnalyze.MinCompression)
            End If
            ' Every early exit returns False, the default Boolean, without touching any plot.
            If oSystemSource Is Nothing Then Exit Function

            'Find this particular block (from the block preference)
            'Blank strategy means this is the best strategy. Hopefully...
            If sBlock <> "" Then oSystemSource = oSystemSource.GetSignals(sBlock)
            If oSystemSource Is Nothing Then Exit Function

            Dim oPlotDP As AlbeTix.INSDP = CType(Me.moDP, AlbeTix.CNSDPBase).GetDP(AlbeTix.enuDPConfirmation.enuConfirmReadOnly, nPeriodicity, nCompression)
            If oPlotDP Is Nothing Then Exit Function 'need this to set the plot!

            Dim oSymbol As AlbeTix.INSSymbol = New OTProcess2008.CSymbol
            oSymbol.Initialize(CType(Me.moDP, AlbeTix.CNSDPBase).Symbol, CType(Me.moDP, AlbeTix.CNSDPBase).Country, CType(Me.moDP, AlbeTix.CNSDPBase).Exchange, CType(Me.moDP, AlbeTix.CNSDPBase).SymbolType)

            'For every strategy: check if this unique ID can be found in its voting tracks
            Dim lIndex1 As Integer
            For lIndex1 = 0 To oSystemSource.NumChildSignals - 1

                'Might be the winning strategy, or we need to find the correct one yet
                Dim oTracksSystemSource As AlbeTix.INSVotingSignals
                Dim oStrategy As AlbeTix.INSStrategyBlock

                ' A named strategy searches the whole source tree on each pass. A blank strategy
                ' searches each child signal in turn, so each matching child can get its own plot.
                If sStrategy <> "" Then
                    oTracksSystemSource = Me.FindSystemSource(oSystemSource, sUniqueID)
                Else
                    oTracksSystemSource = Me.FindSystemSource(oSystemSource.ChildSignals(lIndex1), sUniqueID)
                End If

                If Not (oTracksSystemSource Is Nothing) Then

                    Dim sDescription As String
                    Dim sFullKey As String

                    ' A non-empty BestStrategy overrides both the passed strategy and the child
                    ' being scanned.
                    If goVote.BestStrategy = "" Then
                        'gets all system plots for THIS period, if a strategy was passed get ALL
                        If sStrategy <> "" Then
                            oStrategy = goVote.GetStrategyByUniqueID(sStrategy)
                        Else
                            oStrategy = goVote.GetStrategyByUniqueID(oSystemSource.ChildSignals(lIndex1).UniqueID)
                        End If
                    Else
                        oStrategy = goVote.GetStrategyByUniqueID(goVote.BestStrategy)
                    End If

                    If Not (oStrategy Is Nothing) Then
                        sDescription = sSystemName & " (" & oStrategy.UniqueID & ")"
                        ' The key joins the strategy, the track source and the system name, e.g.
                        ' "S1", "T2" and "MACD" give "S1.T2.MACD". Keys are only built when a
                        ' strategy was found.
                        sFullKey = oStrategy.UniqueID & "." & oTracksSystemSource.UniqueID & "." & sSystemName
                    End If

                    'THIS PLOT ALREADY EXISTS
                    Dim oSystemPlot As AlbeTix.IOTSystemPlotEx
                    ' Plotting works as a toggle: if a plot already exists under the same key, it
                    ' is terminated and removed and the function returns False. Calling twice with
                    ' the same arguments therefore shows and then hides the plot.
                    If Me.mcolSystemPlots.ContainsKey(sFullKey) Then
                        oSystemPlot = Me.mcolSystemPlots.Item(sFullKey)
                        oSystemPlot.Terminate(False)
                        Me.mcolSystemPlots.Remove(sFullKey)
                        PlotSystem = False
                    Else
                        If Not (oStrategy Is Nothing) Then
                            oSystemPlot = New OTGraphs2008.CSystemPlot 'New class required
                            Dim goColorSettings As AlbeTix.INSDisplaySettings = goGlobals.goIni
                            ' The plot is tied to the chart's own periodicity and compression,
                            ' while its signals come from the requested ones.
                            oSystemPlot.Initialize(Me, CType(oPlotDP, AlbeTix.IOTDP), Me.mnPeriodicity, Me.mnCompression, sDescription, AlbeTix.enuPlotType.enuPlotTypeSystem, CType(-1, AlbeTix.enuPCDChartZone))

                            Dim sId As String = oTracksSystemSource.UniqueID
                            ' Signals are plotted over records 0 to NumRec of the chart's data.
                            oStrategy.Plot(sId, sSystemName, CType(Me.moDP, AlbeTix.INSDP), nPeriodicity, nCompression, 0, CType(Me.moDP, AlbeTix.CNSDPBase).NumRec, oSymbol, oSystemSource, CType(oSystemPlot, AlbeTix.IOTSystemPlot), goColorSettings)

                            If Not Me.mcolSystemPlots.ContainsKey(sFullKey) Then
                                Me.mcolSystemPlots.Add(sFullKey, oSystemPlot)
                            Else
                                Me.mcolSystemPlots.Item(sFullKey) = oSystemPlot
                            End If

                            ' A caption is set only when the area index is at least
                            ' nChartAreaClose and below nChartAreaVolume. This also keeps the
                            ' matPlotInfo index inside that range.
                            If CType(oSystemPlot.PlotArea, Integer) >= CType(enuChartArea.nChartAreaClose, Integer) And CType(oSystemPlot.PlotArea, Integer) < CType(enuChartArea.nChartAreaVolume, Integer) Then
                                'Set the caption to the indicator's shortname
                                Me.matPlotInfo(CType(oSystemPlot.PlotArea, Integer)).sCaption = CType(oSystemPlot.GetChild, INSPlottable).ShortNameParam
                            End If
                            ' True is returned only when a new plot was created.
                            PlotSystem = True
                        End If
                    End If
                    'Make sure the picturebox asks for another paint
                    Me.SetDirty("PlotSystem")
                    ' The repaint is requested after removals as well as additions, so a
                    ' toggled-off plot disappears at once.
                    moPicture.Refresh()
                End If
                ' With a block given, only the first pass of the loop runs.
                If sBlock <> "" Then Exit For
            Next lIndex1

            If oSymbol IsNot Nothing Then
                oSymbol.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Function FindSystemSource(ByVal oSignals As AlbeTix.INSVotingSignals, ByVal sUniqueID As String) As AlbeTix.INSVotingSignals
        Dim sMsg As String = String.Empty
        Try

            'is THIS signal it?
            If oSignals Is Nothing Then Exit Function
            ' A match needs both tracks and an equal UniqueID, compared without regard to case. A
            ' node with the right ID but no tracks is passed over, and its children are still
            ' searched.
            If oSignals.HasTracks And StrComp(oSignals.UniqueID, sUniqueID, CompareMethod.Text) = 0 Then
                Return oSignals
            End If

            'No? Does it have a child that is it?
            Dim lSignal As Integer
            ' The search is depth-first in child order and the first match wins. Nothing is
            ' returned when no node matches or when oSignals is Nothing.
            For lSignal = 0 To oSignals.NumChildSignals - 1
                Dim oFoundSignals As AlbeTix.INSVotingSignals = FindSystemSource(oSignals.ChildSignals(lSignal), sUniqueID)
                If Not (oFoundSignals Is Nothing) Then
                    Return oFoundSignals
                End If
            Next lSignal

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Function PlotFilter(ByVal sStrategy As String, ByVal sBlock As String, ByVal sFilterName As String, ByVal sUniqueID As String, ByVal sFilterCaption As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As Boolean Implements AlbeTix.INSChart.PlotFilter
        Dim sMsg As String = String.Empty
        Try

            ' An empty filter name returns False before any lookup.
            If Len(sFilterName) = 0 Then Exit Function
            ' Try to find the signal tracks by starting with the system
            Dim oSystemSource As AlbeTix.INSVotingSignals = Me.moAnalyze.SignalsPC(sStrategy, nPeriodicity, nCompression)
            If oSystemSource Is Nothing Then Exit Function

            'Find this particular block (from the block preference)
            'Blank strategy means this is the best strategy. Hopefully...
            If sBlock <> "" Then oSystemSource = oSystemSource.GetSignals(sBlock)
            If oSystemSource Is Nothing Then Exit Function

            'Get DP
            Dim oPlotDP As AlbeTix.INSDP = CType(Me.moDP, AlbeTix.CNSDPBase).GetDP(AlbeTix.enuDPConfirmation.enuConfirmReadOnly, nPeriodicity, nCompression)
            If oPlotDP Is Nothing Then Exit Function 'need this to set the plot!

            Dim oSymbol As AlbeTix.INSSymbol = New OTProcess2008.CSymbol
            oSymbol.Initialize(CType(Me.moDP, AlbeTix.CNSDPBase).Symbol, CType(Me.moDP, AlbeTix.CNSDPBase).Country, CType(Me.moDP, AlbeTix.CNSDPBase).Exchange, CType(Me.moDP, AlbeTix.CNSDPBase).SymbolType)

            'For every strategy: check if this unique ID can be found in its voting tracks
            Dim lSignal As Integer
            For lSignal = 0 To oSystemSource.NumChildSignals - 1

                'Might be the winning strategy, or we need to find the correct one yet
                Dim oFilterSource As AlbeTix.INSVotingSignals
                If sStrategy <> "" Then
                    oFilterSource = Me.FindFilterSource(oSystemSource, sUniqueID)
                Else
                    oFilterSource = Me.FindFilterSource(oSystemSource.ChildSignals(lSignal), sUniqueID)
                End If

                If Not (oFilterSource Is Nothing) Then
                    Dim oStrategy As AlbeTix.INSStrategyBlock

                    'with the correct strategy we can also make a decent filter block
                    Dim sDescription As String
                    Dim sFullKey As String

                    If goVote.BestStrategy = "" Then
                        'gets all system plots for THIS period, if a strategy was passed get ALL
                        If sStrategy <> "" Then
                            oStrategy = goVote.GetStrategyByUniqueID(sStrategy)
                        Else
                            oStrategy = goVote.GetStrategyByUniqueID(oSystemSource.ChildSignals(lSignal).UniqueID)
                        End If
                    Else
                        oStrategy = goVote.GetStrategyByUniqueID(goVote.BestStrategy)
                    End If

                    If Not (oStrategy Is Nothing) Then
                        sDescription = sFilterName & " (" & oStrategy.UniqueID & ")"
                        sFullKey = oStrategy.UniqueID & "." & oFilterSource.UniqueID & "." & sFilterName
                    End If

                    'THIS PLOT ALREADY EXISTS
                    Dim oSystemPlot As AlbeTix.IOTSystemPlotEx
                    ' Filter plots toggle like system plots: an existing key is terminated and
                    ' removed, and the function returns False.
                    If Me.mcolFilterPlots.ContainsKey(sFullKey) Then
                        oSystemPlot = Me.mcolFilterPlots.Item(sFullKey)
                        oSystemPlot.Terminate(False)
                        Me.mcolFilterPlots.Remove(sFullKey)
                        PlotFilter = False
                    Else
                        If Not (oStrategy Is Nothing) Then
                            oSystemPlot = New OTGraphs2008.CSystemPlot 'New class required
                            Dim goColorSettings As AlbeTix.INSDisplaySettings = goGlobals.goIni

                            ' The filter plot is bound to the chart's own data (moDP); oPlotDP
                            ' only has to exist for plotting to go ahead.
                            oSystemPlot.Initialize(Me, CType(Me.moDP, AlbeTix.IOTDP), Me.mnPeriodicity, Me.mnCompression, sDescription, AlbeTix.enuPlotType.enuPlotTypeFilter, CType(-1, AlbeTix.enuPCDChartZone))

                            'We know that the symbol has been loaded because we
                            'loaded it in at the start- This may not be the best place
                            'to set the systemsymbol as a child is not normally
                            'passed a systemsymbol
                            oStrategy.Plot(oFilterSource.UniqueID, sFilterName, CType(Me.moDP, AlbeTix.INSDP), nPeriodicity, nCompression, 0, CType(Me.moDP, AlbeTix.CNSDPBase).NumRec, oSymbol, oSystemSource, CType(oSystemPlot, AlbeTix.IOTSystemPlot), goColorSettings)

                            If Not Me.mcolFilterPlots.ContainsKey(sFullKey) Then
                                Me.mcolFilterPlots.Add(sFullKey, oSystemPlot)
                            Else
                                Me.mcolFilterPlots.Item(sFullKey) = oSystemPlot
                            End If

                            If CType(oSystemPlot.PlotArea, Integer) >= CType(enuChartArea.nChartAreaClose, Integer) And CType(oSystemPlot.PlotArea, Integer) < CType(enuChartArea.nChartAreaVolume, Integer) Then
                                'Set the caption to the filter shortname
                                sDescription = CType(oSystemPlot.GetChild, INSPlottable).ShortNameParam
                                ' Only the first "_Long" and the first "_Short" are removed,
                                ' ignoring case. For example, "RSI_Long" gives the caption "RSI".
                                sDescription = Replace(sDescription, "_Long", "", 1, 1, CompareMethod.Text)
                                sDescription = Replace(sDescription, "_Short", "", 1, 1, CompareMethod.Text)

                                Me.matPlotInfo(CType(oSystemPlot.PlotArea, Integer)).sCaption = sDescription
                            End If
                            PlotFilter = True
                        End If
                    End If

                    'Make sure the picturebox asks for another paint
                    Me.SetDirty("PlotFilter")
                    Me.moPicture.Refresh()
                End If
                If sBlock <> "" Then Exit For
            Next lSignal

            If oSymbol IsNot Nothing Then
                oSymbol.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Function FindFilterSource(ByVal oSignals As AlbeTix.INSVotingSignals, ByVal sUniqueID As String) As AlbeTix.INSVotingSignals
        Dim sMsg As String = String.Empty
        Try

            'is THIS signal it?
            If oSignals Is Nothing Then Exit Function
            ' Same search as FindSystemSource, but a match needs filters instead of tracks.
            If oSignals.HasFilters And StrComp(oSignals.UniqueID, sUniqueID, CompareMethod.Text) = 0 Then
                Return oSignals
            End If

            'No? Does it have a child that does?
            Dim lSignal As Integer
            For lSignal = 0 To oSignals.NumChildSignals - 1
                Dim oFoundSignals As AlbeTix.INSVotingSignals = FindFilterSource(oSignals.ChildSignals(lSignal), sUniqueID)
                If Not (oFoundSignals Is Nothing) Then
                    Return oFoundSignals
                End If
            Next lSignal

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try


    End Function

#End Region

#Region " Interface: IOTGraph "
    Private mbShowingPatternExamples As Boolean

    Private Sub ShowPatternExamples(ByVal oActivePattern As OTPatternEngine2008.CActivePattern)
        If Not (oActivePattern.Selected) Then Exit Sub
        If moDP Is Nothing Then Exit Sub
        ' Pattern examples need either pattern authorization, plus Institute or Trial mode and a
        ' selected pattern.
        If Not (goSecurity.AuthorizedPatterns Or goSecurity.AuthorizedCPRM3) Then Exit Sub
        If Not ((goGlobals.Mode = AlbeTix.enuMode.enuModeInstitute) Or (goGlobals.Mode = AlbeTix.enuMode.enuModeTrial)) Then Exit Sub
        ' Guards against re-entry: a call made while the examples dialog is open returns at once.
        If mbShowingPatternExamples Then Exit Sub

        Try
            ' The flag is set inside Try so that Finally clears it even if Initialize or the
            ' dialog throws.
            mbShowingPatternExamples = True
            If mfrmPatternExamples Is Nothing Then
                mfrmPatternExamples = New frmPatternExamples
                mfrmPatternExamples.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, mnPeriodicity, mnCompression, mlNumRec, moTemplate, oActivePattern)
                ' The dialog is modal. The form is disposed and the field cleared only after it
                ' closes, so each call that gets here builds a fresh form.
                DirectCast(mfrmPatternExamples, System.Windows.Forms.Form).ShowDialog()
                DirectCast(mfrmPatternExamples, System.ComponentModel.Component).Dispose()
                mfrmPatternExamples = Nothing
            Else
                mfrmPatternExamples.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, mnPeriodicity, mnCompression, mlNumRec, moTemplate, oActivePattern)
                mfrmPatternExamples.ShowCurrentExample(0)
            End If
        Finally
            mbShowingPatternExamples = False
        End Try

    End Sub

    Public Function EditActiveGraph() As Boolean
        Dim sMsg As String = String.Empty
        Try
            If moActiveGraph Is Nothing Then Exit Function
            ' True is returned once an active graph exists, even if no selected system plot is
            ' found. Other graph types return the result of DoSettings.
            EditActiveGraph = True
            If moActiveGraph.Type = AlbeTix.enuGraphType.enuGraphSystem Then
                Dim oPlot As AlbeTix.IOTSystemPlotEx
                For Each oPlot In Me.mcolPlots
                    If (oPlot.Selected) Then
                        ' Only the first selected plot is edited.
                        Me.EditPlot(oPlot, True)
                        Exit Function
                    End If
                Next oPlot
            Else
                EditActiveGraph = moActiveGraph.DoSettings(moPicture.hWnd)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    Public Sub EditPlot(ByVal oSystemPlot As AlbeTix.IOTSystemPlotEx, ByVal bCheckSwitchTemplate As Boolean)
        Dim sMsg As String = String.Empty
        Try

            Dim oForm As New frmPlottableSettings
            Dim oPlot As AlbeTix.INSPlottable
            Dim lIndex As Integer
            Dim oTemplate As CPlotTemplateCollectionCore

            If (Not (oSystemPlot.GetChild Is Nothing)) AndAlso TypeOf (oSystemPlot.GetChild) Is INSPlottable Then
                lIndex = Me.FindSystemPlotInTemplate(oSystemPlot)
                ' A plot not found in the template is left unedited.
                If lIndex < 0 Then Exit Sub

                'If different from the plottable that is already in the array then replace
                'it and dispose of the one in the array
                If oForm.ShowForm(oSystemPlot, Me) Then
                    goOTProcessCallback.PreventShadows(True)
                    If bCheckSwitchTemplate Then SwitchToCustomIfApplicable()

                    'Get the template out of the template manager
                    oTemplate = New CPlotTemplateCollectionCore
                    Me.moTemplate.GetPlots(oTemplate)

                    ' The old plottable is disposed only when the template held a different
                    ' object. A plottable shared with the plot stays usable.
                    If Not (oTemplate.Item(lIndex).Plottable Is oSystemPlot.GetChild) Then
                        oTemplate.Item(lIndex).Plottable.Dispose()
                    End If
                    'Replace old plottable with the new one from the plot
                    oTemplate.Item(lIndex).Plottable = CType(oSystemPlot.GetChild, INSPlottable)
                    'Put it back into the template manager
                    Me.moTemplate.SetPlots(oTemplate)

                    'Dispose of the local variables
                    oTemplate.Dispose()

                    'Now need to set this template in the template manager
                    Me.moTemplate.Refresh()
                End If
                goOTProcessCallback.PreventShadows(True)

            ElseIf oSystemPlot.PlotType = AlbeTix.enuPlotType.enuPlotTypeTrade Then
                goChartTemplateMgr.EditTemplate(Me.moTemplate, AppPath() & "\OT.otd", CChartTemplateMgr.enuTemplateCategory.enuTrades, goGlobals.Mode)

            ElseIf oSystemPlot.PlotType = AlbeTix.enuPlotType.enuPlotTypePattern Then
                goOTProcessCallback.EditPatterns()

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub

    Public Sub UpdatePlots(ByVal bRender As Boolean, ByVal bDataBased As Boolean, ByVal bSignalsBased As Boolean)
        Dim sMsg As String = String.Empty
        Try

            ' The pending-update flag is cleared first, even when there is no data to replot.
            mbNeedToUpdatePlots = False
            If moDP Is Nothing Then Exit Sub

            Dim bNotSignalsBased As Boolean
            Dim bWasSelected As Boolean
            Dim bIsSignalsBased As Boolean
            Dim oPlot As AlbeTix.IOTSystemPlotEx
            For Each oPlot In mcolPlots
                bIsSignalsBased = Me.IsSignalsBasedPlot(oPlot)
                bNotSignalsBased = Not bIsSignalsBased

                ' Signal-based plots are redrawn only when bSignalsBased is set, and all others
                ' only when bDataBased is set. With both False nothing is replotted.
                If (bSignalsBased And bIsSignalsBased) Or (bDataBased And bNotSignalsBased) Then
                    ' Selection is saved before Terminate and restored after replotting, so a
                    ' redraw leaves the user's selection unchanged.
                    bWasSelected = oPlot.Selected
                    oPlot.Terminate(True)
                    ' The plot is rebound to the current data provider before replotting, so it
                    ' draws from moDP as it is now.
                    oPlot.DP = CType(moDP, AlbeTix.IOTDP)
                    Me.PlotPlotObject(oPlot)
                    oPlot.Selected = bWasSelected
                    Me.mbDirtyGraphs = True
                End If
            Next oPlot

            ' Repainting happens only when asked and when a picture exists, so callers can batch
            ' several updates before one refresh.
            If (bRender) And Not (moPicture Is Nothing) Then
                moPicture.Refresh()
            End If


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub


#End Region

End Class
