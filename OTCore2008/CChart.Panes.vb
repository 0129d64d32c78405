' Manages a chart's panes and graph objects. It toggles alerts on the active graph, deletes graphs
' and plots, and hit-tests device points against the area rectangles in matScales. It also
' inserts, removes, moves and equalizes the indicator panes whose records live in matPlotInfo.
' Inserting, removing and moving panes follow one order: plots in mcolPlots are retargeted by
' MoveSinglePane (directly or through PanesResort), PanesResort compacts the visible slots, and
' then FixFullPlotSize, SavePlotsToTemplate and UpdateTemplateWithPaneHeights(True) run. Graph
' changes redraw by setting mbDirtyGraphs and calling DrawGraphs, DrawBuffer on mlGraphBuffer, the
' broker's DrawBuffers for msChartID and Refresh. Mouse handling goes from AreaFromPoint through
' WithinArea to DeterminePanesToSize and DetermineMarginToSize, which record the border being
' dragged in the mnMouseClick fields.
Option Strict Off
Option Explicit On
Imports System.Math
Imports OTApp = OTCore2008.modGlobals
Imports OTProcess2008.modFormFunctionality

Partial Public Class CChart
    Implements AlbeTix.INSChart
    Implements AlbeTix.IOTGraph
    Implements AlbeTix.IOTDataNotify
    Implements AlbeTix.IOTAnalyzeNotify
    Implements AlbeTix.IOTPicture
    Implements AlbeTix.IOTGraphManager
    Implements AlbeTix.IOTGraphNotify
    Implements IDisposable

#Region "SetGraphAlert"
    ''' <summary>
    ''' Toggles the alert flag of the active graph and keeps the alert manager in step with it.
    ''' Turning the flag on registers an alert and stores the returned ID as the graph's tag;
    ''' turning it off removes the alert whose ID is in the tag. Example: the flag goes from False
    ''' to True, the manager returns ID 7 and the tag becomes 7; the next call flips the flag back
    ''' and calls RemoveAlert(7, True).
    ''' </summary>
    Public Sub SetGraphAlert() Implements AlbeTix.INSChart.SetGraphAlert
        Dim sError As String = String.Empty

        Dim nReturnAlertID As Integer
        Dim eAlertType As AlbeTix.IAlertManager.enuAlertType

        Try
            ' With no active graph, or a graph type that IsAlertType rejects, nothing is changed
            ' or redrawn.
            If moActiveGraph Is Nothing Then
                Exit Sub
            End If

            With moActiveGraph
                If IsAlertType(moActiveGraph.Type) = False Then
                    Exit Sub
                End If

                ' The flag is flipped first, and the branch below reads the new value: True means
                ' an alert must now be created, False means the existing one must be removed.
                moActiveGraph.SetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet, _
                    CType(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet), Boolean) = False)

                If CType(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet), Boolean) = True Then
                    Dim oSymbol As OTProcess2008.CSymbol
                    oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
                    ' Trendlines and channels get a trendline alert built from the graph's add and
                    ' delete modification times, mouse horizon and break slope. Every other alert
                    ' type passes only the mouse horizon.
                    If moActiveGraph.Type = AlbeTix.enuGraphType.enuGraphTypeTrendline Or moActiveGraph.Type = AlbeTix.enuGraphType.enuGraphTypeChannel Then
                        OTUtility2008.modMain.goAlertManager.AddTrendlineAlert(oSymbol, mnPeriodicity, mnCompression, _
                                                        OTUtility2008.modMain.goGlobals.OT_Now, CDate(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertAddModfificationTime)), _
                                                        CSng(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertMouseHorizon)), _
                                                        CDate(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertDeleteModificationTime)), _
                                                        CSng(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertBreakSlope)), _
                                                        nReturnAlertID, eAlertType)
                    Else
                        ' If the regular alert cannot be added, the flag is turned back off and
                        ' the chart is redrawn, so the graph does not show an alert that was never
                        ' registered. This path disposes the symbol itself and returns before
                        ' ChangeGraph runs.
                        If OTUtility2008.modMain.goAlertManager.AddRegularAlert(oSymbol, CSng(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertMouseHorizon)), _
                                            nReturnAlertID) = False Then
                            moActiveGraph.SetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet, False)
                            mbDirtyGraphs = True
                            DrawGraphs()
                            moPicture.DrawBuffer(mlGraphBuffer)
                            OTUtility2008.modMain.goBrokerManager.DrawBuffers(msChartID)
                            moPicture.Refresh()
                            oSymbol.Dispose()
                            Exit Sub
                        End If
                    End If

                    oSymbol.Dispose()

                    ' An ID of zero or less from either add call counts as no alert created, so
                    ' the flag is flipped back off.
                    If nReturnAlertID > 0 Then
                        moActiveGraph.SetTag(nReturnAlertID)
                    Else
                        moActiveGraph.SetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet, _
                                                    CType(moActiveGraph.GetProperties(OTProcess2008.enuGraphAlertProperties.enuChartAlertSet), Boolean) = False)
                    End If
                Else
                    ' The flag is now off, so the alert whose ID was saved in the tag is removed.
                    OTUtility2008.modMain.goAlertManager.RemoveAlert(CInt(moActiveGraph.GetTag()), True)
                End If

                ' Setting mbDirtyGraphs before DrawGraphs forces the graph layer to be rebuilt;
                ' the buffer is then drawn, the broker manager redraws the buffers for msChartID,
                ' and the control is refreshed.
                mbDirtyGraphs = True
                DrawGraphs()
                moPicture.DrawBuffer(mlGraphBuffer)
                OTUtility2008.modMain.goBrokerManager.DrawBuffers(msChartID)
                moPicture.Refresh()
            End With

            ' Reports the changed graph to goGraphicalObjects together with the symbol, country,
            ' exchange and symbol type of moDP.
            OTProcess2008.modMain.goGraphicalObjects.ChangeGraph(moDP.Symbol, moDP.Country, moDP.Exchange, moDP.SymbolType, moActiveGraph, Me)

            '---------------------------------------------------------------------------------------------------------------
            'Error trapping
            '---------------------------------------------------------------------------------------------------------------
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            ' Only exceptions for which FilterNativeException returns True reach this handler and
            ' are logged; the When filter lets all others propagate to the caller.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub
#End Region

#Region "DeleteGraph"
    ''' <summary>
    ''' True only while the graph mode is the trendline-delete mode.
    ''' </summary>
    Private Function IsDeleteGraph() As Boolean
        If mnGraphMode = AlbeTix.enuPCDGraphMode.enuTrendlineDelete Then
            IsDeleteGraph = True
        Else
            IsDeleteGraph = False
        End If
    End Function

