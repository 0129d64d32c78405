Imports Xunit
Imports AlbeTix
Imports DordaZa
Imports DordaZa.modNSDataStorage

''' <summary>
''' The end-of-day file database: history files, and the daily quote and split files that
''' modDataGlobal.LoadHistory lays over the history.
''' </summary>
<Collection("OmniData globals")>
Public Class FileDatabaseTests

    Private Shared Function NewRoot() As String
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "omnidata" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sRoot)
        Call New CNSDataLib().InitError(sRoot, "NSData.log")
        Return sRoot
    End Function

    Private Shared Function Bar(ByVal dDate As Date, ByVal fClose As Single, ByVal fVolume As Single) As TypeBar
        Dim tBar As TypeBar
        tBar.dDate = dDate
        tBar.tQuote.SetQuote(fClose - 1, fClose + 1, fClose - 2, fClose, fVolume)
        Return tBar
    End Function

    <Theory>
    <InlineData(enuSymbolType.enuStock)>
    <InlineData(enuSymbolType.enuMutualFund)>
    Public Sub HistorySavedIsLoadedBack(ByVal nType As enuSymbolType)
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        Dim tSymbol As New TypeSymbol("BRK/A", "US", "NYSE", nType)
        Dim atBars() As TypeBar = {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 102, 1100)}
        Dim atBack() As TypeBar = Nothing
        Dim nNumBars As Integer

        oDB.SaveHistory(tSymbol, atBars, 2, False)
        oDB.SaveHistory(tSymbol, New TypeBar() {Bar(#1/7/2026#, 104, 1200)}, 1, True)

        Assert.True(oDB.LoadHistory(tSymbol, atBack, nNumBars))
        Assert.Equal(3, nNumBars)
        Assert.Equal(#1/7/2026#, atBack(2).dDate)
        Assert.Equal(104.0F, atBack(2).tQuote.fClose)
        If nType = enuSymbolType.enuStock Then
            Assert.Equal(1100.0F, atBack(1).tQuote.fVolume)
        Else
            ' Funds are stored close-only.
            Assert.Equal(0.0F, atBack(1).tQuote.fVolume)
        End If
    End Sub

    ''' <summary>
    ''' A quote file of a later day is appended after the history, and a split dated that day
    ''' adjusts the bars before it (prices times the ratio, volume divided by it).
    ''' </summary>
    <Fact>
    Public Sub QuoteIsMergedAfterHistoryAndSplitAdjustsEarlierBars()
        gsRootPath = NewRoot()
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.InitializeDataGlobals(True)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        goDBCD.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 104, 1000)}, 2, False)

        Dim oQuote As New CSymbolQuote
        oQuote.tSymbol = tSymbol
        oQuote.tQuote.SetQuote(51, 53, 50, 52, 3000)
        oQuote.dDatePosted = #1/7/2026 6:00:00 PM#
        Dim colQuotes As New SortedList
        colQuotes.Add("IBM", oQuote)
        goDBUpdates.SaveQuotes("US", enuSymbolType.enuStock, #1/7/2026#, True, colQuotes)

        Dim oSplit As New CSymbolSplit
        oSplit.tSymbol = tSymbol
        oSplit.nNumSplits = 1
        ReDim oSplit.atSplits(0)
        oSplit.atSplits(0).SetSplit(#1/7/2026#, 0.5F)
        Dim colSplits As New SortedList
        colSplits.Add("IBM", oSplit)
        goDBUpdates.SaveSplits("US", enuSymbolType.enuStock, #1/7/2026#, True, colSplits)

        Dim atBars() As TypeBar = Nothing
        Dim nNumBars As Integer
        Assert.True(modDataGlobal.LoadHistory(tSymbol, #1/7/2026#, 100, atBars, nNumBars))

        Assert.Equal(3, nNumBars)
        Assert.Equal(#1/7/2026#, atBars(2).dDate)
        Assert.Equal(52.0F, atBars(2).tQuote.fClose)
        Assert.Equal(52.0F, atBars(1).tQuote.fClose)
        Assert.Equal(2000.0F, atBars(0).tQuote.fVolume)
    End Sub

End Class
