Imports AlbeTix
Imports OTReportingEngine2008
Imports Xunit

Public Class ReportingEngineTests

    ''' <summary>
    ''' One long round trip: buy 1 at fEntry, sell 1 at fExit. fHighestHigh and fLowestLow bound the
    ''' prices during the trade.
    ''' </summary>
    Private Shared Function Trade(ByVal fEntry As Single, ByVal fExit As Single, ByVal fHigh As Single, ByVal fLow As Single) As COrders.COrderRecord
        Dim oRecord As New COrders.COrderRecord
        oRecord.bBackTest = True
        oRecord.nNumOrderTradePlan = 2
        oRecord.aoOrderTradePlan = {New COrderTradePlan With {.fQuantity = 1, .fPrice = fEntry}, New COrderTradePlan With {.fQuantity = -1, .fPrice = fExit}}
        oRecord.fHighestHigh = fHigh
        oRecord.fLowestLow = fLow
        Return oRecord
    End Function

    <Fact>
    Public Sub OrderStatistics_HitRateProfitAndDrawdown()
        Dim oOrders As New COrders
        Dim oData As New COrders.COrderData
        oData.sSymbol = "AAA"
        oData.nSymbolType = enuSymbolType.enuSymbolTypeStock
        oData.dPriceFactor = 1
        ' Results +2, -2 and +5, so 2 of 3 win (66.67 %) and the best is 5.
        oData.aoOrders = {Trade(10, 12, 12.5!, 9), Trade(20, 18, 21, 17), Trade(10, 15, 15, 10)}
        oOrders.AddOrderData(oData)

        Assert.Equal(3, oOrders.NumberofTrades("AAA", True, enuTradeTypes.enuBoth))
        Assert.Equal(66.67!, oOrders.AverageHitRate("AAA", True, enuTradeTypes.enuBoth), 2)
        Assert.Equal(5.0!, oOrders.HighestProfit("AAA", True, enuTradeTypes.enuBoth), 4)
        ' The second trade's low of 17 is (20-17)/20 = 15 % under its entry, the largest such drop
        ' among the three.
        Assert.Equal(15.0!, oOrders.WorstWDD("AAA", True, enuTradeTypes.enuBoth), 3)
        ' 2 / 3.5, the loss -2 / 4 and 5 / 5 of each range.
        Assert.Equal(35.71!, oOrders.AverageEfficiency("AAA", True, enuTradeTypes.enuBoth), 2)
        ' Every record is marked as a back test, so asking for the other kind counts none.
        Assert.Equal(0, oOrders.NumberofTrades("AAA", False, enuTradeTypes.enuBoth))
    End Sub

    ''' <summary>Each sizing method's amount on one equity path: equity 50000 (start 47500, 40000 at the
    ''' last order), 10 closed trades (6 won, average +200 / -100, worst -500), optimal f 0.2, score 50.</summary>
    <Theory>
    <InlineData("Fixed Dollar Amount", New Single() {5000}, 5000.0)>
    <InlineData("Fixed Trade Size", New Single() {100}, 100.0)>
    <InlineData("Percent of Equity", New Single() {2}, 1000.0)>
    <InlineData("Dollar to Equity", New Single() {2000, 1000, 500}, 3000.0)>
    <InlineData("Size to Equity", New Single() {100, 1000, 10}, 120.0)>
    <InlineData("Kelly", New Single() {7, 10, 0.5}, 20.0)>
    <InlineData("Optimal F", New Single() {0.5}, 5000.0)>
    <InlineData("NN Percent of Equity", New Single() {0, 1, 100, 5}, 1500.0)>
    <InlineData("NN Trade Size", New Single() {0, 10, 100, 110}, 60.0)>
    Public Sub SizingMethods_AmountOnOneEquityPath(ByVal sMethod As String, ByVal afParameters() As Single, ByVal dExpected As Double)
        Dim oEquity As New CEquity
        ' Methods are looked up by display name.
        Dim oMethod As CSimulationMethodBase = oEquity.SimulationMethods.Find(Function(m) m.Name = sMethod)
        Dim oParams As New CEquityParameters With {.dblStartingBalance = 47500}
        Dim oRun As New CEquityRunDetails With {.dCurrentEquity = 50000, .dEquityAtLastOrder = 40000, .nNumPositionsClosed = 10, .nNumWinners = 6, .nNumLosers = 4,
                                               .dAvgProfit = 200, .dAvgLoss = -100, .dMaximumLoss = -500, .dOptimalF = 0.2}
        Dim oOrder As New CEquityOrder With {.fCurrentPrice = 10, .nADV = 50, .bNewPosition = True}
        For i As Integer = 0 To afParameters.Length - 1
            ' The parameters are set by position.
            oMethod.ParameterValue(i) = afParameters(i)
        Next
        ' Percent of Equity takes 2 % of 50000, which is 1000. The NN rows place the score 50
        ' halfway between two (score, value) pairs. From 1 % to 5 % that gives 3 % of 50000, or
        ' 1500; from 10 to 110 it gives 60.
        Assert.Equal(dExpected, oEquity.PerformInvestmentMethod(oMethod, Nothing, oParams, oRun, oOrder, Nothing), 3)
    End Sub

    <Fact>
    Public Sub EquityCurve_TwoTrades()
        Dim oEquity As New CEquity
        ' aoStats parallels SimulationMethods, so this index also picks the method's statistics.
        Dim nMethod As Integer = oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "Fixed Trade Size")
        Dim oParams As New CEquityParameters With {.dblStartingBalance = 100000}
        Dim aoStats() As CEquityStatistics = Nothing
        Dim vCalcs() As CCalculationsBase = Nothing
        Dim oData As DataSet = Nothing
        ' At 100 shares, AAA long 10→12 gains 200 and BBB short 20→23 loses 300. That gives 100000
        ' + 200 - 300 = 99900, one win of two, and a drawdown of 300 from the 100200 peak.
        Dim aoOrders() As CEquityOrder = {
            New CEquityOrder With {.sSymbol = "AAA", .bLong = True, .bNewPosition = True, .dDate = #1/2/2007#, .fCurrentPrice = 10},
            New CEquityOrder With {.sSymbol = "AAA", .bLong = True, .bExit = True, .dDate = #1/5/2007#, .fCurrentPrice = 12},
            New CEquityOrder With {.sSymbol = "BBB", .bLong = False, .bNewPosition = True, .dDate = #1/8/2007#, .fCurrentPrice = 20},
            New CEquityOrder With {.sSymbol = "BBB", .bLong = False, .bExit = True, .dDate = #1/9/2007#, .fCurrentPrice = 23}}
        oEquity.SimulationMethods(nMethod).ParameterValue(0) = 100

        ' Statistics are filled for every method, which is why the Optimal F entry can be read
        ' below.
        Assert.True(oEquity.CalculateEquityCurve(oParams, Nothing, Nothing, Nothing, vCalcs, aoOrders, aoStats, False))
        With aoStats(nMethod)
            Assert.Equal(99900.0, .dblEndingEquity, 3)
            Assert.Equal(2, .nNumberOfTrades)
            Assert.Equal(0.5, .dblHR, 3)
            Assert.Equal(CSng(300 / 100200), .fMaxDrawDownPercent, 5)
        End With
        ' Optimal F sizes its first trade by the optimal f of the orders' own trades (one unit each).
        Assert.Equal(2, aoStats(oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "Optimal F")).nNumberOfTrades)
        ' The statistics as the simulation window lists them (the method's statistics box).
        Dim colLines As New List(Of String)
        ' A fake list box that records each Add call with at least two arguments as "label=value".
        Dim oBox As IOTListBoxOwnerDrawn = CFake.Make(Of IOTListBoxOwnerDrawn)(Function(sName, aoArgs)
                                                                                  If sName = "Add" AndAlso aoArgs.Length >= 2 Then colLines.Add(aoArgs(0) & "=" & aoArgs(1))
                                                                                  Return Nothing
                                                                              End Function)
        oEquity.SimulationMethods(nMethod).DisplayStatistics(oBox, Nothing, Nothing, aoStats(nMethod))
        Assert.Contains("Total Orders=2", colLines)
        Assert.Contains("Winning Orders=1", colLines)
        oEquity.ViewTradeReport(nMethod, oParams, True, oData)
        ' The trade report holds one table per method, named after it, with one row per trade in
        ' order.
        Dim oTrades As DataTable = oData.Tables("Fixed Trade Size")
        Assert.Equal(200.0, CDbl(oTrades.Rows(0)("Profit")), 3)
        Assert.Equal(-300.0, CDbl(oTrades.Rows(1)("Profit")), 3)
    End Sub

    ''' <summary>A closed position of a paper account: bought at fEntry, sold at fExit.</summary>
    Private Shared Function ClosedPosition(ByVal sSymbol As String, ByVal fEntry As Double, ByVal fExit As Double, ByVal dEntry As Date, ByVal dExit As Date) As IPosition
        Dim oPosition As IPosition = New OTBrokerageUtility2008.CPosition()
        oPosition.AccountName = "Sim" : oPosition.Symbol = sSymbol : oPosition.Country = "US" : oPosition.Exchange = "NYSE"
        oPosition.EntryDate = dEntry : oPosition.ExitDate = dExit
        ' 100 shares bought at fEntry, with an amount of 100 × price.
        oPosition.AddTransaction(dEntry, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, 100, fEntry, 0, 100 * fEntry)
        ' The sale of the same 100 shares closes the position.
        oPosition.AddTransaction(dExit, IOrder.enuOrderAction.enuSell, IOrder.enuOrderType.enuMarket, -100, fExit, 0, 100 * fExit)
        Return oPosition
    End Function

    <Fact>
    Public Sub EquityCurve_PortfolioAccountThroughTheSignalWatch()
        ' The simulation's default trade source: a paper account's positions, which the signal watch takes from the brokerage.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Brokerage", "Brokerage.otd")
        ' Creating and disposing CBrokerSettings first lets OpenDatabase find the brokerage file.
        Call New OTBrokerageEngine2008.CBrokerSettings(sPath).Dispose()
        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Dim oPositions As New OTBrokerageUtility2008.CPositionData("Paper", oDB)
        oPositions.Insert(ClosedPosition("AAA", 10, 12, #1/5/2026#, #1/8/2026#), True)
        oPositions.Insert(ClosedPosition("BBB", 20, 19, #1/12/2026#, #1/15/2026#), True)
        Dim oManager As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        Dim oClient As IBrokerClient = New MelneRex.CPaperClient(Nothing, Nothing, Nothing, Nothing, oDB, "", enuMode.LiveUpdateMode)
        oManager.BrokerClients.AddClient("Paper", oClient)
        ' Adds the "Sim" account that the positions above and sAccount below both name.
        oClient.AddAccount("Sim", "Sim", 100000, New IAccount.TypeAccountCommission, 0.5, True, "")
        ' The global broker manager is how the signal watch reaches the brokerage, and it is
        ' cleared in Finally.
        OTUtility2008.modMain.goBrokerManager = oManager
        Try
            Dim oEquity As New CEquity
            Dim nMethod As Integer = oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "Fixed Trade Size")
            oEquity.SimulationMethods(nMethod).ParameterValue(0) = 100
            Dim oParams As New CEquityParameters With {.dblStartingBalance = 100000, .nTradeSource = enuSymbolSource.eAccount, .sAccount = "Sim"}
            Dim aoStats() As CEquityStatistics = Nothing
            Assert.True(oEquity.CalculateEquityCurve(oParams, Nothing, Nothing, New PelriTia.CCTRLSignalWatch, Nothing, Nothing, aoStats, False))
            Assert.Equal(2, aoStats(nMethod).nNumberOfTrades)
            ' AAA gains 200 and BBB loses 100, so 100000 + 200 - 100 = 100100.
            Assert.Equal(100100.0, aoStats(nMethod).dblEndingEquity, 3)
        Finally
            ' The global manager is cleared before the client is disposed and the database closed.
            OTUtility2008.modMain.goBrokerManager = Nothing
            oClient.Dispose()
            oDB.Close()
        End Try
    End Sub

End Class
