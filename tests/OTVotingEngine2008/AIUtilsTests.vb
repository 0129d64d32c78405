Imports Xunit
Imports AlbeTix
Imports OTVotingEngine2008

''' <summary>The NN Score block's targets (modAIUtils' measurements) over known bars.</summary>
Public Class AIUtilsTests

    ''' <summary>Six daily bars: closes 10, 11, 10.5, 12, 11, 13 with their highs and lows.</summary>
    Private Shared Function MakeDP() As CDP
        Dim P As enuPeriodicity = enuPeriodicity.enuPeriodDaily
        Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(P, 1)
        Dim oDP As New CDP
        Dim dDate As Date = #12/1/2026#
        Dim afBar(,) As Single = {{10, 10.2!, 9.8!}, {11, 11.2!, 10.5!}, {10.5!, 11.5!, 10.2!}, {12, 12.3!, 10.4!}, {11, 12.1!, 10.9!}, {13, 13.2!, 11}}
        oDP.Initialize("TEST", "US", "NYSE", enuSymbolType.Stock, 0.01, P, 1, oTP, Nothing, Nothing, Nothing)
        For i As Integer = 0 To 5
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), afBar(i, 0), afBar(i, 1), afBar(i, 2), afBar(i, 0), 1000, 0, False)
            dDate = oTP.NextTradeDate(dDate)
        Next
        Return oDP
    End Function

    <Fact>
    Public Sub MeasurementsOfATradeOverKnownBars()
        Dim oDP As CDP = MakeDP()
        ' A trade entered on bar 0 and held 5 bars: the close gained 3 over a path of 6
        Assert.Equal(0.5!, modAIUtils.SignalToNoiseRatio(True, 0, 5, oDP), 4)
        Assert.Equal(-0.5!, modAIUtils.SignalToNoiseRatio(False, 0, 5, oDP), 4)
        ' Long: no low under the entry close; short: the high of 13.2 is 32 % above it
        Assert.Equal(0.3!, modAIUtils.Excursion(True, 0, 5, 0.3!, oDP), 4)
        Assert.Equal(-0.62!, modAIUtils.Excursion(False, 0, 5, -0.3!, oDP), 4)
        ' True ranges 1.2, 1.3, 1.9, 1.2, 2.2 (mean 1.56)
        Assert.Equal(3 / 1.56!, modAIUtils.WildersRisk(True, 0, 5, oDP), 4)
        ' Range 10.2 to 13.2 over the trade; over 2 bars (the parameter) 10.2 to 11.5
        Assert.Equal(0.3!, modAIUtils.Range(0, 5, oDP, 0), 4)
        Assert.Equal(0.13!, modAIUtils.Range(0, 5, oDP, 2), 4)
        Assert.Equal(1.0!, modAIUtils.NetRange(0, 5, oDP, 0), 4)
        ' Moves +, -, +, -, +: four turns; about the range's middle (11.7): -, -, +, -, + three crossings
        Assert.Equal(0.8!, modAIUtils.DirectionChanges(0, 5, oDP), 4)
        Assert.Equal(0.6!, modAIUtils.RangeSignChanges(0, 5, oDP), 4)
        ' Rescaled range of the five log returns: log(R/S) / log(5)
        Assert.Equal(0.277054!, modAIUtils.HurstExponent(0, 5, oDP, 0), 4)
        ' A window past the last bar ends there; one of fewer than three returns is a random walk
        Assert.Equal(0.5!, modAIUtils.SignalToNoiseRatio(True, 0, 50, oDP), 4)
        Assert.Equal(0.5!, modAIUtils.HurstExponent(3, 2, oDP, 0), 4)
    End Sub

    <Fact>
    Public Sub TargetTradeExitsAfterTheNBarStopsBars()
        Dim oDP As CDP = MakeDP()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "nn_" & Guid.NewGuid().ToString("N") & ".ots")
        Dim oIni As New OTUtility2008.CIni(sPath, "Scoring")
        Dim oTradePlans As CBlockTradePlans = Nothing, oStops As CBlockStops = Nothing
        Dim oNBar As CStopBase = Nothing, oNPP As CStopBase = Nothing
        Dim bTradePlan As Boolean, nExitRec As Integer, oOrder As COrderStrategy = Nothing
        Try
            ' The block's N-Bar stop (its target, enabled unless set otherwise) with 2 bars, as SaveStop keeps it.
            oIni.SaveData("Stop NBar", "Param_0", 2)
            modAIUtils.InitStops(oIni, sPath, oTradePlans, oStops, oNBar, oNPP, bTradePlan, True)
            Assert.True(oNBar.Enabled And Not oNPP.Enabled)
            Assert.True(modAIUtils.GetTargetOrders(True, 1, oDP, Nothing, bTradePlan, oTradePlans, oStops, New TypeAnalyzeSettings, Nothing, Nothing, Nothing, nExitRec, oOrder))
            Assert.Equal(2, nExitRec)
            Assert.Equal({1, 3}, {oOrder.nEntryRec, oOrder.nExitRec})
            Assert.Equal(12.0!, oOrder.fExitValue)
            ' Neither stop enabled, and the strategy has no Orders block: no target.
            oIni.SaveData("Stop NBar", "Enabled", False)
            modAIUtils.InitStops(oIni, sPath, oTradePlans, oStops, oNBar, oNPP, bTradePlan, True)
            Assert.False(modAIUtils.GetTargetOrders(True, 1, oDP, Nothing, bTradePlan, oTradePlans, oStops, New TypeAnalyzeSettings, Nothing, Nothing, Nothing, nExitRec, oOrder))
        Finally
            oIni.Dispose()
            IO.File.Delete(sPath)
        End Try
    End Sub

End Class
