Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports OTOmniPilotLanguage2008
Imports modMain = OTUtility2008.modMain

''' <summary>A pilot script's chart book: through the signal-watch control the language hands it (goSignalWatch), the main program's chart-book pages.</summary>
Public Class PilotChartTests

    <Fact>
    Public Sub PilotScriptAddsAndDeletesAChartBookPageAndChartsOnlyOnAPageThatExists()
        ' The main window and a profile database as ChartBookTests make them (a page shows the focus-list symbols' charts).
        Dim sDb As String = IO.Path.Combine(IO.Path.GetTempPath(), "pilotchart" & Guid.NewGuid().ToString("N") & ".otp")
        ' The global profile database and process object are replaced for this test, so both are
        ' saved here for the Finally block to restore.
        Dim oSavedDb As dao.Database = modMain.goGlobals.gdbProfile
        Dim oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        ' gmdiMain is a non-public static field, reached through reflection. It is set to the
        ' test's window inside the Using block and cleared in Finally.
        Dim fiMain As Reflection.FieldInfo = GetType(CBook).Assembly.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The chart book is read from a public shared field through reflection, so the test can
        ' count its tabs directly.
        Dim oBook As CBook = CType(GetType(CBook).Assembly.GetType("OTCore2008.modMain").GetField("goChartBook").GetValue(Nothing), CBook)
        Call New CIni(sDb, "Ini").Dispose()
        ' The engine is checked before goDBEngine is used on the next line.
        modUtility.VerifyDBEngine()
        modMain.goGlobals.gdbProfile = OTUtility2008.modGlobals.goDBEngine.OpenDatabase(sDb)
        ' The unique index means a symbol can appear in the focus list only once.
        modMain.goGlobals.gdbProfile.Execute("CREATE TABLE FocusList (Symbol TEXT(20))")
        modMain.goGlobals.gdbProfile.Execute("CREATE UNIQUE INDEX SymbolKey ON FocusList (Symbol)")
        Try
            Using frmMain As New mdiMain
                fiMain.SetValue(Nothing, frmMain)
                AlbeTix.modMain.goProcess = frmMain
                ' This hands the pilot language its controls, and the asserts below reach the
                ' signal watch through goSignalWatch. It is paired with _TerminateRemoting in
                ' Finally.
                _SetOTObjects(New PelriTia.CCTRLSignalWatch, New PelriTia.CCTRLWalkForward, Nothing)
                Dim nTabs As Integer = oBook.NumTabs

                Assert.True(goSignalWatch.CreatePage("Pilot"))
                ' "pilot" differs from the existing "Pilot" only in case and is still refused, so
                ' page names are compared without regard to case.
                Assert.False(goSignalWatch.CreatePage("pilot"))
                Assert.Equal(nTabs + 1, oBook.NumTabs)
                ' The new page also becomes the current tab.
                Assert.Equal("Pilot", oBook.Page(oBook.CurrentTab).TabCaption)
                Assert.False(goSignalWatch.AddChart("No such page", "IBM", enuPeriodicity.enuPeriodDaily, 1, 0, 0, 20))
                Assert.False(goSignalWatch.IsCharted("IBM", "US", "", enuSymbolType.Stock, enuPeriodicity.enuPeriodDaily, 1))
                ' The fake starts as a non-null window so that the Null check below proves
                ' MainChartDetails cleared it, which it does when no chart is open.
                Dim oWindow As IWindowInfo = CFake.Make(Of IWindowInfo)(Function(s, a) Nothing)
                goSignalWatch.MainChartDetails(oWindow)
                Assert.Null(oWindow)
                goSignalWatch.DeletePage("Pilot")
                Assert.Equal(nTabs, oBook.NumTabs)
                ' Reusing the caption of any existing page, here the first one, is refused in the
                ' same way.
                Assert.False(goSignalWatch.CreatePage(oBook.Page(0).TabCaption))
            End Using
        Finally
            _TerminateRemoting()
            fiMain.SetValue(Nothing, Nothing)
            AlbeTix.modMain.goProcess = oSavedProcess
            ' The test database is closed before the saved one is restored and its file is
            ' deleted.
            modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = oSavedDb
            IO.File.Delete(sDb)
        End Try
    End Sub

End Class
