Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals

Public Class ProfitTests
    <Fact>
    Public Sub LongFuturesOrderNetOfCommissionsOnMargin()
        Dim oData As New CProfitData With {.SymbolType = enuSymbolType.Future, .PriceFactor = 50, .DefaultMargin = 5000}
        Dim tCommissions As New TypeTradeCommissions With {.fEntryCommission = 10, .fExitCommission = 10}
        ' Entry at record 0 and exit at record 4 give 4 bars in the trade, and a long move from
        ' 100 to 102 gives 2 points.
        Dim oOrder As New COrderStrategy With {.bLong = True, .nEntryRec = 0, .fEntryValue = 100, .nExitRec = 4, .fExitValue = 102}
        Dim tProfit As TypeProfit

        ' This overload writes results both to tProfit and into the order's own fields: the
        ' percentages, the APR and the margin.
        tProfit.Calculate({0, 1, 2, 3, 4}, 252, oData, tCommissions, oOrder)

        Assert.Equal(80.0!, tProfit.fNet, 3)                ' 2 points * 50 - 20
        Assert.Equal(1.6!, oOrder.fProfitPctNet, 3)         ' of the 5000 margin
        ' Gross is 2 points * 50 = 100 before the 20 of commissions, and 100 / 5000 = 2%.
        Assert.Equal(2.0!, oOrder.fProfitPctGross, 3)
        Assert.Equal(100.8!, oOrder.fAPR, 2)                ' 1.6 / 4 bars * 252
        Assert.Equal(5000.0!, oOrder.fMargin)
    End Sub

    <Fact>
    Public Sub ShortStockTradeGainsWhenPriceFalls()
        Dim oData As New CProfitData With {.SymbolType = enuSymbolType.Stock}
        Dim tProfit As TypeProfit

        ' The trade is 10 bars, 250 periods a year, commission 1, short, entering at record 3 at
        ' 50 and exiting at record 13 at 45. That gives 50 - 45 - 1 = 4 net, 4 / 50 = 8%, and 8% /
        ' 10 bars * 250 = 200%.
        tProfit.Calculate(10, 250, oData, 1.0!, enuSigSign.eShortSigSign, 3, 50, 13, 45)

        Assert.Equal(4.0!, tProfit.fNet, 3)
        Assert.Equal(8.0!, tProfit.fPctNet, 3)              ' of the entry price
        Assert.Equal(200.0!, tProfit.fAPR, 2)
        Assert.Equal(10, tProfit.nBarsInTrade)
    End Sub

    <Fact>
    Public Sub StatsFollowEntriesReversalsExitsAndRangeEnd()
        Dim anSig() As Integer = {SIG_LONG, SIG_SHORT, SIG_EXIT_FIXEDLOSS, SIG_LONG}
        ' The long at record 1 enters at close 10 and reverses to a short at 13 on record 4. The
        ' short exits at 11 on record 6, and the last long enters at 12 on record 8 and is closed
        ' at record 9's 10, where the range of 10 records ends.
        Dim anRec() As Integer = {1, 4, 6, 8}
        Dim afClose() As Single = {10, 10, 11, 12, 13, 12, 11, 12, 12, 10}
        Dim tStats As TypeProfitStats

        tStats.Calculate(anSig, anRec, 4, afClose, {0, 1, 2, 3, 4, 5, 6, 7, 8, 9}, 252, New CProfitData With {.SymbolType = enuSymbolType.Stock}, 0, 10)

        Assert.Equal(2, tStats.nNumLongs)                   ' 1->4 (+30%), 8->9 closed at the range end (-16.67%)
        Assert.Equal(1, tStats.nNumProfLongs)
        Assert.Equal(1, tStats.nNumShorts)                  ' 4->6 reversal to the exit (+15.38%)
        Assert.Equal(1, tStats.nNumProfShorts)
        Assert.Equal(6, tStats.nDaysInTrade)
        ' Bars in trade are 3 + 2 + 1 = 6, and 2 winners out of 3 trades gives 67. The total net
        ' is 30 + 15.38 - 16.67 = 28.72%.
        Assert.Equal(67, tStats.nHitRate)
        Assert.Equal(28.718!, tStats.fTotalNet, 2)
        Assert.Equal(0.577!, tStats.fSignificanceRating, 2) ' (2*2 - 3) / Sqrt(3)
    End Sub
End Class

Public Class OptimizationTests
    <Fact>
    Public Sub IterationsMultiplyOverOptimizedRowsAndBadRangesAreFlagged()
        Dim dt As New DataTable
        dt.Columns.Add("Optimize", GetType(Boolean)) : dt.Columns.Add("Min", GetType(Single))
        dt.Columns.Add("Max", GetType(Single)) : dt.Columns.Add("Increment", GetType(Single))
        dt.Rows.Add(True, 1, 5, 1) : dt.Rows.Add(True, 0, 1, 0.5) : dt.Rows.Add(False, 9, 1, 0)
        ' Min 1 to max 5 by 1 gives 5 values, and 0 to 1 by 0.5 gives 3 values.
        Assert.Equal(15, COptimzation.NumIterations(New DataView(dt)))   ' 5 * 3; the row not optimised is ignored
        dt.Rows.Add(True, 3, 2, 1)
        ' One optimised row whose minimum is above its maximum makes the whole count
        ' Integer.MinValue.
        Assert.Equal(Integer.MinValue, COptimzation.NumIterations(New DataView(dt)))
    End Sub

    <Fact>
    Public Sub NextTradeEndsAtTheReversalWhichIsTheNextEntry()
        Dim oSignals As New CSignals
        Dim nEntry, nExit, nNext, nLastExit As Integer, fValue As Single, bLong As Boolean
        oSignals.AddSignal(enuSignals.enuSignalsLong, 12.5!, 3)
        oSignals.AddSignal(enuSignals.enuSignalsLong, 13.0!, 5)
        oSignals.AddSignal(enuSignals.enuSignalsShort, 14.0!, 8)

        ' Searching from record 1, the trade enters at the long on record 3, and the second long
        ' on record 5 neither exits nor re-enters. The short on record 8 both exits the trade and
        ' is the next entry, so nExit, nNext and nLastExit are all 8, and fValue is the entry
        ' value 12.5.
        Assert.True(oSignals.GetNextTradeEx(1, nEntry, nExit, nNext, nLastExit, fValue, bLong))
        Assert.Equal({3, 8, 8, 8}, {nEntry, nExit, nNext, nLastExit})
        Assert.True(bLong)
        Assert.Equal(12.5!, fValue)
        ' No signal exists from record 9 on, so no trade is found.
        Assert.False(oSignals.GetNextTradeEx(9, nEntry, nExit, nNext, nLastExit, fValue, bLong))
    End Sub
End Class
