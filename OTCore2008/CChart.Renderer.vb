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
    Private mbShortButtons As Boolean
    Private mrDataValuesWin As RectangleF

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

    ''' <summary>The highest of af() over the bars at positions (TBOs) lStart..lEnd that exist (records 0..nNumRec-1); 0 when none.</summary>
    Private Overloads Function Max(ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nNumRec As Integer, ByVal af() As Single) As Single
        Dim fMax As Single = Single.MinValue
        Dim nFirst As Integer, nLast As Integer
        RecordRange(lStart, lEnd, nNumRec, af, nFirst, nLast)
        For i As Integer = nFirst To nLast
            If af(i) > fMax Then fMax = af(i)
        Next i
        Return IIf(fMax = Single.MinValue, 0.0F, fMax)
    End Function

    ''' <summary>The lowest of af() over the bars at positions (TBOs) lStart..lEnd that exist (records 0..nNumRec-1); 0 when none.</summary>
    Private Overloads Function Min(ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nNumRec As Integer, ByVal af() As Single) As Single
        Dim fMin As Single = Single.MaxValue
        Dim nFirst As Integer, nLast As Integer
        RecordRange(lStart, lEnd, nNumRec, af, nFirst, nLast)
        For i As Integer = nFirst To nLast
            If af(i) < fMin Then fMin = af(i)
        Next i
        Return IIf(fMin = Single.MaxValue, 0.0F, fMin)
    End Function

    ''' <summary>The records of the bars at positions lStart..lEnd (a left edge before the first bar starts at record 0).</summary>
    Private Sub RecordRange(ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nNumRec As Integer, ByVal af() As Single, ByRef nFirst As Integer, ByRef nLast As Integer)
        nLast = Math.Min(moDP.FindRecordByTBO(lEnd), Math.Min(nNumRec, af.Length) - 1)
        nFirst = moDP.FindRecordByTBO(lStart)
        If nFirst < 0 OrElse moDP.TBO(nFirst) < lStart Then nFirst = nFirst + 1
    End Sub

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
        ' A line between two points of the area's user scale, drawn in pixels (dashed with bDashed);
        ' a line flagged invisible is not drawn.
        Dim fDevX1 As Single, fDevY1 As Single, fDevX2 As Single, fDevY2 As Single
        If (nFlags And enuLineFlags.enuLineInvisible) <> 0 Then Exit Sub
        ConvertCoordinates(nArea, True, fX1, fY1, fDevX1, fDevY1)
        ConvertCoordinates(nArea, True, fX2, fY2, fDevX2, fDevY2)
        moPicture.LineStyle = IIf(bDashed, enuLineStyle.enuLineStyleDot, enuLineStyle.enuLineStyleSolid)
        moPicture.Line(0, fDevX1, fDevY1, fDevX2, fDevY2, lColor)
        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
    End Sub

    ''' <summary>Text whose top left corner is the point (fX, fY) of the area's user scale moved by (fXOffset, fYOffset) pixels.</summary>
    Public Sub RenderText(ByVal nArea As Integer, ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal lColor As Integer, ByVal fXOffset As Single, ByVal fYOffset As Single, ByVal nFormat As AlbeTix.enuTextFormat)
        Dim fDevX As Single, fDevY As Single
        ConvertCoordinates(nArea, True, fX, fY, fDevX, fDevY)
        moPicture.Text(sText, fDevX + fXOffset, fDevY + fYOffset, 0, 0, lColor, moFont, nFormat)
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

    ''' <summary>An area's device rectangle, top down.</summary>
    Private Function AreaRect(ByVal nArea As Integer) As tScale
        Dim tScale As tScale = matScales(nArea).tDevScale
        Call MakeScreenScale(tScale)
        Return tScale
    End Function

    ''' <summary>A free scale after the chart's own areas (one freed by DestroyScale, else a new one).</summary>
    Private Function NewChartScale() As Integer
        Dim nScale As Integer
        For nScale = enuChartArea.enuChartAreaZMin + 1 To UBound(matScales)
            With matScales(nScale)
                If .tDevScale.fWidth = 0 And .tDevScale.fHeight = 0 And .tUserScale.fWidth = 0 And .tUserScale.fHeight = 0 Then Return nScale
            End With
        Next
        nScale = UBound(matScales) + 1
        ReDim Preserve matScales(nScale)
        mlNumScales = nScale + 1
        Return nScale
    End Function

    ''' <summary>
    ''' Shares the usable height out: each visible indicator pane its percentage (a new one 1 / (panes + 5)),
    ''' the volume pane its percentage, the price pane the rest; the full plot area spans the panes.
    ''' </summary>
    Private Sub FixFullPlotSize(ByVal fTotalUsableHeight As Single)
        Dim nArea As Integer
        Dim nPanes As Integer
        mnNumFullPlots = 0
        For nArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nArea).bVisible Then mnNumFullPlots = mnNumFullPlots + 1
        Next
        For nArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nArea).bVisible Then
                If matPlotInfo(nArea).fHeightPercent <= 0 Then matPlotInfo(nArea).fHeightPercent = 1 / (mnNumFullPlots + 5)
                matPlotInfo(nArea).nHeight = CInt(fTotalUsableHeight * matPlotInfo(nArea).fHeightPercent)
                nPanes = nPanes + matPlotInfo(nArea).nHeight
            Else
                matPlotInfo(nArea).nHeight = 0
            End If
        Next
        matPlotInfo(nVOLUMEPLOT).nHeight = CInt(fTotalUsableHeight * matPlotInfo(nVOLUMEPLOT).fHeightPercent)
        matPlotInfo(enuChartArea.enuChartAreaFullPlot).nHeight = nPanes
        matPlotInfo(nPRICEPLOT).nHeight = Math.Max(0, CInt(fTotalUsableHeight) - matPlotInfo(nVOLUMEPLOT).nHeight - nPanes)
    End Sub

    ''' <summary>Dashed vertical lines through the price pane at the bars of dStart and dEnd (back-test or forward-test period).</summary>
    Private Sub DrawTestIntervalMarks(ByVal dStart As Date, ByVal dEnd As Date, ByVal lTBORightDate As Integer, ByRef alTBO() As Integer, ByVal fBarWidth As Single)
        Dim tUser As tScale = matScales(enuChartArea.enuChartAreaPrice).tUserScale
        For Each dMark As Date In New Date() {dStart, dEnd}
            If dMark = Date.MinValue Then Continue For
            Dim lTBO As Integer = moDP.TradePeriodPC.ConvertDateToTBO(dMark)
            If lTBO > tUser.fOriginX And lTBO < tUser.fOriginX + tUser.fWidth And lTBO <= lTBORightDate Then
                RenderLine(enuChartArea.enuChartAreaPrice, lTBO - fBarWidth, tUser.fOriginY, lTBO - fBarWidth, tUser.fOriginY + tUser.fHeight, mlColorBTMarks, True, 0)
            End If
        Next
    End Sub

    ''' <summary>A data-values window in a top corner moves to the other one when the mouse comes over it.</summary>
    Private Sub SetDataValuesWinPosition(ByVal fX As Single, ByVal fY As Single)
        If Not mrDataValuesWin.Contains(fX, fY) Then Exit Sub
        If mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopLeftWin Then
            mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopRightWin
        ElseIf mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopRightWin Then
            mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopLeftWin
        End If
    End Sub

    ''' <summary>The title row (symbol, name, period and the last bar in view); returns its height.</summary>
    Public Function DrawTitle(ByVal bDraw As Boolean) As Single
        Dim fHeight As Single = moPicture.TextHeight("Ag") + 2 * mfOnePixelSizeY
        If Not bDraw Or Not mbTitlebarVisible Then Return fHeight

        Dim oPeriod As New OTUtility2008.CPeriod
        oPeriod.Periodicity = mnPeriodicity
        oPeriod.Compression = mnCompression
        Dim sTitle As String = mtSymbolInfo.sSymbol
        If Len(mtSymbolInfo.sName) > 0 Then sTitle = sTitle & " - " & mtSymbolInfo.sName
        sTitle = sTitle & "   " & oPeriod.ShortDescriptionTL
        If Not moDP Is Nothing Then
            Dim nRec As Integer = moDP.FindRecordByTBO(mlTBORightDate)
            If nRec >= 0 And nRec < DirectCast(moDP, CNSDPBase).NumRec Then
                With DirectCast(moDP, CNSDPBase)
                    sTitle = sTitle & "   " & Format(.Date(nRec), "d") & "  O " & OTUtility2008.CUtility.FormatPrice(.Open(nRec)) & "  H " & OTUtility2008.CUtility.FormatPrice(.High(nRec)) & _
                        "  L " & OTUtility2008.CUtility.FormatPrice(.Low(nRec)) & "  C " & OTUtility2008.CUtility.FormatPrice(.Close(nRec)) & "  V " & OTUtility2008.CUtility.FormatVolume(.Volume(nRec))
                End With
            End If
        End If
        Dim tTitle As tScale = AreaRect(enuChartArea.enuChartAreaTitlePure)
        moPicture.ClipText(tTitle.fOriginX + 2 * mfOnePixelSizeX, tTitle.fOriginY + mfOnePixelSizeY, 0, tTitle.fOriginX, tTitle.fOriginX + tTitle.fWidth, tTitle.fOriginY, tTitle.fOriginY + tTitle.fHeight, sTitle, mlColorTitle, moFont)
        Return fHeight
    End Function

    ''' <summary>The step between price labels: 1, 2 or 5 times a power of ten, giving about nLabels labels over fRange.</summary>
    Private Shared Function ScaleStep(ByVal fRange As Double, ByVal nLabels As Integer) As Double
        If fRange <= 0 Or nLabels < 1 Then Return 1
        Dim dRaw As Double = fRange / nLabels
        Dim dPower As Double = 10 ^ Math.Floor(Math.Log10(dRaw))
        For Each dFactor As Double In New Double() {1, 2, 5, 10}
            If dFactor * dPower >= dRaw Then Return dFactor * dPower
        Next
        Return 10 * dPower
    End Function

    ''' <summary>A price label with as many decimals as the step needs.</summary>
    Private Shared Function PriceLabel(ByVal dValue As Double, ByVal dStep As Double) As String
        Dim nDecimals As Integer = Math.Max(0, CInt(Math.Ceiling(-Math.Log10(dStep))))
        Return dValue.ToString("F" & nDecimals)
    End Function

    ''' <summary>
    ''' The price scale strip: labels and ticks (into the buffer being filled), or with bBuffer the grid
    ''' lines across the price pane and the marker of the last price (its own buffers). Returns the width
    ''' the strip needs for fHeight pixels of prices fMin to fMax.
    ''' </summary>
    Public Function DrawPriceScale(ByVal bDraw As Boolean, ByVal bBuffer As Boolean, ByVal fHeight As Single, ByVal fMin As Single, ByVal fMax As Single, ByVal fLastPrice As Single, ByVal bNoMoreData As Boolean) As Single
        Dim fTextHeight As Single = moPicture.TextHeight("0")
        Dim dStep As Double = ScaleStep(fMax - fMin, Math.Max(1, CInt(fHeight / (2.5F * fTextHeight))))
        Dim dFirst As Double = Math.Ceiling(fMin / dStep) * dStep
        Dim fWidth As Single = moPicture.TextWidth(PriceLabel(fMax, dStep)) + 10 * mfOnePixelSizeX
        Dim dValue As Double
        fWidth = Math.Max(fWidth, moPicture.TextWidth(PriceLabel(fMin, dStep)) + 10 * mfOnePixelSizeX)
        If Not bDraw Then Return fWidth

        Dim tStrip As tScale = AreaRect(enuChartArea.enuChartAreaPriceScale)
        Dim fX As Single, fY As Single
        If Not bBuffer Then
            dValue = dFirst
            Do While dValue <= fMax And dStep > 0
                ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, dValue, fX, fY)
                moPicture.Line(0, tStrip.fOriginX, fY, tStrip.fOriginX + 4 * mfOnePixelSizeX, fY, mlColorText)
                If fY - fTextHeight / 2 > tStrip.fOriginY And fY + fTextHeight / 2 < tStrip.fOriginY + tStrip.fHeight Then
                    moPicture.Text(PriceLabel(dValue, dStep), tStrip.fOriginX + 6 * mfOnePixelSizeX, fY - fTextHeight / 2, 0, 0, mlColorText, moFont)
                End If
                dValue = dValue + dStep
            Loop
            Return fWidth
        End If

        moPicture.ClearBuffer(mlPriceGridBuffer)
        moPicture.ClearBuffer(mlPriceScaleBuffer)
        moPicture.ClearBuffer(mlPriceScaleBuffer2)
        If mbShowGrid Then
            ' The grid scale spans the price pane from 0 to 1 across, in prices up.
            moPicture.EnableBuffer(mlPriceGridBuffer, True, mlPriceGridScale)
            moPicture.LineStyle = enuLineStyle.enuLineStyleDot
            dValue = dFirst
            Do While dValue <= fMax And dStep > 0
                moPicture.Line(0, 0, dValue, 1, dValue, mlColorGrid)
                dValue = dValue + dStep
            Loop
            moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        End If
        If fLastPrice >= fMin And fLastPrice <= fMax Then
            ' The last price in view; the newest bar's (bNoMoreData) shows with that bar.
            moPicture.EnableBuffer(IIf(bNoMoreData, mlPriceScaleBuffer2, mlPriceScaleBuffer), True, 0)
            ConvertCoordinates(enuChartArea.enuChartAreaPriceScale, True, 0, fLastPrice, fX, fY)
            moPicture.Line(enuLineFlags.BF, tStrip.fOriginX + mfOnePixelSizeX, fY - fTextHeight / 2, tStrip.fOriginX + tStrip.fWidth - mfOnePixelSizeX, fY + fTextHeight / 2, mlColorText)
            moPicture.Text(OTUtility2008.CUtility.FormatPrice(fLastPrice), tStrip.fOriginX + 6 * mfOnePixelSizeX, fY - fTextHeight / 2, 0, 0, mlColorBackground And &HFFFFFF, moFont)
        End If
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
        Return fWidth
    End Function

    ''' <summary>The date of a bar position (TBO), also past the last bar.</summary>
    Private Function TBODate(ByVal lTBO As Integer) As Date
        Dim nRec As Integer = moDP.FindRecordByTBO(lTBO)
        If nRec >= 0 AndAlso moDP.TBO(nRec) = lTBO Then Return DirectCast(moDP, CNSDPBase).Date(nRec)
        Return moDP.TradePeriodPC.ConvertTBOToDate(lTBO)
    End Function

    ''' <summary>
    ''' The date strip over the price pane: labels at regular bars with their ticks, or with bBuffer the
    ''' grid lines at those bars. Returns the height the strip needs.
    ''' </summary>
    Public Function DrawDateScale(ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal bDraw As Boolean, ByVal bBuffer As Boolean, ByVal fWidth As Single) As Single
        Dim fHeight As Single = moPicture.TextHeight("0") + 6 * mfOnePixelSizeY
        If Not bDraw Or moDP Is Nothing Or lEndTBO < lStartTBO Or fWidth <= 0 Then Return fHeight

        Dim sFormat As String
        Select Case mnPeriodicity
            Case enuPeriodicity.enuPeriodMinutes : sFormat = "HH:mm"
            Case enuPeriodicity.enuPeriodicityDaily, enuPeriodicity.enuPeriodicityWeekly : sFormat = "d MMM yy"
            Case Else : sFormat = "MMM yyyy"
        End Select
        Dim fLabelWidth As Single = moPicture.TextWidth(Format(#12/28/2000#, sFormat) & "  ")
        Dim nStep As Integer = Math.Max(1, CInt(Math.Ceiling((lEndTBO - lStartTBO + 1) / Math.Max(1, Int(fWidth / fLabelWidth)))))
        Dim tPrice As tScale = matScales(enuChartArea.enuChartAreaPrice).tUserScale
        Dim tDates As tScale = AreaRect(enuChartArea.enuChartAreaDates)
        Dim fX As Single, fY As Single
        Dim lTBO As Integer = CInt(Math.Ceiling(lStartTBO / nStep)) * nStep
        Do While lTBO <= lEndTBO
            If bBuffer Then
                If mbShowGrid Then RenderLine(enuChartArea.enuChartAreaPrice, lTBO, tPrice.fOriginY, lTBO, tPrice.fOriginY + tPrice.fHeight, mlColorGrid, True, 0)
            Else
                ConvertCoordinates(enuChartArea.enuChartAreaDates, True, lTBO, 0, fX, fY)
                moPicture.Line(0, fX, tDates.fOriginY + tDates.fHeight - 3 * mfOnePixelSizeY, fX, tDates.fOriginY + tDates.fHeight, mlColorText)
                Dim sLabel As String = Format(TBODate(lTBO), sFormat)
                Dim fTextWidth As Single = moPicture.TextWidth(sLabel)
                If fX - fTextWidth / 2 >= tDates.fOriginX And fX + fTextWidth / 2 <= tDates.fOriginX + tDates.fWidth Then
                    moPicture.Text(sLabel, fX - fTextWidth / 2, tDates.fOriginY + mfOnePixelSizeY, 0, 0, mlColorText, moFont)
                End If
            End If
            lTBO = lTBO + nStep
        Loop
        Return fHeight
    End Function

    ''' <summary>A volume in thousands (K) or millions (M).</summary>
    Private Shared Function VolumeLabel(ByVal fVolume As Double) As String
        If fVolume >= 1000000.0 Then Return (fVolume / 1000000.0).ToString("0.#") & "M"
        If fVolume >= 1000.0 Then Return (fVolume / 1000.0).ToString("0.#") & "K"
        Return fVolume.ToString("0")
    End Function

    ''' <summary>The volume scale strip (the highest volume and its half); returns the width it needs.</summary>
    Public Function DrawVolumeScale(ByVal bDraw As Boolean, ByVal fMaxVolume As Single) As Single
        Dim fWidth As Single = moPicture.TextWidth(VolumeLabel(fMaxVolume)) + 10 * mfOnePixelSizeX
        If Not bDraw Then Return fWidth
        Dim tStrip As tScale = AreaRect(enuChartArea.enuChartAreaVolumeScale)
        Dim fTextHeight As Single = moPicture.TextHeight("0")
        If tStrip.fHeight < fTextHeight Then Return fWidth
        Dim fX As Single, fY As Single
        For Each fVolume As Single In New Single() {fMaxVolume, fMaxVolume / 2}
            ConvertCoordinates(enuChartArea.enuChartAreaVolumeScale, True, 0, fVolume, fX, fY)
            moPicture.Line(0, tStrip.fOriginX, fY, tStrip.fOriginX + 4 * mfOnePixelSizeX, fY, mlColorText)
            moPicture.Text(VolumeLabel(fVolume), tStrip.fOriginX + 6 * mfOnePixelSizeX, Math.Max(tStrip.fOriginY, fY - fTextHeight / 2), 0, 0, mlColorText, moFont)
        Next
        Return fWidth
    End Function

    ''' <summary>One button: its box (filled when pressed) and its label.</summary>
    Private Sub DrawButton(ByVal nArea As enuChartArea, ByVal sText As String, ByVal bPressed As Boolean)
        Dim tButton As tScale = AreaRect(nArea)
        If tButton.fWidth <= 1 Then Exit Sub
        If bPressed Then moPicture.Line(enuLineFlags.BF, tButton.fOriginX, tButton.fOriginY, tButton.fOriginX + tButton.fWidth, tButton.fOriginY + tButton.fHeight, mlColorGrid)
        moPicture.Line(enuLineFlags.B, tButton.fOriginX, tButton.fOriginY, tButton.fOriginX + tButton.fWidth, tButton.fOriginY + tButton.fHeight, mlColorDivider)
        moPicture.ClipText(tButton.fOriginX + 2 * mfOnePixelSizeX, tButton.fOriginY + mfOnePixelSizeY, 0, tButton.fOriginX, tButton.fOriginX + tButton.fWidth, tButton.fOriginY, tButton.fOriginY + tButton.fHeight, sText, IIf(bPressed, mlColorBackground And &HFFFFFF, mlColorText), moFont)
    End Sub

    ''' <summary>The lock buttons of the control row (the scale lock always, the others when the locks show), in their own buffer.</summary>
    Public Sub DrawLocks()
        moPicture.ClearBuffer(mlLocksBuffer)
        moPicture.EnableBuffer(mlLocksBuffer, True, 0)
        DrawButton(enuChartArea.enuChartAreaLockAutoScale, IIf(mbShortButtons, "  S", "  Scale"), mbLockAutoScale)
        If mbLocksVisible Then
            If mbGroupLockVisible Then DrawButton(enuChartArea.enuChartAreaLockGroup, IIf(mbShortButtons, TL("G"), TL("Group")), False)
            DrawButton(enuChartArea.enuChartAreaLockSynchronization, " " & mnSynchronizationIndex & " ", mnSynchronizationIndex <> 0)
            DrawButton(enuChartArea.enuChartAreaLockSymbol, "  " & LockSymbolText(mbShortButtons), mnLockType <> 0)
            Dim oPeriod As New OTUtility2008.CPeriod
            oPeriod.Periodicity = mnPeriodicity
            oPeriod.Compression = mnCompression
            DrawButton(enuChartArea.enuChartAreaLockTimeFrame, IIf(mbLockTimeFrame, "  " & oPeriod.ShortDescriptionTL & " ", IIf(mbShortButtons, "  P", "  Period")), mbLockTimeFrame)
        End If
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
    End Sub

    ''' <summary>
    ''' The chart's background and the lines between its parts: under the title and control rows, above
    ''' the price pane, each indicator pane, the volume pane and the signals, and along the scale strip.
    ''' </summary>
    Public Sub DrawDividers(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lTBORightDate As Integer, ByVal lNumRec As Integer, ByVal lStart As Integer, ByRef alTBO() As Integer)
        moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, mlColorBackground)
        Dim tPrice As tScale = AreaRect(enuChartArea.enuChartAreaPrice)
        For Each nArea As Integer In New Integer() {enuChartArea.enuChartAreaTemplate, enuChartArea.enuChartAreaPrice, enuChartArea.enuChartAreaVolume, enuChartArea.enuChartAreaSignals}
            Dim tArea As tScale = AreaRect(nArea)
            If tArea.fHeight > 1 Then moPicture.Line(0, fX, tArea.fOriginY, fX + fWidth, tArea.fOriginY, mlColorDivider)
        Next
        For nArea As Integer = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nArea).bVisible Then moPicture.Line(0, fX, AreaRect(nArea).fOriginY, fX + fWidth, AreaRect(nArea).fOriginY, mlColorDivider)
        Next
        Dim tStrip As tScale = AreaRect(enuChartArea.enuChartAreaPriceScale)
        Dim fStripX As Single = IIf(mbScaleAtLeft, tStrip.fOriginX + tStrip.fWidth, tStrip.fOriginX)
        moPicture.Line(0, fStripX, tPrice.fOriginY, fStripX, fY + fHeight, mlColorDivider)
    End Sub

    ''' <summary>The window buttons of the title row (close, and maximize, restore, minimize for the other states) and the template's name.</summary>
    Public Sub DrawControls()
        If mbTitlebarVisible Then
            DrawWindowButton(enuChartArea.enuChartAreaControlsClose)
            If mnWindowState <> FormWindowState.Maximized Then DrawWindowButton(enuChartArea.enuChartAreaControlsMaximize)
            If mnWindowState <> FormWindowState.Normal Then DrawWindowButton(enuChartArea.enuChartAreaControlsRestore)
            If mnWindowState <> FormWindowState.Minimized Then DrawWindowButton(enuChartArea.enuChartAreaControlsMinimize)
        End If
        If Not moTemplate Is Nothing Then
            Dim tTemplate As tScale = AreaRect(enuChartArea.enuChartAreaTemplate)
            moPicture.Text(IIf(mbShortButtons, TL(" T: "), TL("  Template: ")) & IIf(moTemplate.Custom, "(custom)", moTemplate.Name), tTemplate.fOriginX, tTemplate.fOriginY + mfOnePixelSizeY, 0, 0, mlColorText, moFont)
        End If
    End Sub

    Private Sub DrawWindowButton(ByVal nArea As enuChartArea)
        Dim tButton As tScale = AreaRect(nArea)
        If tButton.fWidth <= 2 Then Exit Sub
        Dim fInset As Single = 3 * mfOnePixelSizeX
        moPicture.Line(enuLineFlags.B, tButton.fOriginX, tButton.fOriginY + mfOnePixelSizeY, tButton.fOriginX + tButton.fWidth, tButton.fOriginY + tButton.fHeight - mfOnePixelSizeY, mlColorDivider)
        Select Case nArea
            Case enuChartArea.enuChartAreaControlsClose
                moPicture.Line(0, tButton.fOriginX + fInset, tButton.fOriginY + fInset, tButton.fOriginX + tButton.fWidth - fInset, tButton.fOriginY + tButton.fHeight - fInset, mlColorText)
                moPicture.Line(0, tButton.fOriginX + fInset, tButton.fOriginY + tButton.fHeight - fInset, tButton.fOriginX + tButton.fWidth - fInset, tButton.fOriginY + fInset, mlColorText)
            Case enuChartArea.enuChartAreaControlsMaximize
                moPicture.Line(enuLineFlags.B, tButton.fOriginX + fInset, tButton.fOriginY + fInset, tButton.fOriginX + tButton.fWidth - fInset, tButton.fOriginY + tButton.fHeight - fInset, mlColorText)
            Case enuChartArea.enuChartAreaControlsRestore
                moPicture.Line(enuLineFlags.B, tButton.fOriginX + fInset, tButton.fOriginY + 2 * fInset, tButton.fOriginX + tButton.fWidth - 2 * fInset, tButton.fOriginY + tButton.fHeight - fInset, mlColorText)
            Case enuChartArea.enuChartAreaControlsMinimize
                moPicture.Line(0, tButton.fOriginX + fInset, tButton.fOriginY + tButton.fHeight - fInset, tButton.fOriginX + tButton.fWidth - fInset, tButton.fOriginY + tButton.fHeight - fInset, mlColorText)
        End Select
    End Sub

    ''' <summary>On a real-time profile, the last trade of the bar in view in the bid/ask area (front buffer).</summary>
    Public Sub DrawRTStats()
        If OTUtility2008.modMain.goProfile Is Nothing OrElse Not OTUtility2008.modMain.goProfile.IsRTProfile OrElse moDP Is Nothing OrElse Not mbShowBidAsk Then Exit Sub
        Dim nRec As Integer = moDP.FindRecordByTBO(mlTBORightDate)
        If nRec < 0 Then Exit Sub
        Dim tArea As tScale = AreaRect(enuChartArea.enuChartAreaBidAsk)
        If tArea.fWidth <= 1 Then Exit Sub
        moPicture.EnableBuffer(mlFrontBuffer, True, 0)
        With DirectCast(moDP, CNSDPBase)
            moPicture.ClipText(tArea.fOriginX, tArea.fOriginY + mfOnePixelSizeY, 0, tArea.fOriginX, tArea.fOriginX + tArea.fWidth, tArea.fOriginY, tArea.fOriginY + tArea.fHeight, _
                TL("Last") & " " & OTUtility2008.CUtility.FormatPrice(.Close(nRec)) & "  " & Format(.Date(nRec), "T"), mlColorRTStatsText, moFont)
        End With
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
    End Sub

    ''' <summary>The history marker: a dashed line through price and volume at the history bar's date (front buffer).</summary>
    Public Sub DrawHistoryBar(ByVal lTBOLeftDate As Integer, ByVal lTBORightDate As Integer, ByVal fMaxVolume As Single)
        moPicture.ClearBuffer(mlFrontBuffer)
        If Not mbHistoryBarVisible Or moDP Is Nothing OrElse UserDisabledWarningMarks() Then Exit Sub
        Dim lTBO As Integer = moDP.TradePeriodPC.ConvertDateToTBO(mdHistoryBarDate)
        If lTBO < lTBOLeftDate Or lTBO > lTBORightDate Then Exit Sub
        Dim tPrice As tScale = matScales(enuChartArea.enuChartAreaPrice).tUserScale
        moPicture.EnableBuffer(mlFrontBuffer, True, 0)
        RenderLine(enuChartArea.enuChartAreaPrice, lTBO, tPrice.fOriginY, lTBO, tPrice.fOriginY + tPrice.fHeight, mlColorHistoryMarker, True, 0)
        RenderLine(enuChartArea.enuChartAreaVolume, lTBO, 0, lTBO, fMaxVolume * mfVOLUMESLACK, mlColorHistoryMarker, True, 0)
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
    End Sub

    ''' <summary>
    ''' For each term whose Fibonacci strip is on, the retracement levels (0, 23.6, 38.2, 50, 61.8 and 100%)
    ''' of the range of the bars in view: the last third of them for the short term, two thirds for the
    ''' medium term, all for the long term.
    ''' </summary>
    Public Sub DrawFibonacciLevels()
        moPicture.ClearBuffer(mlFibonacciBuffer)
        If moDP Is Nothing Then Exit Sub
        Dim nLeft As Integer = Math.Max(0, moDP.FindRecordByTBO(mlTBOLeftDate))
        Dim nRight As Integer = moDP.FindRecordByTBO(mlTBORightDate)
        If nRight < nLeft Then Exit Sub
        moPicture.EnableBuffer(mlFibonacciBuffer, True, 0)
        Dim anAreas() As Integer = {enuChartArea.enuChartAreaFibST, enuChartArea.enuChartAreaFibMT, enuChartArea.enuChartAreaFibLT}
        Dim anTerms() As enuTerm = {enuTerm.enuShortTerm, enuTerm.enuMediumTerm, enuTerm.enuLongTerm}
        For i As Integer = 0 To 2
            If Not goPatternMgr.FibonacciEnabled(anTerms(i)) Then Continue For
            Dim nFirst As Integer = moDP.TBO(nRight - (nRight - nLeft) * (i + 1) \ 3)
            Dim fHigh As Single = Max(nFirst, moDP.TBO(nRight), DirectCast(moDP, CNSDPBase).NumRec, DirectCast(moDP, CNSDPBase).ArrHigh())
            Dim fLow As Single = Min(nFirst, moDP.TBO(nRight), DirectCast(moDP, CNSDPBase).NumRec, DirectCast(moDP, CNSDPBase).ArrLow())
            For Each fLevel As Single In New Single() {0, 0.236F, 0.382F, 0.5F, 0.618F, 1}
                Dim fPrice As Single = fLow + (fHigh - fLow) * fLevel
                RenderLine(anAreas(i), 0, fPrice, 1, fPrice, mlColorText, False, 0)
            Next
        Next
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
    End Sub

    ''' <summary>
    ''' The data-values window (its own buffer): date, open, high, low, close and volume of the bar under
    ''' the crosshairs (else the last bar in view), in the corner chosen or beside the mouse.
    ''' </summary>
    Public Sub DrawDataValuesWindow(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByVal bFlag2 As Boolean, ByVal bFlag1 As Boolean)
        moPicture.ClearBuffer(mlDataValuesBuffer)
        mrDataValuesWin = RectangleF.Empty
        If mnUseDataValuesWinPos = enuDataValuesWinPos.enuNoWin Or lNumRec <= 0 Then Exit Sub
        Dim nRec As Integer = moDP.FindRecordByTBO(mlTBORightDate)
        If mnCrosshairsState <> enuCrosshairsStates.enuCrosshairsOff And WithinArea(enuChartArea.enuChartAreaPrice, mfCrosshairsX, mfCrosshairsY, True) Then
            Dim fTBO As Single, fPrice As Single
            ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, mfCrosshairsX, mfCrosshairsY, fTBO, fPrice)
            nRec = moDP.FindRecordByTBO(CInt(Math.Round(fTBO)))
        End If
        If nRec < 0 Or nRec >= lNumRec Then Exit Sub

        Dim asLines() As String = {Format(adDate(nRec), "d"), TL("Open") & " " & OTUtility2008.CUtility.FormatPrice(afOpen(nRec)), TL("High") & " " & OTUtility2008.CUtility.FormatPrice(afHigh(nRec)), _
            TL("Low") & " " & OTUtility2008.CUtility.FormatPrice(afLow(nRec)), TL("Close") & " " & OTUtility2008.CUtility.FormatPrice(afClose(nRec)), TL("Volume") & " " & OTUtility2008.CUtility.FormatVolume(afVolume(nRec))}
        Dim fLine As Single = moPicture.TextHeight("0")
        Dim fWidth As Single
        For Each sLine As String In asLines
            fWidth = Math.Max(fWidth, moPicture.TextWidth(sLine))
        Next
        fWidth = fWidth + 8 * mfOnePixelSizeX
        Dim fHeight As Single = fLine * asLines.Length + 6 * mfOnePixelSizeY
        Dim tPrice As tScale = AreaRect(enuChartArea.enuChartAreaPrice)
        Dim fX As Single = tPrice.fOriginX + 4 * mfOnePixelSizeX, fY As Single = tPrice.fOriginY + 4 * mfOnePixelSizeY
        If mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopRightWin Then
            fX = tPrice.fOriginX + tPrice.fWidth - fWidth - 4 * mfOnePixelSizeX
        ElseIf mnUseDataValuesWinPos = enuDataValuesWinPos.enuFollowMouseWin Then
            fX = Math.Min(mfCrosshairsX + 12 * mfOnePixelSizeX, tPrice.fOriginX + tPrice.fWidth - fWidth)
            fY = Math.Min(mfCrosshairsY + 12 * mfOnePixelSizeY, tPrice.fOriginY + tPrice.fHeight - fHeight)
        End If
        mrDataValuesWin = New RectangleF(fX, fY, fWidth, fHeight)
        moPicture.EnableBuffer(mlDataValuesBuffer, True, 0)
        moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, mlColorDataValuesBackground)
        moPicture.Line(enuLineFlags.B, fX, fY, fX + fWidth, fY + fHeight, mlColorDataValuesText)
        For i As Integer = 0 To asLines.Length - 1
            moPicture.Text(asLines(i), fX + 4 * mfOnePixelSizeX, fY + 3 * mfOnePixelSizeY + i * fLine, 0, 0, mlColorDataValuesText, moFont)
        Next
        moPicture.EnableBuffer(mlBackBuffer, True, 0)
    End Sub

    ''' <summary>
    ''' Draws the crosshairs straight onto the picture (not into a buffer) through the price and volume
    ''' panes; bRedraw tells whether they were drawn, bRefresh whether the data values need a new paint.
    ''' </summary>
    Public Sub UpdateCrossHairs(ByRef bRefresh As Boolean, ByRef bRedraw As Boolean)
        bRedraw = False
        If mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff Or moPicture Is Nothing Then Exit Sub
        Dim tPrice As tScale = AreaRect(enuChartArea.enuChartAreaPrice)
        Dim tVolume As tScale = AreaRect(enuChartArea.enuChartAreaVolume)
        If Not (WithinArea(enuChartArea.enuChartAreaPrice, mfCrosshairsX, mfCrosshairsY, True) Or WithinArea(enuChartArea.enuChartAreaVolume, mfCrosshairsX, mfCrosshairsY, True)) Then Exit Sub
        moPicture.Line(0, mfCrosshairsX, tPrice.fOriginY, mfCrosshairsX, Math.Max(tPrice.fOriginY + tPrice.fHeight, tVolume.fOriginY + tVolume.fHeight), mlColorCrossHairs)
        moPicture.Line(0, tPrice.fOriginX, mfCrosshairsY, tPrice.fOriginX + tPrice.fWidth, mfCrosshairsY, mlColorCrossHairs)
        mbCrosshairsPrevVisible = True
        bRedraw = True
        bRefresh = bRefresh Or mnUseDataValuesWinPos = enuDataValuesWinPos.enuFollowMouseWin
    End Sub

    ''' <summary>The width (pixels) the user gave the price scale strip; the chart is laid out again.</summary>
    Public Sub SetPriceAreaPixelOffset(ByVal nOffset As Integer)
        mnPriceAreaPixelOffset = nOffset
        Call SetDirty("SetPriceAreaPixelOffset")
    End Sub

    ''' <summary>
    ''' Run by CalculateAreas right after laying the areas out with long labels: True (kept for drawing the
    ''' buttons) when the lock buttons then reach into the template's name.
    ''' </summary>
    Private Function ShortButtons() As Boolean
        Dim tTemplate As tScale = AreaRect(enuChartArea.enuChartAreaTemplate)
        Dim tLocks As tScale = AreaRect(IIf(mbLocksVisible, enuChartArea.enuChartAreaLockTimeFrame, enuChartArea.enuChartAreaLockAutoScale))
        mbShortButtons = tTemplate.fOriginX + tTemplate.fWidth + 15 * mfOnePixelSizeX > tLocks.fOriginX
        Return mbShortButtons
    End Function

    ''' <summary>Writes the chart's plots back into its template (each plotted object and the pane it is in).</summary>
    Private Sub SavePlotsToTemplate()
        For Each oPlot As IOTSystemPlotEx In mcolPlots
            Dim oPlottable As INSPlottable = TryCast(oPlot.GetChild, INSPlottable)
            If oPlottable Is Nothing Then Continue For
            moTemplate.UpdateTemplate(oPlottable)
            moTemplate.UpdatePlotArea(oPlot.ProgID, 0, oPlot.PlotArea)
        Next
    End Sub

    ''' <summary>The bars the view is moved by: the user's date offset plus the template's pixel offset in bars.</summary>
    Public ReadOnly Property AdjustDateOffsetTotal() As Single
        Get
            Return mfAdjustDateOffset + DateOffsetPixelToTBO()
        End Get
    End Property

    ''' <summary>The width (pixels) of the chevron area as last laid out.</summary>
    Public ReadOnly Property ChevronWidth() As Integer
        Get
            Return CInt(Math.Abs(matScales(enuChartArea.enuChartAreaChevron).tDevScale.fWidth))
        End Get
    End Property

    ''' <summary>The date of the first bar in view.</summary>
    Public ReadOnly Property FirstBarDate() As Date
        Get
            If moDP Is Nothing OrElse DirectCast(moDP, CNSDPBase).NumRec = 0 Then Return Date.MinValue
            Return DirectCast(moDP, CNSDPBase).Date(Math.Max(0, moDP.FindRecordByTBO(mlTBOLeftDate)))
        End Get
    End Property

    ''' <summary>The date of the last bar in view.</summary>
    Public ReadOnly Property LastBarDate() As Date
        Get
            If moDP Is Nothing OrElse DirectCast(moDP, CNSDPBase).NumRec = 0 Then Return Date.MinValue
            Return DirectCast(moDP, CNSDPBase).Date(Math.Max(0, moDP.FindRecordByTBO(mlTBORightDate)))
        End Get
    End Property

    ''' <summary>The plot selected on the chart (Nothing when none is).</summary>
    Public ReadOnly Property SelectedPlot() As IOTSystemPlotEx
        Get
            Return mcolPlots.Find(Function(oPlot As IOTSystemPlotEx) oPlot.Selected)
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

    ''' <summary>
    ''' Places the chart on its picture at (fX, fY), fWidth x fHeight pixels: area 0 becomes that rectangle
    ''' (top down, the size the drawing checks), enuChartAreaZMin the same from its bottom edge, and the chart's buffers are made on the picture the first time.
    ''' </summary>
    Public Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        mfOnePixelSizeX = 1
        mfOnePixelSizeY = 1
        If matScales(0).tDevScale.fWidth <> fWidth Or matScales(0).tDevScale.fHeight <> fHeight Then Call SetDirty("Move")
        SetChartScale(0, False, False, fX, fY, fWidth, fHeight)
        SetChartScale(0, True, False, fX, fY, fWidth, fHeight)
        SetChartScale(enuChartArea.enuChartAreaZMin, False, False, fX, fY + fHeight, fWidth, -fHeight)
        If mlBackBuffer = 0 And Not moPicture Is Nothing Then Call CreateBuffers()
    End Sub

    ''' <summary>The chart's buffers, back to front: background and grid; bars, volume, signals, price marks and Fibonacci levels; locks, bid/ask, data values, front and graphs.</summary>
    Private Sub CreateBuffers()
        mlBackBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderBack, "Back")
        mlPriceGridBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderBack, "PriceGrid")
        mlBarBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Bars")
        mlBarBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "LastBar")
        mlVolumeBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Volume")
        mlVolumeBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "LastVolume")
        mlSignalsBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Signals")
        mlPriceScaleBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "PriceScale")
        mlPriceScaleBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "LastPrice")
        mlLocksBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Locks")
        mlBidAskBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "BidAsk")
        mlDataValuesBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "DataValues")
        mlFrontBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Front")
        mlGraphBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Graphs")
        mlFibonacciBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Fibonacci")
    End Sub

End Class
