Imports Xunit
Imports AlbeTix
Imports OTProcess2008

''' <summary>The managed data packets of the process library (modDLLs): a weekly packet built from the daily one.</summary>
Public Class DataPacketTests

    <Fact>
    Public Sub WeeklyBarsAreBuiltFromDailyOnesAndKeptInTheChain()
        Dim oMgr As New OTExchangeMgr2008.CTradePeriodMgr
        ' The manager becomes the shared trade-period manager before the trade period is fetched
        ' and the packet allocated.
        OTUtility2008.modMain.goTradePeriodMgr = oMgr
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("IBM", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1, CType(0, enuNSTimeZone), Nothing)
        Dim lDaily As Integer = modDLLs.AllocDP("IBM", "US", "NYSE", enuSymbolType.Stock, oTP, enuPeriodicity.enuPeriodDaily, 1, 0)
        ' Two trading weeks, Monday 12/7/2026 to Friday 12/18/2026: open = n, high = n + 2, low = n - 1, close = n + 1.
        Dim adDate(9) As Date, afO(9) As Single, afH(9) As Single, afL(9) As Single, afC(9) As Single, afV(9) As Single, afOI(9) As Single
        For i As Integer = 0 To 9
            ' i \ 5 adds two days per completed week, so bar 5 lands 7 days after bar 0, on the
            ' next Monday.
            adDate(i) = #12/7/2026#.AddDays(i + 2 * (i \ 5))
            afO(i) = 10 + i : afH(i) = 12 + i : afL(i) = 9 + i : afC(i) = 11 + i : afV(i) = 100
        Next
        Dim lFirstChanged As Integer
        modDLLs.AddBarsToDP(lDaily, enuPeriodicity.enuPeriodDaily, 1, adDate, afO, afH, afL, afC, afV, afOI, 10, True, lFirstChanged)

        Dim lWeekly As Integer = modDLLs.GetPeriodDP(lDaily, enuPeriodicity.enuPeriodWeekly, 1)
        Dim lDate As Integer, fO, fH, fL, fC, fV, fOI As Single
        Assert.Equal(2, modDLLs.GetNumRec(lWeekly))
        ' Record 1 is the second week, bars 5 to 9.
        modDLLs.GetDPData(lWeekly, 1, lDate, fO, fH, fL, fC, fV, fOI)
        ' Open of its first day 10+5, highest high 12+9, lowest low 9+5, close of its last day
        ' 11+9, and volume 5 × 100.
        Assert.Equal({15.0!, 21.0!, 14.0!, 20.0!, 500.0!}, {fO, fH, fL, fC, fV})
        ' The weekly bar carries the date of its last day, Friday.
        Assert.Equal(#12/18/2026#, CProcessUtils.ConvertLongToVBDate(lDate).Date)
        ' A second request returns the same packet rather than building another.
        Assert.Equal(lWeekly, modDLLs.GetPeriodDP(lDaily, enuPeriodicity.enuPeriodWeekly, 1))
        ' 0 comes back for 5-minute bars asked of a daily packet.
        Assert.Equal(0, modDLLs.GetPeriodDP(lDaily, enuPeriodicity.enuPeriodMinutes, 5))
    End Sub

End Class
