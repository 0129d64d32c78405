Option Strict Off
Option Explicit On

''' <summary>
''' The pattern manager (OTCore2008 goPatternMgr): runs the pattern rules of CPatternEngineLib over a
''' symbol's bars, hands the final pattern of each power to the focus list (CPatternInfo), keeps
''' the last results and analysis dates per symbol (CPatternResult), and plots patterns on charts.
''' It also holds the debug pattern-manager tool's two controls (goPatternTool).
''' </summary>
Public Class CPatternManager

    Private Const GREEN As Integer = &HC000
    Private Const DARKRED As Integer = &HFF

    Private mbPatternsEnabled As Boolean = True
    Private mcolPatternsOff As New List(Of String)
    Private mabFibonacciEnabled(2) As Boolean
    Private moEngine As New CPatternEngineLib
    Private mcolResults As New Hashtable
    Private moWalkForward As IOTWalkForward
    Private moSignalWatch As IOTSignalWatch

    Public Property PatternsEnabled() As Boolean
        Get
            Return mbPatternsEnabled
        End Get
        Set(ByVal bValue As Boolean)
            mbPatternsEnabled = bValue
        End Set
    End Property

    ''' <summary>Whether the chart shows the Fibonacci area of a term (short, medium, long).</summary>
    Public Property FibonacciEnabled(ByVal nTerm As enuTerm) As Boolean
        Get
            Return mabFibonacciEnabled(CInt(nTerm))
        End Get
        Set(ByVal bValue As Boolean)
            mabFibonacciEnabled(CInt(nTerm)) = bValue
        End Set
    End Property

    ''' <summary>Whether the rules look for the pattern sName (Edit > Patterns switches patterns off).</summary>
    Public Property PatternEnabled(ByVal sName As String) As Boolean
        Get
            Return Not mcolPatternsOff.Contains(sName)
        End Get
        Set(ByVal bValue As Boolean)
            mcolPatternsOff.Remove(sName)
            If Not bValue Then mcolPatternsOff.Add(sName)
        End Set
    End Property

    ''' <summary>The patterns of the engine's rules that are switched on, completed on the records 0 to nLastRec.</summary>
    Public Function FindPatterns(ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal nLastRec As Integer) As List(Of CActivePattern)
        Return moEngine.FindPatterns(oDP, oIndiLib, nLastRec).FindAll(Function(oPattern As CActivePattern) PatternEnabled(oPattern.Name))
    End Function

    Public ReadOnly Property Engine() As CPatternEngineLib
        Get
            Return moEngine
        End Get
    End Property

    ''' <summary>
    ''' Analyzes all bars of oDP, fills oPatternInfo with the final pattern of each power, and
    ''' records the results and the analysis dates for the symbol.
    ''' </summary>
    Public Sub AnalyzePatterns(ByVal sProfileName As String, ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal oPatternInfo As CPatternInfo)
        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
        Dim colPatterns As List(Of CActivePattern) = FindPatterns(oDP, oIndiLib, oDP.NumRec - 1)
        SetFinalPatterns(colPatterns, oPatternInfo, oDP.NumRec - 1)

        Dim atResults(colPatterns.Count - 1) As CPatternBase.TypePatternResult
        For i As Integer = 0 To colPatterns.Count - 1
            atResults(i).nStartRec = colPatterns(i).StartRec
            atResults(i).nEndRec = colPatterns(i).BreakRec
            atResults(i).nDirection = colPatterns(i).Direction(oDP.NumRec - 1)
        Next
        Dim sKey As String = ResultKey(sProfileName, oDP)
        Dim oResult As CPatternResult = CType(mcolResults(sKey), CPatternResult)
        If oResult Is Nothing Then
            oResult = New CPatternResult(0, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, atResults, 2)
            mcolResults(sKey) = oResult
        Else
            oResult.Results = atResults
        End If
        oResult.SaveAnalysisStats(CPatternEngineLib.DOUBLE_TOP, oDP.Date(oDP.NumRec - 1), Now)
        oResult.SaveAnalysisStats(CPatternEngineLib.DOUBLE_BOTTOM, oDP.Date(oDP.NumRec - 1), Now)
    End Sub

    ''' <summary>Fills oPatternInfo with the final pattern of each power completed up to record nRec.</summary>
    Public Sub GetFinalPatterns(ByVal oDP As INSDP, ByVal oPatternInfo As CPatternInfo, ByVal nRec As Integer)
        SetFinalPatterns(FindPatterns(oDP, New OTIndi2008.CIndicatorLib, nRec), oPatternInfo, nRec)
    End Sub

    ''' <summary>The results of the last analysis of a symbol in a profile, or Nothing.</summary>
    Public Function GetResults(ByVal sProfileName As String, ByVal oDP As INSDP) As CPatternBase.TypePatternResult()
        Dim oResult As CPatternResult = CType(mcolResults(ResultKey(sProfileName, oDP)), CPatternResult)
        If oResult Is Nothing Then Return Nothing
        Return oResult.Results
    End Function

    ''' <summary>
    ''' Draws the patterns of power nPower (all powers when the toolbar defines none) that complete
    ''' between dStart and dEnd, limited to sPatternName and sPatternKey when those are given: the
    ''' pivot lines, the neckline up to the break, and the short name at the break.
    ''' </summary>
    Public Sub PlotPatterns(ByVal sProfileName As String, ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal oSystemPlot As IOTSystemPlot, _
                            ByVal nPower As enuPatternPower, ByVal dStart As Date, ByVal dEnd As Date, ByVal sPatternName As String, ByVal sPatternKey As String)
        If Not mbPatternsEnabled OrElse oDP Is Nothing OrElse oDP.NumRec = 0 OrElse nPower = enuPatternPower.enuPatternPowerOff Then Exit Sub
        For Each oPattern As CActivePattern In FindPatterns(oDP, oIndiLib, oDP.NumRec - 1)
            If nPower <> enuPatternPower.enuPatternPowerToolbarDefined AndAlso oPattern.Power <> nPower Then Continue For
            If oPattern.BreakDate < dStart OrElse oPattern.BreakDate > dEnd Then Continue For
            If Not String.IsNullOrEmpty(sPatternName) AndAlso oPattern.Name <> sPatternName Then Continue For
            If Not String.IsNullOrEmpty(sPatternKey) AndAlso oPattern.Key <> sPatternKey Then Continue For
            Dim lColor As Integer = If(oPattern.IsLong, GREEN, DARKRED)
            Dim anRecs() As Integer = oPattern.PivotRecords, afValues() As Single = oPattern.PivotValues
            oSystemPlot.PlotPricePolyLine(anRecs, afValues, anRecs.Length, lColor, enuLineStyle.enuLineStyleSolid, 1)
            oSystemPlot.PlotPriceLine(anRecs(1), oPattern.Neckline, oPattern.BreakRec, oPattern.Neckline, lColor, enuLineStyle.enuLineStyleDash, 1)
            oSystemPlot.PlotPriceText(oPattern.BreakRec, oPattern.Neckline, oPattern.ShortName)
        Next
    End Sub

    ''' <summary>Debug pattern-manager tool (mdiMain Debug menu): keeps the two controls it runs with.</summary>
    Public Sub LoadPatternManager(ByVal oForm As IOTWalkForward, ByVal oSignalWatch As IOTSignalWatch)
        moWalkForward = oForm
        moSignalWatch = oSignalWatch
    End Sub

    Public ReadOnly Property IsManagerLoaded() As Boolean
        Get
            Return moWalkForward IsNot Nothing AndAlso moSignalWatch IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Debug pattern-manager tool run (OTProcess2008 CAnalyze, after the symbol's patterns are analyzed, while the
    ''' tool is loaded): every pattern found on the symbol's bars goes to the tool's Signal Watch as a
    ''' signal on its break date (entry up for a long pattern, entry down for a short one), so the
    ''' symbol's chart there shows where each pattern completed.
    ''' </summary>
    Public Sub AnalyzePatternForSymbol(ByVal oSymbol As Object, ByVal oDP As INSDP, ByVal oIndiLib As INSIndicatorLib, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        If Not IsManagerLoaded OrElse oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
        For Each oPattern As CActivePattern In FindPatterns(oDP, oIndiLib, oDP.NumRec - 1)
            moSignalWatch.AddSignalToChart(oDP.Symbol, nPeriodicity, nCompression, oPattern.BreakDate, If(oPattern.IsLong, enuSignals.enuEntryUp, enuSignals.enuEntryDown))
        Next
    End Sub

    Private Shared Function ResultKey(ByVal sProfileName As String, ByVal oDP As INSDP) As String
        Return sProfileName & "|" & oDP.Symbol & "|" & oDP.Country & "|" & oDP.Exchange & "|" & CInt(oDP.Periodicity) & "|" & oDP.Compression
    End Function

    ''' <summary>For each power, the pattern with the latest break (the last one found wins a tie).</summary>
    Private Shared Sub SetFinalPatterns(ByVal colPatterns As List(Of CActivePattern), ByVal oPatternInfo As CPatternInfo, ByVal nLastRec As Integer)
        oPatternInfo.Reset()
        For Each oPattern As CActivePattern In colPatterns
            Dim nPower As enuPatternPower = oPattern.Power
            If oPatternInfo.FinalPattern(nPower) = "" OrElse oPattern.BreakDate >= oPatternInfo.FinalDate(nPower) Then
                oPatternInfo.FinalPattern(nPower) = oPattern.Name
                oPatternInfo.FinalShortName(nPower) = oPattern.ShortName
                oPatternInfo.FinalDirection(nPower) = oPattern.Direction(nLastRec)
                oPatternInfo.FinalStrength(nPower) = nPower
                oPatternInfo.FinalDate(nPower) = oPattern.BreakDate
            End If
        Next
    End Sub

End Class
