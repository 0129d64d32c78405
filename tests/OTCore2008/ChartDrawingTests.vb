Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>A chart of known daily bars drawn by the chart control's renderer (CGDIPlus) into its frame.</summary>
Public Class ChartDrawingTests

    ''' <summary>Twenty weekdays from Monday 6/1/2026: bar i opens 10 + i, high 12 + i, low 9 + i, closes 11 + i, volume 1000 (i + 1).</summary>
    Friend Shared Function RisingBars() As OTVotingEngine2008.CDP
        Dim oMgr As New OTExchangeMgr2008.CTradePeriodMgr
        modMain.goTradePeriodMgr = oMgr
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("TST", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1, CType(0, enuNSTimeZone), Nothing)
        Dim oDP As New OTVotingEngine2008.CDP
        oDP.Initialize("TST", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, 0.01, enuPeriodicity.enuPeriodDaily, 1, oTP, Nothing, Nothing, Nothing)
        For i As Integer = 0 To 19
            Dim dDate As Date = #6/1/2026#.AddDays(i + 2 * (i \ 5))
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), 10 + i, 12 + i, 9 + i, 11 + i, 1000 * (i + 1), 0, False)
        Next
        Return oDP
    End Function

    ''' <summary>The chart as its control joins it: the renderer on a picture box, the chart its graph, over the bars.</summary>
    Friend Shared Function DrawChart(ByVal oBox As Windows.Forms.PictureBox, ByVal oDP As OTVotingEngine2008.CDP, ByRef oChart As CChart, Optional ByVal oData As OTProcess2008.CRTData = Nothing) As CGDIPlus
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ChartDrawingTests.log")
        ' The program's start makes the pattern manager (OTCore2008's own module field, Friend) and the broker manager.
        OTProcess2008.modMain.goPatternMgr = New OTPatternEngine2008.CPatternManager
        GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetField("goPatternMgr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, OTProcess2008.modMain.goPatternMgr)
        ' No broker draws chevrons on this chart.
        modMain.goBrokerManager = CFake.Make(Of IBrokerManager)(Function(sMember, aoArgs) Nothing)
        Dim oGDI As New CGDIPlus
        oGDI.Initialize(oBox)
        oChart = New CChart
        Dim tSymbol As tSymbol
        tSymbol.sSymbol = "TST" : tSymbol.sCountry = "US" : tSymbol.sExchange = "NYSE" : tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock
        oChart.Template = New CChartTemplate
        oChart.Initialize(oData, oDP, Nothing, tSymbol, tSymbol, enuPeriodicity.enuPeriodDaily, 1)
        oChart.RightDate = oDP.Date(19)
        oChart.NumRec = 20
        CType(oGDI, IOTGraphManager).AddGraph(oChart, enuPCDChartZone.enuChartZone_Unknown)
        ' A 5-bar Chande momentum oscillator in the first indicator pane (as a template's plot is added).
        Dim oIndicator As New OTIndi2008.CChandeMomentum
        oIndicator.ParameterValue(0) = 5
        oChart.AddPlottable2(oIndicator, "OTIndi2008.CChandeMomentum", 0, True, enuPCDChartZone.enuChartZonePlot1, True)
        oGDI.Render()
        Return oGDI
    End Function

    ''' <summary>Whether a pixel within one of (fX, fY) has the colour (a line falls on whole pixels either side of a fraction).</summary>
    Private Shared Function ColorNear(ByVal oFrame As Drawing.Bitmap, ByVal fX As Single, ByVal fY As Single, ByVal oColor As Drawing.Color) As Boolean
        For nX As Integer = CInt(Math.Floor(fX)) - 1 To CInt(Math.Floor(fX)) + 1
            For nY As Integer = CInt(Math.Floor(fY)) - 1 To CInt(Math.Floor(fY)) + 1
                If oFrame.GetPixel(nX, nY).ToArgb() = oColor.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub BarsAndPriceScaleAreDrawnWhereTheirPricesFall()
        Using oForm As New Windows.Forms.Form, oBox As New Windows.Forms.PictureBox
            oBox.Size = New Drawing.Size(600, 400)
            oForm.Controls.Add(oBox)
            Dim oDP As OTVotingEngine2008.CDP = RisingBars()
            Dim oChart As CChart = Nothing
            Dim oGDI As CGDIPlus = DrawChart(oBox, oDP, oChart)
            Dim oFrame As Drawing.Bitmap = oGDI.Frame
            Dim oEdge As Drawing.Color = Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(CUtility.ReverseColor(oChart.Template.ColorPriceBarEdgeUp)))
            Dim oText As Drawing.Color = Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(CUtility.ReverseColor(oChart.Template.ColorText)))
            Dim fX As Single, fY As Single, fAbove As Single

            ' Bar 10 (low 19, high 22) stands at its bar position from its low to its high, and not above it.
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(10), 20.5, fX, fY)
            Assert.True(ColorNear(oFrame, fX, fY, oEdge))
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(10), 24, fX, fAbove)
            Assert.False(ColorNear(oFrame, fX, fAbove, oEdge))
            Assert.True(fAbove < fY)

            ' The price scale strip marks 20 at the height the price pane draws 20.
            Dim fStripX As Single, fScaleY As Single
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(10), 20, fX, fY)
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPriceScale, True, 0, 20, fStripX, fScaleY)
            Assert.Equal(fY, fScaleY, 1)
            Assert.True(ColorNear(oFrame, fStripX + 2, fScaleY, oText))

            ' The oscillator of the rising bars reaches 100 from bar 5 on, in its own pane below the prices.
            Dim oLine As Drawing.Color = Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(New OTIndi2008.CChandeMomentum().LineColorDefault(0)))
            Dim fPaneY As Single
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPlot1, True, oDP.TBO(12), 100, fX, fPaneY)
            Assert.True(fPaneY > fY)
            Assert.True(ColorNear(oFrame, fX, fPaneY, oLine))
        End Using
    End Sub

    <Fact>
    Public Sub FullPlotScaleStripMarksTheFullPlotsRangeAtItsHeights()
        Using oForm As New Windows.Forms.Form, oBox As New Windows.Forms.PictureBox
            oBox.Size = New Drawing.Size(600, 400)
            oForm.Controls.Add(oBox)
            Dim oDP As OTVotingEngine2008.CDP = RisingBars()
            Dim oChart As CChart = Nothing
            DrawChart(oBox, oDP, oChart)
            Dim fX As Single, fY As Single, fStripX As Single, fScaleY As Single

            ' The full plots' scale strip (beside the indicator panes) shares their -1..1 range: 0.5 stands at
            ' the height the full plot area puts 0.5, within the panes below the prices.
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaFullPlot, True, oDP.TBO(10), 0.5, fX, fY)
            oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaFullPlotScale, True, 0.5, 0.5, fStripX, fScaleY)
            Assert.True(fY > 0)
            Assert.Equal(fY, fScaleY, 1)
        End Using
    End Sub

    <Fact>
    Public Sub FibonacciRetracementOfAnotherPeriodIsNotDrawn()
        Using oForm As New Windows.Forms.Form, oBox As New Windows.Forms.PictureBox
            oBox.Size = New Drawing.Size(600, 400)
            oForm.Controls.Add(oBox)
            Dim oChart As CChart = Nothing
            Dim oGDI As CGDIPlus = DrawChart(oBox, RisingBars(), oChart)
            ' A retracement drawn on the weekly chart keeps that period; the daily chart leaves it out.
            Dim bDrawn As Boolean
            Dim oFib As IOTGraph = CFake.Make(Of IOTGraph)(Function(sMember, aoArgs)
                                                                 If sMember = "get_Type" Then Return enuGraphType.enuGraphTypeFibonacciRetracement
                                                                 If sMember = "GetProperties" AndAlso CShort(aoArgs(0)) = enuGraphProp.enuGraphPropDataPeriod Then Return enuPeriodicity.enuPeriodWeekly
                                                                 If sMember = "GetProperties" AndAlso CShort(aoArgs(0)) = enuGraphProp.enuGraphPropDataCompression Then Return 1S
                                                                 If sMember = "Draw" Then bDrawn = True
                                                                 Return Nothing
                                                             End Function)
            CType(oChart, IOTGraphManager).AddGraph(oFib, enuPCDChartZone.enuChartZone_Unknown)
            oGDI.Render()
            Assert.False(bDrawn)
        End Using
    End Sub

    ''' <summary>A graph (test stand-in) that draws through the picture it is put on.</summary>
    Private Shared Function Graph(ByVal fnDraw As Action(Of IOTPicture)) As IOTGraph
        Dim oPicture As IOTPicture = Nothing
        Return CFake.Make(Of IOTGraph)(Function(sMember, aoArgs)
                                           If sMember = "Initialize" Then oPicture = DirectCast(aoArgs(0), IOTPicture)
                                           If sMember = "Draw" Then fnDraw(oPicture)
                                           Return Nothing
                                       End Function)
    End Function

    <Fact>
    Public Sub UserUnitsMapOntoTheScaleRectangleAndBuffersAreClippedToIt()
        Using oBox As New Windows.Forms.PictureBox
            oBox.Size = New Drawing.Size(400, 300)
            oBox.BackColor = Drawing.Color.White
            Dim oGDI As New CGDIPlus
            oGDI.Initialize(oBox)
            Dim oPicture As IOTPicture = CType(oGDI, IOTGraphManager).OTPicture
            ' Bars 0 to 10 and prices 10 to 15 over the pixels 100..300 across and 50..150 down: prices grow upward.
            Dim nScale As Integer = oPicture.CreateUserDevScale(100, 50, 200, 100, 0, 10, 10, 5)
            Assert.Equal(200.0!, oPicture.XUserToDev(5, nScale))
            Assert.Equal(150.0!, oPicture.YUserToDev(10, nScale))
            Assert.Equal(50.0!, oPicture.YUserToDev(15, nScale))
            Assert.Equal(12.5!, oPicture.YDevToUser(100, nScale))
            ' On a log scale 10 lies half way between 1 and 100.
            Dim nLog As Integer = oPicture.CreateUserDevScaleEx(True, 0, 0, 100, 100, 0, 1, 1, 99)
            Assert.Equal(50.0!, oPicture.YUserToDev(10, nLog), 3)

            Dim nFront As Integer = oPicture.CreateBuffer(Nothing, enuZOrder.enuZOrderFront, "front")
            Dim nBack As Integer = oPicture.CreateBuffer(Nothing, enuZOrder.enuZOrderBack, "back")
            Dim nRed As Integer = Drawing.Color.Red.ToArgb(), nBlue As Integer = Drawing.Color.Blue.ToArgb()
            ' A line in user units across the scale and beyond it, in front; a filled box in pixels over the
            ' same place, behind, though shown after it.
            CType(oGDI, IOTGraphManager).AddGraph(Graph(Sub(oPic)
                                                            oPic.ClearBuffer(nFront) : oPic.ClearBuffer(nBack)
                                                            oPic.EnableBuffer(nFront, True, nScale)
                                                            oPic.Line(0, -10, 12.5, 20, 12.5, nRed)
                                                            oPic.EnableBuffer(nBack, True, 0)
                                                            oPic.Line(enuLineFlags.BF, 150, 90, 250, 110, nBlue)
                                                            oPic.EnableBuffer(nBack, False)
                                                            oPic.DrawBuffer(nFront)
                                                            oPic.DrawBuffer(nBack)
                                                        End Sub), enuPCDChartZone.enuChartZone_Unknown)
            oGDI.Render()
            Dim oFrame As Drawing.Bitmap = oGDI.Frame
            Assert.Equal(nRed, oFrame.GetPixel(120, 100).ToArgb())
            Assert.Equal(nRed, oFrame.GetPixel(200, 100).ToArgb())
            Assert.Equal(nBlue, oFrame.GetPixel(200, 95).ToArgb())
            Assert.Equal(Drawing.Color.White.ToArgb(), oFrame.GetPixel(90, 100).ToArgb())
            Assert.Equal(Drawing.Color.White.ToArgb(), oFrame.GetPixel(310, 100).ToArgb())
        End Using
    End Sub

End Class
