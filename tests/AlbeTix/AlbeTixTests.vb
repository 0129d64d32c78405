Imports Xunit
Imports AlbeTix

''' <summary>
''' Checks that COrderStrategy.ToBinary and FromBinary are exact inverses: every field written is
''' read back in the same order, with nothing left over.
''' </summary>
Public Class COrderStrategyTests
    <Fact>
    Public Sub BinaryRoundTripKeepsOrderStopsAndTradePlanFills()
        ' The order fills each kind of field the format carries: integers, a negative single, a
        ' flag, a string, and the three parallel stop arrays whose entries are matched by index.
        Dim oOrder As New COrderStrategy With {.nEntryRec = 10, .nExitRec = 20, .nEntryExecution = &H7000000, .fEntryValue = 12.5!,
            .fProfitPctNet = -3.25!, .nADV = 7, .bLong = True, .sSource = "Vote", .asStops = {"ATR", "Target"},
            .afStopLevels = {11.0!, 15.5!}, .abStopActive = {True, False}}
        ' The second trade-plan slot is Nothing, so the format has to record an empty slot and
        ' FromBinary has to give back Nothing there rather than an empty plan.
        oOrder.aoOrderTradePlan = {New COrderTradePlan With {.fQuantity = 100, .nTBO = 3, .dDate = #1/2/2020#, .fPrice = 12.5!}, Nothing}
        Dim oStream As New IO.MemoryStream
        oOrder.ToBinary(New IO.BinaryWriter(oStream))
        ' Rewinds to the first byte written so the reader starts where the writer began.
        oStream.Position = 0
        Dim oRead As New COrderStrategy
        oRead.FromBinary(New IO.BinaryReader(oStream))

        ' Position equal to Length means FromBinary read exactly the bytes ToBinary wrote; a field
        ' written but not read, or read but not written, shifts this.
        Assert.Equal(oStream.Length, oStream.Position)
        ' The four integers are compared as one array, so a mismatch reports the whole set at
        ' once.
        Assert.Equal({10, 20, &H7000000, 7}, {oRead.nEntryRec, oRead.nExitRec, oRead.nEntryExecution, oRead.nADV})
        Assert.Equal(-3.25!, oRead.fProfitPctNet)
        Assert.True(oRead.bLong)
        Assert.Equal("Vote", oRead.sSource)
        Assert.Equal({"ATR", "Target"}, oRead.asStops)
        Assert.Equal({11.0!, 15.5!}, oRead.afStopLevels)
        Assert.Equal({True, False}, oRead.abStopActive)
        Assert.Equal(#1/2/2020#, oRead.aoOrderTradePlan(0).dDate)
        Assert.Equal(100.0!, oRead.aoOrderTradePlan(0).fQuantity)
        Assert.Null(oRead.aoOrderTradePlan(1))
    End Sub
End Class

Public Class CNSDPBaseTests
    ' A bar container with no data manager behind it (test stand-in for the MustOverride members).
    Private Class CTestDP
        Inherits CNSDPBase
        Public Overrides ReadOnly Property TradePeriod(nPeriodicity As enuPeriodicity, nCompression As Short) As INSTradePeriodPC
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Function GetDP(nType As enuDPConfirmation, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetDPEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Three bars dated Jan 6, 7 and 9, 2020, with no Jan 8 bar. The arrays go open, high, low,
    ''' close, volume, date, then a zero column.
    ''' </summary>
    Private Shared Function MakeDP() As CNSDPBase
        Dim oDP As New CTestDP
        oDP.SetPriceArr(3, {10.0!, 11.0!, 14.0!}, {12.0!, 13.0!, 16.0!}, {9.0!, 10.0!, 13.0!}, {11.0!, 12.0!, 15.0!},
                        {100.0!, 100.0!, 100.0!}, {#1/6/2020#, #1/7/2020#, #1/9/2020#}, {0.0!, 0.0!, 0.0!})
        Return oDP
    End Function

    ''' <summary>
    ''' Jan 7 matches bar 1 exactly, and Jan 8 falls in the gap, so it also gives bar 1. Jan 5 comes
    ''' before the first bar and gives -1. Jan 20 comes after the last bar and gives its index, 2.
    ''' </summary>
    <Theory>
    <InlineData("2020-01-07", 1)>
    <InlineData("2020-01-08", 1)>
    <InlineData("2020-01-05", -1)>
    <InlineData("2020-01-20", 2)>
    Public Sub FindRecordByDateGivesTheBarOrTheOneBefore(ByVal sDate As String, ByVal nExpected As Integer)
        ' Parsing with the invariant culture reads the ISO date strings the same way whatever the
        ' machine's locale.
        Assert.Equal(nExpected, MakeDP().FindRecordByDate(Date.Parse(sDate, Globalization.CultureInfo.InvariantCulture)))
    End Sub

    ''' <summary>
    ''' True range is the largest of high-low, high-prior close and prior close-low. For bar 2 that
    ''' is max(3, 4, 1) = 4, so ATREx(2, 2) averages bars 1 and 2: (3 + 4) / 2 = 3.5.
    ''' </summary>
    <Fact>
    Public Sub ATRExTakesTheGapFromThePriorClose()
        ' True ranges: 3 (first bar), 3, and 16 - 12 = 4 for the gap bar.
        Assert.Equal(3.5!, MakeDP().ATREx(2, 2))
        ' Index 3 is one past the last bar; the call returns 0 rather than throwing.
        Assert.Equal(0.0!, MakeDP().ATREx(3, 2))
    End Sub
End Class
