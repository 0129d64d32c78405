Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals

''' <summary>
''' Helpers of the NN Score block (CBlockScoring): its inputs, the signals it scores and the
''' targets it trains on.
''' </summary>
Public Module modAIUtils

    ''' <summary>Which voted signals an input is used for.</summary>
    Public Enum enuSignalType
        enuBoth = 0
        enuLong = 1
        enuShort = 2
    End Enum

    ''' <summary>How an input's value is read.</summary>
    Public Enum enuInputType
        enuAnalog = 0
        enuBinary = 1
    End Enum

    ''' <summary>One input of the network: its number, the signals it serves and its kind.</summary>
    Public Structure TypeInput
        Public nNumber As Integer
        Public nSignal As enuSignalType
        Public nType As enuInputType
    End Structure

    ''' <summary>The number of inputs that serve the long (bLong) or the short side.</summary>
    Public Function CountInputs(ByVal colInputs As Collection, ByVal bLong As Boolean) As Integer
        Dim nCount As Integer
        For Each tInput As TypeInput In colInputs
            If tInput.nSignal <> If(bLong, enuSignalType.enuShort, enuSignalType.enuLong) Then nCount += 1
        Next
        Return nCount
    End Function

    ''' <summary>The signal type of every input, in collection order.</summary>
    Public Function GetSignalTypes(ByVal colInputs As Collection) As Integer()
        Dim anTypes(colInputs.Count - 1) As Integer
        Dim i As Integer
        For Each tInput As TypeInput In colInputs
            anTypes(i) = CInt(tInput.nSignal)
            i += 1
        Next
        Return anTypes
    End Function

    ''' <summary>The input type of every input that serves the long (bLong) or the short side.</summary>
    Public Function GetInputTypes(ByVal colInputs As Collection, ByVal bLong As Boolean) As Integer()
        Dim colTypes As New List(Of Integer)
        For Each tInput As TypeInput In colInputs
            If tInput.nSignal <> If(bLong, enuSignalType.enuShort, enuSignalType.enuLong) Then colTypes.Add(CInt(tInput.nType))
        Next
        Return colTypes.ToArray()
    End Function

    ''' <summary>True when the signal list (anSig with its records anRec) has a long (bLong) or short signal on nRec.</summary>
    Public Function IsVotedRec(ByVal nRec As Integer, ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal bLong As Boolean) As Boolean
        Dim i As Integer
        If anSig Is Nothing Or anRec Is Nothing Then Return False
        For i = 0 To Math.Min(anSig.Length, anRec.Length) - 1
            If anRec(i) = nRec AndAlso (anSig(i) And SIG_SIG_MASK) = If(bLong, SIG_LONG, SIG_SHORT) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Appends a long or short signal on nRec to the list anSig/anRec, whose length is nIndex.</summary>
    Public Sub AddSignal(ByVal nRec As Integer, ByVal bLong As Boolean, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef nIndex As Integer)
        If anSig Is Nothing OrElse nIndex >= anSig.Length Then ReDim Preserve anSig(nIndex + 15)
        If anRec Is Nothing OrElse nIndex >= anRec.Length Then ReDim Preserve anRec(nIndex + 15)
        anSig(nIndex) = If(bLong, SIG_LONG, SIG_SHORT)
        anRec(nIndex) = nRec
        nIndex += 1
    End Sub

    ''' <summary>Appends the voted signal on nRec (if there is one) to the list anSig/anRec, whose length is nIndex.</summary>
    Public Sub AddSignalFromOrder(ByVal anVotedRec() As Integer, ByVal anVotedSig() As Integer, ByVal nRec As Integer, ByVal nExecution As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef nIndex As Integer)
        Dim i As Integer
        If anVotedRec Is Nothing Or anVotedSig Is Nothing Then Exit Sub
        For i = 0 To Math.Min(anVotedRec.Length, anVotedSig.Length) - 1
            If anVotedRec(i) = nRec AndAlso (anVotedSig(i) And (SIG_LONG Or SIG_SHORT)) <> 0 Then
                AddSignal(nRec, (anVotedSig(i) And SIG_LONG) <> 0, anSig, anRec, nIndex)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The block's target exits: its N-Bar and next-pivot-point stops from their sections (as SaveStop keeps them; the N-Bar
    ''' stop is the one enabled by default), made anew with bInitStops or when missing. With bInitStops also the exits its
    ''' targets are measured with (GetTargetOrders), in the order the block's description names them: an Orders block
    ''' holding the enabled N-Bar or else next-pivot-point stop, else the strategy's own trade plans block (bTradePlan) and
    ''' Orders block.
    ''' </summary>
    Public Sub InitStops(ByVal oIni As CIni, ByVal sStrategyPath As String, ByRef oTradePlans As CBlockTradePlans, ByRef oStops As CBlockStops, ByRef oStopNBar As CStopBase, ByRef oStopNPP As CStopBase, ByRef bTradePlan As Boolean, ByVal bInitStops As Boolean)
        Dim oStrategy As CStrategyMain
        If bInitStops OrElse oStopNBar Is Nothing Then oStopNBar = LoadStop(oIni, New OTStops2008.CStops_NBar, True)
        If bInitStops OrElse oStopNPP Is Nothing Then oStopNPP = LoadStop(oIni, New OTStops2008.CStops_NextPivotPoint, False)
        If Not bInitStops Then Exit Sub
        oTradePlans = Nothing
        oStops = Nothing
        bTradePlan = False
        If oStopNBar.Enabled OrElse oStopNPP.Enabled Then
            oStops = New CBlockStops
            oStops.AddStop(If(oStopNBar.Enabled, oStopNBar, oStopNPP))
            Exit Sub
        End If
        If Not System.IO.File.Exists(sStrategyPath) Then Exit Sub
        oStrategy = New CStrategyMain
        oStrategy.LoadSettings(sStrategyPath, "", "", "")
        oTradePlans = oStrategy.GetTradePlansBlock()
        oStops = oStrategy.GetStopsBlock()
        bTradePlan = oTradePlans IsNot Nothing
    End Sub

    Private Function LoadStop(ByVal oIni As CIni, ByVal oStop As CStopBase, ByVal bEnabled As Boolean) As CStopBase
        Dim sSection As String = "Stop " & oStop.Name
        oStop.Enabled = oIni.LoadData(sSection, "Enabled", bEnabled)
        oStop.Active = oIni.LoadData(sSection, "Active", oStop.Active)
        oStop.Term = CType(oIni.LoadData(sSection, "Term", CInt(oStop.Term)), enuTerm)
        For i As Integer = 0 To oStop.NumParameters - 1
            oStop.ParameterValue(i) = oIni.LoadData(sSection, "Param_" & i, oStop.ParameterValue(i))
        Next
        Return oStop
    End Function

    ''' <summary>The block's inputs from its inputs table (Number, Signal, Type), in their order.</summary>
    Public Sub InitInputs(ByVal dtInputs As DataTable, ByVal dtSystemParams As DataTable, ByVal bShowLong As Boolean, ByRef colInputs As Collection)
        colInputs = New Collection
        If dtInputs Is Nothing Then Exit Sub
        For Each oRow As DataRow In dtInputs.Select("", "Number ASC")
            colInputs.Add(New TypeInput With {.nNumber = CInt(oRow("Number")), .nSignal = CType(CInt(oRow("Signal")), enuSignalType), .nType = CType(CInt(oRow("Type")), enuInputType)})
        Next
    End Sub

    ''' <summary>The inputs table after an edit: inputs no longer in colInputs go (with their system parameters), the others take their signal and type, new ones are added.</summary>
    Public Sub UpdateAIDataTables(ByVal colInputs As Collection, ByVal bShowLong As Boolean, ByRef dtInputs As DataTable, ByRef dtSystemParams As DataTable)
        Dim colNumbers As New Dictionary(Of Integer, TypeInput)
        Dim aoRows() As DataRow
        For Each tInput As TypeInput In colInputs
            colNumbers(tInput.nNumber) = tInput
        Next
        For Each oRow As DataRow In dtInputs.Select()
            If Not colNumbers.ContainsKey(CInt(oRow("Number"))) Then
                If dtSystemParams IsNot Nothing Then
                    For Each oParam As DataRow In dtSystemParams.Select("Number = " & CInt(oRow("Number")))
                        oParam.Delete()
                    Next
                End If
                oRow.Delete()
            End If
        Next
        For Each tInput As TypeInput In colNumbers.Values
            aoRows = dtInputs.Select("Number = " & tInput.nNumber)
            If aoRows.Length = 0 Then
                aoRows = {dtInputs.NewRow()}
                aoRows(0)("Number") = tInput.nNumber
                If dtInputs.Columns.Contains("Measurement") Then aoRows(0)("Measurement") = ""
                If dtInputs.Columns.Contains("Symbol") Then aoRows(0)("Symbol") = ""
                If dtInputs.Columns.Contains("Tolerance") Then aoRows(0)("Tolerance") = 0
                dtInputs.Rows.Add(aoRows(0))
            End If
            aoRows(0)("Signal") = CInt(tInput.nSignal)
            aoRows(0)("Type") = CInt(tInput.nType)
        Next
    End Sub

    ''' <summary>
    ''' The block's formulas as Single functions (a value per bar) of the strategy's script project sLibrary, which the
    ''' strategy compiles: each input's measurement as sInputBlock and its number (UploadData), the VBA targets as
    ''' sVBARootName "TargetLong" and "TargetShort" (VBATarget). An empty formula saves no script.
    ''' </summary>
    Public Sub SaveInputScripts(ByVal dtInputs As DataTable, ByVal sVBATargetLong As String, ByVal sVBATargetShort As String, ByVal sVBARootName As String, ByVal sInputBlock As String, ByVal sLibrary As String)
        If dtInputs IsNot Nothing Then
            For Each oRow As DataRow In dtInputs.Select()
                SaveFormula(sLibrary, sInputBlock & CInt(oRow("Number")), CStr(oRow("Measurement")))
            Next
        End If
        SaveFormula(sLibrary, sVBARootName & "TargetLong", sVBATargetLong)
        SaveFormula(sLibrary, sVBARootName & "TargetShort", sVBATargetShort)
    End Sub

    Private Sub SaveFormula(ByVal sLibrary As String, ByVal sName As String, ByVal sFormula As String)
        If sFormula Is Nothing OrElse sFormula.Trim = "" Then Exit Sub
        sFormula = sFormula.Replace(vbCrLf, " ").Trim
        If InStr(sFormula, "Return", CompareMethod.Text) <> 1 Then sFormula = "Return " & sFormula
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, sLibrary, sName, sFormula, True)
    End Sub

    ''' <summary>A stop of the block under its own section ("Stop " and its name): whether it is active and its parameter values.</summary>
    Public Sub SaveStop(ByVal oIni As CIni, ByVal oStop As CStopBase)
        If oStop Is Nothing Then Exit Sub
        oIni.SaveData("Stop " & oStop.Name, "Enabled", oStop.Enabled)
        oIni.SaveData("Stop " & oStop.Name, "Active", oStop.Active)
        oIni.SaveData("Stop " & oStop.Name, "Term", CInt(oStop.Term))
        For i As Integer = 0 To oStop.NumParameters - 1
            oIni.SaveData("Stop " & oStop.Name, "Param_" & i, oStop.ParameterValue(i))
        Next
    End Sub

    ''' <summary>
    ''' Keeps each input's parameters (its rows of the _SystemParams table) in step with its measurement where that names an
    ''' indicator of the library: parameters it lacks are added with the indicator's values, those it no longer has go; with
    ''' bForce all go back to the indicator's values. A measurement that is a formula keeps its rows.
    ''' </summary>
    Public Sub UpdateMeasurements(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByVal bForce As Boolean)
        Dim sSelect As String = "SELECT * FROM [" & sUniqueID & "_SystemParams]"
        Dim dtInputs As DataTable
        Dim dtParams As DataTable
        Dim oIndicator As CPlottableBase
        Dim nNumber As Integer
        If Not oConn.TableExists(sUniqueID & "_NNInputs") OrElse Not oConn.TableExists(sUniqueID & "_SystemParams") Then Exit Sub
        dtInputs = oConn.GetDataTable("SELECT * FROM [" & sUniqueID & "_NNInputs]", sUniqueID & "_NNInputs")
        dtParams = oConn.GetDataTable(sSelect, sUniqueID & "_SystemParams")
        For Each oInput As DataRow In dtInputs.Rows
            oIndicator = MeasurementIndicator(CStr(oInput("Measurement")))
            If oIndicator Is Nothing Then Continue For
            nNumber = CInt(oInput("Number"))
            For Each oRow As DataRow In dtParams.Select("Number = " & nNumber)
                If bForce OrElse CInt(oRow("Parameter")) >= oIndicator.NumParameters Then oRow.Delete()
            Next
            For i As Integer = 0 To oIndicator.NumParameters - 1
                If dtParams.Select("Number = " & nNumber & " AND Parameter = " & i).Length = 0 Then dtParams.Rows.Add(nNumber, i, oIndicator.ParameterName(i), oIndicator.ParameterValue(i))
            Next
        Next
        oConn.Update(dtParams, sSelect)
    End Sub

    ''' <summary>The indicator of the library that sName names (a new one, with its own values), or Nothing.</summary>
    Private Function MeasurementIndicator(ByVal sName As String) As CPlottableBase
        If modSDK.gcolAllIndicators Is Nothing OrElse Not modSDK.gcolAllIndicators.Contains(sName) Then Return Nothing
        Try
            Return CVotingEngineLib.CreatePlottableObject(CStr(modSDK.gcolAllIndicators(sName)))
        Catch ex As TypeLoadException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The older block kept one network for both sides: each of its tables (sUniqueID and the table's name) goes into the
    ''' long and the short side's table of OTNeuralNetworkSolver2008's network, which take the same values, and is dropped. A side that already
    ''' holds a network keeps it unless bForce.
    ''' </summary>
    Public Sub ConvertToOT2006(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByVal bForce As Boolean, ByVal sStrategyPath As String)
        Dim oNN As New OTNeuralNetworkSolver2008.CNeuralNetwork
        Dim sNew As String
        oNN.Path = sStrategyPath
        For Each bLong As Boolean In New Boolean() {True, False}
            oNN.CreateAllTables(oConn, bLong, sUniqueID)
        Next
        For Each sTable As String In New String() {"_Winputhidden", "_Whiddenhidden", "_Whiddenoutput", "_Certainty"}
            If Not oConn.TableExists(sUniqueID & sTable) Then Continue For
            For Each sSide As String In New String() {"-L", "-S"}
                sNew = sUniqueID & sTable & sSide
                If bForce Then oConn.ExecuteNonQuery("DELETE FROM [" & sNew & "]")
                If CInt(oConn.ExecuteScalar("SELECT COUNT(*) FROM [" & sNew & "]")) = 0 Then oConn.ExecuteNonQuery("INSERT INTO [" & sNew & "] SELECT * FROM [" & sUniqueID & sTable & "]")
            Next
            oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & sTable & "]")
        Next
    End Sub

    ''' <summary>
    ''' The inputs' values on records nStartRec to nStartRec + nEndRec - 1 (the callers pass the number of records): row n of
    ''' afData (n = 1 to the number of inputs, in colInputs' order; row 0 is left for the target) holds input n's value on
    ''' each record, its formula sInputScript and its number (SaveInputScripts); a binary input is 1 where its value is not
    ''' 0, else 0; an input without a value gives NaN, which leaves the record out. The probes get the probed record's inputs.
    ''' </summary>
    Public Sub UploadData(ByVal colInputs As Collection, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal sInputScript As String, ByRef afData(,) As Single, ByVal oProbeLong As CAIProbe, ByVal oProbeShort As CAIProbe)
        Dim afValues() As Single
        Dim nInput As Integer
        Dim nLast As Integer = Math.Min(nStartRec + nEndRec, oDP.NumRec) - 1
        ReDim afData(colInputs.Count, Math.Max(oDP.NumRec - 1, 0))
        For Each tInput As TypeInput In colInputs
            nInput += 1
            afValues = New OTVBA2008.CVBAFuncFloat(sInputScript & tInput.nNumber).Calculate(oDP)
            For nRec As Integer = Math.Max(nStartRec, 0) To nLast
                If afValues Is Nothing OrElse nRec >= afValues.Length Then
                    afData(nInput, nRec) = Single.NaN
                ElseIf tInput.nType = enuInputType.enuBinary Then
                    afData(nInput, nRec) = If(afValues(nRec) <> 0, 1, 0)
                Else
                    afData(nInput, nRec) = afValues(nRec)
                End If
            Next
            For Each oProbe As CAIProbe In New CAIProbe() {oProbeLong, oProbeShort}
                If oProbe IsNot Nothing AndAlso oProbe.Rec >= 0 AndAlso oProbe.Rec <= nLast Then oProbe.GeneResults.Add(New CAIProbe.CGeneResult With {.Value = afData(nInput, oProbe.Rec)})
            Next
        Next
    End Sub

    ''' <summary>
    ''' The records the networks train on: those of lStartRec..lStartRec+lNumRec-1 within the symbol's back-test period
    ''' (tSettings' symbol back-test dates, where set); with bForce the whole range.
    ''' </summary>
    Public Sub GetTrainingPeriod(ByVal bForce As Boolean, ByVal oNetwork As Object, ByVal oNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal oDP As CNSDPBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As TypeAnalyzeSettings, ByRef nStartRec As Integer, ByRef nNumRec As Integer)
        Dim nLastRec As Integer = lStartRec + lNumRec - 1
        nStartRec = lStartRec
        If Not bForce AndAlso tSettings.dSymBTEndDate > tSettings.dSymBTStartDate Then
            nStartRec = Math.Max(lStartRec, oDP.FindRecordByDate(tSettings.dSymBTStartDate.AddSeconds(-1)) + 1)
            nLastRec = Math.Min(nLastRec, oDP.FindRecordByDate(tSettings.dSymBTEndDate))
        End If
        nNumRec = Math.Max(nLastRec - nStartRec + 1, 0)
    End Sub

    ''' <summary>
    ''' The trade a long (bLong) or short signal on nRec would make with the strategy's exits (the stops block's stops,
    ''' one order only); nExitRec is the number of bars it lasts (FormatData adds it to nRec). False without an exit
    ''' before the last bar, or without a stops block.
    ''' </summary>
    Public Function GetTargetOrders(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal bTradePlan As Boolean, ByVal oTradePlans As CBlockTradePlans, ByVal oStops As CBlockStops, ByVal tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer, ByRef oOrder As COrderStrategy) As Boolean
        Dim anSig(oDP.NumRec - 1) As Integer
        Dim aoOrders() As COrderStrategy = Nothing
        If oStops Is Nothing OrElse nRec < 0 OrElse nRec >= oDP.NumRec - 1 Then Return False
        anSig(nRec) = If(bLong, SIG_LONG, SIG_SHORT)
        If oStops.ApplyStops(oDP, oDP.ArrTBO, oDP.ArrClose, oDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, anSig.Length, aoOrders, nRec, oDP.NumRec - 1, False, False, True, True) = 0 Then Return False
        oOrder = aoOrders(0)
        ' An order still open on the last bar has no target yet.
        If oOrder.nExitRec <= nRec OrElse oOrder.nExitRec >= oDP.NumRec - 1 Then Return False
        nExitRec = oOrder.nExitRec - nRec
        Return True
    End Function

    ' The measurements of a trade's bars, the targets the NN Score block trains on (CBlockScoring.CalculateTargetPerRecord).
    ' A trade enters at the close of bar nRec and lasts nExitRec bars (GetTargetOrders gives the bars in the trade, which
    ' FormatData adds to nRec); bars past the data's end are left out.

    ''' <summary>The last bar of the window that starts at nRec and lasts nBars bars.</summary>
    Private Function LastRec(ByVal nRec As Integer, ByVal nBars As Integer, ByVal oDP As COTDPBase) As Integer
        Return Math.Min(nRec + Math.Max(nBars, 0), oDP.NumRec - 1)
    End Function

    ''' <summary>The bars of the window: fParameter bars when it is at least 1, else the trade's.</summary>
    Private Function WindowBars(ByVal nExitRec As Integer, ByVal fParameter As Single) As Integer
        Return If(fParameter >= 1, CInt(fParameter), nExitRec)
    End Function

    ''' <summary>The close's move from nRec to nLast, in the trade's direction.</summary>
    Private Function NetMove(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nLast As Integer, ByVal oDP As COTDPBase) As Single
        Return (oDP.Close(nLast) - oDP.Close(nRec)) * If(bLong, 1, -1)
    End Function

    ''' <summary>The net move in the trade's direction over the path the closes took (the sum of the bar-to-bar moves): 1 is a straight gain, -1 a straight loss.</summary>
    Public Function SignalToNoiseRatio(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        Dim fNoise As Single
        For i As Integer = nRec + 1 To nLast
            fNoise += Math.Abs(oDP.Close(i) - oDP.Close(i - 1))
        Next
        If fNoise = 0 Then Return 0
        Return NetMove(bLong, nRec, nLast, oDP) / fNoise
    End Function

    ''' <summary>The trade's profit (a fraction) less its largest adverse excursion below (long) or above (short) the entry close, as a fraction of that close.</summary>
    Public Function Excursion(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal fProfitPct As Single, ByVal oDP As COTDPBase) As Single
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        Dim fEntry As Single = oDP.Close(nRec)
        Dim fAdverse As Single
        If fEntry = 0 Then Return fProfitPct
        For i As Integer = nRec + 1 To nLast
            fAdverse = Math.Max(fAdverse, If(bLong, fEntry - oDP.Low(i), oDP.High(i) - fEntry))
        Next
        Return fProfitPct - fAdverse / fEntry
    End Function

    ''' <summary>The net move in the trade's direction in units of the average true range (Wilder's) over the trade's bars, a bar's risk.</summary>
    Public Function WildersRisk(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        Dim fATR As Single
        Dim nBars As Integer
        For i As Integer = nRec + 1 To nLast
            nBars += 1
            ' the running mean of Wilder's true range (the bar's range, reaching back to the previous close)
            fATR += (Math.Max(oDP.High(i), oDP.Close(i - 1)) - Math.Min(oDP.Low(i), oDP.Close(i - 1)) - fATR) / nBars
        Next
        If fATR = 0 Then Return 0
        Return NetMove(bLong, nRec, nLast, oDP) / fATR
    End Function

    ''' <summary>The highest high less the lowest low of the window's bars after nRec, as a fraction of the close of nRec.</summary>
    Public Function Range(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Dim fHigh As Single, fLow As Single
        If Not HighLow(nRec, LastRec(nRec, WindowBars(nExitRec, fParameter), oDP), oDP, fHigh, fLow) OrElse oDP.Close(nRec) = 0 Then Return 0
        Return (fHigh - fLow) / oDP.Close(nRec)
    End Function

    ''' <summary>The close's net move over the window (signed) as a fraction of the window's range.</summary>
    Public Function NetRange(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Dim fHigh As Single, fLow As Single
        Dim nLast As Integer = LastRec(nRec, WindowBars(nExitRec, fParameter), oDP)
        If Not HighLow(nRec, nLast, oDP, fHigh, fLow) OrElse fHigh = fLow Then Return 0
        Return (oDP.Close(nLast) - oDP.Close(nRec)) / (fHigh - fLow)
    End Function

    Private Function HighLow(ByVal nRec As Integer, ByVal nLast As Integer, ByVal oDP As COTDPBase, ByRef fHigh As Single, ByRef fLow As Single) As Boolean
        If nLast <= nRec Then Return False
        fHigh = Single.MinValue
        fLow = Single.MaxValue
        For i As Integer = nRec + 1 To nLast
            fHigh = Math.Max(fHigh, oDP.High(i))
            fLow = Math.Min(fLow, oDP.Low(i))
        Next
        Return True
    End Function

    ''' <summary>How often the close crosses the middle of the trade's range (from one side to the other), per bar.</summary>
    Public Function RangeSignChanges(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Dim fHigh As Single, fLow As Single, fMid As Single
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        Dim nSide As Integer, nPrevSide As Integer, nChanges As Integer
        If Not HighLow(nRec, nLast, oDP, fHigh, fLow) Then Return 0
        fMid = (fHigh + fLow) / 2
        For i As Integer = nRec + 1 To nLast
            nSide = Math.Sign(oDP.Close(i) - fMid)
            If nSide <> 0 Then
                If nPrevSide <> 0 AndAlso nSide <> nPrevSide Then nChanges += 1
                nPrevSide = nSide
            End If
        Next
        Return CSng(nChanges / (nLast - nRec))
    End Function

    ''' <summary>How often the close turns (an up move after a down move or the reverse), per bar of the trade.</summary>
    Public Function DirectionChanges(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        Dim nDir As Integer, nPrevDir As Integer, nChanges As Integer
        If nLast <= nRec Then Return 0
        For i As Integer = nRec + 1 To nLast
            nDir = Math.Sign(oDP.Close(i) - oDP.Close(i - 1))
            If nDir <> 0 Then
                If nPrevDir <> 0 AndAlso nDir <> nPrevDir Then nChanges += 1
                nPrevDir = nDir
            End If
        Next
        Return CSng(nChanges / (nLast - nRec))
    End Function

    ''' <summary>
    ''' The Hurst exponent of the window's closes by rescaled range: log(R/S) / log(n) over the n log returns, R the range
    ''' of their cumulative deviation from the mean, S their standard deviation (0.5 a random walk, above it a trend, below
    ''' it a reverting market). 0.5 where the window has fewer than three returns or no movement.
    ''' </summary>
    Public Function HurstExponent(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Dim nLast As Integer = LastRec(nRec, WindowBars(nExitRec, fParameter), oDP)
        Dim nNum As Integer = nLast - nRec
        Dim dReturn As Double, dMean As Double, dSum As Double, dMax As Double, dMin As Double, dVar As Double
        If nNum < 3 Then Return 0.5
        For i As Integer = nRec + 1 To nLast
            If oDP.Close(i - 1) <= 0 OrElse oDP.Close(i) <= 0 Then Return 0.5
            dMean += Math.Log(oDP.Close(i) / oDP.Close(i - 1)) / nNum
        Next
        For i As Integer = nRec + 1 To nLast
            dReturn = Math.Log(oDP.Close(i) / oDP.Close(i - 1)) - dMean
            dSum += dReturn
            dMax = Math.Max(dMax, dSum)
            dMin = Math.Min(dMin, dSum)
            dVar += dReturn * dReturn / nNum
        Next
        If dVar = 0 OrElse dMax = dMin Then Return 0.5
        Return CSng(Math.Log((dMax - dMin) / Math.Sqrt(dVar)) / Math.Log(nNum))
    End Function

    ''' <summary>
    ''' The user's target formula of the side (SaveInputScripts: sVBARootName "TargetLong" or "TargetShort") on the trade's
    ''' last bar, nExitRec bars after nRec, where it has seen the trade's bars; NaN (no target) where it has no value.
    ''' </summary>
    Public Function VBATarget(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal sVBARootName As String) As Single
        Dim sName As String = sVBARootName & If(bLong, "TargetLong", "TargetShort")
        Dim nLast As Integer = LastRec(nRec, nExitRec, oDP)
        If Not (oDP Is moTargetDP AndAlso sName = msTargetName AndAlso oDP.NumRec = mnTargetNumRec) Then
            mafTarget = New OTVBA2008.CVBAFuncFloat(sName).Calculate(oDP)
            moTargetDP = oDP
            msTargetName = sName
            mnTargetNumRec = oDP.NumRec
        End If
        If mafTarget Is Nothing OrElse nLast >= mafTarget.Length Then Return Single.NaN
        Return mafTarget(nLast)
    End Function

    ' The last target formula's values (VBATarget runs it once for all the records of a data object's bars).
    Private moTargetDP As COTDPBase
    Private msTargetName As String
    Private mnTargetNumRec As Integer
    Private mafTarget() As Single

End Module
