Imports Xunit
Imports AlbeTix

''' <summary>
''' The script-language IDE as the Edit menu opens it (CIDE.ShowIDE): its tree names every script
''' folder, OK keeps its settings in the settings database's INI table; a new indicator is saved,
''' compiled (a compile error names the script's line) and deleted; the translator's block rules.
''' </summary>
Public Class IDETests

    ''' <summary>
    ''' xUnit runs this before each test. It logs errors to the temp folder, uses fakes whose every
    ''' member returns Nothing, registers the language assembly with the editor and makes sure the
    ''' Indicators folder exists. The IDE is created once and kept in the module-level goIDE, so the
    ''' tests share it.
    ''' </summary>
    Public Sub New()
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "IDETests.log")
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modMain.goMouse = CFake.Make(Of INSMouse)(Function(s, a) Nothing)
        Editor.TextEditorControl.AddLanguageAssembly(GetType(OTLanguage2008._modMain).Assembly)
        IO.Directory.CreateDirectory(OTUtility2008.modAppUtils.AppPath() & "\VBA\Indicators")
        If OTVBA2008.modGlobals.goIDE Is Nothing Then OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
    End Sub

    <Fact>
    Public Sub IDEListsNamedFoldersAndKeepsItsSettingsInTheDatabase()
        ' A row is written to the settings database before the IDE opens, so the test can check
        ' that saving on OK keeps rows that were already there.
        Dim sDatabase As String = OTUtility2008.modAppUtils.AppPath() & "\OT.otd"
        Dim oIni As New OTUtility2008.CIni(sDatabase, "INI")
        oIni.SaveData("Check", "Kept", "yes")
        oIni.Dispose()
        OTVBA2008.modGlobals.goIDE.ShowIDE()
        Dim frmIDE As OTVBA2008.frmIDE = OTVBA2008.modGlobals.goIDE.mfrmIDE
        Dim colNames As New List(Of String)
        ' Only the top-level nodes are read; they are the script folders.
        For Each oNode As Windows.Forms.TreeNode In frmIDE.TreeView1.Nodes
            colNames.Add(oNode.Text)
        Next
        ' Every folder shown has a display name, and the Temp folder is left out.
        Assert.DoesNotContain("", colNames)
        Assert.Contains("Formulas", colNames)
        Assert.Contains("Conditions", colNames)
        Assert.Contains("Commands", colNames)
        Assert.Contains("Indicators", colNames)
        Assert.DoesNotContain("Temp", colNames)

        ' Clicking OK saves the IDE's settings to the INI table, and the building-blocks category
        ' is expected to be "All".
        frmIDE.cmdOK.PerformClick()
        oIni = New OTUtility2008.CIni(sDatabase, "INI")
        Assert.Equal("yes", oIni.LoadData("Check", "Kept", ""))
        Assert.Equal("All", oIni.LoadData("FormulaBuildingBlocks", "Category", ""))
        oIni.Dispose()
    End Sub

    <Fact>
    Public Sub NewIndicatorCompilesWithItsErrorLineAndIsDeleted()
        ' Eight hex digits after "I" give a valid script name that differs from run to run.
        Dim sName As String = "I" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sPath As String = OTVBA2008.CIDE.SaveScript(enumVBAScriptType.Indicator, "", sName, "#Indicator" & vbCrLf & vbCrLf & "Return 0" & vbCrLf & "Return Undeclared + 1", True)
        Dim sErrors As String = ""
        Assert.False(OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.enuGlobal, "", False, False, False, True, Nothing, sErrors))
        Assert.Contains("FileName: " & sName & ".txt; Line: 4; 'Undeclared' is not declared", sErrors)

        ' The script is saved again under the same name with valid code. The compile must now
        ' succeed, and sErrors is shown if it does not.
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.Indicator, "", sName, "#Indicator" & vbCrLf & "Dim fLevel As Single = Math.Max(1, 2)" & vbCrLf & "Return SMA(C, 3) - fLevel", True)
        Assert.True(OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.enuGlobal, "", False, False, False, True, Nothing, sErrors), sErrors)
        Assert.Contains(sName & ".txt", Array.ConvertAll(OTVBA2008.CIDE.GetScriptFiles(enumVBAScriptType.enuIndicator), AddressOf IO.Path.GetFileName))

        ' Deleting by the path returned from the first save also removes the script from the
        ' listing.
        Assert.True(OTVBA2008.CIDE.DeleteScriptWithFullPath(sPath))
        Assert.DoesNotContain(sName & ".txt", Array.ConvertAll(OTVBA2008.CIDE.GetScriptFiles(enumVBAScriptType.enuIndicator), AddressOf IO.Path.GetFileName))
    End Sub

    <Fact>
    Public Sub FormulaBuilderInsertsTheChosenBlock()
        Dim frmBuilder As New OTVBA2008.frmFormulaBuilder
        frmBuilder.Initialize("Edit", "Return ", False)
        Dim sFormula As String = Nothing
        AddHandler frmBuilder.OKButtonClick, Sub(sender As Object, e As OTVBA2008.FormulaBuilderEventArgs) sFormula = e.FormulaText
        frmBuilder.Show()
        ' The block list is a private field of the building-blocks control, read by reflection.
        ' The name must match exactly, or GetField returns Nothing.
        Dim lstBlocks As Windows.Forms.ListBox = DirectCast(GetType(OTVBA2008.ctlFormulaBuildingBlocks).GetField("_mlstBlocks", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frmBuilder.ctlBuildingBlocks), Windows.Forms.ListBox)
        For nIndex As Integer = 0 To lstBlocks.Items.Count - 1
            ' The list items are name and block pairs, and the one keyed "SMA" is selected.
            If CType(lstBlocks.Items(nIndex), KeyValuePair(Of String, OTVBA2008.ctlFormulaBuildingBlocks.CBuildingBlock)).Key = "SMA" Then lstBlocks.SelectedIndex = nIndex
        Next
        ' Insert puts the chosen block into the formula, and OK raises OKButtonClick, which hands
        ' the text to the handler above.
        frmBuilder.cmdInsertBlock.PerformClick()
        frmBuilder.cmdOK.PerformClick()
        frmBuilder.Close()
        Assert.Contains("Return", sFormula)
        Assert.Contains("SMA", sFormula)
    End Sub

    <Fact>
    Public Sub TranslatorBlockAndOperatorRules()
        Dim oUtils As OTVBA2008.CParserUtils = OTVBA2008.CParserUtils.GetInstance()
        oUtils.InitLineNumberAndCheckReturn("If C > O Then" & vbCrLf & "For i = 1 To 3" & vbCrLf & "Next" & vbCrLf & "End If" & vbCrLf & "Return 1", "")
        Assert.Equal(4, oUtils.GetEndLineForInequation("if", "If C > O Then", 1, "", 1))
        Assert.Equal(3, oUtils.GetEndLineForInequation("for", "For i = 1 To 3", 2, "", 2))
        ' An If with its statement on the same line ends on that line.
        Assert.Equal(1, oUtils.GetEndLineForInequation("if", "If C > O Then Return 1", 1, "", 1))
        ' The right side is wrapped in parentheses so its precedence is kept.
        Assert.Equal("a = a + (b * 2)", oUtils.ReplaceCombinedOperators("a += b * 2"))
        Assert.Equal("2", oUtils.GetBarNum("Close[2]", "Bar", 1))
        ' An "=" counts as a comparison inside an If condition, and "<=" counts anywhere, but a
        ' plain assignment does not.
        Assert.True(oUtils.IsEquationInComparison("If a = b Then"))
        Assert.True(oUtils.IsEquationInComparison("a <= b"))
        Assert.False(oUtils.IsEquationInComparison("x = a + b"))
    End Sub

End Class
