Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

' The piece of CRTData that holds its remaining fields and the IOTRTData load-state members.
Partial Public Class CRTData

    Private Const C_INSTANCE_CRTDATA As String = "CRTData"
    ''' <summary>Field-interest handles start here, so a handle is never 0.</summary>
    Private Const mlFIELDINTERESTHANDLEOFFSET As Integer = 1000
    ''' <summary>Seconds a data request may stay unanswered.</summary>
    Private Const TIMEOUTPERIOD As Integer = 60

    ' Real-time fields (prices already adjusted by the price modifier).
    Private mfFieldOpen As Double
    Private mfFieldHigh As Double
    Private mfFieldLow As Double
    Private mfFieldLast As Double
    Private mfFieldPrevClose As Double
    Private mfFieldBid As Double
    Private mfFieldAsk As Double
    Private mfFieldBidSize As Double
    Private mfFieldAskSize As Double
    Private mfFieldVolume As Double
    Private mfFieldTradeSize As Double
    Private mfFieldOpenInt As Double
    Private mfFieldNet As Double
    Private mfFieldNetPct As Double
    Private mfField52WeekHigh As Double
    Private mfField52WeekLow As Double
    Private mdFieldSharesOutstanding As Double
    Private mdFieldTradeTime As Date
    Private msFieldBidExchange As String = ""
    Private msFieldAskExchange As String = ""
    Private msFieldBidIndicator As String = ""

    ' Subscribers and group members.
    Private mcolNotify As New List(Of IOTDataNotify)
    Private mcolNotifyTicks As New List(Of IOTDataNotifyTicks)
    Private mcolRTData As New SortedList(Of String, CRTData)

    ' Load state.
    Private mbCallLoadOTData As Boolean
    Private mbLoading As Boolean
    Private msPath As String = ""
    Private mnSourceIndex As Short
    Private mnSymbolClass As enuSymbolClass
    Private msRelativeSymbol As String = ""

    ' Field interest handed out through AddFieldInterest.
    Private malFieldInterest() As enuField
    Private mnNumFieldInterest As Integer

    ' Feed price modifiers (0 until first computed).
    Private mfPriceModifier As Single
    Private mfSavedPriceModifier As Single

    Public Property SymbolClass() As enuSymbolClass Implements IOTRTData.SymbolClass
        Get
            Return mnSymbolClass
        End Get
        Set(ByVal nSymbolClass As enuSymbolClass)
            mnSymbolClass = nSymbolClass
        End Set
    End Property

    Public Property RelativeSymbol() As String Implements IOTRTData.RelativeSymbol
        Get
            Return msRelativeSymbol
        End Get
        Set(ByVal sRelativeSymbol As String)
            msRelativeSymbol = sRelativeSymbol
        End Set
    End Property

    ''' <summary>Number of subscribers (data and tick notifiees) holding this object.</summary>
    Public ReadOnly Property ReferenceCount() As Integer Implements IOTRTData.ReferenceCount
        Get
            Return mlAddCount
        End Get
    End Property

    Private Function PCIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        For n As Integer = 0 To mnPCCount - 1
            If maryPCS(n).Periodicity = nPeriodicity And maryPCS(n).Compression = nCompression Then Return n
        Next
        Return -1
    End Function

    ''' <summary>True when no timeframe is still waiting for its data.</summary>
    Public ReadOnly Property DataLoadDone() As Boolean Implements IOTRTData.DataLoadDone
        Get
            For n As Integer = 0 To mnPCCount - 1
                If maryPCS(n).DataLoadIsPending Then Return False
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property DataLoadDonePC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.DataLoadDonePC
        Get
            Dim n As Integer = PCIndex(nPeriodicity, nCompression)
            Return n >= 0 AndAlso Not maryPCS(n).DataLoadIsPending
        End Get
    End Property

    Public ReadOnly Property InitialDataLoaded() As Boolean Implements IOTRTData.InitialDataLoaded
        Get
            For n As Integer = 0 To mnPCCount - 1
                If Not maryPCS(n).InitialDataLoaded Then Return False
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property InitialDataLoadedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.InitialDataLoadedPC
        Get
            Dim n As Integer = PCIndex(nPeriodicity, nCompression)
            Return n >= 0 AndAlso maryPCS(n).InitialDataLoaded
        End Get
    End Property

    Public ReadOnly Property DataOutdated() As Boolean Implements IOTRTData.DataOutdated
        Get
            For n As Integer = 0 To mnPCCount - 1
                If maryPCS(n).DataOutdated Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property DataOutdatedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.DataOutdatedPC
        Get
            Dim n As Integer = PCIndex(nPeriodicity, nCompression)
            Return n < 0 OrElse maryPCS(n).DataOutdated
        End Get
    End Property

    Public ReadOnly Property DP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTRTData.DP
        Get
            Return DPObject(nPeriodicity, nCompression)
        End Get
    End Property

    Private mbEnabled As Boolean = True

    ''' <summary>Whether the data object takes real-time data (the geometry server turns idle ones off).</summary>
    Public Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal bEnabled As Boolean)
            mbEnabled = bEnabled
        End Set
    End Property

    Public Function GetRTFieldDouble(ByVal nField As enuField) As Double
        Return IOTRTData_GetRTFieldDouble(nField)
    End Function

    Public Function GetRTFieldDate(ByVal nField As enuField) As Date
        Return IOTRTData_GetRTFieldDate(nField)
    End Function

#Region " Subscribers "
    ''' <summary>Adds a subscriber (either may be Nothing); every call counts one reference.</summary>
    Public Sub AddReference(ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks)
        If oNotify IsNot Nothing AndAlso Not mcolNotify.Contains(oNotify) Then mcolNotify.Add(oNotify)
        If oNotifyTicks IsNot Nothing AndAlso Not mcolNotifyTicks.Contains(oNotifyTicks) Then mcolNotifyTicks.Add(oNotifyTicks)
        mlAddCount += 1
    End Sub

    ''' <summary>Drops a subscriber and one reference.</summary>
    Public Sub FreeReference(ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks)
        If oNotify IsNot Nothing Then mcolNotify.Remove(oNotify)
        If oNotifyTicks IsNot Nothing Then mcolNotifyTicks.Remove(oNotifyTicks)
        If mlAddCount > 0 Then mlAddCount -= 1
    End Sub

    ''' <summary>True while any window (chart or other notifiee) is subscribed.</summary>
    Public Function HasUIReferences() As Boolean
        Return mcolNotify.Count > 0 OrElse mcolNotifyTicks.Count > 0
    End Function

    Public Function ChartReferenceExists() As Boolean
        Return mcolNotify.Exists(Function(o) o IsNot Nothing AndAlso o.IsChart)
    End Function