#End Region

#Region "DeleteAllGraphs"


    ''' <summary>
    ''' Clears every graph and every non-core plot. The template keeps only its volume, price and
    ''' scale plots, system and filter plots are terminated, and pane records 1 to 32 are hidden.
    ''' mbDeletingAllGraphs stays True throughout and is cleared by the Finally, even on an
    ''' exception or early exit.
    ''' </summary>
    Public Sub DeleteAllGraphs()
        Dim sError As String = String.Empty
        Dim lIndex As Integer
        Dim oPlot As AlbeTix.IOTSystemPlotEx

        Try
            moTemplate.PlotVotedSignals = False
            mbDeletingAllGraphs = True

            Try
                SwitchToCustomIfApplicable()

                'Delete all the active graphs living
                DeleteGraphInternal(False)

                ' When the graph collection is empty after the internal delete, the method returns
                ' here and skips the plot, template and pane cleanup below, the redraw and the
                ' event.
                If mcolGraphs.Count = 0 Then
                    mbDeletingAllGraphs = False
                    Exit Sub
                End If

                'Delete the template
                For Each oPlot In mcolPlots
                    ' Volume, price and scale plots form the base of the chart and are kept; every
                    ' other plot is removed from the template.
                    If (oPlot.PlotType <> AlbeTix.enuPlotType.enuPlotTypeVolume) And _
                       (oPlot.PlotType <> AlbeTix.enuPlotType.enuPlotTypePrice) And _
                       (oPlot.PlotType <> AlbeTix.enuPlotType.enuPlotTypeScale) Then
                        RemoveTemplatePlot(oPlot)
                    End If
                Next

                ' The template is refreshed and saved once, after all removals.
                moTemplate.Refresh()
                moTemplate.Save()

                ' Terminate any remaining system plots...
                For Each oPlot In mcolSystemPlots.Values
                    ' Each plot is terminated before its dictionary is cleared, because after
                    ' Clear this method holds no reference through which to terminate it.
                    oPlot.Terminate(False)
                Next
                For Each oPlot In mcolFilterPlots.Values
                    oPlot.Terminate(False)
                Next

                ' And remove them from the collections
                mcolSystemPlots.Clear()
                mcolFilterPlots.Clear()

                ' Marks all 32 pane records hidden with no plots, so later pane code sees no
                ' visible pane in any of these slots.
                For lIndex = 1 To 32
                    matPlotInfo(lIndex).bVisible = False
                    matPlotInfo(lIndex).nNumPlots = 0
                Next


                ' Graphs in the title zone are removed by a separate call.
                DeleteAllGraphsInArea(AlbeTix.enuPCDChartZone.enuPCDChartZoneTitle)

                mbDirtyGraphs = True
                DrawGraphs()
                mbDeletingAllGraphs = False
                moPicture.DrawBuffer(mlGraphBuffer)
                OTUtility2008.modMain.goBrokerManager.DrawBuffers(msChartID)
                moPicture.Refresh()


                ' Raised only on the full path; the early return above skips it.
                RaiseEvent DeletedRightClickedItems()

            Finally
                mbDeletingAllGraphs = False
            End Try

            '---------------------------------------------------------------------------------------------------------------
            'Error trapping
            '---------------------------------------------------------------------------------------------------------------
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

