Imports Xunit
Imports AlbeTix
Imports OTUtility2008
Imports C1.Win.C1TrueDBGrid

''' <summary>
''' CIni is used two ways here: through shared methods on a plain INI text file, and through
''' instances bound to a table of an .otd database opened by path and table name.
''' </summary>
Public Class CIniTests
    <Fact>
    Public Sub IniFileItemsAreWrittenUpdatedAndReadBack()
        ' A new GUID name keeps repeated or parallel runs from sharing a file, and the Finally
        ' block deletes it even when an assert fails.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        Try
            CIni.SaveStringToIni(sPath, "Main", "Path", "C:\Data")
            CIni.SaveStringToIni(sPath, "Other", "Path", "elsewhere")
            CIni.SaveStringBooleanToIni(sPath, "Main", "Show", True)
            ' This writes the same section and item again in other letter case. The test expects
            ' it to replace "C:\Data" rather than add a second entry, and the stored item name
            ' keeps its first spelling "Path".
            CIni.SaveStringToIni(sPath, "main", "path", "D:\Data")

            ' Section lookup ignores case, so "MAIN" finds "Main", while the item of the same name
            ' in "Other" stays separate.
            Assert.Equal("D:\Data", CIni.LoadStringFromIni(sPath, "MAIN", "Path", "x"))
            Assert.Equal("elsewhere", CIni.LoadStringFromIni(sPath, "Other", "Path", "x"))
            ' An item that is not in the section gives back the default passed as the last
            ' argument.
            Assert.Equal("x", CIni.LoadStringFromIni(sPath, "Main", "Missing", "x"))
            Assert.True(CIni.LoadStringBooleanFromIni(sPath, "Main", "Show", False))
            Dim colItems As SortedList = CIni.LoadSectionFromIni(sPath, "Main", "")
            ' The keys come back sorted and in their stored spelling, and only Main's two items
            ' appear.
            Assert.Equal({"Path", "Show"}, colItems.Keys.Cast(Of String)().ToArray())
            ' Looking up "show" finds "Show", so the returned list compares keys without regard to
            ' case. The Boolean is stored as the text "True".
            Assert.Equal("True", colItems("show"))
        Finally
            IO.File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseStoreKeepsTypedValuesAcrossInstances()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd")
        Try
            ' Each instance is disposed before the next one opens the same file, so the written
            ' rows are in the file when they are read back.
            Dim oIni As New CIni(sPath, "Ini")
            oIni.SaveData("Chart", "Bars", 250)
            oIni.SaveData("Chart", "Title", "Daily")
            oIni.SaveData("Chart", "Scale", 1.5)
            oIni.Dispose()

            Dim oRead As New CIni(sPath, "Ini")
            ' The type of the default picks what is read: 0 reads an Integer, "" a String and 0.0
            ' a Double. Section and item names again match without regard to case.
            Assert.Equal(250, oRead.LoadData("chart", "bars", 0))
            Assert.Equal("Daily", oRead.LoadData(Of String)("Chart", "Title", ""))
            Assert.Equal(1.5, oRead.LoadData("Chart", "Scale", 0.0))
            Assert.Equal(7, oRead.LoadData("Chart", "Missing", 7))
            oRead.Dispose()

            ' The DAO-written table reads back through the OLE DB connection the blocks use.
            Using oConn As New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
                oConn.Open()
                ' The Ini table keeps Section and Item columns, and the text value written through
                ' CIni is found in its DataString column.
                Dim dt As DataTable = oConn.GetDataTable("SELECT [DataString] FROM [Ini] WHERE [Section] = 'Chart' AND [Item] = 'Title'", "Ini")
                Assert.Equal("Daily", dt.Rows(0)(0))
            End Using
        Finally
            IO.File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub ItemAddedThroughAnotherIniOfTheTableIsUpdatedNotAddedAgain()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd")
        Try
            ' Two instances hold the same table. The dialog adds the item first; then the program,
            ' which was opened before that row existed, must find the row and update it.
            Dim oProgram As New CIni(sPath, "INI")
            Dim oDialog As New CIni(sPath, "INI")
            oDialog.SaveData("Toolbars", "DrawingTBQuickClick", True)
            oProgram.SaveData("Toolbars", "DrawingTBQuickClick", False)
            ' The later write, False, is expected to win after both instances are disposed, so no
            ' duplicate row may shadow it.
            oDialog.Dispose()
            oProgram.Dispose()
            Dim oRead As New CIni(sPath, "INI")
            ' The default here is True, so reading False shows that the stored row was found.
            Assert.False(oRead.LoadData("Toolbars", "DrawingTBQuickClick", True))
            oRead.Dispose()
        Finally
            IO.File.Delete(sPath)
        End Try
    End Sub