#End Region

#Region " Groups "
    ''' <summary>Adds a member symbol to this group (composite) symbol; its data object notifies this one.</summary>
    Public Sub AddSymbolToGroup(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
        If mcolRTData.ContainsKey(sKey) Then Exit Sub
        mcolRTData.Add(sKey, goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Me))
    End Sub

    ''' <summary>Lets go of the member symbols of this group symbol.</summary>
    Public Sub TerminateGroup()
        For Each oMember As CRTData In mcolRTData.Values
            goDataServer.FreeReference(oMember, Me)
        Next
        mcolRTData.Clear()
    End Sub

    ''' <summary>
    ''' Averages the members' bars into the composite's packet of maryPCS(nPCRec) from dStartDate on: for each
    ''' bar date the members' sum divided by the number of members.
    ''' </summary>
    Private Sub CompositeAverageDPs(ByVal nPCRec As Integer, ByVal dStartDate As Date, ByVal sSourceSymbol As String)
        Dim oTarget As IOTDP = modDLLs.GetDPObject(maryPCS(nPCRec).DP)
        Dim colBars As New SortedList(Of Date, Single())
        Dim nMembers As Integer = mcolRTData.Count
        Dim afBar() As Single = Nothing
        If oTarget Is Nothing OrElse nMembers = 0 Then Exit Sub

        For i As Integer = 0 To oTarget.NumRec - 1
            If oTarget.Date(i) < dStartDate Then colBars(oTarget.Date(i)) = New Single() {oTarget.Open(i), oTarget.High(i), oTarget.Low(i), oTarget.Close(i), oTarget.Volume(i)}
        Next
        For Each oMember As CRTData In mcolRTData.Values
            Dim oDP As IOTDP = oMember.DPObject(maryPCS(nPCRec).Periodicity, maryPCS(nPCRec).Compression)
            If oDP Is Nothing Then Continue For
            For i As Integer = 0 To oDP.NumRec - 1
                If oDP.Date(i) < dStartDate Then Continue For
                If Not colBars.TryGetValue(oDP.Date(i), afBar) Then
                    afBar = New Single(4) {}
                    colBars.Add(oDP.Date(i), afBar)
                End If
                afBar(0) += oDP.Open(i) / nMembers
                afBar(1) += oDP.High(i) / nMembers
                afBar(2) += oDP.Low(i) / nMembers
                afBar(3) += oDP.Close(i) / nMembers
                afBar(4) += oDP.Volume(i) / nMembers
            Next
        Next

        Dim n As Integer = colBars.Count
        Dim adDate(n - 1) As Date, afO(n - 1) As Single, afH(n - 1) As Single, afL(n - 1) As Single, afC(n - 1) As Single, afV(n - 1) As Single, afOI(n - 1) As Single
        For i As Integer = 0 To n - 1
            adDate(i) = colBars.Keys(i)
            afBar = colBars.Values(i)
            afO(i) = afBar(0) : afH(i) = afBar(1) : afL(i) = afBar(2) : afC(i) = afBar(3) : afV(i) = afBar(4)
        Next
        oTarget.SetPriceArr(n, afO, afH, afL, afC, afV, adDate, afOI)
    End Sub
