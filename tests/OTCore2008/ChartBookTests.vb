Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>The chart book's tabs as the chart-book toolbar drives them (CToolbarExecute on the program's goChartBook).</summary>
Public Class ChartBookTests

    <Fact>
    Public Sub TabIsAddedLabelledChosenAndRemovedFromTheToolbar()
        Dim sDb As String = IO.Path.Combine(IO.Path.GetTempPath(), "chartbook" & Guid.NewGuid().ToString("N") & ".otp")
        ' The profile database and the process status are globals, so both are saved here and put
        ' back in Finally for the tests that run later.
        Dim oSavedDb As dao.Database = modMain.goGlobals.gdbProfile
        Dim oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        ' OTCore2008's assembly is kept for reaching its Friend types and fields by name through
        ' reflection.
        Dim oCore As Reflection.Assembly = GetType(CBook).Assembly
        ' Creating and disposing the ini object leaves the profile database file that the next
        ' lines open.
        Call New CIni(sDb, "Ini").Dispose()
        modUtility.VerifyDBEngine()
        modMain.goGlobals.gdbProfile = OTUtility2008.modGlobals.goDBEngine.OpenDatabase(sDb)
        ' A page shows the charts of the profile's focus-list symbols.
        modMain.goGlobals.gdbProfile.Execute("CREATE TABLE FocusList (Symbol TEXT(20))")
        ' The unique index allows one row per focus-list symbol.
        modMain.goGlobals.gdbProfile.Execute("CREATE UNIQUE INDEX SymbolKey ON FocusList (Symbol)")
        Try
            Using frmMain As New mdiMain
                ' The main window as the program's start makes it (OTCore2008's module fields are Friend).
                oCore.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, frmMain)
                AlbeTix.modMain.goProcess = frmMain
                ' CToolbarExecute is reached by name, and passing True lets Activator use a
                ' constructor that is not Public.
                Dim oExecute As OTToolbars2008.INSToolbarExecute = CType(Activator.CreateInstance(oCore.GetType("OTCore2008.CToolbarExecute"), True), OTToolbars2008.INSToolbarExecute)
                ' goChartBook already holds one tab, since the new tab below makes two.
                Dim oBook As CBook = CType(oCore.GetType("OTCore2008.modMain").GetField("goChartBook").GetValue(Nothing), CBook)

                ' The new tab becomes the current one, index 1 of two.
                oExecute.ChartBookNewTab("Second")
                Assert.Equal(2, oBook.NumTabs)
                Assert.Equal(1, oBook.CurrentTab)
                ' LabelTab names the current tab, here the new one.
                oBook.LabelTab("Weekly charts")
                Assert.Equal("Weekly charts", oBook.Page(1).TabCaption)

                ' Choosing tab 0 shows its page and hides the other one.
                oExecute.ChartbookCurrentTab(0)
                Assert.Equal(0, oBook.CurrentTab)
                Assert.True(oBook.Page(0).Visible)
                Assert.False(oBook.Page(1).Visible)

                ' Removing the current tab, index 0, moves the labelled tab down to index 0.
                oExecute.ChartBookRemoveTab()
                Assert.Equal(1, oBook.NumTabs)
                Assert.Equal("Weekly charts", oBook.Page(0).TabCaption)
                oExecute.ChartBookReset()
            End Using
        Finally
            ' No closed main window stays behind as the status of the tests after this one.
            oCore.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
            AlbeTix.modMain.goProcess = oSavedProcess
            ' The profile database is closed before its file is deleted below, since an open DAO
            ' database holds its file.
            modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = oSavedDb
            IO.File.Delete(sDb)
        End Try
    End Sub

End Class