#End Region

#Region "UserDisabledWarningMarks"
    Private Function UserDisabledWarningMarks() As Boolean
        ' InStr returns 0 when the text is absent, so the result is True only if the process
        ' command line contains NoHistBar in any letter case.
        UserDisabledWarningMarks = InStr(1, Command(), "NoHistBar", vbTextCompare) > 0
    End Function
#End Region
#Region "WithinArea"
    ''' <summary>
    ''' Tests whether a device point lies in one chart area's rectangle from matScales, widened by
    ''' 0.5 on every side. Example: origin X 100 and width 50 give an X range of 99.5 to 150.5. An
    ''' fX of 150.5 passes only when bIncludeBorder is True, because the other test uses strict
    ''' comparisons.
    ''' </summary>
    Public Function WithinArea(ByVal nArea As enuChartArea, _
                               ByVal fX As Single, _
                               ByVal fY As Single, _
                               ByVal bIncludeBorder As Boolean) As Boolean
        Dim sError As String = String.Empty

        Try
            ' An area index outside the bounds of matScales is never inside.
            If nArea < LBound(matScales, 1) Or nArea > UBound(matScales, 1) Then
                WithinArea = False
                Exit Function
            End If

            Dim fTolerance As Single = 0.5F

            ' A zero-width or zero-height area contains no point; the function returns its default
            ' False.
            If matScales(nArea).tDevScale.fHeight = 0 Or matScales(nArea).tDevScale.fWidth = 0 Then
                Exit Function
            End If

            Dim fDevX1 As Single = matScales(nArea).tDevScale.fOriginX
            Dim fDevX2 As Single = fDevX1 + matScales(nArea).tDevScale.fWidth
            Dim fDevY1 As Single
            Dim fDevY2 As Single

            ' A negative height means the area extends toward smaller Y, so the pair is swapped to
            ' keep fDevY1 the smaller. Example: origin Y 200 and height -80 give 120 to 200.
            If matScales(nArea).tDevScale.fHeight >= 0 Then
                fDevY1 = matScales(nArea).tDevScale.fOriginY
                fDevY2 = fDevY1 + matScales(nArea).tDevScale.fHeight
            Else
                fDevY1 = matScales(nArea).tDevScale.fOriginY + matScales(nArea).tDevScale.fHeight
                fDevY2 = fDevY1 - matScales(nArea).tDevScale.fHeight
            End If

            If bIncludeBorder Then
                WithinArea = fX >= fDevX1 - fTolerance And fX <= fDevX2 + fTolerance And _
                             fY >= fDevY1 - fTolerance And fY <= fDevY2 + fTolerance
                Exit Function
            End If

            WithinArea = fX > fDevX1 - fTolerance And fX < fDevX2 + fTolerance And _
                         fY > fDevY1 - fTolerance And fY < fDevY2 + fTolerance
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            ' An exception logged here leaves the default result False.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function
#End Region
#Region "GetAreaCoordinates"
    ''' <summary>
    ''' Uses the same rectangle normalization as WithinArea but has no tolerance, bounds or
    ''' zero-size checks, so nArea must be a valid index of matScales.
    ''' </summary>
    Private Sub GetAreaCoordinates(ByVal nArea As enuChartArea, _
                                           ByRef fDevX1 As Single, _
                                           ByRef fDevY1 As Single, _
                                           ByRef fDevX2 As Single, _
                                           ByRef fDevY2 As Single)

        fDevX1 = matScales(nArea).tDevScale.fOriginX
        fDevX2 = fDevX1 + matScales(nArea).tDevScale.fWidth

        If matScales(nArea).tDevScale.fHeight >= 0 Then
            fDevY1 = matScales(nArea).tDevScale.fOriginY
            fDevY2 = fDevY1 + matScales(nArea).tDevScale.fHeight
        Else
            fDevY1 = matScales(nArea).tDevScale.fOriginY + matScales(nArea).tDevScale.fHeight
            fDevY2 = fDevY1 - matScales(nArea).tDevScale.fHeight
        End If
    End Sub
