Imports Xunit
Imports AlbeTix
Imports OTDataStoreAPI2008

''' <summary>The results store: what one result object saves, another of a new manager reads back.</summary>
Public Class CResultsMgrTests

    ''' <summary>
    ''' Each step reads through a new CResultsMgr over the same path after the earlier one is
    ''' disposed, so every assertion checks what the store kept in the file rather than in a live
    ''' object. Both are keyed by strategy "S1" and IBM/US/NYSE, with daily period 1.
    ''' </summary>
    <Fact>
    Public Sub SaveLoadDeleteRoundTrip()
        ' A fresh file name on each run keeps one run's results from showing up in another.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ResultsTest_" & Guid.NewGuid.ToString("N") & ".otr")
        Dim oMgr As New CResultsMgr(sPath, "S1")
        Dim oResult As CVotingResultBase = oMgr.GetResult("S1", "IBM", "US", "NYSE", CType(0, enuSymbolType))
        oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, "RSI", 42.5F)
        oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", New Single() {1, 2, 3})
        ' The result is disposed before its manager, and both before the path is opened again.
        oResult.Dispose()
        oMgr.Dispose()

        oMgr = New CResultsMgr(sPath, "S1")
        oResult = oMgr.GetResult("S1", "IBM", "US", "NYSE", CType(0, enuSymbolType))
        Dim fValue As Single, afValues() As Single = Nothing
        Assert.True(oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, "RSI", fValue))
        Assert.Equal(42.5F, fValue)
        ' LoadFloatArray returns the number of elements it filled into afValues, here 3.
        Assert.Equal(3, oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", afValues))
        Assert.Equal({1.0F, 2.0F, 3.0F}, afValues)

        oResult.DeleteItem(enuPeriodicity.enuPeriodDaily, 1, "RSI")
        ' Once its item is deleted, LoadFloat gives False for it.
        Assert.False(oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, "RSI", fValue))
        oResult.Dispose()
        oMgr.Dispose()

        ' DeleteAllResults is shared and runs while no manager holds the file. Afterwards a new
        ' manager finds 0 elements for "Votes".
        CResultsMgr.DeleteAllResults(sPath, "S1")
        oMgr = New CResultsMgr(sPath, "S1")
        oResult = oMgr.GetResult("S1", "IBM", "US", "NYSE", CType(0, enuSymbolType))
        Assert.Equal(0, oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", afValues))
        oResult.Dispose()
        oMgr.Dispose()
    End Sub

    ''' <summary>
    ''' The five-element array is saved first and the three-element one second under the same key.
    ''' Reading back 3 values, 7 to 9, shows that no tail of 4 and 5 is left behind.
    ''' </summary>
    <Fact>
    Public Sub AShorterArrayReplacesALongerOne()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ResultsTest_" & Guid.NewGuid.ToString("N") & ".otr")
        Dim oMgr As New CResultsMgr(sPath, "S1")
        Dim oResult As CVotingResultBase = oMgr.GetResult("S1", "IBM", "US", "NYSE", CType(0, enuSymbolType))
        oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", New Single() {1, 2, 3, 4, 5})
        oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", New Single() {7, 8, 9})
        oResult.Dispose()
        oMgr.Dispose()

        oMgr = New CResultsMgr(sPath, "S1")
        oResult = oMgr.GetResult("S1", "IBM", "US", "NYSE", CType(0, enuSymbolType))
        Dim afValues() As Single = Nothing
        Assert.Equal(3, oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, "Votes", afValues))
        Assert.Equal({7.0F, 8.0F, 9.0F}, afValues)
        oResult.Dispose()
        oMgr.Dispose()
    End Sub

End Class
