''' <summary>
''' The procedure each kind of script is compiled into. Every kind takes its #param values as
''' afParam() (sParamID, which the typed wrapper replaces by one Single per parameter) and, when
''' it plots, the plot flag (sPlotFlag, which the wrapper leaves out and passes as False).
''' </summary>
Friend Module modVBAScriptProc

    Friend Const PARAM_ID As String = "ByVal afParam() As Single"
    Friend Const PLOT_FLAG As String = ", ByVal _bPlotFlag As Boolean"

    Friend Sub SetProcInfo(ByVal sName As String, ByVal bPlot As Boolean, ByVal oReturnType As Type, _
            ByRef sProcDeclaration As String, ByRef sParamID As String, ByRef oOutReturnType As Type, ByRef sPlotFlag As String)
        sParamID = PARAM_ID
        sPlotFlag = If(bPlot, PLOT_FLAG, "")
        oOutReturnType = oReturnType
        If oReturnType Is Nothing Then
            sProcDeclaration = "Public Overloads Sub " & sName & "(" & sParamID & sPlotFlag & ")"
        Else
            sProcDeclaration = "Public Overloads Function " & sName & "(" & sParamID & sPlotFlag & ") As " & VBTypeName(oReturnType)
        End If
    End Sub

    ''' <summary>The script's (and its function's) name: the file name of sPath, either separator, without extension.</summary>
    Friend Function ScriptFileName(ByVal sPath As String) As String
        Dim sName As String = sPath.Substring(sPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        If sName.EndsWith(CIDE.VBA_EXTENSION, StringComparison.OrdinalIgnoreCase) Then sName = sName.Substring(0, sName.Length - CIDE.VBA_EXTENSION.Length)
        Return sName
    End Function

    ''' <summary>
    ''' Runs a compiled script (a value per bar) on oDP as the runtime wrapper does: oDP becomes the scripts'
    ''' SymbolData, the failure flag is cleared before and read after. A failure or a run-time
    ''' error (reported to the IDE, at the script's line) gives Nothing.
    ''' </summary>
    Friend Function RunScript(Of T)(ByVal sName As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal delRun As Func(Of T())) As T()
        Dim abResult() As T
        OTLanguage2008._modMain.SymbolData = CType(oDP, AlbeTix.IOTDP)
        OTLanguage2008._modMain._SetVBAFailure(False)
        Try
            abResult = delRun()
        Catch ex As Exception
            goIDE.AddRuntimeError(oDP.Symbol, sName & CIDE.VBA_EXTENSION, ex)
            Return Nothing
        End Try
        If OTLanguage2008._modMain._GetVBAFailure() Then Return Nothing
        Return abResult
    End Function

    Private Function VBTypeName(ByVal oType As Type) As String
        If oType.IsArray Then Return VBTypeName(oType.GetElementType()) & "()"
        If oType Is GetType(Single) Then Return "Single"
        If oType Is GetType(Boolean) Then Return "Boolean"
        Return oType.Name
    End Function

End Module

''' <summary>An indicator script: a series of values, plotted.</summary>
Friend Class CVBAIndicator
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A stop script: the stop level of each bar, plotted. A trade plan's stop that runs one is a
''' CStopBase of this type (OTVotingEngine2008 CBlockTradePlans tests for it).</summary>
Public MustInherit Class CVBAStop
    Inherits AlbeTix.CStopBase
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A system script: it sets the signals (Signal) itself and returns nothing.</summary>
Friend Class CVBASystem
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, Nothing, sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A Boolean function (filters, color charts, trade-plan conditions): True/False per bar.</summary>
Public Class CVBAFuncBool

    Friend Delegate Function DelegateFuncBool(ByVal afParam() As Single, ByVal bPlotFlag As Boolean) As Boolean()

    Private msName As String

    ''' <summary>
    ''' The compiled function of the script saved (and compiled) as sCompiledFunctionPath, e.g.
    ''' AppPath\VBA\TradePlans\&lt;key&gt;\&lt;function&gt;: its file name is the function's name.
    ''' </summary>
    Public Sub New(ByVal sCompiledFunctionPath As String)
        msName = ScriptFileName(sCompiledFunctionPath)
    End Sub

    ''' <summary>
    ''' The function's value on each bar of oDP (run with oDP as the scripts' SymbolData), or Nothing
    ''' when the function is not compiled or failed (a run-time error goes to the IDE's Runtime tab).
    ''' </summary>
    Public Function Calculate(ByVal oDP As AlbeTix.CNSDPBase, ByVal oIndiLib As AlbeTix.CIndicatorLibBase) As Boolean()
        Dim delFunction As DelegateFuncBool = CType(goIDE.GetDelegate(CIDE.MODULEPREFIX & msName, msName, GetType(DelegateFuncBool), _
            {GetType(Single()), GetType(Boolean)}, GetType(Boolean())), DelegateFuncBool)
        If delFunction Is Nothing Then Return Nothing
        Return RunScript(msName, oDP, Function() delFunction(New Single() {}, False))
    End Function

    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Boolean()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A Single function: a value per bar (the NN Score block's inputs and targets, OTVotingEngine2008 modAIUtils).</summary>
Public Class CVBAFuncFloat

    Friend Delegate Function DelegateFuncFloat(ByVal afParam() As Single, ByVal bPlotFlag As Boolean) As Single()

    Private msName As String

    ''' <summary>The compiled function saved as sFunctionName (a path or a name; its file name is the function's name).</summary>
    Public Sub New(ByVal sFunctionName As String)
        msName = ScriptFileName(sFunctionName)
    End Sub

    ''' <summary>The function's value on each bar of oDP, or Nothing when it is not compiled or failed.</summary>
    Public Function Calculate(ByVal oDP As AlbeTix.CNSDPBase) As Single()
        If goIDE Is Nothing Then Return Nothing
        Dim delFunction As DelegateFuncFloat = CType(goIDE.GetDelegate(CIDE.MODULEPREFIX & msName, msName, GetType(DelegateFuncFloat), _
            {GetType(Single()), GetType(Boolean)}, GetType(Single())), DelegateFuncFloat)
        If delFunction Is Nothing Then Return Nothing
        Return RunScript(msName, oDP, Function() delFunction(New Single() {}, False))
    End Function

    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A technical formula of a symbol list: True/False per bar, never plotted.</summary>
Public Class CVBATechnicalFormula
    Friend Delegate Function DelegateTechnicalFormula(ByVal afParam() As Single) As Boolean()

    Private msName As String

    ''' <summary>The compiled formula saved as &lt;VBAPath&gt;\Lists\&lt;list&gt;\sFormulaName.TXT (CIDE.GetTechnicalFormula).</summary>
    Friend Sub New(ByVal sFormulaName As String)
        msName = ScriptFileName(sFormulaName)
    End Sub

    ''' <summary>
    ''' The formula's value on the last bar of oDP (DordaZa CTechnicalScans); False when the formula is
    ''' not compiled, oDP has no bars or the formula failed on it.
    ''' </summary>
    Public Function Evaluate(ByVal oDP As AlbeTix.CNSDPBase, ByVal oIndiLib As AlbeTix.CIndicatorLibBase) As Boolean
        Dim delFormula As DelegateTechnicalFormula = CType(goIDE.GetDelegate(CIDE.MODULEPREFIX & msName, msName, GetType(DelegateTechnicalFormula), _
            {GetType(Single())}, GetType(Boolean())), DelegateTechnicalFormula)
        If delFormula Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False
        Dim abResult() As Boolean = RunScript(msName, oDP, Function() delFormula(New Single() {}))
        Return abResult IsNot Nothing AndAlso abResult.Length >= oDP.NumRec AndAlso abResult(oDP.NumRec - 1)
    End Function

    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type)
        Dim sPlotFlag As String = ""
        SetProcInfo(sName, False, GetType(Boolean()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class