#End Region
#Region "PaneSizeEqual"
    ''' <summary>
    ''' Gives the price pane and each visible indicator pane the mean of their current height
    ''' fractions, so their total stays the same. Example: price 0.5 and two panes at 0.2 and 0.1
    ''' sum to 0.8, and each becomes 0.8 / 3, about 0.267. The volume area is not part of the sum.
    ''' </summary>
    Public Sub PaneSizeEqual()
        Dim nNumVisibleFull As Integer
        Dim nIndex As Integer
        Dim fHeight As Single

        Dim sError As String = String.Empty

        Try
            nNumVisibleFull = 0
            fHeight = 0

            For nIndex = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                If matPlotInfo(nIndex).bVisible = True Then
                    fHeight = fHeight + matPlotInfo(nIndex).fHeightPercent
                    nNumVisibleFull = nNumVisibleFull + 1
                End If
            Next

            fHeight = fHeight + matPlotInfo(enuChartArea.enuChartAreaPrice).fHeightPercent
            ' The price pane is always counted, so the divisor is at least 1 and the division
            ' cannot be by zero.
            nNumVisibleFull = nNumVisibleFull + 1

            fHeight = fHeight / nNumVisibleFull

            For nIndex = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                If matPlotInfo(nIndex).bVisible = True Then
                    matPlotInfo(nIndex).fHeightPercent = fHeight
                End If
            Next

            matPlotInfo(enuChartArea.enuChartAreaPrice).fHeightPercent = fHeight

            ' The new heights are passed on through UpdateTemplateWithPaneHeights, as the other
            ' pane edits do.
            UpdateTemplateWithPaneHeights(True)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

#End Region
#Region "PaneRemove"
    ''' <summary>
    ''' Removes one pane. It terminates and drops every plot whose PlotArea is the given zone, hides
    ''' the zone's record and removes its color pane from the template. It then compacts, resizes
    ''' and saves the remaining panes. Zone codes outside 17 to 48 are ignored.
    ''' </summary>
    Public Sub PaneRemove(ByVal nPlotArea As AlbeTix.enuPCDChartZone)
        Dim colNewSystemPlots As List(Of AlbeTix.IOTSystemPlotEx)
        Dim oCurrentSystemPlot As AlbeTix.IOTSystemPlotEx

        Dim sError As String = String.Empty

        Try
            colNewSystemPlots = New List(Of AlbeTix.IOTSystemPlotEx)

            If nPlotArea < 17 OrElse nPlotArea > 48 Then
                Exit Sub
            End If

            ' Go through our existing plots and terminate everything for the plot we are trying to kill
            For Each oCurrentSystemPlot In mcolPlots
                If oCurrentSystemPlot.PlotArea = nPlotArea Then
                    oCurrentSystemPlot.Terminate(False)
                Else
                    'Add to the collection
                    colNewSystemPlots.Add(oCurrentSystemPlot)
                End If
            Next

            ' Plug a pointer to our new collection 
            mcolPlots = colNewSystemPlots

            matPlotInfo(nPlotArea).bVisible = False
            matPlotInfo(nPlotArea).nNumPlots = 0

            moTemplate.RemoveColorChartPane(nPlotArea)
            ' PanesResort shifts the later visible panes back to fill the emptied slot before
            ' sizes are recomputed and plots are saved with their new areas.
            PanesResort()
            FixFullPlotSize(mfTotalUsableHeight)

            SavePlotsToTemplate()

            UpdateTemplateWithPaneHeights(True)

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub
#End Region
#Region "PaneInsert"
    ''' <summary>
    ''' Inserts an empty pane at the given zone and shifts the pane already there, and those after
    ''' it, one slot up. The new pane gets height fraction 1 / (mnNumFullPlots + 5), for example 1/8
    ''' = 0.125 with three panes; FixFullPlotSize then recomputes the sizes.
    ''' </summary>
    Public Sub PaneInsert(ByVal nPlotArea As AlbeTix.enuPCDChartZone)
        Dim nCount As Integer
        Dim sError As String = String.Empty

        Try
            ' When slot 32 is occupied, no pane can shift into a further slot, so nothing is
            ' inserted.
            If matPlotInfo(32).bVisible = True Then
                'This is the full plot max possible
                Exit Sub
            End If

            ' Two zone codes are remapped to other zones before the range check; any other code
            ' outside 17 to 32 is rejected.
            If nPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZonePriceScale Then
                nPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneDeHilite
            End If

            If nPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneTitlePure Then
                nPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneFullPlotPriceScale
            End If

            If nPlotArea < 17 Or nPlotArea > 32 Then
                Exit Sub
            End If

            ' If not, we must shift all the other panes
            If matPlotInfo(nPlotArea).bVisible = True Then
                ' The shift runs from 31 downward, so each pane is copied into a slot whose own
                ' content has already moved on. Running upward would carry the first pane's plots
                ' and record into every later slot.
                For nCount = 31 To nPlotArea Step -1
                    MoveSinglePane(CType(nCount, AlbeTix.enuPCDChartZone), CType(nCount + 1, AlbeTix.enuPCDChartZone))
                Next
            End If

            ' The upper multi pane should now be free to insert a multi plot pane...
            matPlotInfo(nPlotArea).bVisible = True
            matPlotInfo(nPlotArea).fHeightPercent = 1.0F / (mnNumFullPlots + 5)
            matPlotInfo(nPlotArea).nNumPlots = 0
            ' The new pane starts with no plots and its own empty plottable list, replacing what
            ' the shifted copy left in this record.
            matPlotInfo(nPlotArea).colPlottable = New List(Of AlbeTix.INSPlottable)
            moTemplate.AddColorChartPane(nPlotArea)
            PanesResort()

            FixFullPlotSize(mfTotalUsableHeight)

            SavePlotsToTemplate()

            UpdateTemplateWithPaneHeights(True)
            ' This should force our chart to initialize on the next pass
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

#End Region
#Region "PaneMove"
    ''' <summary>
    ''' Moves the pane at one zone to another and shifts the panes between them one slot toward the
    ''' vacated position, keeping their order. Example: a move from 18 to 21 parks 18 in slot 15,
    ''' moves 19 to 18, 20 to 19 and 21 to 20, then places the parked pane in 21.
    ''' </summary>
    Public Sub PaneMove(ByVal nFromPlotArea As AlbeTix.enuPCDChartZone, ByVal nToPlotArea As AlbeTix.enuPCDChartZone)
        Dim nMoveDirection As AlbeTix.enuPCDChartZone
        Dim nCount As AlbeTix.enuPCDChartZone
        Dim sError As String = String.Empty

        Try
            If nFromPlotArea < 17 Or nFromPlotArea > 32 Then
                Exit Sub
            End If

            ' A hidden source slot is ignored.
            If matPlotInfo(nFromPlotArea).bVisible = False Then
                Exit Sub
            End If

            If nToPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneTitlePure Then
                nToPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneFullPlotPriceScale
            End If

            If nToPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZonePriceScale Then
                nToPlotArea = AlbeTix.enuPCDChartZone.enuPCDChartZoneDeHilite
            End If

            If nToPlotArea < 17 Or nToPlotArea > 32 Then
                Exit Sub
            End If

            ' If source and target are the same after remapping, nothing is done.
            If nFromPlotArea = nToPlotArea Then
                Exit Sub
            End If

            ' The direction is +1 when moving to a higher zone and -1 when moving to a lower one;
            ' the loop below steps by this value.
            nMoveDirection = CType(OTUtility2008.modUtility.TIIf(nFromPlotArea < nToPlotArea, 1, -1), AlbeTix.enuPCDChartZone)

            ' Slot 15 is used as holding space, so the moving pane's plots are not mixed with
            ' those of the panes shifted into its place. Slot 15 keeps a copy of the record
            ' afterwards.
            MoveSinglePane(nFromPlotArea, CType(15, AlbeTix.enuPCDChartZone))

            For nCount = CType(nFromPlotArea + nMoveDirection, AlbeTix.enuPCDChartZone) To nToPlotArea Step nMoveDirection
                MoveSinglePane(nCount, CType(nCount - nMoveDirection, AlbeTix.enuPCDChartZone))
            Next

            MoveSinglePane(CType(15, AlbeTix.enuPCDChartZone), nToPlotArea)


            PanesResort()

            FixFullPlotSize(mfTotalUsableHeight)

            SavePlotsToTemplate()


            UpdateTemplateWithPaneHeights(True)


            ' This should force our chart to initialize on the next pass
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub
#End Region
#Region "PanesResort"
    ''' <summary>
    ''' Compacts the visible panes toward enuChartAreaPlot1 without changing their order, then hides
    ''' every slot after the last one used. Example: visible Plot1, Plot3 and Plot4 become Plot1,
    ''' Plot2 and Plot3, and Plot4 to Plot16 are cleared.
    ''' </summary>
    Private Sub PanesResort()
        Dim nScanFull As enuChartArea = enuChartArea.enuChartAreaPlot1
        Dim nFirstEmptyPlot As enuChartArea = enuChartArea.enuChartAreaPlot1
        Dim nCount As enuChartArea = enuChartArea.enuChartAreaPlot1

        ' Resort all of the panes, removing empty ones...
        For nScanFull = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nScanFull).bVisible = True Then
                ' nFirstEmptyPlot advances only on visible panes, so it never passes nScanFull; a
                ' pane already in place is not moved. The same integer is passed to MoveSinglePane
                ' as a chart-zone code.
                If (nScanFull > nFirstEmptyPlot) Then
                    MoveSinglePane(CType(nScanFull, AlbeTix.enuPCDChartZone), CType(nFirstEmptyPlot, AlbeTix.enuPCDChartZone))
                End If
                nFirstEmptyPlot = CType(nFirstEmptyPlot + 1, enuChartArea)
            End If
        Next

        ' Make sure the empty panes are not marked visible...
        For nCount = nFirstEmptyPlot To enuChartArea.enuChartAreaPlot16
            matPlotInfo(nCount).bVisible = False
            matPlotInfo(nCount).nNumPlots = 0
        Next
    End Sub
#End Region
#Region "MoveSinglePane"
    ''' <summary>
    ''' Moves one pane's content. Each plot in the source zone is terminated with True and
    ''' retargeted to the destination zone, and the source record of matPlotInfo is assigned to the
    ''' destination slot. The source record is not cleared, so callers overwrite or hide it
    ''' afterwards. Plots already in the destination zone stay there, so callers must empty the
    ''' destination first.
    ''' </summary>
    Private Sub MoveSinglePane(ByVal nFromPlotArea As AlbeTix.enuPCDChartZone, ByVal nToPlotArea As AlbeTix.enuPCDChartZone)
        Dim oSystemPlot As AlbeTix.IOTSystemPlotEx

        For Each oSystemPlot In mcolPlots
            If oSystemPlot.PlotArea = nFromPlotArea Then
                oSystemPlot.Terminate(True)
                oSystemPlot.PlotArea = nToPlotArea
            End If
        Next

        matPlotInfo(nToPlotArea) = matPlotInfo(nFromPlotArea)

    End Sub
