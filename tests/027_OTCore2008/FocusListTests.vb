Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports DordaZa
Imports modMain = OTUtility2008.modMain

''' <summary>
''' File > Import > Symbol List > Browse: the lists (*.otp) of another installation's Profiles folder become lists of
''' the open profile, kept when the profile is opened again; a symbol is added once.
''' </summary>
<Collection("OmniData globals")>
Public Class FocusListTests

    ''' <summary>A list file: a profile database whose FocusList table holds the symbols.</summary>
    Private Shared Sub WriteList(ByVal sPath As String, ByVal asSymbols() As String)
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        oDB.Execute("CREATE TABLE [FocusList] ([Symbol] TEXT(20), [Country] TEXT(10), [ExchangeName] TEXT(10), [Type] LONG)")
        For Each sSymbol As String In asSymbols
            oDB.Execute("INSERT INTO [FocusList] VALUES ('" & sSymbol & "', 'US', 'NYSE', 1)")
        Next
        oDB.Close()
    End Sub

    <Fact>
    Public Sub BrowsedListsAreAddedToTheProfileAndKept()
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "fl" & Guid.NewGuid().ToString("N"))
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        IO.Directory.CreateDirectory(IO.Path.Combine(sRoot, "Other", "Profiles"))
        WriteList(IO.Path.Combine(sRoot, "Other", "Profiles", "Tech.otp"), New String() {"AAPL", "MSFT"})
        WriteList(IO.Path.Combine(sRoot, "Other", "Profiles", "Energy.otp"), New String() {"XOM"})
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(sRoot, "OT.otd"), "INI")
        AlbeTix.modOTError.InitError(sRoot, "FocusListTests.log")
        StrategyTests.StartObjects()
        ' The OmniScan lists as the program's start opens them (StartSymbolLists), over this test's OmniData folder.
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        DordaZa.modMain.gsRootPath = sRoot
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.gsCountry = "US"
        modDataGlobal.InitializeDataGlobals(False)
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        Dim oCallback As New COTProcessCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            oCallback.ImportSymbolListByPath(IO.Path.Combine(sRoot, "Other") & "\Profiles", True)
            Dim sTech As String = goSymbolListManager.FindListByName("Tech").ListID
            Assert.False(oCallback.frmFocusListSymbolExists("NVDA", False, sTech))
            Assert.True(oCallback.frmFocusListSymbolExists("NVDA", True, sTech))

            ' Closed and opened again: both lists and their symbols come back from the profile.
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Dim oTech As CSymbolList = goSymbolListManager.FindListByName("Tech")
            Assert.True(oTech.IsStatic)
            Assert.Equal(New String() {"AAPL", "MSFT", "NVDA"}, oTech.StaticSymbols.Cast(Of String)().OrderBy(Function(s) s).ToArray())
            Assert.True(oCallback.frmFocusListSymbolExists("XOM", False, goSymbolListManager.FindListByName("Energy").ListID))
        Finally
            modDataGlobal.TerminateOmniScans()
            modDataGlobal.TerminateDataGlobals()
            goSymbolListManager = Nothing
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

End Class