End Class

''' <summary>
''' CPeriod turns a periodicity and a compression into a field-name prefix, reads such a prefix
''' back, and orders periods.
''' </summary>
Public Class CPeriodTests
    <Fact>
    Public Sub FieldPrefixIsReadBackAsTheSamePeriod()
        ' Each pair is a periodicity with its compression. Only the minute case uses a compression
        ' other than 1, so a lost compression shows up there.
        For Each tPC In {(enuPeriodicity.enuPeriodicity_YEARLY, 1S), (enuPeriodicity.enuPeriodicity_QUARTERLY, 1S), (enuPeriodicity.enuPeriodicity_MONTHLY, 1S),
                         (enuPeriodicity.enuPeriodicity_WEEKLY, 1S), (enuPeriodicity.enuPeriodicity_DAILY, 1S), (enuPeriodicity.enuPeriodicity_MINUTE, 15S), (enuPeriodicity.enuPeriodicity_TICK, 1S)}
            Dim nPeriodicity As enuPeriodicity, nCompression As Short, sField As String = ""
            ' DeductPrefix strips the prefix from "…Close" and returns the periodicity, the
            ' compression and the remaining "Close" through its ByRef arguments.
            Assert.True(CPeriod.DeductPrefix(CPeriod.FieldPrefix(tPC.Item1, tPC.Item2) & "Close", nPeriodicity, nCompression, sField))
            Assert.Equal((tPC.Item1, tPC.Item2, "Close"), (nPeriodicity, nCompression, sField))
        Next
    End Sub

    <Fact>
    Public Sub PeriodsSortByPeriodicityThenCompression()
        Dim aoPeriods() As CPeriod = {New CPeriod(enuPeriodicity.enuPeriodicity_DAILY, 1), New CPeriod(enuPeriodicity.enuPeriodicity_MINUTE, 15), New CPeriod(enuPeriodicity.enuPeriodicity_MINUTE, 5)}
        ' Array.Sort uses CPeriod's own comparison. The minute periods come before daily, and
        ' within minutes 5 comes before 15.
        Array.Sort(aoPeriods)
        Assert.Equal({"m5_", "m15_", "d_"}, aoPeriods.Select(Function(o) o.FieldPrefix()).ToArray())
    End Sub
End Class

