Imports Xunit
Imports AlbeTix
Imports OTExchangeMgr2008

''' <summary>Trade dates and bar numbers of the trade-period manager (weekends, sessions, weeks).</summary>
Public Class CTradePeriodTests

    Private ReadOnly moMgr As New CTradePeriodMgr

    <Fact>
    Public Sub WeekendBelongsToFridayAndNextBarIsMonday()
        Dim oTP As INSTradePeriodPC = moMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1)
        Assert.Equal(#12/11/2026#, oTP.MakeTradeDate(#12/12/2026#))
        Assert.Equal(#12/14/2026#, oTP.NextTradeDate(#12/11/2026#))
        Assert.Equal(1, oTP.NumTradeBarsBetween(#12/11/2026#, #12/14/2026#))
        Assert.Equal(#12/11/2026#, moMgr.DefaultTP(enuPeriodicity.enuPeriodWeekly, 1).MakeTradeDate(#12/9/2026#))
    End Sub

    <Fact>
    Public Sub IntradayBarsCloseWithinTheSession()
        Dim oTP As INSTradePeriodPC = moMgr.GetReference("IBM", "US", "NYSE", enuPeriodicity.enuPeriodMinutes, 5, CType(0, enuNSTimeZone), Nothing)
        Assert.Equal(#12/14/2026 9:35:00 AM#, oTP.MakeTradeDate(#12/14/2026 9:31:00 AM#))
        ' Before the open a time stamp belongs to the last bar of the trading day before.
        Assert.Equal(#12/11/2026 4:00:00 PM#, oTP.MakeTradeDate(#12/14/2026 8:00:00 AM#))
        Assert.False(oTP.IsValidDate(#12/13/2026 10:00:00 AM#))
    End Sub

End Class
