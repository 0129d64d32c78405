' Turns mouse drags on the chart into pane resizing, price and date panning and zooming, and holds
' the helpers used on mouse-down to select, create, delete and move graphs and plots.
' ProcessMouseMovement measures each drag from mfMouseX/mfMouseY, which SaveMousePositions sets,
' and uses the mnMouseClick* fields to choose the action. It writes the mfAdjust* offsets and
' scales and the matPlotInfo height percents, which UpdateTemplateWithPaneHeights then copies into
' the template. Graph selection, creation and deletion share moActiveGraph and mlGraphScale, and
' the graph code sees mlGraphScale before it gets each MouseDown. PlotSpecificPattern only stores
' pattern fields, which PlotPlotObject reads when it draws a pattern plot.
Option Strict Off
Option Explicit On

Imports stdole
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Runtime.InteropServices
Imports OTUtility2008

Partial Public Class CChart
    Implements AlbeTix.INSChart, AlbeTix.IOTGraph, AlbeTix.IOTDataNotify, AlbeTix.IOTAnalyzeNotify, AlbeTix.IOTPicture, AlbeTix.IOTGraphManager, AlbeTix.IOTGraphNotify, System.IDisposable

    ''' <summary>
    ''' Returns True when a pane sizer is dragged. Otherwise it returns True only when a left-button
    ''' drag in the clicked area changed the offset or scale it controls. In power mode it exits at
    ''' once and returns the default False.
    ''' </summary>
    Private Function ProcessMouseMovement(ByVal nButton As AlbeTix.enuMouseButtons, ByVal fX As Single, ByVal fY As Single) As Boolean
        ' These snapshots are compared at the end to decide whether to raise ScaleAdjusted and
        ' whether to clear the auto-scale lock.
        Dim fOldAdjustDateOffset As Single
        Dim fOldAdjustDateScale As Single
        Dim fOldAdjustPriceOffset As Single
        Dim fOldAdjustPriceScale As Single

        Dim bCancelMouseDown As Boolean = False

        If goGlobals.Mode = AlbeTix.enuMode.enuModePower Then
            Exit Function
        End If

        ' Save the old values to know if anthing changed
        fOldAdjustDateOffset = mfAdjustDateOffset
        fOldAdjustDateScale = mfAdjustDateScale
        fOldAdjustPriceOffset = mfAdjustPriceOffset
        fOldAdjustPriceScale = mfAdjustPriceScale

        'It's one of the Pane sizers
        If mnMouseClickLeft <> enuChartArea.enuChartAreaZMin And mnMouseClickRight <> enuChartArea.enuChartAreaZMin Then
            ' The offset is measured from the right edge of scale entry 0 back to the pointer.
            ' With originX 100, width 800 and fX 700 the offset is 200 px. If fX is 100 the offset
            ' is 800, a ratio of 1.0, so it is clamped to 720. Returning here skips the
            ' date-offset limits below.
            mbSizingPanes = True
            mnUserPriceAreaPixelOffset = matScales(0).tDevScale.fOriginX + matScales(0).tDevScale.fWidth - fX
            If matScales(0).tDevScale.fWidth > 0 AndAlso (mnUserPriceAreaPixelOffset / matScales(0).tDevScale.fWidth > 0.9) Then
                mnUserPriceAreaPixelOffset = 0.9F * matScales(0).tDevScale.fWidth 'This makes sure the Price area exist.
            End If
            Return True


        ElseIf mnMouseClickBelow <> enuChartArea.enuChartAreaZMin And mnMouseClickAbove <> enuChartArea.enuChartAreaZMin Then
            ' The two panes on either side of the sizer keep their combined percent, and the
            ' pointer's distance from the lower pane's origin sets its share. With a sum of 0.5,
            ' heights of 200+200, originY 100 and fY 260, the share is 160*0.5/400 = 0.2 and the
            ' other pane gets 0.3.
            mbSizingPanes = True
            Dim fSumPercents As Single
            Dim fSumAreaHeights As Single

            fSumPercents = matPlotInfo(mnMouseClickBelow).fHeightPercent + matPlotInfo(mnMouseClickAbove).fHeightPercent
            fSumAreaHeights = matScales(mnMouseClickBelow).tDevScale.fHeight + matScales(mnMouseClickAbove).tDevScale.fHeight
            ' A combined height of zero would divide by zero, so the percents are left as they
            ' are, yet the function still returns True.
            If fSumAreaHeights <> 0 Then
                matPlotInfo(mnMouseClickBelow).fHeightPercent = ((fY - matScales(mnMouseClickBelow).tDevScale.fOriginY) * fSumPercents) / fSumAreaHeights
                ' Only one minimum from this ElseIf chain applies: 20 px for volume, 10 px for the
                ' pane below, or 10 px for the pane above. With mfTotalUsableHeight 500, 10 px is
                ' a percent of 0.02.
                If mnMouseClickBelow = enuChartArea.enuChartAreaVolume And (matPlotInfo(mnMouseClickBelow).fHeightPercent * mfTotalUsableHeight) < 20 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = 20 / mfTotalUsableHeight
                ElseIf (matPlotInfo(mnMouseClickBelow).fHeightPercent * mfTotalUsableHeight) < 10 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = 10 / mfTotalUsableHeight
                ElseIf ((fSumPercents - matPlotInfo(mnMouseClickBelow).fHeightPercent) * mfTotalUsableHeight) < 10 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = fSumPercents - (10 / mfTotalUsableHeight)
                End If
                matPlotInfo(mnMouseClickAbove).fHeightPercent = fSumPercents - matPlotInfo(mnMouseClickBelow).fHeightPercent
                ' False pushes the heights into the template without saving it.
                UpdateTemplateWithPaneHeights(False)
            End If
            Return True

        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaPrice Then
            If nButton = AlbeTix.enuMouseButtons.enuLeftButtonMask And goGlobals.Mode <> AlbeTix.enuMode.enuModeCreateSym Then
                ' The pixel delta is converted to price units by the ratio of user height to
                ' device height of scale entry 2. With a user height of 50, a device height of 500
                ' and a drag up of 10 px, the offset rises by 1.0.
                mfAdjustPriceOffset = mfAdjustPriceOffset + ((matScales(2).tUserScale.fHeight * (mfMouseY - fY)) / matScales(2).tDevScale.fHeight)
                bCancelMouseDown = Not (fOldAdjustPriceOffset = mfAdjustPriceOffset)
                ' In these two modes a drag in the price area only pans vertically.
                If goGlobals.Mode <> AlbeTix.enuMode.enuModePowerWizard And goGlobals.Mode <> AlbeTix.enuMode.enuModePowerEx Then
                    ' Shifts the offset by the visible bar count (records plus date scale, rounded
                    ' by CInt) times the horizontal share of scale entry 8's width. With 200 bars,
                    ' a width of 800 and a drag right of 40 px, the offset rises by 10.
                    mfAdjustDateOffset = mfAdjustDateOffset + (CInt(mlNumRec + mfAdjustDateScale) * (fX - mfMouseX)) / matScales(8).tDevScale.fWidth
                    bCancelMouseDown = bCancelMouseDown Or Not (fOldAdjustDateOffset = mfAdjustDateOffset)
                End If
            End If
        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaPriceScale Then
            If goGlobals.Mode <> AlbeTix.enuMode.enuModeCreateSym Then
                If nButton = AlbeTix.enuMouseButtons.enuLeftButtonMask Then
                    fOldAdjustPriceScale = mfAdjustPriceScale
                    ' A vertical drag across the full height of scale entry 2 changes the price
                    ' scale by 0.8. The floor of -0.5 limits zooming out.
                    mfAdjustPriceScale = mfAdjustPriceScale + ((0.8F * (mfMouseY - fY)) / matScales(2).tDevScale.fHeight)
                    If mfAdjustPriceScale < -0.5 Then
                        mfAdjustPriceScale = -0.5
                    End If
                    bCancelMouseDown = Not (fOldAdjustPriceScale = mfAdjustPriceScale)
                End If
            End If
        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaDates Then
            If goGlobals.Mode <> AlbeTix.enuMode.enuModeCreateSym Then
                If nButton = AlbeTix.enuMouseButtons.enuLeftButtonMask Then
                    fOldAdjustDateScale = mfAdjustDateScale
                    ' A drag across the full width of scale entry 8 changes the date scale by 500.
                    ' If the visible count would round to zero or less, the scale is reset so that
                    ' exactly one record stays visible.
                    mfAdjustDateScale = mfAdjustDateScale + ((500 * (fX - mfMouseX)) / matScales(8).tDevScale.fWidth)
                    If CInt(mlNumRec + mfAdjustDateScale) <= 0 Then
                        mfAdjustDateScale = 1 - mlNumRec
                    End If
                    bCancelMouseDown = Not (fOldAdjustDateScale = mfAdjustDateScale)
                End If
            End If
        End If

        Dim lAddDatesPast As Integer
        ' The limits below run for every non-sizer path. For daily data the floor is relative to
        ' the number of bars between now and mdRightDate, so (offset - lAddDatesPast) *
        ' compression stays at -2500 or above. With lAddDatesPast 0 and compression 5, the offset
        ' floor is -500.
        lAddDatesPast = moDP.TradePeriodPC.NumTradeBarsBetween(goGlobals.OT_Now(), mdRightDate)

        If mnPeriodicity = AlbeTix.enuPeriodicity.enuPeriodicityDaily And (mfAdjustDateOffset - lAddDatesPast) * mnCompression < -2500 Then
            mfAdjustDateOffset = lAddDatesPast - (2500 / mnCompression)
        End If


        If mnPeriodicity = AlbeTix.enuPeriodicity.enuPeriodicityWeekly And mfAdjustDateOffset < -1000 Then mfAdjustDateOffset = -1000

        ' The >= comparison applies the -200 floor to monthly and to every enum value after it.
        If mnPeriodicity >= AlbeTix.enuPeriodicity.enuPeriodicityMonthly And mfAdjustDateOffset < -200 Then
            mfAdjustDateOffset = -200
        End If

        ' ScaleAdjusted is raised only for date changes; a change limited to price does not raise
        ' it.
        If (fOldAdjustDateOffset <> mfAdjustDateOffset) Or (fOldAdjustDateScale <> mfAdjustDateScale) Then
            RaiseEvent ScaleAdjusted()
        End If


        'moved the lock auto scale check off the mouse down
        If fOldAdjustDateOffset <> mfAdjustDateOffset Or fOldAdjustDateScale <> mfAdjustDateScale Or fOldAdjustPriceOffset <> mfAdjustPriceOffset Or fOldAdjustPriceScale <> mfAdjustPriceScale Then
            ' Any manual change to either axis releases the auto-scale lock, so later redraws keep
            ' the user's adjustment.
            mbLockAutoScale = False
        End If

        ' Sizer drags return earlier; this value is True only when the area's left-drag actually
        ' moved a value.
        Return bCancelMouseDown And True

    End Function

    ''' <summary>
    ''' Gathers the height percents of matPlotInfo entries 17 through 32. An entry that is not
    ''' visible gets the default 1/(mnNumFullPlots+5); with 3 full plots that is 0.125. These are
    ''' sent with the percents of entries 1 and 3, except in create-symbol mode. The template is
    ''' saved only when bSave is set and the template reports itself dirty.
    ''' </summary>
    Private Sub UpdateTemplateWithPaneHeights(ByVal bSave As Boolean)
        Dim fPercent(15) As Single, nCnt As Integer

        For nCnt = 0 To 15
            If matPlotInfo(17 + nCnt).bVisible Then
                fPercent(nCnt) = matPlotInfo(17 + nCnt).fHeightPercent
            Else
                fPercent(nCnt) = 1.0F / (mnNumFullPlots + 5)
            End If
        Next nCnt

        If goGlobals.Mode <> AlbeTix.enuMode.enuModeCreateSym Then moTemplate.SetPaneHeights(matPlotInfo(1).fHeightPercent, matPlotInfo(3).fHeightPercent, 16, fPercent)
        If bSave And moTemplate.Dirty Then SaveTemplate(True)
    End Sub


    Private Sub ProcessMouseDownInSignalsArea(ByVal nButton As AlbeTix.enuMouseButtons, ByVal nShift As AlbeTix.enuKeyMasks)
    End Sub


    'Mouse Down Helper Functions
    Private Sub ResetFlagsMouseDown()
        ' Clears the press state. Drag state survives while mbAddNewGraphStart is set, so a
        ' press-and-drag that creates a new graph keeps going.
        mbMouseDown = False
        mbHasFocus = False
        mbSizingPanes = False

        'this handles the case of when we are adding a graph and the user
        '"presses and drags" on area
        If Not mbAddNewGraphStart Then
            'the mouse is not down
            mbMouseDragging = False
            mnChartAreaDragStart = enuChartArea.enuChartAreaZMin
        End If
    End Sub

    ''' <summary>
    ''' All three coordinate pairs start at the press point. ProcessMouseMovement measures its
    ''' deltas from mfMouseX/mfMouseY, and crosshairs later move away from this point unless held.
    ''' </summary>
    Private Sub SaveMousePositions(ByVal fX As Single, ByVal fY As Single)
        mfCrosshairsX = fX
        mfCrosshairsY = fY
        mfMouseX = fX
        mfMouseY = fY
        mfMouseDownX = fX
        mfMouseDownY = fY
    End Sub

    ''' <summary>
    ''' Clears the selection on every plot in mcolPlots, which HandleSelectPlot does not do itself.
    ''' </summary>
    Private Sub DeSelectPlots()
        Dim oSysPlot As AlbeTix.IOTSystemPlotEx
        For Each oSysPlot In mcolPlots
            oSysPlot.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Clears the selection on every graph in mcolGraphs.
    ''' </summary>
    Private Sub DeSelectGraphs()
        Dim oGraph As AlbeTix.IOTGraph
        For Each oGraph In mcolGraphs
            oGraph.Selected = False
        Next
    End Sub

    Private Function IsLeftMouseDown(ByVal nButton As AlbeTix.enuMouseButtons) As Boolean
        IsLeftMouseDown = (nButton = AlbeTix.enuMouseButtons.enuLeftButtonMask)
    End Function
    ''' <summary>
    ''' True only for the four window-control areas; any other area falls through to the default
    ''' False.
    ''' </summary>
    Private Function IsMouseClickSystemButtons(ByVal nChartArea As enuChartArea) As Boolean
        If nChartArea = enuChartArea.enuChartAreaControlsClose Or nChartArea = enuChartArea.enuChartAreaControlsMaximize Or nChartArea = enuChartArea.enuChartAreaControlsMinimize Or nChartArea = enuChartArea.enuChartAreaControlsRestore Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Converts the stored mouse position (mfMouseX/mfMouseY, not arguments) from the device scale
    ''' into the user units of the area's scale, honouring log scale. If the resulting TBO lies
    ''' outside the data's first-to-last range, the active graph is deactivated and graphs are
    ''' marked for redraw. It does nothing when there are no records.
    ''' </summary>
    Private Sub GetTBOPriceRecord(ByVal nChartArea As CChart.enuChartArea, ByRef tgScale As AlbeTix.tScale, ByRef fTBO As Single, ByRef fPrice As Single)
        If moDP.NumRec <= 0 Then Exit Sub
        OTUtility2008.CUtility.ScaleCoordinates(tgScale, False, matScales(nChartArea).tUserScale, mbLogScale, mfMouseX, mfMouseY, fTBO, fPrice)
        If (fTBO < moDP.TBO(0)) Or (fTBO > moDP.TBO(moDP.NumRec - 1)) Then
            GraphDeActivate()
            mbDirtyGraphs = True
        End If
    End Sub
    ''' <summary>
    ''' True as soon as one plot is selected; with none selected it returns the default False.
    ''' </summary>
    Private Function IsPlotSelected() As Boolean
        Dim oSysPlot As AlbeTix.IOTSystemPlotEx
        For Each oSysPlot In mcolPlots
            If oSysPlot.Selected Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Acts only in delete mode. If no graph is active, it first tries to select one under the
    ''' pointer. The active graph then gets the mouse-down; if it declines, selection is tried again
    ''' and that result is returned. The graph is deleted either way. It returns False when not in
    ''' delete mode, when no graph is found, or when the graph is not valid for this chart.
    ''' </summary>
    Private Function HandleDeleteGraph(ByVal nChartArea As enuChartArea, ByVal nButton As AlbeTix.enuMouseButtons, ByVal nShift As AlbeTix.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As AlbeTix.tScale) As Boolean
        Dim bBarePaintOrInUse As Boolean
        If IsDeleteGraph() Then
            bBarePaintOrInUse = False
            If moActiveGraph Is Nothing Then bBarePaintOrInUse = HandleSelectGraph(nChartArea, nButton, nShift, fX, fY, tgScale)
            If moActiveGraph Is Nothing Then
                Return False
            Else
                'delete the graph
                If Not (IsPCValidGraph(moActiveGraph)) Then Return False
                bBarePaintOrInUse = True
                ' The graph's pane goes into mlGraphScale before the graph sees the event, as in
                ' the other graph handlers.
                mlGraphScale = moActiveGraph.GraphScale
                If Not moActiveGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) Then
                    bBarePaintOrInUse = HandleSelectGraph(nChartArea, nButton, nShift, fX, fY, tgScale)
                End If
                DeleteGraph()
                Return bBarePaintOrInUse
            End If
        End If
    End Function

    Private Function IsGraphSelectableInArea(ByVal nChartArea As CChart.enuChartArea) As Boolean
        ' The Full01 To Full16 range relies on those enum members being contiguous.
        Select Case nChartArea
            Case CChart.enuChartArea.enuChartAreaPrice,
                 CChart.enuChartArea.enuChartAreaVolume, CChart.enuChartArea.enuChartAreaFull01 To CChart.enuChartArea.enuChartAreaFull16
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Deactivates any active graph and counts that as a selection, so it can return True even when
    ''' no new graph is hit. Label graphs are skipped. The first valid graph whose MouseDown accepts
    ''' the point becomes active and ends the search. Exceptions that pass the native filter are
    ''' logged, and the default False is returned.
    ''' </summary>
    Private Function HandleSelectGraph(ByVal nChartArea As enuChartArea, ByVal nButton As AlbeTix.enuMouseButtons, ByVal nShift As AlbeTix.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As AlbeTix.tScale) As Boolean
        Dim bGraphSelected As Boolean

        Dim sErrorDetails As String = String.Empty

        Try

            'don't allow graph selection on scales
            If nChartArea = OTUtility2008.modUtility.TIIf(mbScaleAtLeft, 52, 2) Then
                Return False
            End If


            'if we have an active graph then deactivate it
            If Not moActiveGraph Is Nothing Then GraphDeActivate() : bGraphSelected = True
            'Look for any graphs in the area that can be "selected"
            Dim oGraph As AlbeTix.IOTGraph
            For Each oGraph In mcolGraphs
                If oGraph.Type = AlbeTix.enuGraphType.enuGraphTypeLabel Then

                ElseIf IsPCValidGraph(oGraph) Then
                    mlGraphScale = oGraph.GraphScale
                    If IsGraphSelectableInArea(nChartArea) Then
                        If oGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) Then
                            GraphActivate(oGraph)
                            bGraphSelected = True
                            Exit For
                        End If
                    End If
                End If
            Next

            Return bGraphSelected
        Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDetails))
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDetails, True)
        End Try

    End Function
    ''' <summary>
    ''' Handles a graph that is active but not yet in mcolGraphs, meaning one being created. It
    ''' needs a left press and a graph valid for this chart, and full panes that already hold
    ''' several plots refuse it.
    ''' </summary>
    Private Function HandleNewGraph(ByVal nChartArea As enuChartArea, ByVal nButton As AlbeTix.enuMouseButtons, ByVal nShift As AlbeTix.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As AlbeTix.tScale) As Boolean
        Dim bGraphCreated As Boolean = False
        If moActiveGraph Is Nothing Then Return False
        'valid graph to add to chart?
        If Not (IsPCValidGraph(moActiveGraph)) Then Return False
        If Not IsLeftMouseDown(nButton) Then Return False
        If mcolGraphs.Contains(moActiveGraph) Then Return False '...then we're adding a new one..
        If nChartArea >= enuChartArea.enuChartAreaFull01 And nChartArea <= enuChartArea.enuChartAreaFull16 Then
            If IsMultiPlotsInChartArea(nChartArea) Then Return False
        End If


        If nChartArea = enuChartArea.enuChartAreaPrice Or nChartArea = enuChartArea.enuChartAreaVolume Or (nChartArea >= enuChartArea.enuChartAreaFull01 And nChartArea <= enuChartArea.enuChartAreaFull16) Then
            ' The graph is bound to the pane it is drawn in. Outside price, volume or full panes
            ' the pending graph is terminated, and True is returned so the caller treats the press
            ' as used.
            moActiveGraph.GraphScale = nChartArea
        Else
            'Terminate the graph
            moActiveGraph.Terminate()
            GraphDeActivate()
            Debug.Assert(False)
            Return True
        End If
        mlGraphScale = moActiveGraph.GraphScale
        ' Everything after Then runs only when the graph accepts the press. Setting
        ' mbAddNewGraphStart keeps ResetFlagsMouseDown from clearing the drag state.
        If moActiveGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) Then bGraphCreated = True : mnChartAreaDragStart = nChartArea : mbAddNewGraphStart = True
        Return bGraphCreated

    End Function
    ''' <summary>
    ''' Selects the first non-pattern plot in this area whose MouseHandled accepts the point. Other
    ''' plots keep their selection state, and the same exception filter and logging as graph
    ''' selection apply.
    ''' </summary>
    Private Function HandleSelectPlot(ByVal nChartArea As enuChartArea, ByVal nButton As AlbeTix.enuMouseButtons, ByVal nShift As AlbeTix.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As AlbeTix.tScale) As Boolean

        Dim sErrorDetails As String = String.Empty

        Try

            Dim bGraphSelected As Boolean
            'Don't allow plot selection on scales
            If nChartArea = OTUtility2008.modUtility.TIIf(mbScaleAtLeft, 52, 2) Then
                Return False
            End If

            Dim oSystemPlot As AlbeTix.IOTSystemPlotEx
            For Each oSystemPlot In mcolPlots
                If (oSystemPlot.PlotType <> AlbeTix.enuPlotType.enuPlotTypePattern) Then
                    If oSystemPlot.PlotArea = nChartArea Then
                        If oSystemPlot.MouseHandled(fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) Then
                            oSystemPlot.Selected = True
                            bGraphSelected = True
                            Exit For
                        End If
                    End If
                End If
            Next

            Return bGraphSelected
        Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDetails))
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDetails, True)
        End Try
    End Function

    ''' <summary>
    ''' The True argument to WithinArea is passed the same way in IsInPriceScaleArea.
    ''' </summary>
    Private Function IsInDatesArea(ByVal fX As Single, ByVal fY As Single) As Boolean
        If WithinArea(enuChartArea.enuChartAreaDates, fX, fY, True) Then
            IsInDatesArea = True
        Else
            IsInDatesArea = False
        End If
    End Function

    Private Function IsInPriceScaleArea(ByVal fX As Single, ByVal fY As Single) As Boolean
        If WithinArea(enuChartArea.enuChartAreaPriceScale, fX, fY, True) Then
            IsInPriceScaleArea = True
        Else
            IsInPriceScaleArea = False
        End If
    End Function

    Private Sub ProcessCrossHairsMouseMove(ByVal fX As Single, ByVal fY As Single)
        ' In the Hold state the crosshairs stay where they are while the pointer moves.
        If mnCrosshairsState <> enuCrosshairsStates.enuCrosshairsHold Then
            mfCrosshairsX = fX
            mfCrosshairsY = fY
        End If
        If mbCrosshairs Then
            ' In lab mode crosshairs are shown only over the price or volume panes. Otherwise the
            ' data-values window is repositioned, and the picture is refreshed only when its
            ' position changes.
            If goGlobals.LabModeBegin Then
                If WithinArea(enuChartArea.enuChartAreaPrice, fX, fY, False) Or WithinArea(enuChartArea.enuChartAreaVolume, fX, fY, False) Then
                    moPicture.SetCrossHairs(True, mfCrosshairsX)
                Else
                    moPicture.SetCrossHairs(False, mfCrosshairsX)
                End If
            Else
                Dim nOldDataValuesWinPos As enuDataValuesWinPos
                nOldDataValuesWinPos = mnUseDataValuesWinPos
                SetDataValuesWinPosition(fX, fY)

                If nOldDataValuesWinPos <> mnUseDataValuesWinPos Then
                    moPicture.Refresh()
                End If

                'we need to know if we are in the price scale

                If IsInPriceScaleArea(mfCrosshairsX, mfCrosshairsY) Then
                    moPicture.SetCrossHairs(False, mfCrosshairsX)
                Else
                    moPicture.SetCrossHairs(True, mfCrosshairsX)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' While the button is down, the area where the press began is used, so a drag that leaves that
    ''' pane keeps the original pane's device scale. Otherwise the area is found by hit-testing.
    ''' ValidateCoordinates sees the position before the scale is read.
    ''' </summary>
    Private Function GetScaleUnderMousePointer(ByVal fX As Single, ByVal fY As Single) As AlbeTix.tScale
        Dim eChartArea As enuChartArea
        Dim tgScale As AlbeTix.tScale

        If mbMouseDown Then
            ValidateCoordinates(mnMouseClickArea, fX, fY)   'pass in current mouse position before mouse down flag is reset
            tgScale = matScales(mnMouseClickArea).tDevScale
        Else
            eChartArea = AreaFromPoint(fX, fY)
            ValidateCoordinates(eChartArea, fX, fY)   'pass in current mouse position before mouse down flag is reset
            tgScale = matScales(eChartArea).tDevScale
        End If
        GetScaleUnderMousePointer = tgScale
    End Function

    ''' <summary>
    ''' Moves a plot to another pane and rebuilds it there. It exits if the plot is already there,
    ''' if it is an account, feedback or pattern plot, or if the target is not price, volume or a
    ''' full pane. A pane holding a graph must be approved by ProcessAddPlotWhenGraphExists.
    ''' </summary>
    Private Sub MovePlot(ByVal oSystemPlot As AlbeTix.IOTSystemPlotEx, ByVal nChartArea As enuChartArea)
        Dim bSaveSelect As Boolean
        If oSystemPlot.PlotArea = nChartArea Then Exit Sub
        If oSystemPlot.PlotType = AlbeTix.enuPlotType.enuPlotTypeAccount Then Exit Sub
        If oSystemPlot.PlotType = AlbeTix.enuPlotType.enuPlotTypeFeedback Then Exit Sub
        If oSystemPlot.PlotType = AlbeTix.enuPlotType.enuPlotTypePattern Then Exit Sub

        ' In VB And binds tighter than Or, so this reads as (Full01..Full16) Or Price Or Volume.
        If Not (nChartArea >= enuChartArea.enuChartAreaFull01 And nChartArea <= enuChartArea.enuChartAreaFull16 Or nChartArea = enuChartArea.enuChartAreaPrice Or nChartArea = enuChartArea.enuChartAreaVolume) Then Exit Sub
        If IsGraphInChartArea(nChartArea) Then
            If Not ProcessAddPlotWhenGraphExists(nChartArea) Then Exit Sub
        End If

        bSaveSelect = oSystemPlot.Selected
        oSystemPlot.Terminate(True)
        ' Releases the old area while PlotArea still holds it; the reassignment below would lose
        ' it.
        IOTPicture_ReleasePlotArea(oSystemPlot.PlotArea)

        If (nChartArea >= enuChartArea.enuChartAreaFull01 And nChartArea <= enuChartArea.enuChartAreaFull16) Then
            ' Only full panes track a plot count; price and volume do not.
            matPlotInfo(nChartArea).nNumPlots = matPlotInfo(nChartArea).nNumPlots + 1
        End If
        oSystemPlot.PlotArea = nChartArea

        SetDirty("ToggleChartArea")
        PlotPlotObject(oSystemPlot)
        ' Replotting may reset selection, so the saved state is put back afterwards.
        oSystemPlot.Selected = bSaveSelect

        ' Pane order, sizes, plot list and heights are refreshed in that order. True here saves
        ' the template if it became dirty.
        PanesResort()
        FixFullPlotSize(mfTotalUsableHeight)
        SavePlotsToTemplate()
        UpdateTemplateWithPaneHeights(True)
    End Sub

    ''' <summary>
    ''' Only stores the values. A later pattern plot in PlotPlotObject uses them when msPatternKey
    ''' is not empty.
    ''' </summary>
    Public Sub PlotSpecificPattern(ByVal dPatterStartDate As Date, ByVal dPatternBreakDate As Date, ByVal sPatterName As String, ByVal sPatternKey As String)
        Dim sErrorDetails As String = String.Empty

        Try
            mdPatterStartDate = dPatterStartDate
            mdPatternBreakDate = dPatternBreakDate

            msPatterName = sPatterName
            msPatternKey = sPatternKey
        Catch ex As Exception When (AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDetails))
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one plot according to its type and does nothing when there is no data. When an
    ''' analyzer exists, the best strategy's signals are fetched once and passed to the indicator,
    ''' strategy and account branches. Custom and transaction types draw nothing.
    ''' </summary>
    Private Sub PlotPlotObject(ByVal oSystemPlot As AlbeTix.IOTSystemPlotEx)
        Dim oMultiPlot As AlbeTix.INSPlottable
        Dim oBestSignals As AlbeTix.INSVotingSignals
        Dim oSymbol As AlbeTix.INSSymbol
        Dim oDP As AlbeTix.IOTDP
        Dim sTempSubProgId As String
        Dim oStrategyInst As AlbeTix.INSStrategyBlock


        Try
            'Don't plot if no data.
            If (moDP Is Nothing) Then
                Exit Sub
            Else
                If moDP.NumRec = 0 Then Exit Sub
            End If

            If moAnalyze Is Nothing Then
                'Don't Set The Signals ... If We Dont Want To Plot Them....
            Else
                oBestSignals = moAnalyze.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)
            End If
            Select Case oSystemPlot.PlotType
                Case AlbeTix.enuPlotType.enuPlotTypeCustom 'not applicable
                Case AlbeTix.enuPlotType.enuPlotTypeIndicator
                    Dim oIndicator As AlbeTix.INSIndicator
                    oIndicator = oSystemPlot.GetChild
                    oIndicator.Plot(moDP, New OTIndi2008.CIndicatorLib, oSystemPlot, oBestSignals)
                Case AlbeTix.enuPlotType.enuPlotTypeTransaction
                Case AlbeTix.enuPlotType.enuPlotTypeSystem
                    Dim oSystem As AlbeTix.IOTSystem
                    Dim oSignals As AlbeTix.IOTSignalsEx
                    oSystem = oSystemPlot.GetChild
                    oSignals = New OTUtility2008.CSignals()
                    ' The system fills a fresh signals object while building its plot, and those
                    ' signals are then drawn on the price pane.
                    oSystem.CreatePlot(moDP, oSignals, New OTIndi2008.CIndicatorLib, oSystemPlot)
                    oSystemPlot.PlotPriceSignals(oSignals)
                Case AlbeTix.enuPlotType.enuPlotTypeStrategy
                    If Not moAnalyze Is Nothing Then
                        oMultiPlot = oSystemPlot.GetChild
                        oSymbol = New OTProcess2008.CSymbol
                        oSymbol.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType)
                        oStrategyInst = goVote.GetStrategyByUniqueId(OTToolbars2008.modMain.goToolBars.TB.StrategiesStrategy)
                        ' The plot name must hold at least two "__" separators, and the third part
                        ' is taken as the sub-progid passed to the strategy.
                        sTempSubProgId = Split(oMultiPlot.Name, "__", , CompareMethod.Binary)(2)
                        oStrategyInst.Plot(sTempSubProgId, oMultiPlot.Name, moDP, mnPeriodicity, mnCompression, 0, moDP.NumRec, oSymbol, oBestSignals, oSystemPlot, Nothing)
                    End If
                Case AlbeTix.enuPlotType.enuPlotTypePattern
                    ' A non-empty pattern key plots the one pattern stored by PlotSpecificPattern
                    ' under goWorld's name. Otherwise patterns are plotted over the whole data
                    ' range under goProfile's name.
                    If Len(msPatternKey) > 0 Then
                        goPatternMgr.PlotPatterns(goWorld.Name, moDP, New OTIndi2008.CIndicatorLib, oSystemPlot, moTemplate.PatternPowerToolbar, mdPatterStartDate, mdPatternBreakDate, msPatterName, msPatternKey)

                    ElseIf goGlobals.LabModeBegin Then
                        If goGlobals.LabShowPatterns Then
                            ' Copy is given the index one past the record found for OT_Now, and
                            ' patterns are plotted only if the copy holds records, across its
                            ' first to last date.
                            oDP = moDP.Copy(moDP.FindRecordByDate(goGlobals.OT_Now) + 1)
                            If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                                goPatternMgr.PlotPatterns(goProfile.Name, oDP, New OTIndi2008.CIndicatorLib, oSystemPlot, moTemplate.PatternPowerToolbar, oDP.Date(0), oDP.Date(oDP.NumRec - 1), "", "")
                            End If
                        End If
                    Else
                        goPatternMgr.PlotPatterns(goProfile.Name, moDP, New OTIndi2008.CIndicatorLib, oSystemPlot, moTemplate.PatternPowerToolbar, moDP.Date(0), moDP.Date(moDP.NumRec - 1), "", "")
                    End If
                Case AlbeTix.enuPlotType.enuPlotTypeAccount
                    If Not oBestSignals Is Nothing Then
                        oSymbol = New OTProcess2008.CSymbol
                        oSymbol.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType)
                        CType(goVote, AlbeTix.INSStrategyBlock).Plot(goVote.BestStrategy, "Stops", moDP, mnPeriodicity, mnCompression, 0, moDP.NumRec, oSymbol, oBestSignals, oSystemPlot, moTemplate.GetDisplaySettings)
                    End If
                Case AlbeTix.enuPlotType.enuPlotTypeFeedback
                    goBrokerManager.DrawIntoBuffers(moDP, oSystemPlot, msChartID)
            End Select

            ' A symbol exists only after the strategy or account branch ran.
            If Not oSymbol Is Nothing Then
                oSymbol.Dispose()
            End If

        Catch ex As Exception
            ' The plot's name and progid are logged before the exception goes on to the caller.
            AlbeTix.modOTError.Log("PlotPlotObject: " & oSystemPlot.Name & "; " & oSystemPlot.ProgID)
            Throw ex
        End Try

    End Sub

    'Tracks Subprogids for drilldown in plotter.
    Private Function GetNextSubProgID(ByVal sProgID As String, ByVal bInitialize As Boolean) As Integer
        ' lastSP keeps its value between calls, which lets the function walk through the matching
        ' sub-progids one call at a time. Template plots whose ProgID matches case-insensitively
        ' are collected in order. bInitialize restarts at index 0, and each other call advances
        ' one step. With three matches, the calls init, next, next, next return the first, second
        ' and third SubProgId and then -1.
        Static lastSP As Integer
        Dim listOfSP As CPlotTemplateCollectionCore
        Dim collectionOfSubprogids As AlbeTix.INSCollection
        Dim nTempCounter As Integer

        'No Progid?
        If Len(sProgID) <> -1 Then



            'Create a temp collection
            listOfSP = New CPlotTemplateCollectionCore
            'Get the list of plots from the template
            moTemplate.GetPlots(listOfSP)
            'Make a temp collection
            collectionOfSubprogids = New OTUtility2008.CNSCollection
            'Add the Sub-Progids to the temp collection.
            nTempCounter = 0
            ' Matches are numbered 0, 1, 2 in template order, and those numbers are the positions
            ' that lastSP indexes.
            For i As Integer = 0 To listOfSP.Count - 1
                If StrComp(sProgID, listOfSP.Item(i).ProgID, CompareMethod.Text) = 0 Then
                    collectionOfSubprogids.Add(nTempCounter, listOfSP.Item(i).SubProgId)
                    nTempCounter = nTempCounter + 1
                End If

            Next

            'Clicked new symbol, lastSP needs to be initialized.
            If bInitialize Then
                lastSP = 0
            Else
                lastSP = lastSP + 1
            End If
            'If another Sub-Progid
            If lastSP < collectionOfSubprogids.Count AndAlso lastSP >= 0 Then
                GetNextSubProgID = collectionOfSubprogids.Item(lastSP)
            Else
                GetNextSubProgID = -1
            End If

            'Take out the gumbage
            If listOfSP IsNot Nothing Then listOfSP.Dispose()
            listOfSP = Nothing
            If collectionOfSubprogids IsNot Nothing Then collectionOfSubprogids.Clear()
            collectionOfSubprogids = Nothing
        End If
    End Function

End Class