Public Class CProfileTests
    <Fact>
    Public Sub IndicatorColumnSettingsAreReadBackAsBuilt()
        ' One settings string carries the standard flag, the ProgID, the formula, the parameter
        ' count and, for each parameter, its name, type, number and string.
        Dim sSettings As String = CProfile.BuildIndicatorColumnSettings(True, "OTIndi.RSI", "RSI(14)", 2, {"Period", "Field"}, {enuParamType.dtString - 1, enuParamType.dtString}, {14.5!, 0}, {"", "Close"})
        Dim bStd As Boolean, sProgId As String = "", sFormula As String = "", nNum As Integer
        Dim asNames() As String = Nothing, anTypes() As enuParamType = Nothing, afSingles() As Single = Nothing, asStrings() As String = Nothing
        ' Every part is read back through ByRef outputs. A parameter's number and string sit in
        ' parallel arrays, so index 0 carries 14.5 and index 1 carries "Close".
        Assert.True(CProfile.ReadIndicatorColumnSettings(sSettings, bStd, sProgId, sFormula, nNum, asNames, anTypes, afSingles, asStrings))
        Assert.Equal((True, "OTIndi.RSI", "RSI(14)", 2), (bStd, sProgId, sFormula, nNum))
        Assert.Equal({"Period", "Field"}, asNames)
        Assert.Equal(14.5!, afSingles(0))
        Assert.Equal("Close", asStrings(1))
    End Sub

    <Fact>
    Public Sub BacktestDatesBefore1970AreClamped()
        ' Any backtest date before 1 January 1970 comes back as that date.
        Assert.Equal(#1/1/1970#, New CProfile().MakeBTDate(#6/1/1950#))
    End Sub
End Class

Public Class SignalBitTests
    <Fact>
    Public Sub ExitBitsCountForSignButNotForPureSign()
        ' SigSign counts the exit-long bit as long. PureSigSign ignores exit bits but still counts
        ' a pending entry.
        Assert.Equal(enuSigSign.enuLong, modSignals.SigSign(modSignals.SIG_XLONG))
        Assert.Equal(enuSigSign.enuNone, modSignals.PureSigSign(modSignals.SIG_XLONG))
        Assert.Equal(enuSigSign.enuShort, modSignals.PureSigSign(modSignals.SIG_PENDING_SHORT))
        ' When both entry-order bits are set, OrderSign reports long.
        Assert.Equal(enuSigSign.enuLong, modSignals.OrderSign(modSignals.SIG_ORDER_ENTER_LONG Or modSignals.SIG_ORDER_ENTER_SHORT))
        Dim nSig As Integer = modSignals.SIG_XSHORT Or modSignals.SIG_EXIT_FIXEDLOSS
        ' MakeFullSignal changes the exit-short bit into the short bit in place, keeps the
        ' fixed-loss exit bit and returns True. A second call finds nothing to change and returns
        ' False.
        Assert.True(modSignals.MakeFullSignal(nSig))
        Assert.Equal(modSignals.SIG_SHORT Or modSignals.SIG_EXIT_FIXEDLOSS, nSig)
        Assert.False(modSignals.MakeFullSignal(nSig))
    End Sub

    <Fact>
    Public Sub SixteenBitSignalsKeepTheTradingShortBit()
        ' The 32-bit &H8002 and the 16-bit SIG_nTRADINGSHORTSHORT convert into each other both
        ' ways, so the top bit survives the narrowing.
        Assert.Equal(modSignals.SIG_nTRADINGSHORTSHORT, modSignals.SignalLongToShort(&H8002))
        Assert.Equal(&H8002, modSignals.SignalShortToLong(modSignals.SIG_nTRADINGSHORTSHORT))
    End Sub

    <Fact>
    Public Sub SignalListsExpandToRecordsAndBack()
        ' Two signals at records 1 and 3 are spread over an array of 5 records, with 0 on every
        ' other record.
        Dim anFull() As Integer = modSignals.ConvertSignalsToArray({modSignals.SIG_LONG, modSignals.SIG_XLONG}, New Short() {1, 3}, 2, 5)
        Assert.Equal({0, modSignals.SIG_LONG, 0, modSignals.SIG_XLONG, 0}, anFull)
        Dim anSig() As Integer = Nothing, anRec() As Short = Nothing
        ' The reverse conversion returns the number of non-zero records and fills the signal and
        ' record arrays.
        Assert.Equal(2, modSignals.ConvertArrayToSignals(anFull, 5, anSig, anRec))
        Assert.Equal(New Short() {1, 3}, anRec)
    End Sub

    <Fact>
    Public Sub SignalsOfOneRecordAreMergedInTheLeanList()
        Dim anSig() As Integer = Nothing, anRec() As Short = Nothing, nNumSig As Integer = 3
        ' nNumSig goes in as 3 and comes out as 2, because the two signals on record 1 are ORed
        ' into one entry. The output arrays may be longer than the count, hence Take(2).
        modSignals.ConvertSignalsToArray({modSignals.SIG_XLONG, modSignals.SIG_SHORT, modSignals.SIG_XSHORT}, {1, 1, 3}, nNumSig, anSig, anRec)
        Assert.Equal(2, nNumSig)
        Assert.Equal(modSignals.SIG_XLONG Or modSignals.SIG_SHORT, anSig(0))
        Assert.Equal(New Short() {1, 3}, anRec.Take(2).ToArray())
    End Sub
End Class

Public Class CGridTests
    ''' <summary>
    ''' This builds a five-row table bound to a grid on a new form. The form comes back ByRef so
    ''' that each test can dispose it, and CreateControl runs before the data source is set.
    ''' </summary>
    Private Shared Function MakeGrid(ByRef oForm As Form) As C1TrueDBGrid
        Dim oTable As New DataTable
        oTable.Columns.Add("Name", GetType(String))
        For i As Integer = 0 To 4
            oTable.Rows.Add("Row" & i)
        Next
        oForm = New Form
        Dim oGrid As New C1TrueDBGrid
        oForm.Controls.Add(oGrid)
        oForm.CreateControl()
        oGrid.DataSource = oTable
        Return oGrid
    End Function

    <Fact>
    Public Sub SelectRowMovesTheSelectionAndMultiModesLetTheUserAdd()
        Dim oForm As Form = Nothing
        Dim oGrid As C1TrueDBGrid = MakeGrid(oForm)
        Dim nEvents As Integer
        ' In None mode, each SelectRow replaces the selection, moves the bookmark and raises
        ' SelectionChanged once per call, so two calls give nEvents = 2.
        Dim oSingle As New CGrid(oGrid, CGrid.enuMultiSelect.None, False)
        AddHandler oSingle.SelectionChanged, Sub() nEvents += 1
        oSingle.SelectRow(1)
        oSingle.SelectRow(3)
        Assert.Equal({3}, oGrid.SelectedRows.Cast(Of Integer)().ToArray())
        Assert.Equal(3, oGrid.Bookmark)
        Assert.Equal(2, nEvents)

        ' A second wrapper on the same grid switches it to Extended. SelectRow still leaves only
        ' the named row selected, so row 3 is dropped.
        Dim oMulti As New CGrid(oGrid, CGrid.enuMultiSelect.flexMultiSelectExtended, False)
        Assert.Equal(MultiSelectEnum.Extended, oGrid.MultiSelect)
        oMulti.SelectRow(1)
        Assert.Equal({1}, oGrid.SelectedRows.Cast(Of Integer)().ToArray())
        ' Passing -1 clears every selected row.
        oMulti.SelectRow(-1)
        Assert.Equal(0, oGrid.SelectedRows.Count)
        oForm.Dispose()
    End Sub

    <Fact>
    Public Sub DisabledSelectionOnlyMovesAndKeptSelectionComesBack()
        Dim oForm As Form = Nothing
        Dim oGrid As C1TrueDBGrid = MakeGrid(oForm)
        ' SelDisabled moves the bookmark to row 2 without selecting it.
        Dim oDisabled As New CGrid(oGrid, CGrid.enuMultiSelect.SelDisabled, False)
        oDisabled.SelectRow(2)
        Assert.Equal(0, oGrid.SelectedRows.Count)
        Assert.Equal(2, oGrid.Bookmark)

        ' With the keep flag True, clearing and then UpdateRowSelections(False) are expected to
        ' select row 2 again, where the bookmark stands.
        Dim oKeep As New CGrid(oGrid, CGrid.enuMultiSelect.None, True)
        oKeep.ClearRowSelections()
        oKeep.UpdateRowSelections(False)
        Assert.Equal({2}, oGrid.SelectedRows.Cast(Of Integer)().ToArray())
        oForm.Dispose()
    End Sub
End Class
