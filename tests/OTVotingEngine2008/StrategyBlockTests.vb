Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals
Imports OTVotingEngine2008

''' <summary>The strategy blocks over known bars: voting, then the Orders block with its stops.</summary>
Public Class StrategyBlockTests

    Private Const P As enuPeriodicity = enuPeriodicity.enuPeriodDaily

    ''' <summary>Daily bars from 1 Dec 2026 with the given highs (low 0.1 and close 0.05 below).</summary>
    Private Shared Function MakeDP(ByVal afHigh() As Single) As CDP
        Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(P, 1)
        Dim oDP As New CDP
        Dim dDate As Date = #12/1/2026#
        oDP.Initialize("TEST", "US", "NYSE", enuSymbolType.Stock, 0.01, P, 1, oTP, Nothing, Nothing, Nothing)
        For Each fHigh As Single In afHigh
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), fHigh - 0.05!, fHigh, fHigh - 0.1!, fHigh - 0.05!, 1000, 0, False)
            dDate = oTP.NextTradeDate(dDate)
        Next
        Return oDP
    End Function

    <Fact>
    Public Sub VotedSignalExitsAtTheNextPivotOfItsStop()
        ' Prices rise to a peak on bar 6 (11.5) and fall; bar 9's low is the first 2 % below the peak.
        Dim oDP As CDP = MakeDP({10, 10, 10, 10.2!, 10.6!, 11, 11.5!, 11.45!, 11.4!, 11.2!, 11.0!, 10.9!})
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "stops_" & Guid.NewGuid().ToString("N") & ".ots")
        OTUtility2008.goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        Try
            ' The Orders block's settings as its editor saves them: one active next-pivot stop (short term).
            Dim oIni As New CIni(sPath, "Orders")
            oIni.SaveData("Stops", "Count", 1)
            oIni.SaveData("Stops", "ProgID_0", "OTStops2008.CStops_NextPivotPoint")
            oIni.SaveData("Stops", "Active_0", True)
            oIni.Dispose()
            Dim oStops As New CBlockStops With {.UniqueID = "Orders"}
            oStops.LoadSettings(sPath, "", "", "")

            ' Systems A (long on 2) and B (long on 3) outvote C (short on 10): one long vote on bar 3.
            Dim oNode As New CVotingSignals("Orders", True, True, False, 0)
            oNode.AddSystem(P, 1, "A", True, False, 0, 1, {SIG_LONG}, {2})
            oNode.AddSystem(P, 1, "B", True, False, 0, 1, {SIG_LONG}, {3})
            oNode.AddSystem(P, 1, "C", True, False, 0, 1, {SIG_SHORT}, {10})
            Dim oVote As New CBlockVoting With {.UniqueID = "Voter", .Tolerance = 1}
            oVote.Analyze(oDP, P, 1, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, oNode)
            oStops.Analyze(oDP, P, 1, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, oNode)

            Dim aoOrders() As COrderStrategy = Nothing
            Assert.Equal(1, oNode.GetOrders(P, 1, aoOrders))
            With aoOrders(0)
                Assert.True(.bLong)
                Assert.Equal({3, 9}, {.nEntryRec, .nExitRec})
                Assert.Equal(11.5!, .fExitValue)
                Assert.Equal((11.5 - 10.15) / 10.15 * 100, .fProfitPctGross, 2)
            End With
            ' The vote line: entered long on 3, left by the next-pivot stop on 9.
            Dim anSig() As Integer = Nothing, anRec() As Integer = Nothing
            Dim nNum As Integer = oNode.VotedSignals(P, 1, anSig, anRec, Nothing, Nothing)
            Assert.Equal({3, 9}, anRec.Take(nNum).ToArray())
            Assert.Equal(SIG_LONG Or SIG_ORDER_ENTER_LONG, anSig(0))
            Assert.Equal(SIG_EXIT_NEXTPIVOT Or SIG_ORDER_EXIT_LONG, anSig(1))
        Finally
            IO.File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub FilterTakesOutTheSignalsItsFiltersDoNotAllow()
        Dim oDP As CDP = MakeDP({10, 10, 10, 10, 10, 10, 10, 10, 10, 10})
        Dim oNode As New CVotingSignals("Filter", True, False, True, 0)
        ' The vote line: long on 3, short on 7; the filter allows no long on 3.
        oNode.SetVoteLine(P, 1, 2, {SIG_LONG, SIG_SHORT}, {3, 7}, Nothing, Nothing)
        Dim abLong(9) As Boolean, abShort(9) As Boolean
        For i As Integer = 0 To 9
            abLong(i) = (i <> 3)
            abShort(i) = True
        Next
        oNode.AddFilter(P, 1, "Trend", "T", 10, abLong, abShort)
        Dim oFilter As New CBlockFilter With {.UniqueID = "Filter"}
        oFilter.Analyze(oDP, P, 1, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, oNode)
        Dim anSig() As Integer = Nothing, anRec() As Integer = Nothing
        Dim nNum As Integer = oNode.VotedSignals(P, 1, anSig, anRec, Nothing, Nothing)
        Assert.Equal({7}, anRec.Take(nNum).ToArray())
        Assert.Equal(SIG_SHORT, anSig(0))
    End Sub
End Class
