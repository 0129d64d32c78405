Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The chart as a window: what its mouse, keys, right-click menu and the data and analysis notifications do (the
''' INSChart, IOTGraph, IOTGraphManager, IOTDataNotify and IOTAnalyzeNotify members in CChart.Interfaces.vb hand on to these).
''' </summary>
Partial Public Class CChart

    ''' <summary>Who else hears the chart's right clicks (INSChart.SetMenuEvent).</summary>
    Private moMenuEvent As INSChartMenuEvents

    ''' <summary>A new chart has the default font until its template gives it one (ApplyTemplate compares the two).</summary>
    Public Sub New()
        MyBase.New()
        moFont = New stdole.StdFont
    End Sub

    ''' <summary>The chart's data in another periodicity (its own when it has no data server object).</summary>
    Private Function ChartDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
        If Not moRTData Is Nothing Then Return moRTData.DPObject(nPeriodicity, nCompression)
        Return moDP
    End Function

    ''' <summary>The chart draws its data in another periodicity.</summary>
    Private Sub SetPeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        If nPeriodicity = mnPeriodicity AndAlso nCompression = mnCompression Then Exit Sub
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        If Not moRTData Is Nothing Then
            moDP = CType(moRTData.DPObject(nPeriodicity, nCompression), COTDPBase)
            Call UpdatePlots(False, True, True)
        End If
        Call RefreshChart("PeriodicityCompression")
    End Sub

    ''' <summary>New signals or votes of the chart's symbol: the plots that draw them are drawn again.</summary>
    Private Sub AnalysisChanged(ByVal oAnalysis As IAnalyze, ByVal bSignals As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        If nPeriodicity <> mnPeriodicity OrElse nCompression <> mnCompression Then Exit Sub
        If TypeOf oAnalysis Is OTProcess2008.CAnalyze Then moAnalyze = DirectCast(oAnalysis, OTProcess2008.CAnalyze)
        If bSignals Then
            Call UpdatePlots(False, False, True)
            Call UpdateRightClickedItemPlots()
        End If
        Call RefreshChart("AnalysisChanged")
    End Sub

    ''' <summary>New bars or ticks of the chart's symbol: the chart takes its data again and draws.</summary>
    Private Sub DataChanged(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bReplot As Boolean)
        If nPeriodicity <> mnPeriodicity OrElse nCompression <> mnCompression Then Exit Sub
        If Not moRTData Is Nothing Then moDP = CType(moRTData.DPObject(mnPeriodicity, mnCompression), COTDPBase)
        If bReplot Then Call UpdatePlots(False, True, False)
        Call RefreshChart("DataChanged")
    End Sub

    Private Sub RefreshChart(ByVal sReason As String)
        Call SetDirty(sReason)
        If Not moPicture Is Nothing Then moPicture.Refresh()
    End Sub

#Region "Mouse and keys"

    ''' <summary>
    ''' A press on the chart: its window buttons, the right-click menu (for what is under the mouse), the delete tool,
    ''' a new drawing, a pane border to size, or the drawing or plot under the mouse to select; the middle button
    ''' switches the crosshair.
    ''' </summary>
    Private Function ChartMouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim tgScale As tScale
        Dim bHandled As Boolean

        Call ResetFlagsMouseDown()
        Call SaveMousePositions(fX, fY)
        mnMouseClickArea = AreaFromPoint(fX, fY)
        tgScale = GetScaleUnderMousePointer(fX, fY)

        Select Case mnMouseClickArea
            Case enuChartArea.enuChartAreaControlsClose
                RaiseEvent CloseChart()
                Return True
            Case enuChartArea.enuChartAreaControlsMaximize
                RaiseEvent WindowStateChange(System.Windows.Forms.FormWindowState.Maximized)
                Return True
            Case enuChartArea.enuChartAreaControlsMinimize
                RaiseEvent WindowStateChange(System.Windows.Forms.FormWindowState.Minimized)
                Return True
            Case enuChartArea.enuChartAreaControlsRestore
                RaiseEvent WindowStateChange(System.Windows.Forms.FormWindowState.Normal)
                Return True
        End Select

        If (nButton And enuMouseButtons.enuMiddleButton) <> 0 Then
            mnCrosshairsState = If(mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff, enuCrosshairsStates.enuCrosshairsOn, _
                                If(mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOn AndAlso mbEnable3StatesCrosshairs, enuCrosshairsStates.enuCrosshairsHold, enuCrosshairsStates.enuCrosshairsOff))
            mbCrosshairs = (mnCrosshairsState <> enuCrosshairsStates.enuCrosshairsOff)
            If Not moPicture Is Nothing Then moPicture.SetCrossHairs(mbCrosshairs, CInt(fX))
            Return True
        End If

        If (nButton And enuMouseButtons.enuRightButton) <> 0 Then
            If IsGraphSelectableInArea(mnMouseClickArea) Then
                Call DeSelectPlots()
                If Not HandleSelectGraph(mnMouseClickArea, enuMouseButtons.enuLeftButton, nShift, fX, fY, tgScale) Then Call HandleSelectPlot(mnMouseClickArea, enuMouseButtons.enuLeftButton, nShift, fX, fY, tgScale)
            End If
            Call RefreshChart("RightClick")
            RaiseEvent RightClick(INSChartMenuEvents.enuChartRightClick.enuChartRightClickMain, fX, fY)
            If Not moMenuEvent Is Nothing Then moMenuEvent.RightClick(INSChartMenuEvents.enuChartRightClick.enuChartRightClickMain, fX, fY)
            Return True
        End If

        mbMouseDown = True
        ' A press with a drawing tool chosen and no drawing begun: the chart control makes the tool's drawing (LeftClick),
        ' which this press then starts.
        If IsLeftMouseDown(nButton) AndAlso Not IsDeleteGraph() AndAlso IsDrawingMode(mnGraphMode) AndAlso (moActiveGraph Is Nothing OrElse mcolGraphs.Contains(moActiveGraph)) Then RaiseEvent LeftClick()
        If IsDeleteGraph() Then
            bHandled = HandleDeleteGraph(mnMouseClickArea, nButton, nShift, fX, fY, tgScale)
        ElseIf HandleNewGraph(mnMouseClickArea, nButton, nShift, fX, fY, tgScale) Then
            bHandled = True
        ElseIf DeterminePanesToSize(False, mnMouseClickArea, fX, fY) Or DetermineMarginToSize(False, mnMouseClickArea, fX, fY) Then
            bHandled = True
        Else
            Call DeSelectPlots()
            bHandled = HandleSelectGraph(mnMouseClickArea, nButton, nShift, fX, fY, tgScale)
            If Not bHandled Then bHandled = HandleSelectPlot(mnMouseClickArea, nButton, nShift, fX, fY, tgScale)
        End If
        Call RefreshChart("MouseDown")
        Return bHandled
    End Function

    ''' <summary>
    ''' A move: with the button down it draws the new drawing, drags the selected one, sizes a pane or scrolls and
    ''' zooms the chart; without, it moves the crosshair.
    ''' </summary>
    Private Function ChartMouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim tgScale As tScale
        Dim bHandled As Boolean

        If Not mbMouseDown Then
            Call ProcessCrossHairsMouseMove(fX, fY)
            Return False
        End If
        tgScale = GetScaleUnderMousePointer(fX, fY)
        If Not moActiveGraph Is Nothing Then
            bHandled = moActiveGraph.MouseMove(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)
        End If
        If Not bHandled AndAlso IsPlotSelected() Then
            ' A selected plot is dragged to the pane it is let go over (ChartMouseUp).
            bHandled = True
        ElseIf Not bHandled AndAlso Not moDP Is Nothing Then
            bHandled = ProcessMouseMovement(nButton, fX, fY)
            mfMouseX = fX
            mfMouseY = fY
        End If
        mbMouseDragging = mbMouseDragging Or bHandled
        If bHandled Then Call RefreshChart("MouseMove")
        Return bHandled
    End Function

    ''' <summary>
    ''' The button let go: a new drawing is finished and kept, a dragged drawing is changed, a dragged plot moves to the
    ''' pane under the mouse, sized panes are kept in the template.
    ''' </summary>
    Private Function ChartMouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim tgScale As tScale
        Dim bHandled As Boolean
        Dim oGraph As IOTGraph
        Dim oPlot As IOTSystemPlotEx

        If Not mbMouseDown Then Return False
        tgScale = GetScaleUnderMousePointer(fX, fY)
        oGraph = moActiveGraph
        If Not oGraph Is Nothing AndAlso Not IsDeleteGraph() Then
            bHandled = oGraph.MouseUp(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)
            If mbAddNewGraphStart Then
                mbAddNewGraphStart = False
                If Not mcolGraphs.Contains(oGraph) Then mcolGraphs.Add(oGraph)
                Call GraphAdded(oGraph)
                RaiseEvent NewGraphAdded()
            End If
        End If
        If mbSizingPanes Then
            Call UpdateTemplateWithPaneHeights(True)
            RaiseEvent ScaleWidthChanged()
            bHandled = True
        ElseIf Not bHandled AndAlso mbMouseDragging Then
            oPlot = SelectedPlot
            If Not oPlot Is Nothing Then Call MovePlot(oPlot, AreaFromPoint(fX, fY))
        End If
        mbAddNewGraphStart = False
        Call ResetFlagsMouseDown()
        mbMouseDragging = False
        Call RefreshChart("MouseUp")
        Return bHandled
    End Function

    ''' <summary>The graph modes of the drawing tools (not the pointer, zoom, delete or the chart's own daily mode).</summary>
    Private Shared Function IsDrawingMode(ByVal nMode As enuPCDGraphMode) As Boolean
        Select Case nMode
            Case enuPCDGraphMode.enuPointerMode, enuPCDGraphMode.enuTrendlineDelete, enuPCDGraphMode.enuZoomInMode, enuPCDGraphMode.enuPCDModeDaily
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>A double click edits the drawing or plot under the mouse.</summary>
    Private Function ChartDoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean
        If Not moActiveGraph Is Nothing Then
            Call EditActiveGraph()
            Return True
        End If
        If Not SelectedPlot Is Nothing Then
            Call EditPlot(SelectedPlot, True)
            Return True
        End If
        Return False
    End Function

    ''' <summary>The drawing (else the plot) under the point is deleted.</summary>
    Private Function DeleteGraphAt(ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim nArea As enuChartArea = AreaFromPoint(fX, fY)
        Dim tgScale As tScale = matScales(nArea).tDevScale
        Call SaveMousePositions(fX, fY)
        Call DeSelectPlots()
        If Not HandleSelectGraph(nArea, enuMouseButtons.enuLeftButton, 0, fX, fY, tgScale) AndAlso Not HandleSelectPlot(nArea, enuMouseButtons.enuLeftButton, 0, fX, fY, tgScale) Then Return False
        Return DeleteGraphInternal(True)
    End Function

    ''' <summary>Delete deletes the selected drawing or plot, Escape lets it go, the arrows scroll (left, right) and zoom (up, down).</summary>
    Private Function ChartKeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        Select Case CType(nKeyCode, System.Windows.Forms.Keys)
            Case System.Windows.Forms.Keys.Delete
                If moActiveGraph Is Nothing AndAlso Not IsPlotSelected() Then Return False
                Call DeleteGraphInternal(True)
            Case System.Windows.Forms.Keys.Escape
                Call GraphDeActivate()
                Call DeSelectPlots()
                mnGraphMode = enuPCDGraphMode.enuPointerMode
            Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Right
                Return ChartMouseScroll(nKeyCode = System.Windows.Forms.Keys.Right)
            Case System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Down
                mfAdjustDateScale = System.Math.Max(mfAdjustDateScale + If(nKeyCode = System.Windows.Forms.Keys.Down, 1, -1) * System.Math.Max(1, mlNumRec \ 10), 1 - mlNumRec)
                RaiseEvent ScaleAdjusted()
            Case Else
                Return False
        End Select
        Call RefreshChart("KeyDown")
        Return True
    End Function

    ''' <summary>The chart scrolls a tenth of its bars later (up) or earlier.</summary>
    Private Function ChartMouseScroll(ByVal bScrollUp As Boolean) As Boolean
        mfAdjustDateOffset = mfAdjustDateOffset + If(bScrollUp, -1, 1) * System.Math.Max(1, mlNumRec \ 10)
        RaiseEvent ScaleAdjusted()
        Call RefreshChart("MouseScroll")
        Return True
    End Function

#End Region

End Class
