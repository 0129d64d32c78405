Imports System.IO
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports Xunit

''' <summary>
''' The script language end to end: a script translated as CIDE does (SyraTo, with the editor's catalogue of
''' OTLanguage2008), compiled by CVBCompiler and run gives the indicator library's numbers; a
''' compile error names the script's line; CParserUtils' text rules.
''' </summary>
Public Class ScriptLanguageTests

    ''' <summary>The symbol a script runs on: only its price arrays and NumRec answer.</summary>
    Private Class CTestSymbol
        Inherits RealProxy
        ''' <summary>
        ''' This one array stands in for every price series of the symbol.
        ''' </summary>
        Private mafClose() As Single
        Public Sub New(ByVal afClose() As Single)
            MyBase.New(GetType(AlbeTix.IOTDP))
            mafClose = afClose
        End Sub
        ''' <summary>
        ''' Every interface call on the proxy arrives here. NumRec returns the array length, each
        ''' price array returns the close array, and any other member throws NotSupportedException
        ''' with its name, so a script that reaches past prices fails the test.
        ''' </summary>
        Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
            Dim oCall As IMethodCallMessage = DirectCast(oMessage, IMethodCallMessage)
            Dim oValue As Object
            Select Case oCall.MethodName
                Case "get_NumRec" : oValue = mafClose.Length
                Case "get_ArrOpen", "get_ArrHigh", "get_ArrLow", "get_ArrClose", "get_ArrVolume" : oValue = mafClose
                Case Else : Throw New NotSupportedException(oCall.MethodName)
            End Select
            ' The return value is wrapped with no out arguments.
            Return New ReturnMessage(oValue, Nothing, 0, oCall.LogicalCallContext, oCall)
        End Function
    End Class

    ''' <summary>
    ''' This matches the compiled indicator function: the parameter values and the plot flag go in,
    ''' and one value per bar comes out.
    ''' </summary>
    Private Delegate Function DelegateIndicator(ByVal afParam() As Single, ByVal bPlot As Boolean) As Single()

    ''' <summary>
    ''' The module is written to a new temp folder as Test.txt.vb, the file name that line maps and
    ''' error texts key on, and compiled into a uniquely named DLL. The compiler is returned whether
    ''' or not the compile worked, so callers check Compiled.
    ''' </summary>
    Private Shared Function Compile(ByVal sModule As String, ByVal colLines As Hashtable, ByRef sErrors As String) As OTVBA2008.CVBCompiler
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "OTVBATest" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = Path.Combine(sFolder, "Test.txt.vb")
        File.WriteAllText(sFile, sModule)
        Dim oCompiler As New OTVBA2008.CVBCompiler("OT_Test")
        Dim sException As String = ""
        ' References are given as DLL names and then as imported namespaces, and they are resolved
        ' from the test's base directory.
        oCompiler.Compile(True, {sFile}, True, False, "Microsoft.VisualBasic.dll,System.dll,AlbeTix.dll,OTLanguage2008.dll", _
            "Microsoft.VisualBasic,System,AlbeTix,OTLanguage2008", {AppDomain.CurrentDomain.BaseDirectory}, _
            Path.Combine(sFolder, "tmpVBATest" & Guid.NewGuid().ToString("N") & ".dll"), sException, sErrors, colLines, False)
        Return oCompiler
    End Function

    <Fact>
    Public Sub ScriptIndicatorGivesTheLibraryNumbers()
        Editor.TextEditorControl.AddLanguageAssembly(GetType(OTLanguage2008._modMain).Assembly)
        ' The script as the IDE keeps it (VBA\Indicators\MyInd.txt), translated the way CIDE.ParseDLL does it.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "OTVBATest" & Guid.NewGuid().ToString("N"), "VBA", "Indicators")
        Directory.CreateDirectory(sFolder)
        Dim sPath As String = Path.Combine(sFolder, "MyInd.txt")
        Dim sScript As String = "#Indicator" & vbCrLf & "#param ""Period"", 3" & vbCrLf & "If Close > 7 Then Return 0" & vbCrLf & "Return SMA(C, Period) - 1"
        File.WriteAllText(sPath, sScript)
        ' GetUninitializedObject creates a CIDE without running its constructor, so the private
        ' parse method runs without the IDE's setup.
        Dim oIDE As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(OTVBA2008.CIDE))
        ' Slots 2 and 3 are filled by the call, and Invoke writes them back into this array.
        ' Afterwards aoArgs(2) holds the translated module and aoArgs(3) the error text.
        Dim aoArgs() As Object = {sScript, sPath, Nothing, Nothing, Nothing, Nothing, _
            New OTVBA2008.CIDE.DelegateGetRealFuncName(AddressOf Editor.TextEditorControl.GetOtherName)}
        Dim bParsed As Boolean = CBool(GetType(OTVBA2008.CIDE).GetMethod("ParseScriptSyraTo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oIDE, aoArgs))
        Assert.True(bParsed, CStr(aoArgs(3)))

        Dim sErrors As String = ""
        Dim oCompiler As OTVBA2008.CVBCompiler = Compile(CStr(aoArgs(2)), Nothing, sErrors)
        Assert.True(oCompiler.Compiled, sErrors)

        ' Bar 4's close of 8 takes the early Return 0. The other bars give SMA(3) - 1; for
        ' example, bar 3 gives (2 + 3 + 4) / 3 - 1 = 2.
        Dim afClose() As Single = {1, 2, 3, 4, 8, 6}
        ' The script reads its prices through SymbolData, so the proxy must be set before the
        ' delegate runs.
        OTLanguage2008._modMain.SymbolData = DirectCast(New CTestSymbol(afClose).GetTransparentProxy(), AlbeTix.IOTDP)
        ' The module and function names follow the script's file name MyInd.txt.
        Dim delTest As DelegateIndicator = DirectCast(oCompiler.GetDelegateFromAssembly("_modMyInd", "MyInd", GetType(DelegateIndicator), _
            {GetType(Single()), GetType(Boolean)}, GetType(Single())), DelegateIndicator)
        Dim afResult() As Single = delTest(New Single() {3}, False)

        Dim afSMA() As Single = Nothing
        Assert.True(New OTIndi2008.CIndicatorLib().indSimpleMovAvg(0, afClose.Length, afClose, 3, afSMA))
        Assert.Equal(afClose.Length, afResult.Length)
        For nBar As Integer = 0 To afClose.Length - 1
            ' The expected values come from the indicator library's own SMA and are compared to 4
            ' decimals.
            Assert.Equal(If(afClose(nBar) > 7, 0, afSMA(nBar) - 1), afResult(nBar), 4)
        Next
    End Sub

    <Fact>
    Public Sub CompileErrorNamesTheScriptLine()
        Dim colListing As New SortedList
        colListing.Add(3, 12)
        Dim colLines As New Hashtable
        colLines("Test.txt.vb") = colListing
        Dim sErrors As String = ""
        Dim oCompiler As OTVBA2008.CVBCompiler = Compile("Public Module _modBad" & vbCrLf & "Public Function F() As Single" & vbCrLf & "Return Undeclared" & vbCrLf & "End Function" & vbCrLf & "End Module", colLines, sErrors)
        Assert.False(oCompiler.Compiled)
        Assert.Contains("FileName: Test.txt.vb; Line: 12; 'Undeclared' is not declared", sErrors)
    End Sub

    <Fact>
    Public Sub RunTimeErrorNamesTheGeneratedLine()
        Dim sErrors As String = ""
        Dim oCompiler As OTVBA2008.CVBCompiler = Compile("Public Module _modRun" & vbCrLf & "Public Function F(ByVal n As Integer) As Integer" & vbCrLf & _
            "Dim z As Integer = n - n" & vbCrLf & "Return n \ z" & vbCrLf & "End Function" & vbCrLf & "End Module", Nothing, sErrors)
        Dim oError As Exception = Assert.ThrowsAny(Of Exception)(Sub() oCompiler.InvokeIntoAssembly("_modRun", "F", True, New Object() {5}, Nothing))
        ' An exception raised through a reflection call can arrive wrapped, so the inner one is
        ' taken.
        If TypeOf oError Is Reflection.TargetInvocationException Then oError = oError.InnerException
        Assert.IsType(Of DivideByZeroException)(oError)
        ' No line map is given, so the top stack frame reports the generated line, 4.
        Assert.Equal(4, OTVBA2008.CVBCompiler.GetFileLineNumber(New StackTrace(oError, True).GetFrame(0)))
    End Sub

    <Fact>
    Public Sub ParserUtilsTextRules()
        ' Only parentheses that wrap the whole text are removed. "(a) + (b)" stays as it is
        ' because its first "(" closes before the end.
        Assert.Equal("a + (b)", OTVBA2008.CParserUtils.RemoveOuterParentheses("((a + (b)))", True))
        Assert.Equal("(a) + (b)", OTVBA2008.CParserUtils.RemoveOuterParentheses("(a) + (b)", True))
        ' In f(a, ")", b) the open parenthesis is at 1 and the quoted ")" at 6 is skipped, so the
        ' closing one is found at 11, counted from 0.
        Assert.Equal(11, OTVBA2008.CParserUtils.FindClosingPosition("f(a, "")"", b)", 1))
        ' Only the whole word Bar outside quotes is replaced; the quoted "Bar" and "Bars" stay
        ' unchanged.
        Assert.Equal("Bar2 + ""Bar"" + Bars", OTVBA2008.CParserUtils.ReplaceNonString("Bar + ""Bar"" + Bars", "Bar", "Bar2", True))
        Assert.True(OTVBA2008.CParserUtils.IsNumericOrLiteral("""text""", False))
        ' True is not accepted as numeric or literal by this check.
        Assert.False(OTVBA2008.CParserUtils.IsNumericOrLiteral("True", False))
        ' Both tabs are removed, not just the first.
        Assert.Equal("x", OTVBA2008.CParserUtils.ReplaceString("x" & vbTab & vbTab, vbTab, ""))
    End Sub

End Class
