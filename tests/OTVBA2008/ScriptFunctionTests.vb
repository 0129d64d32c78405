Imports Xunit
Imports AlbeTix
Imports OTTradePlanEngine2008

''' <summary>
''' Compiled Boolean scripts evaluated on bars, as the program joins them: a trade plan's script
''' condition saved and compiled through CIDE and tested by the condition (first bar from the entry
''' on), and a symbol list's technical formula handed out by CIDE (its value on the last bar).
''' </summary>
Public Class ScriptFunctionTests

    Private ReadOnly moBars As New CTestBars

    Public Sub New()
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ScriptFunctionTests.log")
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modMain.goMouse = CFake.Make(Of INSMouse)(Function(s, a) Nothing)
        Editor.TextEditorControl.AddLanguageAssembly(GetType(OTLanguage2008._modMain).Assembly)
        IO.Directory.CreateDirectory(OTUtility2008.modAppUtils.AppPath() & "\VBA")
        ' The IDE as the program starts it: the Global project is built first, the others link to it.
        If OTVBA2008.modGlobals.goIDE Is Nothing Then Call New OTVBA2008.CIDE().Compile(enuVBACompileProject.enuGlobal, "", False, False, False, False, Nothing, "")
        ' (open, high, low, close): close above open on bars 0 and 2.
        moBars.SetBars({{10, 12, 9, 11}, {11, 12, 9, 10}, {10, 13, 10, 12}, {12, 12, 10, 11}})
    End Sub

    <Fact>
    Public Sub TradePlanScriptConditionHitsOnTheFirstTrueBar()
        Dim sStrategy As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sVBAKey As String = "_" & sStrategy & "_LongPlan"
        Dim sErrors As String = ""
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.tradeplan, sVBAKey, OTVBA2008.CIDE.ScriptNameFix(sVBAKey & "_0_1"), "Return Close > Open", True)
        OTVBA2008.CIDE.GetInstance.Compile(enuVBACompileProject.TradePlanProject, sVBAKey, False, False, False, False, Nothing, sErrors)
        Assert.Equal("", sErrors)

        Dim oCondition As ITradeCondition = New CTradeCondition
        Dim nExitRec As Integer = -1
        Assert.True(oCondition.TestVBA_Strategy(sStrategy, "LongPlan", moBars, Nothing, 0, 1, 1, Nothing, Nothing, nExitRec))
        Assert.Equal(2, nExitRec)
        Assert.False(oCondition.TestVBA_Strategy(sStrategy, "LongPlan", moBars, Nothing, 0, 1, 3, Nothing, Nothing, nExitRec))
        ' A condition whose script was never compiled is not met.
        Assert.False(oCondition.TestVBA_Strategy(sStrategy, "LongPlan", moBars, Nothing, 0, 0, 0, Nothing, Nothing, nExitRec))
    End Sub

    <Fact>
    Public Sub ListTechnicalFormulaIsItsValueOnTheLastBar()
        Dim sList As String = "L" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sFolder As String = OTUtility2008.modAppUtils.AppPath() & "\VBA\Lists\" & sList
        IO.Directory.CreateDirectory(sFolder)
        ' As DordaZa CTechnicalScans.SaveFormulaToVBAPath writes them.
        IO.File.WriteAllText(sFolder & "\" & sList & "_0.TXT", "#TechnicalFormula" & vbCrLf & "Return Close > 10.5")
        IO.File.WriteAllText(sFolder & "\" & sList & "_1.TXT", "#TechnicalFormula" & vbCrLf & "Return Close > Open")
        Dim sErrors As String = ""
        OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.VBAProjectOTFormula, sList, False, False, True, False, Date.MinValue, sErrors)
        Assert.Equal("", sErrors)

        Assert.True(OTVBA2008.modGlobals.goIDE.GetTechnicalFormula(sList, sList & "_0").Evaluate(moBars, Nothing))
        Assert.False(OTVBA2008.modGlobals.goIDE.GetTechnicalFormula(sList, sList & "_1").Evaluate(moBars, Nothing))
        Assert.Null(OTVBA2008.modGlobals.goIDE.GetTechnicalFormula(sList, sList & "_2"))
    End Sub

End Class