#End Region
    ''' <summary>
    ''' Public wrapper that casts the result of AreaFromPoint to a chart-zone code; if an exception
    ''' is logged, it returns the type's default value.
    ''' </summary>
    Public Function ChartZoneFromPoint(ByVal fX As Single, ByVal fY As Single) As AlbeTix.enuPCDChartZone
        Dim sError As String = String.Empty

        Try
            Return CType(AreaFromPoint(fX, fY), AlbeTix.enuPCDChartZone)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first area, in enum order from enuChartAreaPrice to enuChartAreaZMin, whose
    ''' rectangle holds the point under WithinArea's strict test. It skips the full-plot and
    ''' full-plot-scale areas and any hidden indicator pane. When nothing matches it returns
    ''' enuChartAreaZMin, the same value DeterminePanesToSize treats as no area.
    ''' </summary>
    Private Function AreaFromPoint(ByVal fX As Single, ByVal fY As Single) As enuChartArea
        Dim nCount As enuChartArea

        For nCount = enuChartArea.enuChartAreaPrice To enuChartArea.enuChartAreaZMin
            If WithinArea(nCount, fX, fY, False) = True Then
                If Not (nCount = enuChartArea.enuChartAreaFullPlot Or nCount = enuChartArea.enuChartAreaFullPlotScale) Then
                    If (nCount >= enuChartArea.enuChartAreaPlot1 And nCount <= enuChartArea.enuChartAreaPlot16) Then
                        If matPlotInfo(nCount).bVisible = True Then
                            Return nCount
                        End If
                    Else
                        Return nCount
                    End If
                End If
            End If
        Next

        Return enuChartArea.enuChartAreaZMin
    End Function

    ''' <summary>
    ''' Only the price, volume and indicator pane areas have borders that can be resized.
    ''' </summary>
    Private Function IsAreaSizeable(ByVal nMouseClickArea As enuChartArea) As Boolean
        Select Case nMouseClickArea
            Case enuChartArea.enuChartAreaPrice
                IsAreaSizeable = True
            Case enuChartArea.enuChartAreaVolume
                IsAreaSizeable = True
            Case enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                IsAreaSizeable = True
            Case Else
                IsAreaSizeable = False
        End Select
    End Function

    ''' <summary>
    ''' True when fY lies strictly within 7 units of the area's edge at fOriginY + fHeight, for any
    ''' area except price and dates. Example: origin 300 and height 100 put the band between 393 and
    ''' 407, both excluded. Otherwise the default False is returned.
    ''' </summary>
    Private Function IsAreaBelowPrice(ByVal nMouseArea As enuChartArea, ByVal fY As Single) As Boolean
        If nMouseArea <> enuChartArea.enuChartAreaPrice And _
                    nMouseArea <> enuChartArea.enuChartAreaDates Then
            If fY < matScales(nMouseArea).tDevScale.fOriginY + matScales(nMouseArea).tDevScale.fHeight + 7 And _
                          fY > matScales(nMouseArea).tDevScale.fOriginY + matScales(nMouseArea).tDevScale.fHeight - 7 Then
                ' You're near the border, click moving up
                IsAreaBelowPrice = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies the same 7-unit band around the area's origin edge at fOriginY, for any area except
    ''' volume; otherwise returns the default False.
    ''' </summary>
    Private Function IsAreaAboveVolume(ByVal nMouseClickArea As enuChartArea, ByVal fY As Single) As Boolean

        If nMouseClickArea <> enuChartArea.enuChartAreaVolume Then
            If fY < matScales(nMouseClickArea).tDevScale.fOriginY + 7 And _
                         fY > matScales(nMouseClickArea).tDevScale.fOriginY - 7 Then
                ' You're near the border, click resizing down
                IsAreaAboveVolume = True
            End If
        End If
    End Function
