Imports Xunit
Imports OTIndi2008

''' <summary>Indicator values of OTIndi2008.CIndicatorLib against series worked out by hand.</summary>
Public Class CIndicatorLibTests

    ''' <summary>
    ''' Held as the base type, so every call goes through CIndicatorLibBase's members as other code
    ''' would make it.
    ''' </summary>
    Private ReadOnly moLib As AlbeTix.CIndicatorLibBase = New CIndicatorLib

    ''' <summary>
    ''' Lengths must match exactly. Each element may differ by less than 0.001, and a failure names
    ''' the index and both values.
    ''' </summary>
    Private Shared Sub Near(ByVal afExpected() As Single, ByVal afActual() As Single)
        Assert.Equal(afExpected.Length, afActual.Length)
        For i As Integer = 0 To afExpected.Length - 1
            Assert.True(Math.Abs(afExpected(i) - afActual(i)) < 0.001, "index " & i & ": " & afExpected(i) & " <> " & afActual(i))
        Next
    End Sub

    <Fact>
    Public Sub MovingAverages()
        Dim afData() As Single = {1, 2, 3, 4, 5}, afSMA() As Single = Nothing, afEMA() As Single = Nothing, afWMA() As Single = Nothing, afMACD() As Single = Nothing
        Assert.True(moLib.indSimpleMovAvg(0, 5, afData, 3, afSMA))
        Assert.True(moLib.indExpMovAvg(0, 5, afData, 3, afEMA))
        Assert.True(moLib.indWeightedMovAvg(0, 5, afData, 3, afWMA))
        Assert.True(moLib.indMACD(0, 5, afData, 1, 3, afMACD))
        ' SMA over 3 bars: (1+2+3)/3 = 2, then 3 and 4. The first two bars have no full window and
        ' stay 0.
        Near({0, 0, 2, 3, 4}, afSMA)
        ' Matches the SMA because the EMA is seeded with the first 3-bar average, 2, with alpha
        ' 2/(3+1) = 0.5. That gives 2 + 0.5·(4-2) = 3, then 3 + 0.5·(5-3) = 4.
        Near({0, 0, 2, 3, 4}, afEMA)
        ' Weights 1, 2, 3 over the window: (1·1 + 2·2 + 3·3)/6 = 14/6, then 20/6 and 26/6.
        Near({0, 0, 14 / 6.0F, 20 / 6.0F, 26 / 6.0F}, afWMA)
        ' With periods 1 and 3, each value is the close minus its 3-bar EMA: 3-2, 4-3, 5-4.
        Near({0, 0, 1, 1, 1}, afMACD)
    End Sub

    <Fact>
    Public Sub BollingerBandsUsePopulationDeviation()
        Dim afClose() As Single = {2, 4, 4, 4, 5, 5, 7, 9}, af1() As Single = Nothing, af2() As Single = Nothing, af3() As Single = Nothing, af4() As Single = Nothing
        Assert.True(moLib.indBollingerBands(0, 8, afClose, 8, 2, af1, af2, af3, af4))
        ' The mean of the 8 closes is 5. The squared deviations sum to 32, and 32/8 gives a
        ' standard deviation of 2. So af1 = 5 + 2·2 = 9, af3 = 5 and af4 = 5 - 4 = 1. Dividing by
        ' 7 instead would give other bands.
        Assert.Equal({9.0F, 8.0F, 5.0F, 1.0F}, {af1(7), af2(7), af3(7), af4(7)})
    End Sub

    <Fact>
    Public Sub OscillatorsRsiStochasticWillRMomentumRocCci()
        Dim afOut() As Single = Nothing, afK() As Single = Nothing, afD() As Single = Nothing
        Assert.True(moLib.indRelStrengthIndex(0, 5, {1, 2, 3, 2, 3}, 2, afOut))
        ' The changes are +1, +1, -1, +1. The first window gives 100. Wilder smoothing then gives
        ' gains 0.5 against losses 0.5 (50), then 0.75 against 0.25 (75).
        Near({0, 0, 100, 50, 75}, afOut)
        Dim afH() As Single = {3, 4, 5, 6}, afL() As Single = {1, 2, 3, 4}, afC() As Single = {2, 4, 4, 5}
        Assert.True(moLib.indStochastic(0, 4, afH, afL, afC, 2, 1, 2, afK, afD))
        ' %K over 2 bars. Bar 1 gives (4-1)/(4-1) = 100; bars 2 and 3 give (4-2)/(5-2) and
        ' (5-3)/(6-3), 200/3 each. %D averages two %K values: (100 + 200/3)/2 = 250/3.
        Near({0, 100, 200 / 3.0F, 200 / 3.0F}, afK)
        Near({0, 0, 250 / 3.0F, 200 / 3.0F}, afD)
        Assert.True(moLib.indWillR(0, 4, afH, afL, afC, 2, afOut))
        ' (HH - C)/(HH - LL) · -100 over the last 2 bars: (6-5)/(6-3) · -100 = -33.33.
        Assert.Equal(-100 / 3.0F, afOut(3), 3)
        afOut = Nothing
        Assert.True(moLib.indMomentum(0, 4, {10, 11, 12, 15}, 2, afOut))
        ' Close minus the close 2 bars back: 12-10 and 15-11.
        Near({0, 0, 2, 4}, afOut)
        Assert.True(moLib.indPriceRateOfChange(0, 4, {10, 11, 12, 15}, 2, afOut))
        ' (12-10)/10 · 100 = 20 at the first bar with two bars of history.
        Assert.Equal(20.0F, afOut(2), 3)
        Assert.True(moLib.indCCI(0, 3, {1, 2, 3}, {1, 2, 3}, {1, 2, 3}, 3, afOut))
        ' The typical prices 1, 2, 3 have mean 2 and mean deviation 2/3, so (3-2)/(0.015 · 2/3) =
        ' 100.
        Assert.Equal(100.0F, afOut(2), 3)
    End Sub

    <Fact>
    Public Sub LinearRegressionSlopeAndForecast()
        Dim afData() As Single = {1, 3, 5, 7}, afSlope() As Single = Nothing, afLR() As Single = Nothing, afTSF() As Single = Nothing
        Assert.True(moLib.indLinearRegressionSlope(0, 4, 4, afData, afSlope, afLR))
        Assert.True(moLib.indTimeSeriesForecast(0, 3, 4, afData, afTSF))
        ' The points lie on a line of slope 2. Its value at the last bar is 7 and one bar ahead is
        ' 9.
        Assert.Equal({2.0F, 7.0F, 9.0F}, {afSlope(3), afLR(3), afTSF(3)})
    End Sub

    <Fact>
    Public Sub TrueRangeFamilyAtrDmiSarObv()
        Dim afOut() As Single = Nothing
        Assert.True(moLib.indWildersVolatility(0, 3, {10, 12, 13}, {8, 9, 11}, {9, 11, 12}, 2, afOut))
        ' True ranges are 2, 3 and 2. The first average is (2+3)/2 = 2.5, and Wilder smoothing
        ' gives (2.5 + 2)/2 = 2.25.
        Near({0, 2.5F, 2.25F}, afOut)
        Assert.True(moLib.indDirectionalIndexPlus(0, 2, 1, {10, 12, 13}, {9, 10, 12}, {9.5F, 11, 12.5F}, afOut))
        ' Matches +DM over the true range for each bar: 2/2.5 = 80 %, then 1/2 = 50 %.
        Near({0, 80, 50}, afOut)
        ' Long from the start; the fourth bar's low breaks the SAR and it flips to the prior extreme.
        Assert.True(moLib.indParabolicSAR(0, 4, {10, 11, 12, 9}, {9, 10, 11, 7}, {9.5F, 10.5F, 11.5F, 8}, 0.02F, 0.2F, afOut))
        ' The rising SAR is held at or below the lows of the two prior bars, which keeps it at 9.
        ' The flip value 12 is the highest high of the long run.
        Near({9, 9, 9, 12}, afOut)
        Assert.True(moLib.indOnBalanceVol(0, 4, {1, 2, 1, 1}, {10, 20, 30, 40}, afOut))
        ' The volume is added on an up close (+20), subtracted on a down close (-30) and unchanged
        ' on an equal close.
        Near({0, 20, -10, -10}, afOut)
    End Sub

    <Fact>
    Public Sub IndicatorClassFeedsEntryFilterWithItsParameters()
        Dim oIndicator As AlbeTix.CIndicatorBase = New CStochastics
        oIndicator.ParameterValueString(0) = "2" : oIndicator.ParameterValue(1) = 1 : oIndicator.ParameterValue(2) = 2
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        ' The bars come from CTestDP of the pattern-engine tests: high = mid + 0.5, low = mid -
        ' 0.5.
        Dim oDP As New CPatternEngineTests.CTestDP({2, 3, 4, 4})
        Assert.True(oIndicator.GetEntryFilterData(oDP, New CIndicatorLib, afLong, afShort, bSeparate))
        Assert.True(bSeparate)
        Near({0, 75, 75, 50}, afLong)        ' %K: (C - LL) / (HH - LL) over 2 bars of H = mid + 0.5, L = mid - 0.5
        Near({0, 0, 75, 62.5F}, afShort)     ' %D
        Assert.Equal("Stochastics", oIndicator.Name)
    End Sub

    <Fact>
    Public Sub EdgeCasesFailAndLeaveOutputs()
        Dim afOut() As Single = {7, 7, 7}
        Assert.False(moLib.indSimpleMovAvg(0, 3, {1, 2, 3}, 5, afOut))   ' too few bars
        Assert.False(moLib.indSimpleMovAvg(0, 3, {1, 2, 3}, 0, afOut))   ' zero periods
        Assert.False(moLib.indExpMovAvg(0, 4, {1, 2, 3}, 2, afOut))      ' series shorter than the range
        Assert.False(moLib.indRelStrengthIndex(0, 2, {1, 2}, 2, afOut))  ' needs periods + 1 bars
        ' Every failed call left the caller's array untouched, still 7, 7, 7.
        Assert.Equal({7.0F, 7.0F, 7.0F}, afOut)
        Assert.True(moLib.indLog(0, 1, {0, 1}, afOut))                   ' no real result -> 0
        ' The logarithm of 1 is 0 in any case, so both outputs are 0.
        Assert.Equal({0.0F, 0.0F}, {afOut(0), afOut(1)})
    End Sub

End Class
