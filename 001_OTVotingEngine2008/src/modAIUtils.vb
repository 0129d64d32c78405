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

    Public Sub InitStops(ByVal oIni As CIni, ByVal sStrategyPath As String, ByRef oTradePlans As CBlockTradePlans, ByRef oStops As CBlockStops, ByRef oStopNBar As CStopBase, ByRef oStopNPP As CStopBase, ByRef bTradePlan As Boolean, ByVal bInitStops As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub InitInputs(ByVal dtInputs As DataTable, ByVal dtSystemParams As DataTable, ByVal bShowLong As Boolean, ByRef colInputs As Collection)
        Throw New NotImplementedException()
    End Sub

    Public Sub UpdateAIDataTables(ByVal colInputs As Collection, ByVal bShowLong As Boolean, ByRef dtInputs As DataTable, ByRef dtSystemParams As DataTable)
        Throw New NotImplementedException()
    End Sub

    Public Sub SaveInputScripts(ByVal dtInputs As DataTable, ByVal sVBATargetLong As String, ByVal sVBATargetShort As String, ByVal sVBARootName As String, ByVal sInputBlock As String, ByVal sLibrary As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub SaveStop(ByVal oIni As CIni, ByVal oStop As CStopBase)
        Throw New NotImplementedException()
    End Sub

    Public Sub UpdateMeasurements(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByVal bForce As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub ConvertToOT2006(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByVal bForce As Boolean, ByVal sStrategyPath As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub UploadData(ByVal colInputs As Collection, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal sInputScript As String, ByRef afData(,) As Single, ByVal oProbeLong As CAIProbe, ByVal oProbeShort As CAIProbe)
        Throw New NotImplementedException()
    End Sub

    Public Sub GetTrainingPeriod(ByVal bForce As Boolean, ByVal oNetwork As Object, ByVal oNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal oDP As CNSDPBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As TypeAnalyzeSettings, ByRef nStartRec As Integer, ByRef nNumRec As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Function GetTargetOrders(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal bTradePlan As Boolean, ByVal oTradePlans As CBlockTradePlans, ByVal oStops As CBlockStops, ByVal tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer, ByRef oOrder As COrderStrategy) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function SignalToNoiseRatio(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Throw New NotImplementedException()
    End Function

    Public Function Excursion(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal fProfitPct As Single, ByVal oDP As COTDPBase) As Single
        Throw New NotImplementedException()
    End Function

    Public Function WildersRisk(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Throw New NotImplementedException()
    End Function

    Public Function Range(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Function NetRange(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Function RangeSignChanges(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Throw New NotImplementedException()
    End Function

    Public Function DirectionChanges(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase) As Single
        Throw New NotImplementedException()
    End Function

    Public Function HurstExponent(ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal fParameter As Single) As Single
        Throw New NotImplementedException()
    End Function

    Public Function VBATarget(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nExitRec As Integer, ByVal oDP As COTDPBase, ByVal sVBARootName As String) As Single
        Throw New NotImplementedException()
    End Function

End Module