#Region "DeterminePanesToSize"
    ''' <summary>
    ''' Finds the pair of panes whose shared border is under the mouse. The edge test of
    ''' IsAreaBelowPrice runs before the origin-edge test, so a point near both edges resolves to
    ''' the first. Returns True only when both panes were found. When bDetectOnly is True, the
    ''' result is reported but mnMouseClickBelow and mnMouseClickAbove are left unchanged.
    ''' </summary>
    Private Function DeterminePanesToSize(ByVal bDetectOnly As Boolean, ByVal nMouseArea As enuChartArea, _
                ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim nLocalMouseClickBelow As enuChartArea
        Dim nLocalMouseClickAbove As enuChartArea
        ' Make sure that we are on an area that we can size...
        If IsAreaSizeable(nMouseArea) = False Then
            nLocalMouseClickBelow = enuChartArea.enuChartAreaZMin
            nLocalMouseClickAbove = enuChartArea.enuChartAreaZMin
            GoTo Function_Exit
        End If

        'See if we are currently below the price or volume
        If IsAreaBelowPrice(nMouseArea, fY) = True Then
            nLocalMouseClickBelow = nMouseArea
            ' Get mouse click above area, controls which one will grow
            If nLocalMouseClickBelow = enuChartArea.enuChartAreaVolume Then
                If matPlotInfo(enuChartArea.enuChartAreaPlot1).bVisible Then
                    nLocalMouseClickAbove = enuChartArea.enuChartAreaPlot1
                Else
                    nLocalMouseClickAbove = enuChartArea.enuChartAreaPrice
                End If
            ElseIf nLocalMouseClickBelow = enuChartArea.enuChartAreaPlot16 Then
                nLocalMouseClickAbove = enuChartArea.enuChartAreaPrice
            Else
                If matPlotInfo(nLocalMouseClickBelow + 1).bVisible Then
                    nLocalMouseClickAbove = CType(nMouseArea + 1, enuChartArea)
                Else
                    nLocalMouseClickAbove = enuChartArea.enuChartAreaPrice
                End If
            End If
            GoTo Function_Exit
        End If

        ' See if we are currently above the volume
        If IsAreaAboveVolume(nMouseArea, fY) = True Then
            ' Across the origin edge, price pairs with the last indicator pane, enuChartAreaPlot1
            ' + mnNumFullPlots - 1 (Plot3 when there are three). Plot1 pairs with volume and any
            ' other pane with the previous slot; with no indicator panes, volume is used.
            nLocalMouseClickAbove = nMouseArea
            If mnNumFullPlots >= 1 Then
                If nLocalMouseClickAbove = enuChartArea.enuChartAreaPrice Then
                    If mnNumFullPlots >= 1 Then
                        nLocalMouseClickBelow = CType(enuChartArea.enuChartAreaPlot1 + mnNumFullPlots - 1, enuChartArea)
                    Else
                        nLocalMouseClickBelow = enuChartArea.enuChartAreaVolume
                    End If
                ElseIf nLocalMouseClickAbove = enuChartArea.enuChartAreaPlot1 Then
                    nLocalMouseClickBelow = enuChartArea.enuChartAreaVolume
                Else
                    nLocalMouseClickBelow = nLocalMouseClickAbove - 1
                End If
            Else
                nLocalMouseClickBelow = enuChartArea.enuChartAreaVolume
            End If
            GoTo Function_Exit
        End If

        ' We didn't find anything on this point so exit
        nLocalMouseClickBelow = enuChartArea.enuChartAreaZMin
        nLocalMouseClickAbove = enuChartArea.enuChartAreaZMin

' Every path ends here, so the fields are written, or skipped in detect-only mode, in one place.
Function_Exit:
        If bDetectOnly = False Then
            mnMouseClickBelow = nLocalMouseClickBelow
            mnMouseClickAbove = nLocalMouseClickAbove
        End If

        DeterminePanesToSize = ((nLocalMouseClickBelow <> enuChartArea.enuChartAreaZMin) And (nLocalMouseClickAbove <> enuChartArea.enuChartAreaZMin))
    End Function

#End Region

#Region "DetermineMarginToSize"
    ''' <summary>
    ''' Detects the draggable border between the price area and the price scale. A point within 7
    ''' units on either side of the price scale's fOriginX sets mnMouseClickLeft and
    ''' mnMouseClickRight and returns True. Title and lock areas never qualify and return False
    ''' without touching the fields.
    ''' </summary>
    Private Function DetermineMarginToSize(ByVal bDetectOnly As Boolean, ByVal nMouseClickArea As enuChartArea, _
                    ByVal fX As Single, ByVal fY As Single) As Boolean

        ' Can't size on a title margin or the first two signals
        If nMouseClickArea = enuChartArea.enuChartAreaTitle Or nMouseClickArea = enuChartArea.enuChartAreaTitlePure Or _
           nMouseClickArea = enuChartArea.enuChartAreaLockAutoScale Or _
           nMouseClickArea = enuChartArea.enuChartAreaLockGroup Or _
           nMouseClickArea = enuChartArea.enuChartAreaLockSymbol Or _
           nMouseClickArea = enuChartArea.enuChartAreaLockSynchronization Or _
           nMouseClickArea = enuChartArea.enuChartAreaLockTimeFrame Then
            Exit Function
        End If

        ' With automatic margins the border cannot be dragged: the fields are cleared even in
        ' detect-only mode, and the result stays False.
        If mbAutoAdjustMargin Then
            ' Turn everything off...
            mnMouseClickLeft = enuChartArea.enuChartAreaZMin
            mnMouseClickRight = enuChartArea.enuChartAreaZMin

        ElseIf fX > matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX - 7 And _
          fX < matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX + 7 Then
            ' You're near the border, click moving across
            If bDetectOnly = False Then
                mnMouseClickLeft = enuChartArea.enuChartAreaPrice
                mnMouseClickRight = enuChartArea.enuChartAreaPriceScale
            End If

            DetermineMarginToSize = True

        Else
            If bDetectOnly = False Then
                mnMouseClickLeft = enuChartArea.enuChartAreaZMin
                mnMouseClickRight = enuChartArea.enuChartAreaZMin
            End If

        End If

    End Function
#End Region


    Public Function DeleteGraph() As Boolean
        Dim sError As String = String.Empty

        Try
            Call DeleteGraphInternal(True)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function
    Public Sub DeleteGraphObj(ByVal oGraph As AlbeTix.IOTGraph)
        ' Terminate this graph and remove it from the collection
        '---------------------------------------------------------------------------------------------------------------
        Dim sError As String = String.Empty

        Try
            ' A graph not in mcolGraphs is ignored, so calling again with the same graph does
            ' nothing.
            If mcolGraphs.Contains(oGraph) Then
                ' Get rid of the reference
                mcolGraphs.Remove(oGraph)
                If TypeOf (oGraph) Is AlbeTix.IOTVBAScriptNotify Then
                    OTVBA2008.modGlobals.goIDE.RemoveVBAScriptNotification(CType(oGraph, AlbeTix.IOTVBAScriptNotify))
                End If

                ' Terminate the graph, which will clear each reference in the graph code to support circular references...        
                oGraph.Terminate()
                ' GraphDeleted runs only after Terminate, so it receives a graph that is already
                ' out of the collection and terminated.
                GraphDeleted(oGraph)
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

End Class
