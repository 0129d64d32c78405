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

    ''' <summary>
    ''' A unique root under the temp folder, with the data library's error log pointed into it, so
    ''' each test's files stay apart.
    ''' </summary>
    Private Shared Function NewRoot() As String
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "omnidata" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sRoot)
        Call New CNSDataLib().InitError(sRoot, "NSData.log")
        Return sRoot
    End Function

    ''' <summary>
    ''' Builds one bar from its close: open is close - 1, high is close + 1, low is close - 2.
    ''' Bar(d, 100, 1000) gives O 99, H 101, L 98, C 100, V 1000.
    ''' </summary>
    Private Shared Function Bar(ByVal dDate As Date, ByVal fClose As Single, ByVal fVolume As Single) As TypeBar
        Dim tBar As TypeBar
        tBar.dDate = dDate
        tBar.tQuote.SetQuote(fClose - 1, fClose + 1, fClose - 2, fClose, fVolume)
        Return tBar
    End Function

    ''' <summary>
    ''' Runs once for stocks and once for mutual funds, because funds keep only the close.
    ''' </summary>
    <Theory>
    <InlineData(enuSymbolType.enuStock)>
    <InlineData(enuSymbolType.enuMutualFund)>
    Public Sub HistorySavedIsLoadedBack(ByVal nType As enuSymbolType)
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        ' The slash in the symbol must still map to a history file that can be written and read
        ' back.
        Dim tSymbol As New TypeSymbol("BRK/A", "US", "NYSE", nType)
        Dim atBars() As TypeBar = {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 102, 1100)}
        Dim atBack() As TypeBar = Nothing
        Dim nNumBars As Integer

        ' The first save writes two bars. The second save, with True, adds the Jan 7 bar after
        ' them instead of replacing them, so three bars load back.
        oDB.SaveHistory(tSymbol, atBars, 2, False)
        oDB.SaveHistory(tSymbol, New TypeBar() {Bar(#1/7/2026#, 104, 1200)}, 1, True)

        Assert.True(oDB.LoadHistory(tSymbol, atBack, nNumBars))
        Assert.Equal(3, nNumBars)
        Assert.Equal(#1/7/2026#, atBack(2).dDate)
        Assert.Equal(104.0F, atBack(2).tQuote.fClose)
        If nType = enuSymbolType.enuStock Then
            ' The stock keeps its Jan 6 volume of 1100; the fund's volume comes back as 0.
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
        ' The root and program paths are set before InitializeDataGlobals, which provides goDBCD
        ' and goDBUpdates used below.
        gsRootPath = NewRoot()
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.InitializeDataGlobals(True)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        ' History holds Jan 5 (close 100) and Jan 6 (close 104), each with volume 1000.
        goDBCD.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 104, 1000)}, 2, False)

        Dim oQuote As New CSymbolQuote
        oQuote.tSymbol = tSymbol
        ' The quote for Jan 7 is O 51, H 53, L 50, C 52, V 3000, written to that day's quote file.
        oQuote.tQuote.SetQuote(51, 53, 50, 52, 3000)
        oQuote.dDatePosted = #1/7/2026 6:00:00 PM#
        Dim colQuotes As New SortedList
        colQuotes.Add("IBM", oQuote)
        goDBUpdates.SaveQuotes("US", enuSymbolType.enuStock, #1/7/2026#, True, colQuotes)

        Dim oSplit As New CSymbolSplit
        oSplit.tSymbol = tSymbol
        oSplit.nNumSplits = 1
        ReDim oSplit.atSplits(0)
        ' A 0.5 split dated Jan 7 applies to the bars before that day.
        oSplit.atSplits(0).SetSplit(#1/7/2026#, 0.5F)
        Dim colSplits As New SortedList
        colSplits.Add("IBM", oSplit)
        goDBUpdates.SaveSplits("US", enuSymbolType.enuStock, #1/7/2026#, True, colSplits)

        Dim atBars() As TypeBar = Nothing
        Dim nNumBars As Integer
        Assert.True(modDataGlobal.LoadHistory(tSymbol, #1/7/2026#, 100, atBars, nNumBars))

        ' Traced: 2 history bars + 1 quote bar = 3. Jan 6 close 104 × 0.5 = 52. Jan 5 volume 1000
        ' / 0.5 = 2000. The Jan 7 quote bar keeps its own close of 52.
        Assert.Equal(3, nNumBars)
        Assert.Equal(#1/7/2026#, atBars(2).dDate)
        Assert.Equal(52.0F, atBars(2).tQuote.fClose)
        Assert.Equal(52.0F, atBars(1).tQuote.fClose)
        Assert.Equal(2000.0F, atBars(0).tQuote.fVolume)
    End Sub

    ''' <summary>
    ''' A date range between two bars ends at the last bar on or before its end date.
    ''' </summary>
    <Fact>
    Public Sub HistoryRangeEndsAtTheLastBarNotAfterTheEndDate()
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        ' Bars on Jan 5, 6 and 8. A range ending Jan 7 has no bar on its end date, so it stops at
        ' Jan 6 and gives 2 bars.
        oDB.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 102, 1000), Bar(#1/8/2026#, 104, 1000)}, 3, False)
        Dim atBack() As TypeBar = Nothing
        Dim nNumBars As Integer

        Assert.True(oDB.LoadHistory(tSymbol, #1/5/2026#, #1/7/2026#, atBack, nNumBars))
        Assert.Equal(2, nNumBars)
        Assert.Equal(#1/6/2026#, atBack(nNumBars - 1).dDate)
    End Sub

    <Fact>
    Public Sub DeletedRangeRemovesEveryBarInIt()
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        oDB.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 101, 1000), Bar(#1/7/2026#, 102, 1000), Bar(#1/8/2026#, 103, 1000)}, 4, False)
        Dim atBack() As TypeBar = Nothing
        Dim nNumBars As Integer

        ' Both end dates are included: Jan 5, 6 and 7 go, and of the four bars only Jan 8 remains.
        oDB.DeleteHistory(tSymbol, #1/5/2026#, #1/7/2026#)

        Assert.True(oDB.LoadHistory(tSymbol, atBack, nNumBars))
        Assert.Equal(1, nNumBars)
        Assert.Equal(#1/8/2026#, atBack(0).dDate)
    End Sub

    <Fact>
    Public Sub CorporateActionsRecordIsAddedToTheDaysFile()
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        Dim oTable As New DataTable
        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("Action", GetType(String))
        oTable.Rows.Add("IBM", "Split")
        oTable.Rows.Add("MSFT", "Dividend")

        ' Two records for the same day go to one file, one tab-separated line per row; the second
        ' call must add its line, not overwrite the first.
        oDB.SaveCorporateActionsRecord("US", enuSymbolType.enuStock, #1/5/2026#, oTable.Rows(0), Nothing)
        oDB.SaveCorporateActionsRecord("US", enuSymbolType.enuStock, #1/5/2026#, oTable.Rows(1), Nothing)

        Dim asLines() As String = IO.File.ReadAllLines(oDB.GetCorporateActionsFileName("US", enuSymbolType.enuStock, #1/5/2026#))
        Assert.Contains("IBM" & vbTab & "Split", asLines)
        Assert.Contains("MSFT" & vbTab & "Dividend", asLines)
    End Sub

    ''' <summary>
    ''' A correction from before a split is adjusted for it once, however often the cache is refreshed.
    ''' </summary>
    <Fact>
    Public Sub CorrectionIsSplitAdjustedOnceAcrossCacheRefreshes()
        ' Closes any globals an earlier test in the same collection left open before pointing them
        ' at a new root.
        modDataGlobal.TerminateDataGlobals()
        gsRootPath = NewRoot()
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.InitializeDataGlobals(True)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        goDBCD.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 104, 1000)}, 2, False)
        ' For each history day a correction setting the close to 110 is saved, posted that same
        ' day, into that day's correction file.
        For Each dDate As Date In New Date() {#1/5/2026#, #1/6/2026#}
            Dim oCorrection As New CSymbolCorrection
            oCorrection.tSymbol = tSymbol
            Dim tCorrection As TypeCorrection
            tCorrection.tBar = Bar(dDate, 110, 1000)
            tCorrection.dDatePosted = dDate
            oCorrection.Add(tCorrection)
            Dim colCorrections As New SortedList
            colCorrections.Add("IBM", oCorrection)
            goDBUpdates.SaveCorrections("US", enuSymbolType.enuStock, False, dDate, True, colCorrections)
        Next
        Dim oSplit As New CSymbolSplit
        oSplit.tSymbol = tSymbol
        oSplit.nNumSplits = 1
        ReDim oSplit.atSplits(0)
        oSplit.atSplits(0).SetSplit(#1/7/2026#, 0.5F)
        Dim colSplits As New SortedList
        colSplits.Add("IBM", oSplit)
        ' The 0.5 split on Jan 7 is dated after both corrections, so both corrected bars fall
        ' before it.
        goDBUpdates.SaveSplits("US", enuSymbolType.enuStock, #1/7/2026#, True, colSplits)
        Dim atBars() As TypeBar = Nothing
        Dim nNumBars As Integer

        ' The corrected close of 110 × 0.5 gives 55. Had the second refresh applied the split
        ' again, the close would be 27.5.
        modDataGlobal.RefreshCache(enuSymbolType.enuStock, False)
        Assert.True(modDataGlobal.LoadHistory(tSymbol, #1/7/2026#, 100, atBars, nNumBars))
        Dim fFirstClose As Single = atBars(0).tQuote.fClose
        modDataGlobal.RefreshCache(enuSymbolType.enuStock, False)
        Assert.True(modDataGlobal.LoadHistory(tSymbol, #1/7/2026#, 100, atBars, nNumBars))

        ' The globals are closed before the assertions, so a failing check does not leave them
        ' open for the next test.
        modDataGlobal.TerminateDataGlobals()

        Assert.Equal(55.0F, fFirstClose)
        Assert.Equal(55.0F, atBars(0).tQuote.fClose)
    End Sub

    <Fact>
    Public Sub FileCommandsDoNotOverwriteTheSqlCommandsOfTheDay()
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        ' Creates the quotes folder for this country and type before the two saves.
        IO.Directory.CreateDirectory(oDB.GetQuotesPath("US", enuSymbolType.enuStock))
        oDB.SaveBinaryData(enuFileType.enuSQLCommands, "US", enuSymbolType.enuStock, #1/5/2026#, New Byte() {1})
        ' SQL commands and file commands for the same day must use separate files. The
        ' file-commands save must leave the bytes {1} in place.
        oDB.SaveBinaryData(enuFileType.enuFileCommands, "US", enuSymbolType.enuStock, #1/5/2026#, New Byte() {2})

        Assert.Equal(New Byte() {1}, IO.File.ReadAllBytes(oDB.GetFileName(enuFileType.enuSQLCommands, "US", enuSymbolType.enuStock, #1/5/2026#)))
    End Sub

    <Fact>
    Public Sub AppendOnlyUpdateKeepsTheEarlierHistory()
        Dim oDB As New CFileDatabase
        oDB.Initialize(NewRoot(), False, True, False)
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        oDB.SaveHistory(tSymbol, New TypeBar() {Bar(#1/5/2026#, 100, 1000), Bar(#1/6/2026#, 102, 1000)}, 2, False)
        Dim atBack() As TypeBar = Nothing
        Dim nNumBars As Integer

        ' With True, UpdateHistory adds the Jan 7 bar after the stored bars: 3 bars, and Jan 5 is
        ' still first.
        Assert.True(oDB.UpdateHistory(tSymbol, New TypeBar() {Bar(#1/7/2026#, 104, 1000)}, 1, True))

        Assert.True(oDB.LoadHistory(tSymbol, atBack, nNumBars))
        Assert.Equal(3, nNumBars)
        Assert.Equal(#1/5/2026#, atBack(0).dDate)
    End Sub

    ''' <summary>
    ''' The size of a quote or correction record is the bytes its ToBinary writes: the symbol
    ''' text alone, and for a correction a 2-byte count.
    ''' </summary>
    <Fact>
    Public Sub QuoteAndCorrectionSizesAreTheBytesWritten()
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        Dim oQuote As New CSymbolQuote
        oQuote.tSymbol = tSymbol
        Dim oCorrection As New CSymbolCorrection
        oCorrection.tSymbol = tSymbol
        Dim tCorrection As TypeCorrection
        tCorrection.tBar = Bar(#1/5/2026#, 110, 1000)
        oCorrection.Add(tCorrection)
        Dim oStream As New IO.MemoryStream
        ' ASCII encoding writes the symbol text at one byte per character, which the Size results
        ' are compared against.
        Dim oBin As New IO.BinaryWriter(oStream, System.Text.Encoding.ASCII)

        oQuote.ToBinary(oBin, enuPriceType.enuOHLC, True)
        Assert.Equal(CInt(oStream.Length), oQuote.Size(True, enuPriceType.enuOHLC))
        ' Truncating to zero also moves the stream's position back to 0, so the second length
        ' counts only the correction's bytes.
        oStream.SetLength(0)
        oCorrection.ToBinary(oBin, enuPriceType.enuOHLC, True)
        Assert.Equal(CInt(oStream.Length), oCorrection.Size(True, enuPriceType.enuOHLC))
    End Sub

End Class
