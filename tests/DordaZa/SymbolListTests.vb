Imports Xunit
Imports AlbeTix
Imports DordaZa
Imports DordaZa.modNSDataStorage

''' <summary>
''' OmniScan symbol lists over the US stocks symbols database (created here with the tables the
''' list manager reads), the OmniScan history cache, and the fundamentals text files.
''' </summary>
<Collection("OmniData globals")>
Public Class SymbolListTests
    Implements IDisposable

    ''' <summary>
    ''' The data globals belong to the process: each test leaves them closed for the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' OmniScans are closed before the data globals, and the shared manager and profile
        ' database are cleared so the next test starts from nothing.
        modDataGlobal.TerminateOmniScans()
        modDataGlobal.TerminateDataGlobals()
        goSymbolListManager = Nothing
        ' gdbProfile stays Nothing if a test stopped before NewOmniData assigned it.
        If OTUtility2008.modMain.goGlobals.gdbProfile IsNot Nothing Then OTUtility2008.modMain.goGlobals.gdbProfile.Close()
        OTUtility2008.modMain.goGlobals.gdbProfile = Nothing
    End Sub

    ''' <summary>
    ''' A fresh OmniData root with US\Stocks.OTD and a profile database, opened the way
    ''' modDataGlobal.InitializeOmniScans opens them.
    ''' </summary>
    Private Shared Function NewOmniData() As String
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "omniscan" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sRoot, "US"))
        Call New CNSDataLib().InitError(sRoot, "NSData.log")
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(IO.Path.Combine(sRoot, "US\Stocks.OTD"), ";LANGID=0x0409;CP=1252;COUNTRY=0")
        ' The Symbols table has the columns the list manager reads, including PE, which the scan
        ' test filters on.
        oDB.Execute("CREATE TABLE [Symbols] ([Symbol] TEXT(20), [Name] TEXT(50), [Country] TEXT(10), [Exchange] TEXT(10), [Type] LONG, [Status] TEXT(1), " & _
            "[Sector] TEXT(10), [Group] TEXT(10), [SubGroup] TEXT(10), [File] TEXT(255), [NumBars] LONG, [StartDate] DATETIME, [EndDate] DATETIME, " & _
            "[LastOpen] SINGLE, [LastHigh] SINGLE, [LastLow] SINGLE, [LastClose] SINGLE, [LastVolume] SINGLE, [PrevClose] SINGLE, [PE] DOUBLE, [MGSECT] LONG, [MG_IG2] LONG, [MG_IG3] LONG)")
        oDB.Execute("CREATE TABLE [Folders] ([FolderID] LONG, [FolderName] TEXT(100), [Description] TEXT(255), [IsEditable] BIT, [IsViewable] BIT, [IsDeletable] BIT)")
        oDB.Execute("CREATE TABLE [Lists] ([ListID] LONG, [FolderID] LONG, [FolderLookupID] LONG, [ParentListID] LONG, [ListName] TEXT(100), [Description] TEXT(255), " & _
            "[IsEditable] BIT, [IsViewable] BIT, [IsDeletable] BIT, [IsAnalyzed] BIT, [IsAlwaysAnalyzed] BIT, [IsQueryBased] BIT, [BasedOn] TEXT(255), [TotalCount] LONG, " & _
            "[Periodicity] LONG, [Compression] LONG, [LastEdited] DATETIME, [LastCalculated] DATETIME, [SQLText] MEMO, [Script] MEMO)")
        oDB.Execute("CREATE TABLE [IndustryGroups] ([GroupID] LONG, [GroupName] TEXT(100))")
        oDB.Execute("CREATE TABLE [FundamentalCriteria] ([ShortName] TEXT(20), [Name] TEXT(100))")
        oDB.Execute("CREATE TABLE [CriteriaLibrary] ([Name] TEXT(50), [RuleText] MEMO)")
        oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(20))")
        oDB.Execute("INSERT INTO [Version] ([Number]) VALUES ('2.0')")
        ' The OmniScan folder has ID -1 and one list, ID 1 "All Analyzed". Booleans use DAO's -1
        ' for true and 0 for false.
        oDB.Execute("INSERT INTO [Folders] VALUES (-1, 'OmniScan Lists', 'OmniScan Lists', 0, -1, 0)")
        oDB.Execute("INSERT INTO [Lists] ([ListID],[FolderID],[ParentListID],[ListName],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased]) " & _
            "VALUES (1, -1, 1, 'All Analyzed', 0, -1, 0, -1, -1, -1)")
        ' Each entry is split at the comma into the symbol and its P/E: IBM 12, MSFT 30, XOM 9,
        ' all active US NYSE stocks.
        For Each sRow As String In New String() {"'IBM', 12", "'MSFT', 30", "'XOM', 9"}
            oDB.Execute("INSERT INTO [Symbols] ([Symbol], [Country], [Exchange], [Type], [Status], [PE]) VALUES (" & sRow.Split(","c)(0) & ", 'US', 'NYSE', 1, 'A', " & sRow.Split(","c)(1) & ")")
        Next
        oDB.Close()

        ' The profile database holds the OmniScanLists table and becomes the global gdbProfile the
        ' list code uses.
        Dim oProfile As dao.Database = New dao.DBEngine().CreateDatabase(IO.Path.Combine(sRoot, "Profile.otp"), ";LANGID=0x0409;CP=1252;COUNTRY=0")
        oProfile.Execute("CREATE TABLE [OmniScanLists] ([ListId] TEXT(20), [IsAnalyzed] BIT)")
        oProfile.Execute("CREATE INDEX [ListIdIndex] ON [OmniScanLists] ([ListId])")
        OTUtility2008.modMain.goGlobals.gdbProfile = oProfile

        ' Earlier state is closed first, then the root, program and profile paths, country and
        ' type are set before the data globals are initialized.
        modDataGlobal.TerminateOmniScans()
        modDataGlobal.TerminateDataGlobals()
        gsRootPath = sRoot
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        gsProfileDatabase = IO.Path.Combine(sRoot, "Profile.otp")
        gsCountry = "US"
        gnSymbolType = enuSymbolType.enuStock
        modDataGlobal.InitializeDataGlobals(True)
        Return sRoot
    End Function

    ''' <summary>
    ''' A new manager initialized from the files, so anything it finds was saved, not just held in
    ''' the shared manager's memory.
    ''' </summary>
    Private Shared Function Reloaded() As CSymbolListManager
        Dim oManager As New CSymbolListManager
        Assert.True(oManager.Initialize(False))
        Return oManager
    End Function

    <Fact>
    Public Sub ScanListIsCreatedRenamedAndDeleted()
        NewOmniData()
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        Dim oFolder As CSymbolListFolder = goSymbolListManager.FindFolderByID("-1")

        ' An empty name gives the default "New List".
        Dim oList As CSymbolList = goSymbolListManager.AddSymbolList(oFolder, enuListType.enuCustomList, "")
        Assert.NotNull(oList)
        Assert.Equal("New List", oList.ListName)
        ' A lower bound of 10 on PE keeps IBM (12) and MSFT (30) and drops XOM (9), so the
        ' analysis counts 2.
        oList.CriteriaRules.AddRule_LowerRange("PE", "P/E", 10)
        Assert.True(goSymbolListManager.AnalyzeList(oList, True, ""))
        Assert.Equal(2, oList.Count)

        Assert.True(goSymbolListManager.RenameList(oList, "Value"))
        ' Reloading by the new name must give the same ListID, the one rule and the count of 2
        ' that were saved.
        Dim oBack As CSymbolList = Reloaded().FindListByName("Value")
        Assert.NotNull(oBack)
        Assert.Equal(oList.ListID, oBack.ListID)
        Assert.Equal(1, oBack.CriteriaRules.Count)
        Assert.Equal(2, oBack.Count)
        Dim atSymbols() As TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        Assert.True(oBack.GetSymbols(atSymbols, nNumSymbols))
        ' The symbols are sorted before comparing, so the check does not depend on GetSymbols'
        ' order.
        Assert.Equal(New String() {"IBM", "MSFT"}, atSymbols.Select(Function(t) t.sSymbol).OrderBy(Function(s) s).ToArray())

        Assert.True(goSymbolListManager.DeleteList(oList, True))
        ' After DeleteList, a fresh load no longer finds the list.
        Assert.Null(Reloaded().FindListByName("Value"))
    End Sub

    ''' <summary>
    ''' A static list lives in the profile: its symbols come back when the profile is opened again.
    ''' </summary>
    <Fact>
    Public Sub StaticListSymbolsAreKeptInTheProfile()
        NewOmniData()
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        Dim oList As CSymbolList = goSymbolListManager.AddSymbolList(goSymbolListManager.GetMySymbolsFolder(), enuListType.enuStaticSymbolList, "")
        Assert.True(goSymbolListManager.AddStaticSymbol(oList, New String() {"XOM", "IBM"}))

        Dim oManager As CSymbolListManager = Reloaded()
        ' Static symbols live in the profile, so the reloaded manager must open the profile before
        ' the list's symbols are there.
        Assert.True(oManager.InitializeProfile(gsProfileDatabase))
        Dim oBack As CSymbolList = oManager.FindListByID(oList.ListID)
        Assert.True(oBack.IsStatic)
        Assert.Equal(2, oBack.StaticSymbols.Count)
        Assert.True(oBack.StaticSymbols.Contains("XOM"))
    End Sub

    ''' <summary>
    ''' The OmniScan cache is built from the saved history of the list's symbols and read back
    ''' from its file by another instance.
    ''' </summary>
    <Fact>
    Public Sub HistoryCacheIsBuiltFromSavedHistoryAndReadBack()
        NewOmniData()
        Dim tSymbol As New TypeSymbol("IBM", "US", "NYSE", enuSymbolType.enuStock)
        ' 300 daily bars from Jan 1, 2025, with bar i at close 101 + i, so the last close is 400.
        Dim atBars(299) As TypeBar
        For i As Integer = 0 To 299
            atBars(i).dDate = #1/1/2025#.AddDays(i)
            atBars(i).tQuote.SetQuote(100 + i, 102 + i, 99 + i, 101 + i, 1000)
        Next
        goDBCD.SaveHistory(tSymbol, atBars, 300, False)

        Dim oCache As New COneHistoryFile
        oCache.Initialize(True)
        ' Create builds the cache file from the saved history; Exists confirms it is on disk.
        oCache.Create()
        Assert.True(oCache.Exists())

        Dim oRead As New COneHistoryFile
        Dim adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing
        Dim afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing
        Dim nNumBars As Integer
        ' A Jun 1, 2025 end date ends the loaded bars exactly on Jun 1, while EndDate reports the
        ' cache's last bar, Jan 1 + 299 days.
        Assert.True(oRead.LoadHistory(tSymbol, #6/1/2025#, adDate, afO, afH, afL, afC, afV, afOI, nNumBars))
        Assert.Equal(#6/1/2025#, adDate(nNumBars - 1))
        Assert.Equal(#1/1/2025#.AddDays(299), oRead.EndDate())
        ' Date.MinValue loads to the end of the cache: ONEFILE_MAX_BARS bars ending at the newest
        ' bar, whose close is 400.
        Assert.True(oRead.LoadHistory(tSymbol, Date.MinValue, adDate, afO, afH, afL, afC, afV, afOI, nNumBars))
        Assert.Equal(ONEFILE_MAX_BARS, nNumBars)
        Assert.Equal(400.0F, afC(nNumBars - 1))
        ' MSFT has no saved history, so it is not in the cache and the load returns False.
        Assert.False(oRead.LoadHistory(New TypeSymbol("MSFT", "US", "NYSE", enuSymbolType.enuStock), Date.MinValue, adDate, afO, afH, afL, afC, afV, afOI, nNumBars))
    End Sub

    ''' <summary>
    ''' A fundamentals lists file written by the save path updates the Lists table when read in.
    ''' </summary>
    <Fact>
    Public Sub FundamentalListsFileUpdatesTheListsTable()
        Dim sRoot As String = NewOmniData()
        Dim oTable As New DataTable
        oTable.Columns.Add("ListID", GetType(Integer))
        oTable.Columns.Add("ListName", GetType(String))
        oTable.Columns.Add("LastEdited", GetType(Date))
        oTable.Columns.Add("DatePosted", GetType(Date))
        ' Row 1 renames the existing list and sets LastEdited. Row 7 is a list the Lists table
        ' does not yet hold, with no LastEdited.
        oTable.Rows.Add(1, "All Analyzed Symbols", #3/4/2026 5:06:07 PM#, Now)
        oTable.Rows.Add(7, "Large Caps", DBNull.Value, Now)
        goDBCD.SaveFundamentalLists("US", enuSymbolType.enuStock, #3/4/2026#, True, Nothing, oTable)

        ' UpdateListsInfo reads the file SaveFundamentalLists just wrote and applies it to the
        ' Lists table in Stocks.OTD.
        Assert.True(goDBCD.UpdateListsInfo("US", enuSymbolType.enuStock, goDBCD.GetFundamentalListsFileName("US", enuSymbolType.enuStock, #3/4/2026#)))

        ' The database is opened directly with DAO, so the checks see what reached the file.
        Dim oDB As dao.Database = New dao.DBEngine().OpenDatabase(IO.Path.Combine(sRoot, "US\Stocks.OTD"), False)
        Dim oRS As dao.Recordset = oDB.OpenRecordset("SELECT [ListName], [LastEdited] FROM [Lists] ORDER BY [ListID]")
        ' List 1 now carries the new name and time. A second row, "Large Caps", shows that list 7
        ' was added.
        Assert.Equal("All Analyzed Symbols", CStr(oRS.Fields("ListName").Value))
        Assert.Equal(#3/4/2026 5:06:07 PM#, CDate(oRS.Fields("LastEdited").Value))
        oRS.MoveNext()
        Assert.Equal("Large Caps", CStr(oRS.Fields("ListName").Value))
        oRS.Close()
        oDB.Close()
    End Sub

End Class
