' Keeps the chart's plots and user-drawn graphical objects in step with the chart template, the
' loaded data and the shared stores for graphical objects, alerts and fulcrums. ApplyTemplate
' rebuilds plots and pane heights from moTemplate. LoadGraphs reads the stored blob for the
' current symbol, recreates each object, drops empty or outdated ones and fills mcolGraphs, while
' GetGOsBBlob packs persistent objects back into one blob. GraphAdded, GraphChanged and
' GraphDeleted route each edit: alert-capable lines go through the alert manager, fulcrums through
' the trade plan's fulcrum manager, and the object is then added, changed or deleted in the store
' under moRTData's symbol keys. The alert or fulcrum ID lives in the graph's tag, which is set to
' -1 once that link is removed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

' This class represents a chart on the screen and manages the user interface that the user is interacting with while in the zone.

Partial Public Class CChart
    Implements AlbeTix.INSChart
    Implements AlbeTix.IOTGraph
    Implements AlbeTix.IOTDataNotify
    Implements AlbeTix.IOTAnalyzeNotify
    Implements AlbeTix.IOTPicture
    Implements AlbeTix.IOTGraphManager
    Implements AlbeTix.IOTGraphNotify
    Implements IDisposable
    Public Event DataReload()
    Public Event NewGraphAdded()
    Public Event ApplyNewAnalyzeTemplate(ByVal nIndex As Short)
    Public Event ApplyNewDataTemplate(ByVal nIndex As Short)
    Public Event ScaleWidthChanged()
    Public Event ScaleAdjusted()
    Public Event DPReloading()

    Private WithEvents moPreview As CContractPreview
    Private WithEvents moAdj As CScaleAdjust
    Private WithEvents moAnalyzeTemplate As CChartAnalyzeTemplate
    Private WithEvents moTemplate As CChartTemplate
    Private WithEvents moChartCrosshair As CChartCrosshair
    Private WithEvents moSignals As COTSignals

    Private mbNewSignalAdded As Boolean
    Private mbSuppressSignalRenderOnGraphChange As Boolean
    Private mbSuppressSignalPlot As Boolean
    Private mbSuppressPlotUpdate As Boolean
    Private mbSuppressGraphRenders As Boolean
    Private mnLastActiveZone As AlbeTix.enuPCDChartZone
    Private mcolGrids As Collection
    Private mcolSpecialX As Collection
    Private moPicture As AlbeTix.IOTPicture
    ''' <summary>
    ''' ApplyTemplate compares this with the template's date-scale pixel offset, and a difference
    ''' counts as a change only in chart mode.
    ''' </summary>
    Private mnAdjustDateOffsetPixels As Integer
    Private mbGraphsLoaded As Boolean
    ''' <summary>
    ''' Set when LoadGraphs creates a text box and cleared once a text box is kept. While it is set,
    ''' an empty or outdated text box is left out of the chart but is not deleted from the store.
    ''' </summary>
    Private mbTextLabelingStart As Boolean
    Private mbPicLocked As Boolean 'Used to determine if the picturebbox is being resized by the user, overall app, or self.  User=True, all other situations = False.
    Private mbLastScaleResizeByUser As Boolean

    ''' <summary>
    ''' Rebuilds only the parts selected by the bits in nUpdateFlags, resets pane heights,
    ''' optionally repaints, and raises the scale events when the font or date offset changed. It
    ''' does nothing when no template is attached.
    ''' </summary>
    Public Sub ApplyTemplate(ByVal bRender As Boolean, ByVal bSignalPlots As Boolean, ByVal nUpdateFlags As CChartTemplate.enuTemplateUpdate)
        Dim sNativeInfo As String = String.Empty
        Dim afPaneHeights() As Single
        Dim bFontChanged, bOffsetChanged As Boolean
        Dim nNumPanes, x As Integer
        Dim oPlottable As AlbeTix.INSPlottable
        Dim oPlot As AlbeTix.IOTSystemPlotEx
        Dim sSelectedPlot As String
        Try
            If moTemplate Is Nothing Then
                Exit Sub
            End If
            ' Both change flags are taken before UpdateChartSettings is called, so they compare
            ' the chart's current values with the template's. They only decide whether
            ' ScaleWidthChanged and ScaleAdjusted are raised at the end.
            bFontChanged = moFont.Name <> moTemplate.Font.Name Or moFont.Size <> moTemplate.Font.Size Or moFont.Bold <> moTemplate.Font.Bold Or moFont.Italic <> moTemplate.Font.Italic
            bOffsetChanged = mnAdjustDateOffsetPixels <> moTemplate.DateScalePixelOffset And OTUtility2008.modMain.goGlobals.Mode = AlbeTix.enuMode.enuModeChart
            UpdateChartSettings(nUpdateFlags)
            ' Each enuTemplateUpdate value is a bit, so several parts can be requested in one
            ' call. RT stats are reloaded only when the enuRTStats bit is set.
            If (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuRTStats) <> 0 Then
                moTemplate.GetRTStats(mnNumRTFields, manRTFields)
            End If
            If (nUpdateFlags And CChartTemplate.enuTemplateUpdate.enuAllPlots) <> 0 Then
                ' Remembers the selected indicator, system, stop or strategy plot as
                ' Name_ShortNameParam and passes it to AddAllPlots. If several plots are selected,
                ' the last one wins; if none is, it stays Nothing. The chart's stops plot has no plottable to remember.
                For Each oPlot In mcolPlots
                    If oPlot.Selected Then
                        Select Case oPlot.PlotType
                            Case AlbeTix.enuPlotType.enuPlotPrice
                            Case AlbeTix.enuPlotType.enuPlotIndicator, AlbeTix.enuPlotType.enuPlotSystem, AlbeTix.enuPlotType.enuPlotStop, AlbeTix.enuPlotType.enuPlotStrategy
                                oPlottable = CType(oPlot.GetChild(), AlbeTix.INSPlottable)
                                If Not oPlottable Is Nothing Then sSelectedPlot = oPlottable.Name & "_" & oPlottable.ShortNameParam
                            Case AlbeTix.enuPlotType.enuPlotVoting
                            Case AlbeTix.enuPlotType.enuPlotSignal
                        End Select
                    End If
                    ' Every plot is terminated, selected or not, and the list is then replaced, so
                    ' AddAllPlots starts from nothing.
                    oPlot.Terminate(False)
                Next
                mcolPlots.Clear()
                mcolPlots = New List(Of AlbeTix.IOTSystemPlotEx)
                ' Zones 1 to 32 each get an empty plottable list before the plots are added again.
                For x = 1 To 32
                    matPlotInfo(x).colPlottable = New List(Of AlbeTix.INSPlottable)
                Next
                AddAllPlots(nUpdateFlags, bSignalPlots, sSelectedPlot)
            End If
            ' The template fills the heights of zones 1 and 3 directly and returns the extra pane
            ' heights, which go to zones 17 onward. For example, two panes fill zones 17 and 18,
            ' and zero panes leave every zone from 17 unchanged.
            moTemplate.GetPaneHeights(matPlotInfo(1).fHeightPercent, matPlotInfo(3).fHeightPercent, nNumPanes, afPaneHeights)
            For x = 0 To nNumPanes - 1
                matPlotInfo(17 + x).fHeightPercent = afPaneHeights(x)
            Next
            ' The display mode overrides the template for zone 3: mini charts hide it at 0 height
            ' and compact mode gives it 5 percent.
            If OTUtility2008.modMain.goGlobals.Mode = AlbeTix.enuMode.enuModeMiniChart Then
                matPlotInfo(3).fHeightPercent = 0.0F
            ElseIf OTUtility2008.modMain.goGlobals.Mode = AlbeTix.enuMode.enuModeCompact Then
                matPlotInfo(3).fHeightPercent = 0.05F
            End If
            SetDirty("moTemplate_Apply")
            ' The chart is marked dirty every time, but it is repainted here only when the caller
            ' asks and a picture is attached.
            If bRender And Not moPicture Is Nothing Then
                moPicture.Refresh()
            End If
            If bFontChanged Or bOffsetChanged Then
                RaiseEvent ScaleWidthChanged()
                RaiseEvent ScaleAdjusted()
            End If
            ' Graphs drawn in a pane zone (17 to 32) that the template made invisible are deleted
            ' with it.
            For x = 17 To 32
                If Not matPlotInfo(x).bVisible Then
                    DeleteAllGraphsInArea(CType(x, AlbeTix.enuPCDChartZone))
                End If
            Next
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Makes a newly drawn graph the only selected item. Nothing happens when the data provider has
    ''' no records.
    ''' </summary>
    Public Sub AddNewGraph(ByVal oGraph As AlbeTix.IOTGraph)
        Dim sNativeInfo As String = String.Empty
        Dim oPlot As AlbeTix.IOTSystemPlotEx
        Try
            If CType(moDP, AlbeTix.CNSDPBase).NumRec = 0 Then
                Exit Sub
            End If
            If Not moActiveGraph Is Nothing Then
                moActiveGraph.Selected = False
            End If
            For Each oPlot In mcolPlots
                oPlot.Selected = False
            Next
            ' The chart is passed as both owner arguments with the current data provider. The
            ' graph is initialized before GraphActivate so it is ready when it becomes active.
            oGraph.Initialize(Me, Me, moDP)
            GraphDeActivate()
            GraphActivate(oGraph)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Packs the settings bytes of each persistent graph into one blob, tagging each entry with its
    ''' area ID string. Graphs that return no settings are skipped.
    ''' </summary>
    Private Function GetGOsBBlob(ByVal bSignals As Boolean) As Byte()
        Dim abySBlob() As Byte
        Dim n, nSize As Integer
        Dim nArea As enuChartArea
        Dim oGraph As AlbeTix.IOTGraph
        Dim oPersist As New OTProcess2008.CPersistenceGO
        Dim vSettings As Object
        For Each oGraph In mcolGraphs
            If IsPersistentGraph(oGraph.Type) Then
                vSettings = oGraph.GetSettings()
                If Not vSettings Is Nothing Then
                    ' The settings are copied into an array of the same length, for example UBound
                    ' 9 gives 10 bytes.
                    nSize = UBound(CType(vSettings, Byte()), 1) + 1
                    ReDim abySBlob(nSize - 1)
                    For n = 0 To nSize - 1
                        abySBlob(n) = CType(vSettings, Byte())(n)
                    Next
                    ' Property -9999 holds the graph's chart area. LoadGraphs reads the same
                    ' property as the graph's scale.
                    nArea = CType(oGraph.GetProperties(-9999), enuChartArea)
                    oPersist.AddSBlob2BBlob(abySBlob, nSize, AreaIDString(nArea))
                End If
            End If
        Next
        GetGOsBBlob = oPersist.BBlob
    End Function

    ''' <summary>
    ''' Returns True for alert graphs. Trendlines, extended lines, horizontal lines and eights count
    ''' only when property 108 is set or the tag is 0 or more. Nothing and every other type, rays
    ''' included, return False.
    ''' </summary>
    Private Function IsAlertGraphType(ByVal oGraph As AlbeTix.IOTGraph) As Boolean
        If oGraph Is Nothing Then
            IsAlertGraphType = False
        ElseIf oGraph.Type = AlbeTix.enuGraphType.enuAlert Then
            IsAlertGraphType = True
        ElseIf Not (oGraph.Type = AlbeTix.enuGraphType.enuTrendline Or oGraph.Type = AlbeTix.enuGraphType.enuExtendedLine Or oGraph.Type = AlbeTix.enuGraphType.enuHorizontalLine Or oGraph.Type = AlbeTix.enuGraphType.enuEights) Then
            IsAlertGraphType = False
        Else
            ' Or does not short-circuit, so the tag is converted to an integer even when property
            ' 108 is already True.
            IsAlertGraphType = CBool(oGraph.GetProperties(108)) Or CInt(oGraph.GetTag()) >= 0
        End If
    End Function

    ''' <summary>
    ''' Plots are terminated before the graphs are reloaded, and then UpdatePlots rebuilds them
    ''' against the new graph list.
    ''' </summary>
    Private Sub ReLoadGraphs()
        Dim oPlot As AlbeTix.IOTSystemPlotEx
        For Each oPlot In mcolPlots
            oPlot.Terminate(True)
        Next
        LoadGraphs()
        UpdatePlots(False, True, True)
    End Sub

    ''' <summary>
    ''' Rebuilds mcolGraphs from the stored blob for moRTData's symbol. Objects found empty or
    ''' outdated are deleted from the store, together with their linked alert or fulcrum.
    ''' </summary>
    Private Sub LoadGraphs()
        Dim dtEnd, dtStart As Date
        Dim nGraphType As AlbeTix.enuGraphType
        Dim oFulcrumMgr As AlbeTix.IFulcrumManager
        Dim sAreaID As String
        Dim abyBlob() As Byte
        Dim bOutdated As Boolean
        Dim fMaxPrice, fLastTBO, fMinPrice, fFirstTBO As Single
        Dim oGraph As AlbeTix.IOTGraph
        Dim oPersist As New OTProcess2008.CPersistenceGO
        mbTextLabelingStart = False
        ' The list and flags are reset before any early exit, so a missing data provider, picture
        ' or data leaves an empty list with mbGraphsLoaded False.
        mbGraphsLoaded = False
        mcolGraphs = New List(Of AlbeTix.IOTGraph)
        GraphDeActivate()
        If moDP Is Nothing Or moPicture Is Nothing Then
            Exit Sub
        End If
        If CType(moDP, AlbeTix.CNSDPBase).NumRec = 0 Then
            Exit Sub
        End If
        Dim oTradePlanMgr As AlbeTix.ITradePlanManager
        Dim sMsg As String
        Dim ex As Exception
        With moRTData
            abyBlob = OTProcess2008.modMain.goGraphicalObjects.LoadGO(.Symbol, .Country, .Exchange, .SymbolType)
        End With
        ' No stored blob means there is nothing to load, and this counts as a completed load.
        If abyBlob Is Nothing Then
            mbGraphsLoaded = True
            Exit Sub
        End If
        ' The fulcrum manager is optional. When it is missing, fulcrums are kept but switched off
        ' through property -9995, and none are deleted from the manager.
        oTradePlanMgr = OTUtility2008.modMain.goBrokerManager.TradePlanManager
        If Not oTradePlanMgr Is Nothing Then
            oFulcrumMgr = oTradePlanMgr.FulcrumManager
        End If
        Try
            ' The price window is widened before the outdated check, for example a lowest low of
            ' 50 gives 40 and a highest high of 100 gives 120. The first and last bars' TBO values
            ' and the trade period's date bounds complete the window passed to IsOutdated.
            fMinPrice = 0.8F * (New OTIndi2008.CIndicatorLib).indMin(0, CType(moDP, AlbeTix.CNSDPBase).NumRec, CType(moDP, AlbeTix.CNSDPBase).ArrLow())
            fMaxPrice = 1.2F * (New OTIndi2008.CIndicatorLib).indMax(0, CType(moDP, AlbeTix.CNSDPBase).NumRec, CType(moDP, AlbeTix.CNSDPBase).ArrHigh())
            fFirstTBO = moDP.TradePeriodPC.ConvertDateToTBO(CType(moDP, AlbeTix.CNSDPBase).Date(0))
            fLastTBO = moDP.TradePeriodPC.ConvertDateToTBO(CType(moDP, AlbeTix.CNSDPBase).Date(CType(moDP, AlbeTix.CNSDPBase).NumRec - 1))
            moDP.TradePeriodPC.GetDateBounds(dtStart, dtEnd)
            oPersist.BBlob = abyBlob
            ' Each EnumNextSBlob call gives one object's type, area ID and settings bytes, reusing
            ' abyBlob, until it returns False.
            oPersist.EnumBegin("")
            Do While oPersist.EnumNextSBlob(nGraphType, sAreaID, abyBlob)
                ' The four line types share CDrawTrendline. Patterns and unknown types produce
                ' Nothing and are skipped.
                Select Case nGraphType
                    Case AlbeTix.enuGraphType.enuTrendline, AlbeTix.enuGraphType.enuRay, AlbeTix.enuGraphType.enuExtendedLine, AlbeTix.enuGraphType.enuHorizontalLine
                        oGraph = New OTGraphs2008.CDrawTrendline
                    Case AlbeTix.enuGraphType.enuTextBox
                        oGraph = New OTTextBox2008.NSTextBoxClass
                        mbTextLabelingStart = True
                    Case AlbeTix.enuGraphType.enuEights
                        oGraph = New OTGraphs2008.CDrawEights
                    Case AlbeTix.enuGraphType.enuRewardRisk
                        oGraph = New OTGraphs2008.CDrawRewardRisk
                    Case AlbeTix.enuGraphType.enuFulcrum
                        oGraph = New OTGraphs2008.CDrawFulcrum
                    Case AlbeTix.enuGraphType.enuAlert
                        oGraph = New OTGraphs2008.CDrawAlert
                    Case AlbeTix.enuGraphType.enuSignal
                        oGraph = New OTVotingEngine2008.CSignalWithStops
                        If TypeOf oGraph Is AlbeTix.IOTVBAScriptNotify Then
                            OTVBA2008.modGlobals.goIDE.AddVBAScriptNotification(CType(oGraph, AlbeTix.IOTVBAScriptNotify))
                        End If
                    Case AlbeTix.enuGraphType.enuPattern
                        oGraph = Nothing
                    Case Else
                        oGraph = Nothing
                End Select
                If Not oGraph Is Nothing Then
                    oGraph.SetSettings(abyBlob)
                    ' The scale is restored from property -9999 of the settings just applied.
                    oGraph.GraphScale = CInt(oGraph.GetProperties(-9999))
                    ' A graph that fails IsPCValidGraph is not initialized and is never treated as
                    ' outdated, so only IsEmpty can remove it.
                    If IsPCValidGraph(oGraph) Then
                        bOutdated = False
                        ' Graphs on scale 3 or on pane scales 17 to 32 skip the outdated check.
                        If oGraph.GraphScale >= 17 And oGraph.GraphScale <= 32 Then
                        ElseIf oGraph.GraphScale <> 3 Then
                            bOutdated = oGraph.IsOutdated(moDP, dtStart, dtEnd, fFirstTBO, fMinPrice, fLastTBO, fMaxPrice)
                        End If
                        If Not bOutdated Then
                            oGraph.Initialize(Me, Me, moDP)
                        End If
                    Else
                        bOutdated = False
                    End If
                    ' Or does not short-circuit, so IsEmpty is read even for outdated graphs. A
                    ' text box while the labeling flag is set, or a graph on scale 3 or 17 to 32,
                    ' is only left out of this chart. Any other empty or outdated graph is deleted
                    ' from the store.
                    If oGraph.IsEmpty Or bOutdated Then
                        With moRTData
                            If oGraph.Type = AlbeTix.enuGraphType.enuTextBox And mbTextLabelingStart Then
                            ElseIf oGraph.GraphScale >= 17 And oGraph.GraphScale <= 32 Then
                            ElseIf oGraph.GraphScale <> 3 Then
                                OTProcess2008.modMain.goGraphicalObjects.DeleteGraph(.Symbol, .Country, .Exchange, .SymbolType, oGraph, Me)
                                sMsg = "Graphical object deleted. Type=" & CStr(oGraph.Type) & ", Reason=" & OTUtility2008.modUtility.TIIf(bOutdated, "outdated.", "empty.")
                                If IsAlertGraphType(oGraph) Then
                                    sMsg = sMsg & " Deleting the associated alert too (Tag=" & CStr(oGraph.GetTag()) & ")."
                                    OTUtility2008.modMain.goAlertManager.RemoveAlert(CInt(oGraph.GetTag()), True)
                                ElseIf oGraph.Type = AlbeTix.enuGraphType.enuFulcrum AndAlso Not oFulcrumMgr Is Nothing Then
                                    oFulcrumMgr.DeleteFulcrum(CInt(oGraph.GetTag()))
                                End If
                                AlbeTix.modOTError.Log(sMsg)
                            End If
                        End With
                    Else
                        If oGraph.Type = AlbeTix.enuGraphType.enuFulcrum Then
                            If Not oFulcrumMgr Is Nothing Then
                                ' A fulcrum the manager has loaded is refreshed from the current
                                ' data. Otherwise property -9995 is set False and the fulcrum is
                                ' still added to the list.
                                If oFulcrumMgr.FulcrumLoaded(CInt(oGraph.GetTag())) Then
                                    oFulcrumMgr.UpdateGraph(moDP, oGraph)
                                Else
                                    oGraph.SetProperties(-9995, False)
                                End If
                            Else
                                oGraph.SetProperties(-9995, False)
                            End If
                        End If
                        mcolGraphs.Add(oGraph)
                        If oGraph.Type = AlbeTix.enuGraphType.enuTextBox And mbTextLabelingStart Then
                            mbTextLabelingStart = False
                        End If
                    End If
                End If
            Loop
            ' This is reached only when the loop finishes. An exception leaves mbGraphsLoaded
            ' False and keeps the graphs added so far.
            mbGraphsLoaded = True
        Catch ex
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a new graph to the store. An alert-capable graph is saved only if its alert was
    ''' created, and is otherwise deleted. A fulcrum goes to AddFulcrumGraph only and is not saved
    ''' here.
    ''' </summary>
    Private Sub GraphAdded(ByVal oGraph As AlbeTix.IOTGraph)
        Dim bSave As Boolean
        If IsAlertGraphType(oGraph) Then
            bSave = AddAlertGraph(oGraph)
        Else
            If oGraph.Type = AlbeTix.enuGraphType.enuFulcrum Then
                AddFulcrumGraph(oGraph)
                Exit Sub
            End If
            bSave = True
        End If
        If bSave Then
            With moRTData
                OTProcess2008.modMain.goGraphicalObjects.AddGraph(.Symbol, .Country, .Exchange, .SymbolType, oGraph, Me)
            End With
        Else
            DeleteGraphObj(oGraph)
        End If
    End Sub

    ''' <summary>
    ''' Registers a trendline alert using the graph's start date and price (IDC_CHART_ADDSIGNAL,
    ''' IDC_CHART_MOVECURSOR) and end date and price (IDC_CHART_DELETE, property 106).
    ''' </summary>
    Private Function AddAlertGraph(ByVal oGraph As AlbeTix.IOTGraph) As Boolean
        Dim bEnabled As Boolean
        Dim nAlertID As Integer
        Dim nState, nEightsLevel As Short
        If oGraph.Type = AlbeTix.enuGraphType.enuEights Then
            nEightsLevel = CShort(oGraph.GetProperties(50))
        Else
            nEightsLevel = 0
        End If
        Dim nAlertType As AlbeTix.IAlertManager.enuAlertType
        If Not moDP Is Nothing Then
            Dim oSymbol As OTProcess2008.CSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
            OTUtility2008.modMain.goAlertManager.AddTrendlineAlert(oSymbol, mnPeriodicity, mnCompression, OTUtility2008.modMain.goGlobals.OT_Now(), CDate(oGraph.GetProperties(IDC_CHART_ADDSIGNAL)), CSng(oGraph.GetProperties(IDC_CHART_MOVECURSOR)), CDate(oGraph.GetProperties(IDC_CHART_DELETE)), CSng(oGraph.GetProperties(106)), nAlertID, nAlertType)
            oSymbol.Dispose()
        End If
        ' An alert ID of 0 or less, which includes the case with no data provider, returns False,
        ' so GraphAdded deletes the graph.
        If nAlertID > 0 Then
            oGraph.SetTag(nAlertID)
            If oGraph.Type = AlbeTix.enuGraphType.enuEights Then
                oGraph.SetProperties(54, nState)
                oGraph.SetProperties(56, bEnabled)
                oGraph.SetProperties(55, True)
            End If
            AddAlertGraph = True
        End If
    End Function

    ''' <summary>
    ''' Hands a new fulcrum to the trade plan's fulcrum manager along with the symbol, data, current
    ''' time and world name. Nothing happens without a trade plan manager or data provider.
    ''' </summary>
    Private Sub AddFulcrumGraph(ByVal oGraph As AlbeTix.IOTGraph)
        Dim oFulcrumMgr As AlbeTix.IFulcrumManager
        Dim oSymbol As OTProcess2008.CSymbol
        Dim oTradePlanMgr As AlbeTix.ITradePlanManager = OTUtility2008.modMain.goBrokerManager.TradePlanManager
        If oTradePlanMgr Is Nothing Then
            Exit Sub
        End If
        oFulcrumMgr = oTradePlanMgr.FulcrumManager
        If Not moDP Is Nothing Then
            oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
            oFulcrumMgr.AddFulcrum(oGraph, oSymbol, moDP, OTUtility2008.modMain.goGlobals.OT_Now(), OTUtility2008.modMain.goWorld.Name)
            oSymbol.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' A fulcrum is saved only if, after UpdateFulcrumGraph, its tag is numeric, meaning it is
    ''' linked to a fulcrum.
    ''' </summary>
    Private Sub GraphChanged(ByRef oGraph As AlbeTix.IOTGraph)
        Dim bSave As Boolean
        If IsAlertGraphType(oGraph) Then
            bSave = UpdateAlertGraph(oGraph)
        ElseIf oGraph.Type = AlbeTix.enuGraphType.enuFulcrum Then
            UpdateFulcrumGraph(oGraph)
            bSave = IsNumeric(oGraph.GetTag())
        Else
            bSave = True
        End If
        If bSave Then
            With moRTData
                OTProcess2008.modMain.goGraphicalObjects.ChangeGraph(.Symbol, .Country, .Exchange, .SymbolType, oGraph, Me)
            End With
        Else
            DeleteGraphObj(oGraph)
        End If
    End Sub

    ''' <summary>
    ''' Syncs the alert linked to a changed graph. An existing alert, found by a numeric tag, gets
    ''' the new coordinates. Alert graphs and graphs with property 108 set get an alert created if
    ''' property 109 is not yet set.
    ''' </summary>
    Private Function UpdateAlertGraph(ByVal oGraph As AlbeTix.IOTGraph) As Boolean
        Dim bEnabled As Boolean
        Dim nAlertID As Integer
        Dim nState As Short
        Dim nAlertType As AlbeTix.IAlertManager.enuAlertType
        Dim bHasEnabled As Boolean
        Dim dtStart As Date = CDate(oGraph.GetProperties(IDC_CHART_ADDSIGNAL))
        Dim dtEnd As Date
        Dim fStartPrice As Single = CSng(oGraph.GetProperties(IDC_CHART_MOVECURSOR))
        dtEnd = CDate(oGraph.GetProperties(IDC_CHART_DELETE))
        Dim fEndPrice As Single = CSng(oGraph.GetProperties(106))
        Dim nEightsLevel As Short
        If oGraph.Type = AlbeTix.enuGraphType.enuEights Then
            nEightsLevel = CShort(oGraph.GetProperties(50))
            bHasEnabled = CBool(oGraph.GetProperties(55))
            bEnabled = CBool(oGraph.GetProperties(56))
        Else
            bHasEnabled = True
        End If
        Dim oSymbol As OTProcess2008.CSymbol
        If oGraph.Type = AlbeTix.enuGraphType.enuAlert Or CBool(oGraph.GetProperties(108)) Then
            If IsNumeric(oGraph.GetTag()) Then
                OTUtility2008.modMain.goAlertManager.UpdateAlert(CInt(oGraph.GetTag()), dtStart, fStartPrice, dtEnd, fEndPrice)
            End If
            ' A horizontal line gets a regular alert at its start price, and a failed add gives ID
            ' -1. Rays, extended lines, trendlines and alert graphs get a trendline alert. An ID
            ' above 0 sets property 109 and is stored in the tag, so the next change only updates
            ' that alert.
            If Not CBool(oGraph.GetProperties(109)) Then
                If oGraph.Type = AlbeTix.enuGraphType.enuHorizontalLine Then
                    oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
                    If Not OTUtility2008.modMain.goAlertManager.AddRegularAlert(oSymbol, CSng(oGraph.GetProperties(IDC_CHART_MOVECURSOR)), nAlertID) Then
                        nAlertID = -1
                    End If
                    oSymbol.Dispose()
                ElseIf oGraph.Type = AlbeTix.enuGraphType.enuExtendedLine Or oGraph.Type = AlbeTix.enuGraphType.enuAlert Or oGraph.Type = AlbeTix.enuGraphType.enuRay Or oGraph.Type = AlbeTix.enuGraphType.enuTrendline Then
                    oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
                    OTUtility2008.modMain.goAlertManager.AddTrendlineAlert(oSymbol, CType(moDP, AlbeTix.CNSDPBase).Periodicity, CType(moDP, AlbeTix.CNSDPBase).Compression, OTUtility2008.modMain.goGlobals.OT_Now(), dtStart, fStartPrice, dtEnd, fEndPrice, nAlertID, nAlertType)
                    oSymbol.Dispose()
                End If
                If nAlertID > 0 Then
                    oGraph.SetProperties(109, True)
                    oGraph.SetTag(nAlertID)
                End If
            End If
            If oGraph.Type = AlbeTix.enuGraphType.enuEights Then
                oGraph.SetProperties(54, nState)
                ' For eights, property 55 decides whether property 56 is written.
                If bHasEnabled Then
                    oGraph.SetProperties(56, bEnabled)
                End If
            End If
        ElseIf CBool(oGraph.GetProperties(108)) Then
            If Not moDP Is Nothing Then
                oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
                OTUtility2008.modMain.goAlertManager.AddTrendlineAlert(moDP.GetSymbolObject(), mnPeriodicity, mnCompression, OTUtility2008.modMain.goGlobals.OT_Now(), dtStart, fStartPrice, dtEnd, fEndPrice, nAlertID, nAlertType)
                oSymbol.Dispose()
            End If
            If nAlertID <= 0 Then
                Exit Function
            End If
            oGraph.SetTag(nAlertID)
            If oGraph.Type = AlbeTix.enuGraphType.enuEights Then
                oGraph.SetProperties(54, nState)
                oGraph.SetProperties(56, bEnabled)
                oGraph.SetProperties(55, True)
            End If
        Else
            ' The graph no longer wants an alert, so any linked alert is removed and the tag is
            ' set to -1, which IsAlertGraphType treats as unlinked.
            If IsNumeric(oGraph.GetTag()) Then
                OTUtility2008.modMain.goAlertManager.RemoveAlert(CInt(oGraph.GetTag()), False)
            End If
            oGraph.SetTag(-1)
        End If
        UpdateAlertGraph = True
    End Function

    ''' <summary>
    ''' A numeric tag means the fulcrum already exists and is updated. Otherwise a new fulcrum is
    ''' added when a data provider is present, which gives the tag GraphChanged checks.
    ''' </summary>
    Private Sub UpdateFulcrumGraph(ByVal oGraph As AlbeTix.IOTGraph)
        Dim oFulcrumMgr As AlbeTix.IFulcrumManager
        Dim oSymbol As OTProcess2008.CSymbol
        Dim oTradePlanMgr As AlbeTix.ITradePlanManager = OTUtility2008.modMain.goBrokerManager.TradePlanManager
        If oTradePlanMgr Is Nothing Then
            Exit Sub
        End If
        oFulcrumMgr = oTradePlanMgr.FulcrumManager
        If IsNumeric(oGraph.GetTag()) Then
            oFulcrumMgr.UpdateFulcrum(moDP, oGraph)
        ElseIf Not moDP Is Nothing Then
            oSymbol = CType(moDP.GetSymbolObject(), OTProcess2008.CSymbol)
            oFulcrumMgr.AddFulcrum(oGraph, oSymbol, moDP, OTUtility2008.modMain.goGlobals.OT_Now(), OTUtility2008.modMain.goWorld.Name)
            oSymbol.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Removes linked alerts and fulcrums and sets their tags to -1. The active-graph reference is
    ''' cleared before the graph is deleted from the store, so nothing keeps pointing at the removed
    ''' graph.
    ''' </summary>
    Private Sub GraphDeleted(ByVal oGraph As AlbeTix.IOTGraph)
        If IsAlertGraphType(oGraph) Then
            If IsNumeric(oGraph.GetTag()) Then
                OTUtility2008.modMain.goAlertManager.RemoveAlert(CInt(oGraph.GetTag()), True)
            End If
            oGraph.SetTag(-1)
        End If
        Dim oFulcrumMgr As AlbeTix.IFulcrumManager
        Dim oTradePlanMgr As AlbeTix.ITradePlanManager
        ' The tag is set to -1 even when no trade plan manager exists and the fulcrum was never
        ' deleted there.
        If oGraph.Type = AlbeTix.enuGraphType.enuFulcrum Then
            oTradePlanMgr = OTUtility2008.modMain.goBrokerManager.TradePlanManager
            If Not oTradePlanMgr Is Nothing Then
                oFulcrumMgr = oTradePlanMgr.FulcrumManager
                oFulcrumMgr.DeleteFulcrum(CInt(oGraph.GetTag()))
            End If
            oGraph.SetTag(-1)
        End If
        If moActiveGraph Is oGraph Then
            moActiveGraph = Nothing
        End If
        With moRTData
            OTProcess2008.modMain.goGraphicalObjects.DeleteGraph(.Symbol, .Country, .Exchange, .SymbolType, oGraph, Me)
        End With
    End Sub
End Class
