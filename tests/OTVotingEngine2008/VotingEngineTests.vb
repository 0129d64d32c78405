Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals
Imports OTVotingEngine2008

''' <summary>The strategy engine: votes, vote-line statistics, strategy files and the bar series (CDP).</summary>
Public Class VotingEngineTests

    ''' <summary>
    ''' Every series and vote query in these tests uses daily bars with compression 1.
    ''' </summary>
    Private Const P As enuPeriodicity = enuPeriodicity.enuPeriodDaily

    ''' <summary>nBars daily bars from 1 Dec 2026 (high 11, low 9, close 10).</summary>
    Private Shared Function MakeDP(ByVal nBars As Integer) As CDP
        ' The default daily trade period gives both the TBO of each date and the next trading
        ' date, so the bars follow the exchange's trading days.
        Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(P, 1)
        Dim oDP As New CDP
        Dim dDate As Date = #12/1/2026#
        oDP.Initialize("TEST", "US", "NYSE", enuSymbolType.Stock, 0.01, P, 1, oTP, Nothing, Nothing, Nothing)
        For i As Integer = 0 To nBars - 1
            ' Every bar is identical, so each true range is 2 until SetPrice changes a bar.
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), 10, 11, 9, 10, 1000, 0, False)
            dDate = oTP.NextTradeDate(dDate)
        Next
        Return oDP
    End Function

    Private Shared Function Voted(ByVal oSignals As CVotingSignalsBase) As String
        Dim anSig() As Integer = Nothing, anRec() As Integer = Nothing
        Dim nNum As Integer = oSignals.VotedSignals(P, 1, anSig, anRec, Nothing, Nothing)
        ' Lists the voted signals as record numbers, each followed by L when the signal is exactly
        ' SIG_LONG and by S otherwise. For example, long votes on 2 and 7 give 2L,7L. nNum limits
        ' how many array entries are read.
        Return String.Join(",", Enumerable.Range(0, nNum).Select(Function(i) anRec(i) & If(anSig(i) = SIG_LONG, "L", "S")))
    End Function

    <Fact>
    Public Sub VotingBlockVotesTheSystemTracksOfItsNode()
        Dim oDP As CDP = MakeDP(10)
        Dim oNode As New CVotingSignals("Voter", True, True, False, 0)
        ' Tolerance 1 lets signals one bar apart vote together, so A's long on 2 joins B's long on
        ' 3.
        Dim oVote As New CBlockVoting With {.UniqueID = "Voter", .Tolerance = 1}
        ' Three systems: A long at 2, B long at 3, C short at 3 and long at 7.
        oNode.AddSystem(P, 1, "A", True, False, 0, 1, {SIG_LONG}, {2})
        oNode.AddSystem(P, 1, "B", True, False, 0, 1, {SIG_LONG}, {3})
        oNode.AddSystem(P, 1, "C", True, False, 0, 2, {SIG_SHORT, SIG_LONG}, {3, 7})
        oVote.Analyze(oDP, P, 1, 0, 10, False, Nothing, Nothing, Nothing, oNode)
        ' Majority: 2 of 3 long on bars 3 (A within tolerance, B); C alone at 7 is no majority.
        Assert.Equal("3L", Voted(oNode))
        Dim asSource() As String = Nothing
        ' Each voted signal gets one source string: its direction, then the systems that voted for
        ' it, separated by bars.
        Assert.Equal(1, oNode.VotedSignalsSource(P, 1, asSource))
        Assert.Equal("L|A|B", asSource(0))

        ' The same node is analyzed again. The result no longer holds 3L, so the vote line is
        ' replaced rather than appended to.
        oVote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny
        oVote.Analyze(oDP, P, 1, 0, 10, False, Nothing, Nothing, Nothing, oNode)
        ' Any: bar 2 long (A), bar 3 split (no vote), bar 4 A out of tolerance: B long and C short -> none, bar 7 long.
        Assert.Equal("2L,7L", Voted(oNode))
        ' The long on 7 comes while the vote is already long from 2, so ignoring reinforced
        ' signals drops it and leaves 2L.
        oVote.IgnoreReinforcedSignals = True
        oVote.Analyze(oDP, P, 1, 0, 10, False, Nothing, Nothing, Nothing, oNode)
        Assert.Equal("2L", Voted(oNode))
    End Sub

    <Fact>
    Public Sub SignalStatisticsTellTheOpenTradeItsAgeScoreAndSource()
        Dim oDP As CDP = MakeDP(10)
        Dim oSignals As New CVotingSignals("S", True, False, False, 0)
        ' Advisor counts per bar: 3 long on bar 2 and 2 short on bar 6. Every other bar stays 0.
        Dim anLong(9) As Short, anShort(9) As Short
        anLong(2) = 3 : anShort(6) = 2
        ' Two voted signals, each a direction combined with its order-entry flag.
        oSignals.SetVoteLine(P, 1, 2, {SIG_LONG Or SIG_ORDER_ENTER_LONG, SIG_SHORT Or SIG_ORDER_ENTER_SHORT}, {2, 6}, anLong, anShort)
        oSignals.SetVoteLineSource(P, 1, 2, {"L|Alpha", "S|Beta"})
        Dim tStats As TSTATS
        ' Queried on bar 4, two bars after the long entry, the trade is still long. DaysInSig is
        ' 2, and adv is 3, the long count of the entry bar.
        oSignals.SignalStatistics(oDP, P, 1, oDP.Date(4), False, tStats)
        Assert.Equal({CInt(SIG_TRADING_LONG), 1, 2, 3}, {tStats.sig, CInt(tStats.SigType), CInt(tStats.DaysInSig), CInt(tStats.adv)})
        Assert.Equal("L|Alpha", tStats.sStrategy)
        ' On the short signal's own bar DaysInSig is 0 and SigType is -1. adv takes the short
        ' count of 2 from anShort.
        oSignals.SignalStatistics(oDP, P, 1, oDP.Date(6), False, tStats)
        Assert.Equal({2, -1, 0, 2}, {tStats.sig, CInt(tStats.SigType), CInt(tStats.DaysInSig), CInt(tStats.adv)})
        Assert.Equal("S|Beta", tStats.sStrategy)
    End Sub

    <Fact>
    Public Sub StrategySavedAndLoadedBackKeepsItsBlocksAndRuns()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "vote_" & Guid.NewGuid().ToString("N") & ".ots")
        ' The database object that CreateDatabase returns is closed at once; only the empty file
        ' on disk is needed by the calls below.
        OTUtility2008.goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        ' A two-level tree: a classic vote block with AdvisorCutOff 40 and one child slot, filled
        ' with a system-testing block named Systems.
        Dim oTree As New CVotingTree(New CBlockClassicOTVoting With {.AdvisorCutOff = 40}, "Vote", 1)
        oTree.maoTree(0) = New CVotingTree(New CBlockSystemTesting, "Systems", 0)
        ' Save writes the tree's layout under section Ini. Each block's own settings are saved by
        ' its own SaveSettings call.
        oTree.Save(sPath, "Ini")
        oTree.moBlock.SaveSettings(sPath, True)
        oTree.maoTree(0).moBlock.SaveSettings(sPath, True)

        Dim oStrategy As New CStrategyMain With {.UniqueID = "T"}
        oStrategy.LoadSettings(sPath, "", "", "")
        ' Loading, saving through CStrategyMain and loading again into a new instance must keep
        ' the cut-off and must not add a stops block.
        oStrategy.SaveSettings(sPath, False)
        Dim oLoaded As New CStrategyMain With {.UniqueID = "T"}
        oLoaded.LoadSettings(sPath, "", "", "")
        Assert.Equal(40, oLoaded.GetClassicOTVotingBlock().AdvisorCutOff)
        Assert.Null(oLoaded.GetStopsBlock())
        Dim oIni As New CIni(sPath, "Ini")
        Dim bMechanical, bNonOptimized As Boolean
        Assert.True(CStrategyMain.GetStrategyInfo(oIni, bMechanical, bNonOptimized))
        Assert.False(bMechanical)
        oIni.Dispose()

        Dim oSignals As CVotingSignalsBase = Nothing
        ' Analyze assigns oSignals ByRef with a tree that mirrors the blocks. Five identical bars
        ' and no systems give no voted signals.
        oLoaded.Analyze(MakeDP(5), P, 1, 0, 5, False, Nothing, Nothing, Nothing, oSignals)
        Assert.Equal("Vote", oSignals.UniqueID)
        Assert.Equal("Systems", oSignals.ChildSignals(0).UniqueID)
        Assert.Equal(0, oSignals.NumVotedSignals(P, 1))
    End Sub

    <Fact>
    Public Sub BarSeriesGivesWildersATRAndConvertsDatesAndBars()
        Dim oDP As CDP = MakeDP(20)
        ' Only the last bar changes. High 15 against the previous close of 10 and low 9 gives a
        ' true range of 15 - 9 = 6.
        oDP.SetPrice(19, 10, 15, 9, 10, 1000, 0)
        ' Up to bar 18 every true range is 2, so the 3-bar ATR is 2.
        Assert.Equal(2.0!, oDP.ATREx(18, 3), 4)
        ' True range 6 on the last bar: (2 * 2 + 6) / 3.
        Assert.Equal(10.0! / 3, oDP.ATREx(19, 3), 4)
        ' The date/TBO conversions must agree with the values stored on the bars.
        Assert.Equal(oDP.TBO(5), oDP.ConvertDateToTBO(oDP.Date(5), P, 1))
        Assert.Equal(oDP.Date(7), oDP.ConvertTBOToDate(oDP.TBO(7), P, 1))
    End Sub

    <Fact>
    Public Sub BarsAddedToTheSeriesKeepTheirOwnOpenInterest()
        Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(P, 1)
        Dim oDP As New CDP
        oDP.Initialize("TEST", "US", "NYSE", enuSymbolType.Stock, 0.01, P, 1, oTP, Nothing, Nothing, Nothing)
        Dim d0 As Date = #12/1/2026#, d1 As Date = oTP.NextTradeDate(d0), d2 As Date = oTP.NextTradeDate(d1)
        ' The second bar falls on the first one's day and is merged into it.
        Dim adDate() As Date = {d0, d0, d1, d2}
        Dim afO() As Single = {10, 10, 11, 12}, afH() As Single = {11, 11, 12, 13}, afL() As Single = {9, 9, 10, 11}
        Dim afC() As Single = {10, 10, 11, 12}, afV() As Single = {100, 100, 100, 100}, afOI() As Single = {1, 2, 3, 4}
        oDP.AddBarsToDP(4, afO, afH, afL, afC, afV, adDate, afOI)
        Assert.Equal(3, oDP.NumRec)
        ' The merged record keeps the first bar's open interest of 1, and the next records keep 3
        ' and 4. The merged-away bar's 2 appears nowhere.
        Assert.Equal({1.0!, 3.0!, 4.0!}, {oDP.OpenInt(0), oDP.OpenInt(1), oDP.OpenInt(2)})
    End Sub

    <Fact>
    Public Sub ABarAddedAfterTheArraysWereSetIsStored()
        Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(P, 1)
        Dim oDP As New CDP
        oDP.Initialize("TEST", "US", "NYSE", enuSymbolType.Stock, 0.01, P, 1, oTP, Nothing, Nothing, Nothing)
        Dim d0 As Date = #12/1/2026#, d1 As Date = oTP.NextTradeDate(d0), d2 As Date = oTP.NextTradeDate(d1)
        ' Arrays with room for four bars, two of them in use.
        Dim adDate() As Date = {d0, d1, Nothing, Nothing}
        Dim afO() As Single = {10, 11, 0, 0}, afH() As Single = {11, 12, 0, 0}, afL() As Single = {9, 10, 0, 0}
        Dim afC() As Single = {10, 11, 0, 0}, afV() As Single = {100, 100, 0, 0}, afOI() As Single = {0, 0, 0, 0}
        oDP.SetPriceArr(2, afO, afH, afL, afC, afV, adDate, afOI)
        ' SetPriceArr counts only two bars in use. The bar added afterwards must become record 2
        ' with its own date and close.
        oDP.AddBar(d2, oTP.ConvertDateToTBO(d2), 12, 13, 11, 12.5, 100, 0, False)
        Assert.Equal(3, oDP.NumRec)
        Assert.Equal(d2, oDP.Date(2))
        Assert.Equal(12.5!, oDP.Close(2))
    End Sub

    ''' <summary>A link whose section names no block (Load leaves such a node empty) is saved as an empty link.</summary>
    <Fact>
    Public Sub TreeWithAnEmptyLinkIsSavedAndLoadedBack()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "tree_" & Guid.NewGuid().ToString("N") & ".ots")
        OTUtility2008.goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        Dim oTree As New CVotingTree(New CBlockClassicOTVoting, "Vote", 2)
        oTree.maoTree(0) = New CVotingTree(New CBlockSystemTesting, "Systems", 0)
        ' An empty CVotingTree has no block. After loading, the parent must still have two
        ' children, the second with moBlock Nothing.
        oTree.maoTree(1) = New CVotingTree()
        oTree.Save(sPath, "Ini")
        Dim oLoaded As New CVotingTree
        oLoaded.Load(sPath, "Ini", "")
        Assert.Equal("Vote", oLoaded.moBlock.UniqueID)
        Assert.Equal(2, oLoaded.maoTree.Length)
        Assert.Equal("Systems", oLoaded.maoTree(0).moBlock.UniqueID)
        Assert.Null(oLoaded.maoTree(1).moBlock)
    End Sub

    ''' <summary>The flowchart's Vote block shows its ranking and voting without the strategy manager's reinforcing choice (shown there unticked, whatever the manager kept).</summary>
    <Fact>
    Public Sub TheVoteBlocksSettingsLeaveTheReinforcingChoiceToTheStrategyManager()
        Dim abShown As New List(Of Boolean)
        ' Each tick records whether the reinforcing-signals checkbox of every open
        ' strategy-manager dialog is visible, then cancels the dialog so that EditSettingsEx
        ' returns False.
        Using oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler oTimer.Tick, Sub()
                                        For Each oDialog As frmStrategyManager In System.Windows.Forms.Application.OpenForms.OfType(Of frmStrategyManager)().ToList()
                                            abShown.Add(oDialog.chkUseReinforcingSignals.Visible)
                                            oDialog.DialogResult = System.Windows.Forms.DialogResult.Cancel
                                        Next
                                    End Sub
            oTimer.Start()
            Assert.False(New CBlockClassicOTVoting().EditSettingsEx("", "", Nothing))
        End Using
        ' Exactly one dialog was seen, with its checkbox hidden.
        Assert.Equal({False}, abShown.ToArray())
    End Sub

    ''' <summary>The flowchart's paste reads the block its copy put on the clipboard, and no object of another type.</summary>
    <Fact>
    Public Sub PasteReadsACopiedBlockAndNoOtherObject()
        ' Serializes any object with a plain BinaryFormatter and rewinds the stream so it can be
        ' read from the start.
        Dim fnBytes As Func(Of Object, IO.MemoryStream) = Function(oObject)
                                                             Dim oStream As New IO.MemoryStream
                                                             Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(oStream, oObject)
                                                             oStream.Position = 0
                                                             Return oStream
                                                         End Function
        ' Only the reading formatter has CBlockClipboardBinder as its binder, so the binder alone
        ' decides which types are rebuilt.
        Dim oFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New CBlockClipboardBinder}
        Assert.IsType(Of CBlockTradePlans)(oFormatter.Deserialize(fnBytes(New CBlockTradePlans With {.UniqueID = "Plans"})))
        ' A serialized Hashtable is refused with SerializationException instead of being rebuilt.
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() oFormatter.Deserialize(fnBytes(New Hashtable From {{"Plans", 1}})))
    End Sub

End Class
