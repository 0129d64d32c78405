Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTProcess2008

' CChart's members that its own code and its callers (ctlChart, frmChart, CPage) use and no piece of the class holds.
Partial Public Class CChart

    ''' <summary>Where the data-values window stands on the chart.</summary>
    Public Enum enuDataValuesWinPos
        enuNoWin = 0
        enuTopLeftWin
        enuTopRightWin
        enuFollowMouseWin
    End Enum

    Private mnSynchronizationIndex As Integer
    Private mbVisible As Boolean = True
    Private mbEnable3StatesCrosshairs As Boolean
    Private mdHistoryBarDate As Date
    Private mnChartHandle As Integer
    Private msKey As String = ""

    Public Property NumRec() As Integer
        Get
            Return mlNumRec
        End Get
        Set(ByVal Value As Integer)
            mlNumRec = Value
        End Set
    End Property

    Public Property RightDate() As Date
        Get
            Return mdRightDate
        End Get
        Set(ByVal Value As Date)
            mdRightDate = Value
        End Set
    End Property

    Public Property AdjustDateScale() As Single
        Get
            Return mfAdjustDateScale
        End Get
        Set(ByVal Value As Single)
            mfAdjustDateScale = Value
        End Set
    End Property

    Public Property AdjustDateOffset() As Single
        Get
            Return mfAdjustDateOffset
        End Get
        Set(ByVal Value As Single)
            mfAdjustDateOffset = Value
        End Set
    End Property

    Public Property AdjustPriceScale() As Single
        Get
            Return mfAdjustPriceScale
        End Get
        Set(ByVal Value As Single)
            mfAdjustPriceScale = Value
        End Set
    End Property

    Public Property AdjustPriceOffset() As Single
        Get
            Return mfAdjustPriceOffset
        End Get
        Set(ByVal Value As Single)
            mfAdjustPriceOffset = Value
        End Set
    End Property

    Public Property LeftMargin() As Single
        Get
            Return mfLeftMargin
        End Get
        Set(ByVal Value As Single)
            mfLeftMargin = Value
        End Set
    End Property

    Public Property RightMargin() As Single
        Get
            Return mfRightMargin
        End Get
        Set(ByVal Value As Single)
            mfRightMargin = Value
        End Set
    End Property

    Public Property LockTimeFrame() As Boolean
        Get
            Return mbLockTimeFrame
        End Get
        Set(ByVal Value As Boolean)
            mbLockTimeFrame = Value
        End Set
    End Property

    Public Property LockType() As AlbeTix.enuLockType
        Get
            Return mnLockType
        End Get
        Set(ByVal Value As AlbeTix.enuLockType)
            mnLockType = Value
        End Set
    End Property

    Public Property ScaleAtLeft() As Boolean
        Get
            Return mbScaleAtLeft
        End Get
        Set(ByVal Value As Boolean)
            mbScaleAtLeft = Value
        End Set
    End Property

    Public Property AutoAdjustMargin() As Boolean
        Get
            Return mbAutoAdjustMargin
        End Get
        Set(ByVal Value As Boolean)
            mbAutoAdjustMargin = Value
        End Set
    End Property

    Public Property LocksVisible() As Boolean
        Get
            Return mbLocksVisible
        End Get
        Set(ByVal Value As Boolean)
            mbLocksVisible = Value
        End Set
    End Property

    Public Property BacktestStart() As Date
        Get
            Return mdBacktestStart
        End Get
        Set(ByVal Value As Date)
            mdBacktestStart = Value
        End Set
    End Property

    Public Property BacktestEnd() As Date
        Get
            Return mdBacktestEnd
        End Get
        Set(ByVal Value As Date)
            mdBacktestEnd = Value
        End Set
    End Property

    Public Property ForwardTestStart() As Date
        Get
            Return mdForwardTestStart
        End Get
        Set(ByVal Value As Date)
            mdForwardTestStart = Value
        End Set
    End Property

    Public Property ForwardTestEnd() As Date
        Get
            Return mdForwardTestEnd
        End Get
        Set(ByVal Value As Date)
            mdForwardTestEnd = Value
        End Set
    End Property

    Public Property HistoryBarVisible() As Boolean
        Get
            Return mbHistoryBarVisible
        End Get
        Set(ByVal Value As Boolean)
            mbHistoryBarVisible = Value
        End Set
    End Property

    Public Property WindowState() As System.Windows.Forms.FormWindowState
        Get
            Return mnWindowState
        End Get
        Set(ByVal Value As System.Windows.Forms.FormWindowState)
            mnWindowState = Value
        End Set
    End Property

    Public ReadOnly Property Periodicity() As AlbeTix.enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property

    Public Property UserPriceAreaPixelOffset() As Integer
        Get
            Return mnUserPriceAreaPixelOffset
        End Get
        Set(ByVal Value As Integer)
            mnUserPriceAreaPixelOffset = Value
        End Set
    End Property

    Public ReadOnly Property MinPriceAreaPixelOffset() As Integer
        Get
            Return mnMinPriceAreaPixelOffset
        End Get
    End Property

    Public ReadOnly Property OnePixelSizeX() As Single
        Get
            Return mfOnePixelSizeX
        End Get
    End Property

    Public ReadOnly Property SymbolInfo() As tSymbol
        Get
            Return mtSymbolInfo
        End Get
    End Property

    Public ReadOnly Property SymbolInfoPureSymbol() As tSymbol
        Get
            Return mtSymbolInfoPure
        End Get
    End Property

    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property

    Public Property DebugMode() As Boolean
        Get
            Return mbDebug
        End Get
        Set(ByVal Value As Boolean)
            mbDebug = Value
        End Set
    End Property

    ''' <summary>The chart book's key of the chart (CBook.Key).</summary>
    Public Property Key() As String
        Get
            Return msKey
        End Get
        Set(ByVal Value As String)
            msKey = Value
        End Set
    End Property

    Public ReadOnly Property FibonacciWidth() As Integer
        Get
            Return mnFibAreaPixelWidth
        End Get
    End Property

    Public Property SynchronizationIndex() As Integer
        Get
            Return mnSynchronizationIndex
        End Get
        Set(ByVal Value As Integer)
            mnSynchronizationIndex = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return mbVisible
        End Get
        Set(ByVal Value As Boolean)
            mbVisible = Value
        End Set
    End Property

    Public Property Enable3StatesCrosshairs() As Boolean
        Get
            Return mbEnable3StatesCrosshairs
        End Get
        Set(ByVal Value As Boolean)
            mbEnable3StatesCrosshairs = Value
        End Set
    End Property

    Public Property OptionDataValuesWinPos() As enuDataValuesWinPos
        Get
            Return mnUseDataValuesWinPos
        End Get
        Set(ByVal Value As enuDataValuesWinPos)
            mnUseDataValuesWinPos = Value
        End Set
    End Property

    Public Property HistoryBarDate() As Date
        Get
            Return mdHistoryBarDate
        End Get
        Set(ByVal Value As Date)
            mdHistoryBarDate = Value
        End Set
    End Property

    Public Property GraphMode() As AlbeTix.enuPCDGraphMode
        Get
            Return mnGraphMode
        End Get
        Set(ByVal Value As AlbeTix.enuPCDGraphMode)
            mnGraphMode = Value
        End Set
    End Property

    ''' <summary>The chart's template; a new one is applied at once and reported (TemplateChanged).</summary>
    Public Property Template() As CChartTemplate
        Get
            Return moTemplate
        End Get
        Set(ByVal Value As CChartTemplate)
            moTemplate = Value
            If Not moTemplate Is Nothing Then Call ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
            RaiseEvent TemplateChanged()
        End Set
    End Property

    ''' <summary>True while the price scale follows the data (not locked by the user).</summary>
    Public Property AutoScale() As Boolean
        Get
            Return Not mbLockAutoScale
        End Get
        Set(ByVal Value As Boolean)
            mbLockAutoScale = Not Value
        End Set
    End Property

    ''' <summary>The graphs drawn on the chart (trend lines, labels ...).</summary>
    Public ReadOnly Property Graphs() As List(Of IOTGraph)
        Get
            Return mcolGraphs
        End Get
    End Property

    ''' <summary>Marks the chart for a redraw; sReason tells the log why.</summary>
    Public Sub SetDirty(ByVal sReason As String)
        mbDirty = True
        mbDirtyGraphs = True
        If mbDebug Then modOTError.Log("CChart.SetDirty: " & sReason)
    End Sub

    ''' <summary>Selects oGraph (the one the mouse works on); the one selected before is let go.</summary>
    Private Sub GraphActivate(ByVal oGraph As IOTGraph)
        If Not moActiveGraph Is Nothing AndAlso Not moActiveGraph Is oGraph Then Call GraphDeActivate()
        moActiveGraph = oGraph
        If Not oGraph Is Nothing Then oGraph.Selected = True
    End Sub

    Private Sub GraphDeActivate()
        If Not moActiveGraph Is Nothing Then moActiveGraph.Selected = False
        moActiveGraph = Nothing
    End Sub

    ''' <summary>Whether a graph is drawn in the area.</summary>
    Private Function IsGraphInChartArea(ByVal nChartArea As enuChartArea) As Boolean
        Return mcolGraphs.Exists(Function(oGraph As IOTGraph) oGraph.GraphScale = nChartArea)
    End Function

    ''' <summary>Whether the pane holds more than one plot.</summary>
    Private Function IsMultiPlotsInChartArea(ByVal nChartArea As enuChartArea) As Boolean
        Return matPlotInfo(nChartArea).nNumPlots > 1
    End Function

    ''' <summary>Deletes every graph drawn in the area.</summary>
    Private Sub DeleteAllGraphsInArea(ByVal nChartZone As AlbeTix.enuPCDChartZone)
        Dim oGraph As Object
        mbDeletingAllGraphs = True
        Try
            For Each oGraph In mcolGraphs.FindAll(Function(o As IOTGraph) o.GraphScale = nChartZone)
                Call DeleteGraphObj(CType(oGraph, IOTGraph))
            Next oGraph
        Finally
            mbDeletingAllGraphs = False
        End Try
    End Sub

    ''' <summary>The highest of af() over the bars lStart..lEnd that exist (0..nNumRec-1); 0 when none.</summary>
    Private Overloads Function Max(ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nNumRec As Integer, ByVal af() As Single) As Single
        Dim fMax As Single = Single.MinValue
        For i As Integer = Math.Max(lStart, 0) To Math.Min(lEnd, Math.Min(nNumRec, af.Length) - 1)
            If af(i) > fMax Then fMax = af(i)
        Next i
        Return IIf(fMax = Single.MinValue, 0.0F, fMax)
    End Function

    ''' <summary>The lowest of af() over the bars lStart..lEnd that exist (0..nNumRec-1); 0 when none.</summary>
    Private Overloads Function Min(ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nNumRec As Integer, ByVal af() As Single) As Single
        Dim fMin As Single = Single.MaxValue
        For i As Integer = Math.Max(lStart, 0) To Math.Min(lEnd, Math.Min(nNumRec, af.Length) - 1)
            If af(i) < fMin Then fMin = af(i)
        Next i
        Return IIf(fMin = Single.MaxValue, 0.0F, fMin)
    End Function

    ' ---- The renderer: scales, coordinate conversion and the drawing of the chart's parts (a large job of its own). ----

    ''' <summary>Sets an area's user scale (bUserScale: bars and prices, bLogScale for a logarithmic price axis) or its device scale (pixels).</summary>
    Private Sub SetChartScale(ByVal nArea As Integer, ByVal bUserScale As Boolean, ByVal bLogScale As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Dim tScale As tScale
        tScale.fOriginX = fX
        tScale.fOriginY = fY
        tScale.fWidth = fWidth
        tScale.fHeight = fHeight
        If bUserScale Then
            matScales(nArea).tUserScale = tScale
            matScales(nArea).bLogScale = bLogScale
        Else
            matScales(nArea).tDevScale = tScale
        End If
    End Sub

    Private Sub RenderLine(ByVal nArea As Integer, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, ByVal bDashed As Boolean, ByVal nFlags As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub RenderText(ByVal nArea As Integer, ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal lColor As Integer, ByVal fXOffset As Single, ByVal fYOffset As Single, ByVal nFormat As AlbeTix.enuTextFormat)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Converts (fX, fY) between the area's user scale and device pixels (bToDevice: user to device).</summary>
    Public Sub ConvertCoordinates(ByVal nArea As Integer, ByVal bToDevice As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXOut As Single, ByRef fYOut As Single)
        Dim tUser As tScale = matScales(nArea).tUserScale
        Dim tDev As tScale = matScales(nArea).tDevScale
        Dim bLog As Boolean = matScales(nArea).bLogScale AndAlso tUser.fOriginY > 0 AndAlso tUser.fOriginY + tUser.fHeight > 0
        Dim fUserY0, fUserY1 As Double
        fUserY0 = tUser.fOriginY
        fUserY1 = tUser.fOriginY + tUser.fHeight
        If bLog Then
            fUserY0 = Math.Log(fUserY0)
            fUserY1 = Math.Log(fUserY1)
        End If
        If bToDevice Then
            ' user (bar, price) -> device (pixels)
            fXOut = IIf(tUser.fWidth = 0, tDev.fOriginX, tDev.fOriginX + (fX - tUser.fOriginX) * tDev.fWidth / tUser.fWidth)
            Dim fValue As Double = IIf(bLog AndAlso fY > 0, Math.Log(Math.Max(fY, Single.Epsilon)), fY)
            fYOut = IIf(fUserY1 = fUserY0, tDev.fOriginY, tDev.fOriginY + (fValue - fUserY0) * tDev.fHeight / (fUserY1 - fUserY0))
        Else
            ' device (pixels) -> user (bar, price)
            fXOut = IIf(tDev.fWidth = 0, tUser.fOriginX, tUser.fOriginX + (fX - tDev.fOriginX) * tUser.fWidth / tDev.fWidth)
            Dim fValue As Double = IIf(tDev.fHeight = 0, fUserY0, fUserY0 + (fY - tDev.fOriginY) * (fUserY1 - fUserY0) / tDev.fHeight)
            fYOut = IIf(bLog, Math.Exp(fValue), fValue)
        End If
    End Sub

    Private Sub FixFullPlotSize(ByVal fTotalUsableHeight As Single)
        Throw New NotImplementedException()
    End Sub

    Private Sub DrawTestIntervalMarks(ByVal dStart As Date, ByVal dEnd As Date, ByVal lTBORightDate As Integer, ByRef alTBO() As Integer, ByVal fBarWidth As Single)
        Throw New NotImplementedException()
    End Sub

    Private Sub SetDataValuesWinPosition(ByVal fX As Single, ByVal fY As Single)
        Throw New NotImplementedException()
    End Sub

    Public Function DrawTitle(ByVal bDraw As Boolean) As Single
        Throw New NotImplementedException()
    End Function

    Public Function DrawPriceScale(ByVal bDraw As Boolean, ByVal bBuffer As Boolean, ByVal fHeight As Single, ByVal fMin As Single, ByVal fMax As Single, ByVal fLastPrice As Single, ByVal bNoMoreData As Boolean) As Single
        Throw New NotImplementedException()
    End Function

    Public Function DrawDateScale(ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal bDraw As Boolean, ByVal bBuffer As Boolean, ByVal fWidth As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Function DrawVolumeScale(ByVal bDraw As Boolean, ByVal fMaxVolume As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Sub DrawLocks()
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawDividers(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lTBORightDate As Integer, ByVal lNumRec As Integer, ByVal lStart As Integer, ByRef alTBO() As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawControls()
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawRTStats()
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawHistoryBar(ByVal lTBOLeftDate As Integer, ByVal lTBORightDate As Integer, ByVal fMaxVolume As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawFibonacciLevels()
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawDataValuesWindow(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByVal bFlag2 As Boolean, ByVal bFlag1 As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub UpdateCrossHairs(ByVal bRefresh As Boolean, ByVal bRedraw As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub SetPriceAreaPixelOffset(ByVal nOffset As Integer)
        Throw New NotImplementedException()
    End Sub

    Private Function ShortButtons() As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Writes the chart's plots back into its template.</summary>
    Private Sub SavePlotsToTemplate()
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property AdjustDateOffsetTotal() As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property ChevronWidth() As Integer
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property FirstBarDate() As Date
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property LastBarDate() As Date
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property SelectedPlot() As IOTSystemPlotEx
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>The window handle of the chart's control (ctlChart sets it).</summary>
    Public Property ChartHandle() As Integer
        Get
            Return mnChartHandle
        End Get
        Set(ByVal Value As Integer)
            mnChartHandle = Value
        End Set
    End Property

    Public Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Throw New NotImplementedException()
    End Sub

End Class
