Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports DordaZa
Imports modMain = OTUtility2008.modMain

''' <summary>
''' File > Import > Symbol List > Browse: the lists (*.otp) of another installation's Profiles folder become lists of
''' the open profile, kept when the profile is opened again; a symbol is added once. The focus list hosts the scans
''' control: its questions (Delete List), its lists' counts and All Analyzed, and a scan over the symbols database.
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

    ''' <summary>
    ''' The OmniScan lists as the program's start opens them (StartSymbolLists), over a test OmniData folder sRoot, and a
    ''' new profile opened through the callback; closed and deleted after the test.
    ''' </summary>
    Private Shared Sub WithListsProfile(ByVal oTest As Action(Of COTProcessCallback, String))
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "fl" & Guid.NewGuid().ToString("N"))
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        IO.Directory.CreateDirectory(sRoot)
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(sRoot, "OT.otd"), "INI")
        AlbeTix.modOTError.InitError(sRoot, "FocusListTests.log")
        StrategyTests.StartObjects()
        Dim oSecurity As New DordaZa.CSecurity
        oSecurity.Initialize()
        modFocusList.goNSDataLib = New CNSDataLib
        modFocusList.goNSDataLib.Initialize(New OTProcess2008.CDPMgr, New OTIndi2008.CIndicatorLib, oSecurity, IntPtr.Zero)
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        DordaZa.modMain.gsRootPath = sRoot
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.gsCountry = "US"
        modDataGlobal.TerminateDataGlobals()
        modDataGlobal.InitializeDataGlobals(False)
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        Dim oCallback As New COTProcessCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile))
            OpenProfile(oCallback, sProfile)
            oTest(oCallback, sRoot)
        Finally
            modDataGlobal.TerminateOmniScans()
            modFocusList.goNSDataLib.Terminate()
            modFocusList.goNSDataLib = Nothing
            modDataGlobal.TerminateDataGlobals()
            goSymbolListManager = Nothing
            ' The criteria library lives as long as the program: the next test starts with a new one, not one whose events still reach this test's disposed scans controls.
            GetType(CCriteriaRuleLibrary).GetField("moInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

    <Fact>
    Public Sub BrowsedListsAreAddedToTheProfileAndKept()
        WithListsProfile(Sub(oCallback, sRoot)
                             IO.Directory.CreateDirectory(IO.Path.Combine(sRoot, "Other", "Profiles"))
                             WriteList(IO.Path.Combine(sRoot, "Other", "Profiles", "Tech.otp"), New String() {"AAPL", "MSFT"})
                             WriteList(IO.Path.Combine(sRoot, "Other", "Profiles", "Energy.otp"), New String() {"XOM"})
                             oCallback.ImportSymbolListByPath(IO.Path.Combine(sRoot, "Other") & "\Profiles", True)
                             Dim sTech As String = goSymbolListManager.FindListByName("Tech").ListID
                             Assert.False(oCallback.frmFocusListSymbolExists("NVDA", False, sTech))
                             Assert.True(oCallback.frmFocusListSymbolExists("NVDA", True, sTech))

                             ' Closed and opened again: both lists and their symbols come back from the profile.
                             OpenProfile(oCallback, modMain.goProfile.Name)
                             Dim oTech As CSymbolList = goSymbolListManager.FindListByName("Tech")
                             Assert.True(oTech.IsStatic)
                             Assert.Equal(New String() {"AAPL", "MSFT", "NVDA"}, oTech.StaticSymbols.Cast(Of String)().OrderBy(Function(s) s).ToArray())
                             Assert.True(oCallback.frmFocusListSymbolExists("XOM", False, goSymbolListManager.FindListByName("Energy").ListID))
                         End Sub)
    End Sub

    ''' <summary>The focus list's window hosting the scans control (registered with the data library as the program's start does).</summary>
    Private Shared Function ShownFocusList() As frmFocusList
        Dim oForm As New frmFocusList
        oForm.Show()
        Return oForm
    End Function

    ''' <summary>The callback's own focus list, shown as View > Focus List shows it.</summary>
    Private Shared Function ShownFocusList(ByVal oCallback As COTProcessCallback) As frmFocusList
        oCallback.FLVisible = True
        Return DirectCast(GetType(COTProcessCallback).GetField("mfrmFocusList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oCallback), frmFocusList)
    End Function

    ''' <summary>Makes sProfile the open profile, as File > Open Profile does.</summary>
    Private Shared Sub OpenProfile(ByVal oCallback As COTProcessCallback, ByVal sProfile As String)
        oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
        oCallback.ProcessCommands(True, False)
    End Sub

    Private Shared Sub CloseFocusList(ByVal oForm As frmFocusList)
        modFocusList.goNSDataLib.OmniScansControl = Nothing
        oForm.Dispose()
    End Sub

    ''' <summary>Delete List asks through the focus list, which hosts the scans control: No keeps the list, Yes deletes it.</summary>
    <Fact>
    Public Sub DeleteListAsksAndDeletesOnYes()
        WithListsProfile(Sub(oCallback, sRoot)
                             Dim oList As CSymbolList = goSymbolListManager.AddSymbolList(goSymbolListManager.GetMySymbolsFolder(), enuListType.enuStaticSymbolList, "")
                             Dim sAnswer As String = "No"
                             Dim colQuestions As New List(Of String)
                             Dim oTimer As Timer = PriceDataTests.AnswerDialogs(New Dictionary(Of Type, Action(Of Form)) From {{GetType(Form), Sub(f)
                                                                                                                                             colQuestions.Add(String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                                                                                                                                             f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = sAnswer).PerformClick()
                                                                                                                                         End Sub}})
                             Dim oForm As frmFocusList = ShownFocusList()
                             Try
                                 Assert.False(goSymbolListManager.DeleteList(oList))
                                 Assert.NotNull(goSymbolListManager.FindListByID(oList.ListID))
                                 sAnswer = "Yes"
                                 Assert.True(goSymbolListManager.DeleteList(oList))
                             Finally
                                 oTimer.Stop()
                                 CloseFocusList(oForm)
                             End Try
                             Assert.Equal(2, colQuestions.Count)
                             Assert.Null(goSymbolListManager.FindListByID(oList.ListID))
                             Assert.True(modMain.goGlobals.gdbProfile.OpenRecordset("SELECT [ListID] FROM [Lists] WHERE [ListID] = " & oList.ListID).EOF)
                         End Sub)
    End Sub

    ''' <summary>The texts of the scans tree's nodes.</summary>
    Private Shared Function TreeTexts(ByVal oParent As Control) As List(Of String)
        Dim colTexts As New List(Of String)
        Dim oAdd As Action(Of TreeNodeCollection) = Sub(colNodes)
                                                        For Each oNode As TreeNode In colNodes
                                                            colTexts.Add(oNode.Text)
                                                            oAdd(oNode.Nodes)
                                                        Next
                                                    End Sub
        For Each oChild As Control In oParent.Controls
            If TypeOf oChild Is TreeView Then oAdd(DirectCast(oChild, TreeView).Nodes) Else colTexts.AddRange(TreeTexts(oChild))
        Next
        Return colTexts
    End Function

    ''' <summary>
    ''' The scans tree counts My Symbols (the focus list answers the control's UpdateSymbolCount) and All Analyzed, which
    ''' lists the symbols the analysis keeps in the profile's FocusList table.
    ''' </summary>
    <Fact>
    Public Sub MySymbolsCountAndAllAnalyzedSymbolsShow()
        WithListsProfile(Sub(oCallback, sRoot)
                             For Each sSymbol As String In {"AAA", "BBB", "CCC"}
                                 Assert.True(oCallback.frmFocusListSymbolExists(sSymbol, True, ""))
                             Next
                             Dim oForm As frmFocusList = ShownFocusList()
                             Try
                                 ' The analysis of two of them leaves their rows (COTProcessCallback.AddFocusListRow), then the focus list
                                 ' shows its data again (frmFocusListDataChanged).
                                 For Each sSymbol As String In {"AAA", "BBB"}
                                     modMain.goGlobals.gdbProfile.Execute("INSERT INTO [FocusList] ([Symbol], [Country], [ExchangeName], [Type], [StaticLists], [Tag]) VALUES ('" & sSymbol & "', 'US', '', 1, '', 0)")
                                 Next
                                 oForm.ReloadSymbols()
                                 Assert.Contains("My Symbols (3)", TreeTexts(oForm))
                                 Assert.Contains("All Analyzed (2)", TreeTexts(oForm))
                             Finally
                                 CloseFocusList(oForm)
                             End Try
                             Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
                             Dim nNumSymbols As Integer
                             Assert.True(goSymbolListManager.FindListByID(CSymbolListManager.ALL_ANALYZED_LIST_ID).GetSymbols(atSymbols, nNumSymbols))
                             Assert.Equal(New String() {"AAA", "BBB"}, atSymbols.Take(nNumSymbols).Select(Function(t) t.sSymbol).ToArray())
                         End Sub)
    End Sub

    ''' <summary>
    ''' An Add Symbol clicked as an analysis makes the focus list rebuild the scans tree (the click runs in the rebuild's
    ''' DoEvents) adds its symbol with no error: the tree shows it, each list once.
    ''' </summary>
    <Fact>
    Public Sub AddSymbolDuringTheAnalysisRebuildIsAdded()
        WithListsProfile(Sub(oCallback, sRoot)
                             For Each sSymbol As String In {"AAA", "BBB", "CCC"}
                                 Assert.True(oCallback.frmFocusListSymbolExists(sSymbol, True, ""))
                             Next
                             Dim oForm As frmFocusList = ShownFocusList(oCallback)
                             Try
                                 modMain.goGlobals.gdbProfile.Execute("INSERT INTO [FocusList] ([Symbol], [Country], [ExchangeName], [Type], [StaticLists], [Tag]) VALUES ('AAA', 'US', '', 1, '', 0)")
                                 oForm.BeginInvoke(Sub() oCallback.AddNewSymbol(enuSymbolType.enuStock, "DDD", "US", ""))
                                 oCallback.frmFocusListDataChanged()
                                 Assert.Equal(New String() {"OmniScan Lists", "All Analyzed (1)", "Positions", "My Scans", "My Symbols", "My Symbols (4)"}, TreeTexts(oForm))
                             Finally
                                 CloseFocusList(oForm)
                             End Try
                         End Sub)
    End Sub

    ''' <summary>
    ''' A new profile opened after one with symbols shows, with the focus list open, an empty My Symbols and no signal time;
    ''' the symbol added there is stored in that profile alone, and each profile opened again shows its own symbols.
    ''' </summary>
    <Fact>
    Public Sub ANewProfileHasItsOwnMySymbols()
        WithListsProfile(Sub(oCallback, sRoot)
                             Dim sFirst As String = modMain.goProfile.Name
                             Dim asMySymbols As Func(Of String()) = Function() goSymbolListManager.FindListByID(CSymbolListManager.MYSYMBOLS_LIST_ID).StaticSymbols.Cast(Of String)().ToArray()
                             For Each sSymbol As String In {"AAA", "BBB"}
                                 Assert.True(oCallback.frmFocusListSymbolExists(sSymbol, True, ""))
                             Next
                             Dim oForm As frmFocusList = ShownFocusList(oCallback)
                             Try
                                 oCallback.frmFocusListDateOfSignals(Now)
                                 Assert.True(oCallback.CreateProfile(sFirst & "b"))
                                 OpenProfile(oCallback, sFirst & "b")
                                 Assert.Empty(asMySymbols())
                                 Assert.Equal("", DirectCast(GetType(frmFocusList).GetField("lblSignals", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oForm), Label).Text)
                                 Assert.True(oCallback.frmFocusListSymbolExists("CCC", True, ""))
                                 OpenProfile(oCallback, sFirst & "b")
                                 Assert.Equal(New String() {"CCC"}, asMySymbols())
                                 OpenProfile(oCallback, sFirst)
                                 Assert.Equal(New String() {"AAA", "BBB"}, asMySymbols())
                             Finally
                                 CloseFocusList(oForm)
                                 IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sFirst & "b.otp"))
                             End Try
                         End Sub)
    End Sub

    ''' <summary>
    ''' A rule saved to the criteria library (Save To Library) is in the library after a restart, also where the lists
    ''' database was made by an earlier start, whose criteria library held only Name and RuleText, and kept the column of a
    ''' deleted scan (which this start drops, opening the lists database again).
    ''' </summary>
    <Fact>
    Public Sub LibraryRuleIsKeptAfterARestart()
        WithListsProfile(Sub(oCallback, sRoot)
                             Dim sDatabase As String = CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False)
                             modDataGlobal.TerminateOmniScans()
                             Dim oDB As dao.Database = New dao.DBEngine().OpenDatabase(sDatabase, False)
                             oDB.Execute("DROP TABLE [CriteriaLibrary]")
                             oDB.Execute("CREATE TABLE [CriteriaLibrary] ([Name] TEXT(50), [RuleText] MEMO)")
                             oDB.Execute("ALTER TABLE [Symbols] ADD COLUMN [L99] SHORT")
                             oDB.Close()
                             CSymbolListManager.CreateSystemListsDatabase(sDatabase)
                             Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
                             CCriteriaRuleLibrary.GetInstance().AddSavedRule("Above55", New CCriteriaRule("", "C > 55", enuCriteriaRuleType.enuTechnicalFormula), "")

                             modDataGlobal.TerminateOmniScans()
                             CSymbolListManager.CreateSystemListsDatabase(sDatabase)
                             Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
                             Dim oRule As CCriteriaRule = CCriteriaRuleLibrary.GetInstance().GetRuleByName("Above55")
                             Assert.Equal("C > 55", oRule.RuleText)
                             Assert.True(oRule.IsTechnicalRule)
                         End Sub)
    End Sub

    ''' <summary>A scan over My Symbols with a technical rule, in the My Scans folder.</summary>
    Private Shared Function NewScan(ByVal sRule As String) As CSymbolList
        Dim oScan As CSymbolList = goSymbolListManager.AddSymbolList(goSymbolListManager.FindFolderByName("My Scans"), enuListType.enuCustomList, "")
        Assert.True(goSymbolListManager.AddStartList(oScan, CSymbolListManager.MYSYMBOLS_LIST_ID))
        oScan.CriteriaRules.AddRule_TechnicalFormula(sRule)
        Return oScan
    End Function

    ''' <summary>A scan's start list (My Symbols, a list of the profile) and rule come back after a restart.</summary>
    <Fact>
    Public Sub ScanKeepsItsStartListAfterARestart()
        WithListsProfile(Sub(oCallback, sRoot)
                             Assert.True(oCallback.frmFocusListSymbolExists("AAA", True, ""))
                             Dim oScan As CSymbolList = NewScan("C > 55")
                             goSymbolListManager.AnalyzeList(oScan, True, "")

                             ' The program starts again (its lists first) and opens the profile.
                             modDataGlobal.TerminateOmniScans()
                             Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
                             OpenProfile(oCallback, modMain.goProfile.Name)
                             Dim oBack As CSymbolList = goSymbolListManager.FindListByID(oScan.ListID)
                             Assert.Equal(CSymbolListManager.MYSYMBOLS_LIST_ID, oBack.StartLists.Cast(Of CSymbolList)().Single().ListID)
                             Assert.Equal("C > 55", oBack.CriteriaRules(0).RuleText)
                         End Sub)
    End Sub

    ''' <summary>
    ''' Behind the subscription (the symbols database's rows and their history as its download leaves them), the scan
    ''' "C > 55" over My Symbols marks and counts just the symbols whose last close is above 55; so does a scan whose rule
    ''' calls that formula saved to the criteria library (Save To Library, which compiles it) by its name.
    ''' </summary>
    <Theory, InlineData("C > 55", ""), InlineData("Above55()", "C > 55")>
    Public Sub ScanMarksTheSymbolsItsRuleKeeps(ByVal sRule As String, ByVal sLibraryFormula As String)
        Try
            WithListsProfile(Sub(oCallback, sRoot)
                                 For Each sSymbol As String In {"AAA", "BBB"}
                                     Assert.True(oCallback.frmFocusListSymbolExists(sSymbol, True, ""))
                                 Next
                                 For Each oRow In {Tuple.Create("AAA", 60.0F), Tuple.Create("BBB", 50.0F), Tuple.Create("CCC", 70.0F)}
                                     goSymbolListManager.DAOSystemLists.Execute("INSERT INTO [Symbols] ([Symbol], [Country], [Exchange], [Type], [Status], [LastClose]) VALUES ('" & oRow.Item1 & "', 'US', 'NYSE', 1, 'A', " & oRow.Item2 & ")")
                                     Dim atBars(59) As modNSDataStorage.TypeBar
                                     For i As Integer = 0 To 59
                                         atBars(i).dDate = Today.AddDays(i - 59)
                                         atBars(i).tQuote.SetQuote(oRow.Item2, oRow.Item2 + 1, oRow.Item2 - 1, oRow.Item2, 1000)
                                     Next
                                     modDataGlobal.goDBCD.SaveHistory(New modNSDataStorage.TypeSymbol(oRow.Item1, "US", "NYSE", enuSymbolType.enuStock), atBars, 60, False)
                                 Next
                                 Dim oCache As New COneHistoryFile
                                 oCache.Initialize(True)
                                 oCache.Create()
                                 ' The script IDE compiles the rule, its global project built as at the program's start (modStart).
                                 If AlbeTix.modMain.goProcess Is Nothing Then AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
                                 If AlbeTix.modMain.goMouse Is Nothing Then AlbeTix.modMain.goMouse = CFake.Make(Of INSMouse)(Function(s, a) Nothing)
                                 If OTVBA2008.modGlobals.goIDE Is Nothing Then OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
                                 OTVBA2008.modGlobals.goIDE.InitCompileGlobals()

                                 Dim sErrors As String = ""
                                 If sLibraryFormula.Length > 0 Then
                                     CCriteriaRuleLibrary.GetInstance().AddSavedRule("Above55", New CCriteriaRule("Above55", sRule, enuCriteriaRuleType.enuTechnicalFormula), sLibraryFormula)
                                     Assert.True(OTVBA2008.CNamedFormulaMgr.GetInstance().CompileNamedFormula("Above55", sErrors, ""), sErrors)
                                 End If
                                 Dim oScan As CSymbolList = NewScan(sRule)
                                 Assert.True(goSymbolListManager.AnalyzeList(oScan, True, sErrors), sErrors)
                                 Assert.Equal(1, oScan.Count)
                                 Dim atSymbols() As modNSDataStorage.TypeSymbol = Nothing
                                 Dim nNumSymbols As Integer
                                 Assert.True(oScan.GetSymbols(atSymbols, nNumSymbols))
                                 Assert.Equal("AAA", atSymbols.Take(nNumSymbols).Single().sSymbol)
                             End Sub)
        Finally
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "VBA", "NamedFormulas", "Above55.txt"))
        End Try
    End Sub

End Class
