Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>CChart's interface members that no piece of the class holds (INSChart, IOTGraph, IOTGraphManager, IOTGraphNotify,
''' IOTDataNotify, IOTAnalyzeNotify, IOTPicture).</summary>
Partial Public Class CChart

    ' the chart's state as a graph and as a drawing surface
    Private mnGraphScale As Integer
    ''' <summary>
    ''' The selection flag and the drawing-surface attributes below (current position, draw mode,
    ''' fill, mouse pointer, text alignment, clipping, buffering, price-scale position and colours)
    ''' are only stored here. In this class part, each one is set and read back through its IOTGraph
    ''' or IOTPicture property, and none of them is handed on to moPicture.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' This is the integer tag of IOTGraphNotify. It is kept apart from moTag, which is the object
    ''' tag that IOTGraph_GetTag and IOTGraph_SetTag read and write.
    ''' </summary>
    Private mnTag As Integer
    Private mCurrentX As Single
    Private mCurrentY As Single
    Private mDrawMode As enuPCDDrawMode
    Private mFillColor As Integer
    Private mFillStyle As enuFillStyle
    Private mMousePointer As Integer
    Private mTextAlign As Integer
    Private mUseClip As Boolean
    Private mBufferDrawing As Boolean
    Private mPriceScalePosition As enuPriceScalePosition
    Private mBackColor As Integer
    Private mForeColor As Integer
    ''' <summary>
    ''' This is the object tag for IOTGraph_SetTag and IOTGraph_GetTag. It is stored as given and
    ''' not examined anywhere in this part.
    ''' </summary>
    Private moTag As Object

    ''' <summary>
    ''' Cleanup goes through Terminate, the same routine that IOTGraph_Terminate calls.
    ''' GC.SuppressFinalize then tells the runtime not to run a finalizer for this object, so a
    ''' finalizer the class may have will not repeat that work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Terminate()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The INSChart properties from here on forward to the chart's own members and add no checks. A
    ''' setter's side effects are therefore those of the member it reaches.
    ''' </summary>
    Public Property INSChart_AutoScale() As Boolean Implements AlbeTix.INSChart.AutoScale
        Get
            Return AutoScale
        End Get
        Set(ByVal Value As Boolean)
            AutoScale = Value
        End Set
    End Property

    ''' <summary>
    ''' The interface name differs from the member it reaches: AutoScaleLockVisible reads and writes
    ''' LocksVisible.
    ''' </summary>
    Public Property INSChart_AutoScaleLockVisible() As Boolean Implements AlbeTix.INSChart.AutoScaleLockVisible
        Get
            Return LocksVisible
        End Get
        Set(ByVal Value As Boolean)
            LocksVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' The backtest end date maps onto BacktestEnd, and the start date below maps onto
    ''' BacktestStart.
    ''' </summary>
    Public Property INSChart_BTEndDate() As Date Implements AlbeTix.INSChart.BTEndDate
        Get
            Return BacktestEnd
        End Get
        Set(ByVal Value As Date)
            BacktestEnd = Value
        End Set
    End Property

    Public Property INSChart_BTStartDate() As Date Implements AlbeTix.INSChart.BTStartDate
        Get
            Return BacktestStart
        End Get
        Set(ByVal Value As Date)
            BacktestStart = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the chart's own NumRec member, not moDP.NumRec, which IOTGraph_IsEmpty and
    ''' IOTGraph_Draw test instead.
    ''' </summary>
    Public Property INSChart_NumRec() As Integer Implements AlbeTix.INSChart.NumRec
        Get
            Return NumRec
        End Get
        Set(ByVal Value As Integer)
            NumRec = Value
        End Set
    End Property

    Public Property INSChart_RightDate() As Date Implements AlbeTix.INSChart.RightDate
        Get
            Return RightDate
        End Get
        Set(ByVal Value As Date)
            RightDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike IOTGraph_SetSettings, which ignores anything that is not a CChartTemplate, this
    ''' setter passes any object straight to Template.
    ''' </summary>
    Public Property INSChart_Template() As Object Implements AlbeTix.INSChart.Template
        Get
            Return Template
        End Get
        Set(ByVal Value As Object)
            Template = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the default property, so a caller can write oChart(nPeriodicity, nCompression) to
    ''' get the data provider that ChartDP returns for that timeframe.
    ''' </summary>
    Public Default ReadOnly Property DPEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements AlbeTix.INSChart.DPEx
        Get
            Return ChartDP(nPeriodicity, nCompression)
        End Get
    End Property

    Public ReadOnly Property INSChart_ChartHandle() As Integer Implements AlbeTix.INSChart.ChartHandle
        Get
            Return ChartHandle
        End Get
    End Property

    ''' <summary>
    ''' This returns moDP as it stands. It is Nothing until IOTGraph_Initialize or
    ''' IOTGraph_DataObject supplies a provider, so callers must allow for that.
    ''' </summary>
    Public ReadOnly Property INSChart_DP() As IOTDP Implements AlbeTix.INSChart.DP
        Get
            Return moDP
        End Get
    End Property

    ''' <summary>
    ''' Both timeframe values are set in one SetPeriodicityCompression call. IOTGraph_SetProperties
    ''' changes one value at a time and keeps the other.
    ''' </summary>
    Public Sub INSChart_PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.INSChart.PeriodicityCompression
        Call SetPeriodicityCompression(nPeriodicity, nCompression)
    End Sub

    ''' <summary>
    ''' The reason string is passed through unchanged. The chart's own calls in this part pass their
    ''' member names, such as "AddGraph" or "CancelGraph".
    ''' </summary>
    Public Sub INSChart_SetDirty(ByVal sReason As String) Implements AlbeTix.INSChart.SetDirty
        Call SetDirty(sReason)
    End Sub

    ''' <summary>
    ''' The latest call replaces the menu event sink held in moMenuEvent.
    ''' </summary>
    Public Sub INSChart_SetMenuEvent(ByVal oEvent As INSChartMenuEvents) Implements AlbeTix.INSChart.SetMenuEvent
        moMenuEvent = oEvent
    End Sub

    ''' <summary>
    ''' Every Name member in this part (analysis, data and graph) returns msChartID, so the chart
    ''' has one identity for all its notifiers.
    ''' </summary>
    Public ReadOnly Property IOTAnalyzeNotify_Name() As String Implements AlbeTix.IOTAnalyzeNotify.Name
        Get
            Return msChartID
        End Get
    End Property

    ''' <summary>
    ''' The Boolean passed to AnalysisChanged is True for every change type except enuResolution. A
    ''' resolution message therefore passes False, and any other message passes True.
    ''' </summary>
    Public Sub IOTAnalyzeNotify_NotifyChange(ByVal oAnalysis As IAnalyze, ByVal nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTAnalyzeNotify.NotifyChange
        Call AnalysisChanged(oAnalysis, nMessage <> IOTAnalyzeNotify.enuAnalysisChangedType.enuResolution, nPeriodicity, nCompression)
    End Sub

    ''' <summary>
    ''' A vote is always treated like a non-resolution change, so the flag is fixed at True.
    ''' </summary>
    Public Sub IOTAnalyzeNotify_NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTAnalyzeNotify.NotifyVote
        Call AnalysisChanged(oAnalysis, True, nPeriodicity, nCompression)
    End Sub

    ''' <summary>
    ''' For this class the answer is constant.
    ''' </summary>
    Public ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements AlbeTix.IOTDataNotify.IsChart
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IOTDataNotify_Name() As String Implements AlbeTix.IOTDataNotify.Name
        Get
            Return msChartID
        End Get
    End Property

    ''' <summary>
    ''' A bar notification always passes True for the timeframe it names. Only the periodicity and
    ''' compression are handed on.
    ''' </summary>
    Public Sub IOTDataNotify_NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements AlbeTix.IOTDataNotify.NotifyBars
        Call DataChanged(nPeriodicity, nCompression, True)
    End Sub

    ''' <summary>
    ''' The flag is True only when the message is enuDataUpdated or enuRealtimeUpdated. Any other
    ''' message still reaches DataChanged, but with False.
    ''' </summary>
    Public Sub IOTDataNotify_NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTDataNotify.NotifyChange
        Call DataChanged(nPeriodicity, nCompression, nMessage = enuDataChangedType.enuDataUpdated Or nMessage = enuDataChangedType.enuRealtimeUpdated)
    End Sub

    ''' <summary>
    ''' Only the tick flagged as last leads to DataChanged, and then with the chart's current
    ''' periodicity and compression and a False flag. Earlier ticks in the same run do nothing here.
    ''' </summary>
    Public Sub IOTDataNotify_NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements AlbeTix.IOTDataNotify.NotifyTick
        If bLastTick Then Call DataChanged(mnPeriodicity, mnCompression, False)
    End Sub

    ''' <summary>
    ''' The IOTGraph input members hand only the point, buttons and keys to the same Chart* handlers
    ''' that the IOTGraphManager members use, so input behaves the same on either path. The origin
    ''' and size arguments stay here.
    ''' </summary>
    Public Function IOTGraph_DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements AlbeTix.IOTGraph.DblClick
        Return ChartDoubleClick(fX, fY)
    End Function

    Public Function IOTGraph_Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements AlbeTix.IOTGraph.Delete
        Return DeleteGraphAt(fX, fY)
    End Function

    ''' <summary>
    ''' The edit goes to moTemplate, with the database path built from AppPath() and OTMDB, the
    ''' chart category and the global mode. The function returns True whatever the editor does.
    ''' </summary>
    Public Function IOTGraph_DoSettings(ByVal oParent As Object) As Boolean Implements AlbeTix.IOTGraph.DoSettings
        ' The chart's settings are its template.
        modMain.goChartTemplateMgr.EditTemplate(moTemplate, OTUtility2008.modAppUtils.AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuChart, OTUtility2008.modMain.goGlobals.Mode)
        Return True
    End Function

    ''' <summary>
    ''' The Select tries the IDs in order and returns the first match. The chart-zone ID reads the
    ''' same mnGraphScale as IOTGraph_GraphScale, the graph type is always chart, and any unlisted
    ''' ID gives Nothing.
    ''' </summary>
    Public Function IOTGraph_GetProperties(ByVal nPropId As Short) As Object Implements AlbeTix.IOTGraph.GetProperties
        Select Case nPropId
            Case enuGraphProp.enuGraphPropChartZone : Return mnGraphScale
            Case enuGraphProp.enuGraphType : Return enuGraphType.enuGraphTypeChart
            Case modPropertyIDs.mnPOSTPeriodType : Return mnPeriodicity
            Case modPropertyIDs.mnPOSTTimeFrameCompression : Return mnCompression
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' This returns the moTemplate field directly, while IOTGraph_SetSettings writes through the
    ''' Template property.
    ''' </summary>
    Public Function IOTGraph_GetSettings() As Object Implements AlbeTix.IOTGraph.GetSettings
        Return moTemplate
    End Function

    Public Function IOTGraph_GetTag() As Object Implements AlbeTix.IOTGraph.GetTag
        Return moTag
    End Function

    ''' <summary>
    ''' Only the presence of moDP decides the result. A chart with a provider reports up to date
    ''' whatever range or area is asked about.
    ''' </summary>
    Public Function IOTGraph_IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean Implements AlbeTix.IOTGraph.IsOutdated
        ' The chart holds the data it draws: it is out of date only without it.
        Return moDP Is Nothing
    End Function

    Public Function IOTGraph_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements AlbeTix.IOTGraph.KeyDown
        Return ChartKeyDown(nKeyCode, nShift)
    End Function

    Public Function IOTGraph_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements AlbeTix.IOTGraph.MouseDown
        Return ChartMouseDown(nButton, nShift, fX, fY)
    End Function

    Public Function IOTGraph_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements AlbeTix.IOTGraph.MouseMove
        Return ChartMouseMove(nButton, nShift, fX, fY)
    End Function

    ''' <summary>
    ''' Only the scroll direction reaches ChartMouseScroll.
    ''' </summary>
    Public Function IOTGraph_MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements AlbeTix.IOTGraph.MouseScroll
        Return ChartMouseScroll(bScrollUp)
    End Function

    Public Function IOTGraph_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements AlbeTix.IOTGraph.MouseUp
        Return ChartMouseUp(nButton, nShift, fX, fY)
    End Function

    ''' <summary>
    ''' The setter needs a COTDPBase or Nothing. Any other IOTDP implementation makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Public Property IOTGraph_DataObject() As IOTDP Implements AlbeTix.IOTGraph.DataObject
        Get
            Return moDP
        End Get
        Set(ByVal Value As IOTDP)
            moDP = CType(Value, COTDPBase)
        End Set
    End Property

    ''' <summary>
    ''' This is the same field that the chart-zone ID reads and writes in IOTGraph_GetProperties and
    ''' IOTGraph_SetProperties, and that IOTGraphManager_AddGraph sets on graphs it adopts.
    ''' </summary>
    Public Property IOTGraph_GraphScale() As Integer Implements AlbeTix.IOTGraph.GraphScale
        Get
            Return mnGraphScale
        End Get
        Set(ByVal Value As Integer)
            mnGraphScale = Value
        End Set
    End Property

    Public Property IOTGraph_Selected() As Boolean Implements AlbeTix.IOTGraph.Selected
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    Public ReadOnly Property IOTGraph_Dirty() As Boolean Implements AlbeTix.IOTGraph.Dirty
        Get
            Return Dirty
        End Get
    End Property

    ''' <summary>
    ''' This is the same test that IOTGraph_Draw uses, so IsEmpty is True exactly when Draw would
    ''' take the no-data path. For example, a provider with NumRec 0 counts as empty.
    ''' </summary>
    Public ReadOnly Property IOTGraph_IsEmpty() As Boolean Implements AlbeTix.IOTGraph.IsEmpty
        Get
            Return moDP Is Nothing OrElse moDP.NumRec = 0
        End Get
    End Property

    Public ReadOnly Property IOTGraph_Name() As String Implements AlbeTix.IOTGraph.Name
        Get
            Return msChartID
        End Get
    End Property

    Public ReadOnly Property IOTGraph_PictureObject() As IOTPicture Implements AlbeTix.IOTGraph.PictureObject
        Get
            Return moPicture
        End Get
    End Property

    Public ReadOnly Property IOTGraph_Type() As enuGraphType Implements AlbeTix.IOTGraph.Type
        Get
            Return enuGraphType.enuGraphTypeChart
        End Get
    End Property

    ''' <summary>
    ''' DrawChart and DrawChartNoData receive only the origin and size. nStartRec and nEndRec go no
    ''' further.
    ''' </summary>
    Public Sub IOTGraph_Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer) Implements AlbeTix.IOTGraph.Draw
        ' A chart without bars (its symbol's data not loaded yet) draws its empty frame.
        If moDP Is Nothing OrElse moDP.NumRec = 0 Then
            Call DrawChartNoData(Ori_X, Ori_Y, Width, Height)
        Else
            Call DrawChart(Ori_X, Ori_Y, Width, Height)
        End If
    End Sub

    Public Sub IOTGraph_Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP) Implements AlbeTix.IOTGraph.Initialize
        ' The chart draws on oPicture (its own IOTPicture when it is its own graph manager) from oDP's data.
        moPicture = oPicture
        ' A Nothing provider keeps the current moDP rather than clearing it, which differs from
        ' the DataObject setter. moPicture, however, is always replaced, even with Nothing.
        If Not oDP Is Nothing Then moDP = CType(oDP, COTDPBase)
    End Sub

    Public Sub IOTGraph_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements AlbeTix.IOTGraph.Move
        Call Move(fX, fY, fWidth, fHeight)
    End Sub

    ''' <summary>
    ''' The literal names the caller for RefreshChart.
    ''' </summary>
    Public Sub IOTGraph_Refresh() Implements AlbeTix.IOTGraph.Refresh
        Call RefreshChart("IOTGraph_Refresh")
    End Sub

    ''' <summary>
    ''' Setting one timeframe value re-sends the other unchanged. For example, a new compression of
    ''' 5 calls SetPeriodicityCompression(mnPeriodicity, 5). CInt and CShort throw on values that
    ''' cannot convert, and unlisted IDs, including the graph type, are ignored.
    ''' </summary>
    Public Sub IOTGraph_SetProperties(ByVal nPropId As Short, ByVal oValue As Object) Implements AlbeTix.IOTGraph.SetProperties
        Select Case nPropId
            Case enuGraphProp.enuGraphPropChartZone : mnGraphScale = CInt(oValue)
            Case modPropertyIDs.mnPOSTPeriodType : Call SetPeriodicityCompression(CType(oValue, enuPeriodicity), mnCompression)
            Case modPropertyIDs.mnPOSTTimeFrameCompression : Call SetPeriodicityCompression(mnPeriodicity, CShort(oValue))
        End Select
    End Sub

    ''' <summary>
    ''' Values that are not a CChartTemplate, including Nothing, leave the template as it is.
    ''' </summary>
    Public Sub IOTGraph_SetSettings(ByVal oValue As Object) Implements AlbeTix.IOTGraph.SetSettings
        If TypeOf oValue Is CChartTemplate Then Template = DirectCast(oValue, CChartTemplate)
    End Sub

    Public Sub IOTGraph_SetTag(ByVal oValue As Object) Implements AlbeTix.IOTGraph.SetTag
        moTag = oValue
    End Sub

    Public Sub IOTGraph_Terminate() Implements AlbeTix.IOTGraph.Terminate
        Call Terminate()
    End Sub

    ''' <summary>
    ''' The plot is built in the system-plot zone and gets oDP only when oDP is not Nothing, so
    ''' otherwise it keeps whatever DP SetupSystemPlot gave it. It then joins mcolPlots and marks
    ''' the chart dirty. The timeframe arguments are not handed on.
    ''' </summary>
    Public Function IOTGraphManager_CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements AlbeTix.IOTGraphManager.CreateSystemPlot
        Dim oPlot As IOTSystemPlotEx = SetupSystemPlot(oChild, sProgId, sCaption, nPlotType, sName, enuPCDChartZone.enuChartZoneSystemPlot)
        If Not oDP Is Nothing Then oPlot.DP = oDP
        mcolPlots.Add(oPlot)
        Call SetDirty("CreateSystemPlot")
        Return oPlot
    End Function

    Public Function IOTGraphManager_DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements AlbeTix.IOTGraphManager.DoubleClick
        Return ChartDoubleClick(fX, fY)
    End Function

    Public Function IOTGraphManager_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements AlbeTix.IOTGraphManager.KeyDown
        Return ChartKeyDown(nKeyCode, nShift)
    End Function

    Public Function IOTGraphManager_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements AlbeTix.IOTGraphManager.MouseDown
        Return ChartMouseDown(nButton, nShift, fX, fY)
    End Function

    Public Function IOTGraphManager_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements AlbeTix.IOTGraphManager.MouseMove
        Return ChartMouseMove(nButton, nShift, fX, fY)
    End Function

    Public Function IOTGraphManager_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements AlbeTix.IOTGraphManager.MouseUp
        Return ChartMouseUp(nButton, nShift, fX, fY)
    End Function

    Public Property IOTGraphManager_GraphMode() As enuPCDGraphMode Implements AlbeTix.IOTGraphManager.GraphMode
        Get
            Return GraphMode
        End Get
        Set(ByVal Value As enuPCDGraphMode)
            GraphMode = Value
        End Set
    End Property

    Public ReadOnly Property IOTGraphManager_OTPicture() As IOTPicture Implements AlbeTix.IOTGraphManager.OTPicture
        Get
            Return moPicture
        End Get
    End Property

    ''' <summary>
    ''' moActiveGraph is cleared when that graph is deleted or cancelled, so this never returns a
    ''' graph that has left through those paths.
    ''' </summary>
    Public ReadOnly Property IOTGraphManager_SelectedGraph() As IOTGraph Implements AlbeTix.IOTGraphManager.SelectedGraph
        Get
            Return moActiveGraph
        End Get
    End Property

    Public Sub IOTGraphManager_AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements AlbeTix.IOTGraphManager.AddGraph
        ' The graph draws through the chart (its scales and buffers; the trade plans' chevrons read its template), in the
        ' zone given, from the chart's data, as the chart's own graphs do.
        oGraph.Initialize(Me, Me, moDP)
        ' The zone is assigned after Initialize, so the graph's GraphScale ends up as nChartZone
        ' whatever Initialize set.
        oGraph.GraphScale = nChartZone
        ' A graph added twice is stored once, but it is still re-initialized, given the new zone
        ' and marks the chart dirty.
        If Not mcolGraphs.Contains(oGraph) Then mcolGraphs.Add(oGraph)
        Call SetDirty("AddGraph")
    End Sub

    ''' <summary>
    ''' The caller's variable is set to Nothing through ByRef after the graph is removed. An object
    ''' that is not an IOTGraph makes CType throw.
    ''' </summary>
    Public Sub IOTGraphManager_DeleteGraph(ByRef oGraph As Object) Implements AlbeTix.IOTGraphManager.DeleteGraph
        Call DeleteGraphObj(CType(oGraph, IOTGraph))
        oGraph = Nothing
    End Sub

    ''' <summary>
    ''' A Nothing plot is ignored. The plot leaves mcolPlots before it is terminated, so nothing
    ''' held in the collection refers to a terminated plot.
    ''' </summary>
    Public Sub IOTGraphManager_DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements AlbeTix.IOTGraphManager.DeleteSystemPlot
        If oSystemPlot Is Nothing Then Exit Sub
        mcolPlots.Remove(oSystemPlot)
        oSystemPlot.Terminate(False)
        Call SetDirty("DeleteSystemPlot")
    End Sub

    ''' <summary>
    ''' The blob comes from GetGOsBBlob with False.
    ''' </summary>
    Public Function IOTGraphNotify_GraphData() As Byte() Implements AlbeTix.IOTGraphNotify.GraphData
        Return GetGOsBBlob(False)
    End Function

    Public Property IOTGraphNotify_Tag() As Integer Implements AlbeTix.IOTGraphNotify.Tag
        Get
            Return mnTag
        End Get
        Set(ByVal Value As Integer)
            mnTag = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike IOTGraphManager_AddGraph, this neither calls Initialize nor sets a zone. The graph
    ''' keeps the picture, zone and data it already has, and a duplicate is not added.
    ''' </summary>
    Public Sub IOTGraphNotify_NotifyGraphAdded(ByVal oGraph As IOTGraph) Implements AlbeTix.IOTGraphNotify.NotifyGraphAdded
        If Not mcolGraphs.Contains(oGraph) Then mcolGraphs.Add(oGraph)
        Call SetDirty("NotifyGraphAdded")
    End Sub

    Public Sub IOTGraphNotify_NotifyGraphChanged(ByVal oGraph As IOTGraph) Implements AlbeTix.IOTGraphNotify.NotifyGraphChanged
        Call SetDirty("NotifyGraphChanged")
    End Sub

    ''' <summary>
    ''' The graph is removed and, if it was selected, deselected, but it is not terminated here.
    ''' </summary>
    Public Sub IOTGraphNotify_NotifyGraphDeleted(ByVal oGraph As IOTGraph) Implements AlbeTix.IOTGraphNotify.NotifyGraphDeleted
        mcolGraphs.Remove(oGraph)
        If moActiveGraph Is oGraph Then moActiveGraph = Nothing
        Call SetDirty("NotifyGraphDeleted")
    End Sub

    Public Property IOTPicture_PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements AlbeTix.IOTPicture.PlotCaption
        Get
            ' The area must lie from 0 to UBound(matPlotInfo). If UBound is 52, for example, area
            ' 53 reads as an empty string, and the setter below silently ignores it.
            If nPlotArea < 0 Or nPlotArea > UBound(matPlotInfo) Then Return String.Empty
            Return matPlotInfo(nPlotArea).sCaption
        End Get
        Set(ByVal Value As String)
            If nPlotArea >= 0 And nPlotArea <= UBound(matPlotInfo) Then matPlotInfo(nPlotArea).sCaption = Value
        End Set
    End Property

    Public Function IOTPicture_Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements AlbeTix.IOTPicture.Clip
        ' True when a box of fDevWidth x fDevHeight pixels at the user point (offset by the pixel offsets)
        ' lies wholly inside the zone's area, so it can be drawn unclipped.
        Dim nArea As Integer = IOTPicture_GetScale(nChartZone)
        Dim fX As Single, fY As Single
        ConvertCoordinates(nArea, True, fUserX, fUserY, fX, fY)
        ' The pixel offsets are added after conversion, so they shift the box in device units, not
        ' user units.
        fX = fX + fHPixelOffset : fY = fY + fVPixelOffset
        ' Both corners must pass. For example, a 10 x 8 pixel box at device point (100, 50) tests
        ' (100, 50) and (110, 58), and if either one falls outside the area the result is False.
        Return WithinArea(nArea, fX, fY, True) And WithinArea(nArea, fX + fDevWidth, fY + fDevHeight, True)
    End Function

    Public Function IOTPicture_Create3DIdentityScale() As Integer Implements AlbeTix.IOTPicture.Create3DIdentityScale
        ' Drawing under enuChartAreaZMin takes pixels as they are.
        Return enuChartArea.enuChartAreaZMin
    End Function

    ''' <summary>
    ''' The buffers belong to moPicture, so IOTGraph_Initialize must have given the chart a picture
    ''' before any buffer call.
    ''' </summary>
    Public Function IOTPicture_CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements AlbeTix.IOTPicture.CreateBuffer
        Return moPicture.CreateBuffer(oGraph, lZOrder, sDescription)
    End Function

    Public Function IOTPicture_CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements AlbeTix.IOTPicture.CreateScale
        ' A user scale of its own over the zone's area: fExtX 0 takes the bars of the price area.
        Dim nArea As Integer = IOTPicture_GetScale(nGraphZone)
        ' NewChartScale supplies a fresh index into matScales.
        Dim nScale As Integer = NewChartScale()
        ' Copying the device rectangle makes the new scale cover the same pixels as the zone's
        ' area.
        matScales(nScale).tDevScale = matScales(nArea).tDevScale
        ' With fExtX 0, both the X origin and the width come from the price area's user scale. For
        ' example, a price scale of origin 100 and width 200 gives the new scale the same 200 bars
        ' over the caller's Y range.
        If fExtX = 0 Then
            fOriX = matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginX
            fExtX = matScales(enuChartArea.enuChartAreaPrice).tUserScale.fWidth
        End If
        ' The user scale is always linear here. Only IOTPicture_CreateUserDevScaleEx can make a
        ' log scale.
        SetChartScale(nScale, True, False, fOriX, fOriY, fExtX, fExtY)
        Return nScale
    End Function

    Public Function IOTPicture_CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements AlbeTix.IOTPicture.CreateUserDevScale
        ' This is the linear form of the Ex call.
        Return IOTPicture_CreateUserDevScaleEx(False, fDevX, fDevY, fDevWidth, fDevHeight, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Public Function IOTPicture_CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements AlbeTix.IOTPicture.CreateUserDevScaleEx
        ' The device rectangle comes top down (as the picture takes it); the chart keeps its areas from
        ' their bottom edge up, so that user Y grows upward.
        Dim nScale As Integer = NewChartScale()
        ' For example, a device rectangle with top 20 and height 100 is stored with origin Y 120
        ' and height -100, so the origin sits on the bottom edge.
        SetChartScale(nScale, False, False, fDevX, fDevY + fDevHeight, fDevWidth, -fDevHeight)
        SetChartScale(nScale, True, bLog, fUserX, fUserY, fUserWidth, fUserHeight)
        Return nScale
    End Function

    Public Function IOTPicture_GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements AlbeTix.IOTPicture.GetPlotArea
        ' The indicator pane already holding the caption, else the first free one (which then holds it).
        Dim nArea As Integer
        ' The first pass reuses a visible pane whose caption matches, ignoring case, so "RSI"
        ' finds a pane captioned "rsi". The cast relies on the pane numbers equalling the zone
        ' numbers.
        For nArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nArea).bVisible And StrComp(matPlotInfo(nArea).sCaption, sCaption, CompareMethod.Text) = 0 Then Return CType(nArea, enuPCDChartZone)
        Next
        ' The second pass claims the first hidden pane. When all 16 panes are visible under other
        ' captions, the result is enuChartZoneNone.
        For nArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If Not matPlotInfo(nArea).bVisible Then
                matPlotInfo(nArea).bVisible = True
                matPlotInfo(nArea).sCaption = sCaption
                Return CType(nArea, enuPCDChartZone)
            End If
        Next
        Return enuPCDChartZone.enuChartZoneNone
    End Function

    Public Function IOTPicture_GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements AlbeTix.IOTPicture.GetScale
        ' The chart's areas are its scales; zones 1-52 are the areas of the same number.
        If nGraphZone >= enuPCDChartZone.enuChartZonePricePlot And nGraphZone <= enuPCDChartZone.enuChartZoneChevron Then Return nGraphZone
        ' Zones outside the shared range are mapped by the conversion routine.
        Return CovnertPCDChartZoneToChartArea(nGraphZone)
    End Function

    ''' <summary>
    ''' Only the source index is range-checked. The user scale and log flag are copied, but the
    ''' target keeps its own device rectangle.
    ''' </summary>
    Public Function IOTPicture_SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements AlbeTix.IOTPicture.SetChartAreaUserScaleFrom
        Dim nArea As Integer = IOTPicture_GetScale(nGraphZone)
        If nFromScale < 0 Or nFromScale > UBound(matScales) Then Return False
        matScales(nArea).tUserScale = matScales(nFromScale).tUserScale
        matScales(nArea).bLogScale = matScales(nFromScale).bLogScale
        Return True
    End Function

    Public Function IOTPicture_WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements AlbeTix.IOTPicture.WithinArea
        Return WithinArea(CType(nScale, enuChartArea), fX, fY, bIncludeBorder)
    End Function

    Public Property IOTPicture_BackColor() As Integer Implements AlbeTix.IOTPicture.BackColor
        Get
            Return mBackColor
        End Get
        Set(ByVal Value As Integer)
            mBackColor = Value
        End Set
    End Property

    Public Property IOTPicture_BufferDrawing() As Boolean Implements AlbeTix.IOTPicture.BufferDrawing
        Get
            Return mBufferDrawing
        End Get
        Set(ByVal Value As Boolean)
            mBufferDrawing = Value
        End Set
    End Property

    Public Property IOTPicture_CurrentX() As Single Implements AlbeTix.IOTPicture.CurrentX
        Get
            Return mCurrentX
        End Get
        Set(ByVal Value As Single)
            mCurrentX = Value
        End Set
    End Property

    Public Property IOTPicture_CurrentY() As Single Implements AlbeTix.IOTPicture.CurrentY
        Get
            Return mCurrentY
        End Get
        Set(ByVal Value As Single)
            mCurrentY = Value
        End Set
    End Property

    Public Property IOTPicture_DrawMode() As enuPCDDrawMode Implements AlbeTix.IOTPicture.DrawMode
        Get
            Return mDrawMode
        End Get
        Set(ByVal Value As enuPCDDrawMode)
            mDrawMode = Value
        End Set
    End Property

    Public Property IOTPicture_FillColor() As Integer Implements AlbeTix.IOTPicture.FillColor
        Get
            Return mFillColor
        End Get
        Set(ByVal Value As Integer)
            mFillColor = Value
        End Set
    End Property

    Public Property IOTPicture_FillStyle() As enuFillStyle Implements AlbeTix.IOTPicture.FillStyle
        Get
            Return mFillStyle
        End Get
        Set(ByVal Value As enuFillStyle)
            mFillStyle = Value
        End Set
    End Property

    Public Property IOTPicture_ForeColor() As Integer Implements AlbeTix.IOTPicture.ForeColor
        Get
            Return mForeColor
        End Get
        Set(ByVal Value As Integer)
            mForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' IOTPicture_Line reads mnLineStyle on every call, so setting this property changes the style
    ''' of the lines drawn after it.
    ''' </summary>
    Public Property IOTPicture_LineStyle() As enuLineStyle Implements AlbeTix.IOTPicture.LineStyle
        Get
            Return mnLineStyle
        End Get
        Set(ByVal Value As enuLineStyle)
            mnLineStyle = Value
        End Set
    End Property

    Public Property IOTPicture_MousePointer() As Integer Implements AlbeTix.IOTPicture.MousePointer
        Get
            Return mMousePointer
        End Get
        Set(ByVal Value As Integer)
            mMousePointer = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads come from IOTPicture_Color with the palette index.
    ''' </summary>
    Public Property IOTPicture_Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements AlbeTix.IOTPicture.Palette
        Get
            Return IOTPicture_Color(nPaletteIndex)
        End Get
        Set(ByVal Value As Integer)
            ' As with Color, the palette follows the chart's colours; a value set is not kept.
        End Set
    End Property

    Public Property IOTPicture_PriceScalePosition() As enuPriceScalePosition Implements AlbeTix.IOTPicture.PriceScalePosition
        Get
            Return mPriceScalePosition
        End Get
        Set(ByVal Value As enuPriceScalePosition)
            mPriceScalePosition = Value
        End Set
    End Property

    Public Property IOTPicture_TextAlign() As Integer Implements AlbeTix.IOTPicture.TextAlign
        Get
            Return mTextAlign
        End Get
        Set(ByVal Value As Integer)
            mTextAlign = Value
        End Set
    End Property

    Public Property IOTPicture_UseClip() As Boolean Implements AlbeTix.IOTPicture.UseClip
        Get
            Return mUseClip
        End Get
        Set(ByVal Value As Boolean)
            mUseClip = Value
        End Set
    End Property

    Public ReadOnly Property IOTPicture_API() As Boolean Implements AlbeTix.IOTPicture.API
        Get
            ' Without a picture the answer is False.
            If moPicture Is Nothing Then Return False
            Return moPicture.API
        End Get
    End Property

    Public ReadOnly Property IOTPicture_OnePixelSizeX() As Single Implements AlbeTix.IOTPicture.OnePixelSizeX
        Get
            Return OnePixelSizeX
        End Get
    End Property

    Public ReadOnly Property IOTPicture_OnePixelSizeY() As Single Implements AlbeTix.IOTPicture.OnePixelSizeY
        Get
            ' Y comes straight from the mfOnePixelSizeY field, while X goes through the
            ' OnePixelSizeX member.
            Return mfOnePixelSizeY
        End Get
    End Property

    ''' <summary>
    ''' The result is filled from matScales(nScale). It is always marked used and carries the index
    ''' as its zone. An index outside matScales makes the array access throw.
    ''' </summary>
    Public ReadOnly Property IOTPicture_UserScales(ByVal nScale As Integer) As TypeUserScale Implements AlbeTix.IOTPicture.UserScales
        Get
            Dim tScale As TypeUserScale
            tScale.tDevScale = matScales(nScale).tDevScale
            tScale.tUserScale = matScales(nScale).tUserScale
            tScale.bLogScale = matScales(nScale).bLogScale
            tScale.bUsed = True
            tScale.nChartZone = CType(nScale, enuPCDChartZone)
            Return tScale
        End Get
    End Property

    Public Sub IOTPicture_AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements AlbeTix.IOTPicture.AsyncSetFocus
        moPicture.AsyncSetFocus(lWndLostFocus)
    End Sub

    Public Sub IOTPicture_CancelGraph(ByVal oGraph As IOTGraph) Implements AlbeTix.IOTPicture.CancelGraph
        ' A graph given up while it was being drawn leaves the chart.
        If mcolGraphs.Contains(oGraph) Then Call DeleteGraphObj(oGraph)
        ' The active graph is cleared even when the graph was not in mcolGraphs.
        If moActiveGraph Is oGraph Then moActiveGraph = Nothing
        Call SetDirty("CancelGraph")
    End Sub

    Public Sub IOTPicture_ClearBuffer(ByVal lHandle As Integer) Implements AlbeTix.IOTPicture.ClearBuffer
        moPicture.ClearBuffer(lHandle)
    End Sub

    Public Sub IOTPicture_DestroyBuffer(ByVal lHandle As Integer) Implements AlbeTix.IOTPicture.DestroyBuffer
        moPicture.DestroyBuffer(lHandle)
    End Sub

    Public Sub IOTPicture_DestroyScale(ByVal nScale As Integer) Implements AlbeTix.IOTPicture.DestroyScale
        ' The chart's own areas stay; a scale made by CreateScale is freed.
        If nScale > enuChartArea.enuChartAreaZMin And nScale <= UBound(matScales) Then matScales(nScale) = New TypeChartScale
    End Sub

    Public Sub IOTPicture_DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements AlbeTix.IOTPicture.DrawBitmap
        Dim fDevX As Single = fX, fDevY As Single = fY
        ' Only the top-left point is converted. Width and height reach moPicture as given, in
        ' pixels.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then ConvertCoordinates(mlDrawScale, True, fX, fY, fDevX, fDevY)
        moPicture.DrawBitmap(oPicture, fDevX, fDevY, Width, Height, TransparentColor)
    End Sub

    Public Sub IOTPicture_DrawBuffer(ByVal lHandle As Integer) Implements AlbeTix.IOTPicture.DrawBuffer
        moPicture.DrawBuffer(lHandle)
    End Sub

    Public Sub IOTPicture_DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer) Implements AlbeTix.IOTPicture.DrawBufferEx
        moPicture.DrawBufferEx(lHandle, lDrawStartVertex, lDrawNumVertices, lDrawStartLine, lDrawNumLines)
    End Sub

    Public Sub IOTPicture_Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements AlbeTix.IOTPicture.Ellipse
        Dim fX1 As Single = fLeft, fY1 As Single = fTop, fX2 As Single = fRight, fY2 As Single = fBottom
        ' Both corners are converted through the draw scale, unless it is enuChartAreaZMin, in
        ' which case they are already pixels.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            ConvertCoordinates(mlDrawScale, True, fLeft, fTop, fX1, fY1)
            ConvertCoordinates(mlDrawScale, True, fRight, fBottom, fX2, fY2)
        End If
        ' moPicture receives the chart's own one-pixel sizes, not the per-pixel arguments the
        ' caller passed.
        moPicture.Ellipse(fX1, fY1, fX2, fY2, lLineColor, lFillColor, mfOnePixelSizeX, mfOnePixelSizeY, nCount)
    End Sub

    Public Sub IOTPicture_EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, Optional ByVal lScale As Integer = 0) Implements AlbeTix.IOTPicture.EnableBuffer
        ' The chart's areas draw into buffers through the picture's scales made for them (CreatePictureScales).
        Dim nScale As Integer
        ' Any other area, including the default 0, leaves nScale at 0 when it is passed to
        ' moPicture.
        Select Case lScale
            Case enuChartArea.enuChartAreaPrice : nScale = mlBarScale
            Case enuChartArea.enuChartAreaVolume : nScale = mlVolumeScale
            Case enuChartArea.enuChartAreaPriceScale : nScale = mlPriceScale
            Case enuChartArea.enuChartAreaSignals : nScale = mlSignalsScale
            Case enuChartArea.enuChartAreaFullPlot : nScale = mlPlotScale
        End Select
        moPicture.EnableBuffer(lHandle, bEnable, nScale)
    End Sub

    Public Sub IOTPicture_GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements AlbeTix.IOTPicture.GetScaleInfo
        ' IIf evaluates both arguments, so nScale must index matScales whichever rectangle
        ' bUserScale picks.
        Dim tScale As tScale = IIf(bUserScale, matScales(nScale).tUserScale, matScales(nScale).tDevScale)
        fOriginX = tScale.fOriginX
        fOriginY = tScale.fOriginY
        fWidth = tScale.fWidth
        fHeight = tScale.fHeight
    End Sub

    Public Sub IOTPicture_Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements AlbeTix.IOTPicture.Line
        ' A line (or with the box flags, the rectangle) in the draw scale's user units, or in pixels
        ' under enuChartAreaZMin, clipped to the area drawn in.
        Dim eArea As enuChartArea
        Dim fDevX1 As Single = fX1, fDevY1 As Single = fY1, fDevX2 As Single = fX2, fDevY2 As Single = fY2
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            eArea = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX1, fY1, fDevX1, fDevY1)
            ConvertCoordinates(mlDrawScale, True, fX2, fY2, fDevX2, fDevY2)
        Else
            ' Pixel coordinates are clipped to mlGraphScale, the area of the graph being drawn.
            eArea = mlGraphScale
        End If
        ' For box and filled-box flags, both corners are first clamped into the area. The
        ' picture's line style is set for the call and then put back to solid, so later picture
        ' calls are not affected.
        If (nFlags And enuLineFlags.B) = enuLineFlags.B Or (nFlags And enuLineFlags.BF) = enuLineFlags.BF Then
            ValidateCoordinates(eArea, fDevX1, fDevY1)
            ValidateCoordinates(eArea, fDevX2, fDevY2)
            moPicture.LineStyle = mnLineStyle
            moPicture.Line(nFlags, fDevX1, fDevY1, fDevX2, fDevY2, lColor Or mlEXITCOLOR)
            moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        ElseIf mnLineWidth > 1 Then
            DrawLineWidth(fDevX1, fDevY1, fDevX2, fDevY2, lColor Or mlEXITCOLOR, eArea, mnLineStyle)
        Else
            DrawClipLine(fDevX1, fDevY1, fDevX2, fDevY2, lColor Or mlEXITCOLOR, eArea, mnLineStyle)
        End If
    End Sub

    Public Sub IOTPicture_ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements AlbeTix.IOTPicture.ReleasePlotArea
        ' Only indicator panes 1 to 16 are handled. The caption is cleared in every case, but the
        ' pane is hidden only when nNumPlots is 0. A pane that still holds plots stays visible
        ' with an empty caption, so IOTPicture_GetPlotArea will neither match it nor reuse it.
        If nPlotArea >= enuChartArea.enuChartAreaPlot1 And nPlotArea <= enuChartArea.enuChartAreaPlot16 Then
            If matPlotInfo(nPlotArea).nNumPlots = 0 Then matPlotInfo(nPlotArea).bVisible = False
            matPlotInfo(nPlotArea).sCaption = String.Empty
        End If
    End Sub

    Public Sub IOTPicture_SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements AlbeTix.IOTPicture.SetCrossHairs
        moPicture.SetCrossHairs(bVisible, lX)
    End Sub

End Class