#End Region

#Region " Timeframes "
    ''' <summary>Adds a timeframe to load; with bReloadData, one that has no packet yet is loaded at once.</summary>
    Public Sub AddPCToLoad(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nMinRecs As Integer, ByVal bReloadData As Boolean)
        Dim n As Integer = PCRecord(nPeriodicity, nCompression, nMinRecs)
        If bReloadData AndAlso maryPCS(n).DP = 0 AndAlso mlDP <> 0 Then LoadDataByIndex(n)
    End Sub

    ''' <summary>Drops a timeframe from the list to load (its packet stays in the chain).</summary>
    Public Sub RemoveTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim n As Integer = PCIndex(nPeriodicity, nCompression)
        If n < 0 Then Exit Sub
        For i As Integer = n To mnPCCount - 2
            maryPCS(i) = maryPCS(i + 1)
        Next
        mnPCCount -= 1
        maryPCS(mnPCCount) = New PCDef
    End Sub

    Public Function DataRequestedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim n As Integer = PCIndex(nPeriodicity, nCompression)
        Return n >= 0 AndAlso maryPCS(n).bDataRequested
    End Function

    ''' <summary>
    ''' Makes sure the timeframe has a packet (an empty one in the chain when none) and returns the first record
    ''' dated dFirstDate or later: where bars starting at dFirstDate go.
    ''' </summary>
    Private Function ValidateDP(ByVal nIndex As Integer, ByVal nNumRecs As Integer, ByVal dFirstDate As Date) As Integer
        Dim oDP As IOTDP
        With maryPCS(nIndex)
            If .DP = 0 Then .DP = modDLLs.GetPeriodDP(mlDP, .Periodicity, .Compression)
            If .DP = 0 Then
                .DP = modDLLs.AllocDP(msSymbol, msCountry, msExchange, mnSymbolType, .oTradePeriodPC, .Periodicity, .Compression, 0)
                ' The new packet takes the symbol's data manager, profit data, group and name (its chart asks it for its symbol).
                InitializeDP(CType(modDLLs.GetDPObject(.DP), OTVotingEngine2008.CDP), .Periodicity, .Compression)
                mlDP = modDLLs.AddDPToChain(.DP, mlDP)
                CreateDPWithProfitData(.DP, True, oDP, msCountry, msExchange, mnSymbolType, 0, New CDPMgr, Nothing, Nothing)
            End If
            oDP = modDLLs.GetDPObject(.DP)
        End With
        For i As Integer = 0 To oDP.NumRec - 1
            If oDP.Date(i) >= dFirstDate Then Return i
        Next
        Return oDP.NumRec
    End Function

    ''' <summary>
    ''' The real-time profile's load of a timeframe: an (empty) packet, filled with the bars saved by the
    ''' real-time store; the provider's request (RequestIntradayDataByIndex) brings the rest.
    ''' </summary>
    Private Sub CreateDP_RT(ByVal nIndex As Integer)
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim nDataPeriodicity As enuPeriodicity, nDataCompression As Short, dLastUpdated As Date
        Dim nRecs As Integer

        ValidateDP(nIndex, 0, DataNow())
        With maryPCS(nIndex)
            nRecs = LoadRTData(False, .Periodicity, .Compression, nDataPeriodicity, nDataCompression, msDataPath, #1/1/1970#, DataNow(), .MinRecs, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated)
            If nRecs > 0 Then ConvertArraysToDP(nRecs, .DP, nDataPeriodicity, nDataCompression, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            .InitialDataLoaded = nRecs > 0
            .DataOutdated = True
        End With
    End Sub

    ''' <summary>The packet object of handle lDP, with the trend-line calculations when bSetTrendlines.</summary>
    Private Sub CreateDPObject(ByVal lDP As Integer, ByVal bSetTrendlines As Boolean, ByRef oDP As IOTDP, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As IOTCOTCommodityData, ByVal oSeasonalityData As IOTSeasonalityData)
        oDP = modDLLs.GetDPObject(lDP)
        If bSetTrendlines Then AttachTrendLineToDP(oDP)
    End Sub

    ''' <summary>Simulation: drops each timeframe's bars after the program's current time (OT_Now) and keeps at most MinRecs.</summary>
    Public Sub ReduceBars()
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim nRecs As Integer
        For n As Integer = 0 To mnPCCount - 1
            With maryPCS(n)
                If .DP = 0 Then Continue For
                nRecs = ConvertDPToArrays(.DP, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
                If nRecs = 0 Then Continue For
                nRecs = ReduceBarsVB(nRecs, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, #1/1/1970#, goGlobals.OT_Now(), .MinRecs)
                modDLLs.GetDPObject(.DP).SetPriceArr(nRecs, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt)
            End With
        Next
    End Sub
#End Region

End Class
