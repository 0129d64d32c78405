Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The data-packet functions the process library called in its native data DLL, as managed code. A data
''' packet (DP) is an OTVotingEngine2008.CDP held in a table under an Integer handle (0 = none); the packets
''' of one symbol form a chain (the handle of the chain is the handle of its first packet). Dates go in and
''' out as whole seconds since 1/1/1970 (CProcessUtils.ConvertVBDateToInteger).
''' </summary>
Public Module modDLLs

    Private Class CDPEntry
        Public oDP As OTVotingEngine2008.CDP
        Public lNext As Integer
    End Class

    Private ReadOnly mcolDPs As New Dictionary(Of Integer, CDPEntry)
    Private ReadOnly moLock As New Object
    Private mlLastHandle As Integer

    Private Function Entry(ByVal lDP As Integer) As CDPEntry
        Dim oEntry As CDPEntry = Nothing
        SyncLock moLock
            If lDP <> 0 Then mcolDPs.TryGetValue(lDP, oEntry)
        End SyncLock
        Return oEntry
    End Function

    ''' <summary>Registers a packet and returns its new handle.</summary>
    Public Function RegisterDP(ByVal oDP As OTVotingEngine2008.CDP) As Integer
        SyncLock moLock
            mlLastHandle += 1
            mcolDPs.Add(mlLastHandle, New CDPEntry With {.oDP = oDP})
            Return mlLastHandle
        End SyncLock
    End Function

    ''' <summary>Creates an empty packet of the symbol at the periodicity and compression.</summary>
    Public Function AllocDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oTP As INSTradePeriodPC, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nInitialSize As Integer) As Integer
        Dim oDP As New OTVotingEngine2008.CDP
        Dim dTickSize As Double
        If oTP IsNot Nothing Then dTickSize = oTP.TickSize
        oDP.Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, nPeriodicity, nCompression, oTP, Nothing, Nothing, Nothing)
        If nInitialSize > 0 Then oDP.InitialSize = nInitialSize
        Return RegisterDP(oDP)
    End Function

    Public Function GetDPObject(ByVal lDP As Integer) As IOTDP
        Dim oEntry As CDPEntry = Entry(lDP)
        If oEntry Is Nothing Then Return Nothing
        Return oEntry.oDP
    End Function

    Public Function GetDPTP(ByVal lDP As Integer) As INSTradePeriodPC
        Dim oEntry As CDPEntry = Entry(lDP)
        If oEntry Is Nothing Then Return Nothing
        Return oEntry.oDP.TradePeriodPC
    End Function

    Public Function GetNumRec(ByVal lDP As Integer) As Integer
        Dim oEntry As CDPEntry = Entry(lDP)
        If oEntry Is Nothing Then Return 0
        Return oEntry.oDP.NumRec
    End Function

    Public Sub GetDPData(ByVal lDP As Integer, ByVal nRec As Integer, ByRef lDate As Integer, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef fVolume As Single, ByRef fOpenInt As Single)
        Dim oDP As IOTDP = GetDPObject(lDP)
        lDate = CProcessUtils.ConvertVBDateToInteger(oDP.Date(nRec))
        fOpen = oDP.Open(nRec)
        fHigh = oDP.High(nRec)
        fLow = oDP.Low(nRec)
        fClose = oDP.Close(nRec)
        fVolume = oDP.Volume(nRec)
        fOpenInt = oDP.OpenInt(nRec)
    End Sub

    Public Sub SetDPData(ByVal lDP As Integer, ByVal nRec As Integer, ByVal lDate As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
        Dim oDP As IOTDP = GetDPObject(lDP)
        oDP.SetDate(nRec, CProcessUtils.ConvertLongToVBDate(lDate))
        oDP.SetPrice(nRec, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)
    End Sub

    ''' <summary>The date (seconds since 1970) of a record of the packet.</summary>
    Public Function GetDateOfRec(ByVal lDP As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer) As Integer
        Dim oDP As IOTDP = GetDPObject(lDP)
        If oDP Is Nothing OrElse nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0
        Return CProcessUtils.ConvertVBDateToInteger(oDP.Date(nRec))
    End Function

    ''' <summary>Appends lDP to the end of the chain lChain and returns the chain's handle.</summary>
    Public Function AddDPToChain(ByVal lDP As Integer, ByVal lChain As Integer) As Integer
        Dim oEntry As CDPEntry
        If lChain = 0 OrElse lChain = lDP Then Return lDP
        If lDP = 0 Then Return lChain
        oEntry = Entry(lChain)
        Do
            If oEntry.lNext = lDP Then Return lChain
            If oEntry.lNext = 0 Then Exit Do
            oEntry = Entry(oEntry.lNext)
        Loop
        oEntry.lNext = lDP
        Return lChain
    End Function

    ''' <summary>
    ''' The packet of the chain at the periodicity and compression. When the chain holds none, it is built
    ''' from the chain's finest packet that it can be made of (days into weeks, months, quarters, years; n bars
    ''' into a multiple of n), added to the chain and returned; 0 when none can be built.
    ''' </summary>
    Public Function GetPeriodDP(ByVal lChain As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim lDP As Integer = lChain
        Dim lSource As Integer
        Dim oSource As OTVotingEngine2008.CDP = Nothing
        Dim oEntry As CDPEntry

        Do While lDP <> 0
            oEntry = Entry(lDP)
            If oEntry Is Nothing Then Exit Do
            If oEntry.oDP.Periodicity = nPeriodicity AndAlso oEntry.oDP.Compression = nCompression Then Return lDP
            If CanBuild(oEntry.oDP.Periodicity, oEntry.oDP.Compression, nPeriodicity, nCompression) Then
                If oSource Is Nothing OrElse Finer(oEntry.oDP, oSource) Then
                    oSource = oEntry.oDP
                    lSource = lDP
                End If
            End If
            lDP = oEntry.lNext
        Loop
        If oSource Is Nothing Then Return 0

        Dim oTP As INSTradePeriodPC = Nothing
        If goTradePeriodMgr IsNot Nothing Then oTP = goTradePeriodMgr.GetReference(oSource.Symbol, oSource.Country, oSource.Exchange, nPeriodicity, nCompression, enuNSTimeZone.None, Nothing)
        lDP = AllocDP(oSource.Symbol, oSource.Country, oSource.Exchange, oSource.SymbolType, oTP, nPeriodicity, nCompression, 0)
        CompressBars(oSource, Entry(lDP).oDP, oTP)
        ' The same symbol's profit data (price factor, currency, margin).
        Entry(lDP).oDP.ProfitData = oSource.ProfitData
        AddDPToChain(lDP, lChain)
        Return lDP
    End Function

    Private Function IsDayBased(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodMonthly, enuPeriodicity.enuPeriodQuarterly, enuPeriodicity.enuPeriodYearly
                Return True
        End Select
        Return False
    End Function

    Private Function CanBuild(ByVal nFromPeriodicity As enuPeriodicity, ByVal nFromCompression As Short, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        If nFromCompression <= 0 OrElse nCompression <= 0 Then Return False
        If nFromPeriodicity = nPeriodicity Then Return nCompression Mod nFromCompression = 0 AndAlso nCompression > nFromCompression
        Return nFromPeriodicity = enuPeriodicity.Daily AndAlso nFromCompression = 1 AndAlso IsDayBased(nPeriodicity)
    End Function

    Private Function Finer(ByVal oDP As IOTDP, ByVal oThan As IOTDP) As Boolean
        If oDP.Periodicity <> oThan.Periodicity Then Return oDP.Periodicity = enuPeriodicity.Daily
        Return oDP.Compression < oThan.Compression
    End Function

    ''' <summary>The first day of the bar of nPeriodicity x nCompression that holds dDate.</summary>
    Private Function BarStart(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
        Dim dDay As Date = dDate.Date
        Select Case nPeriodicity
            Case enuPeriodicity.Weekly
                Dim dMonday As Date = dDay.AddDays(-((CInt(dDay.DayOfWeek) + 6) Mod 7))
                Dim nWeek As Long = CLng(Math.Floor((dMonday - #1/5/1970#).TotalDays / 7))
                Return dMonday.AddDays(-7 * (((nWeek Mod nCompression) + nCompression) Mod nCompression))
            Case enuPeriodicity.enuPeriodMonthly
                Dim nMonth As Integer = dDay.Year * 12 + dDay.Month - 1
                nMonth -= nMonth Mod nCompression
                Return New Date(nMonth \ 12, nMonth Mod 12 + 1, 1)
            Case enuPeriodicity.enuPeriodQuarterly
                Dim nQuarter As Integer = dDay.Year * 4 + (dDay.Month - 1) \ 3
                nQuarter -= nQuarter Mod nCompression
                Return New Date(nQuarter \ 4, (nQuarter Mod 4) * 3 + 1, 1)
            Case enuPeriodicity.enuPeriodYearly
                Return New Date(dDay.Year - (dDay.Year Mod nCompression), 1, 1)
        End Select
        Return dDate
    End Function

    ''' <summary>Builds the bars of oTarget from the finer bars of oSource (open of the first, high/low over all, close, open interest of the last, summed volume; the bar's date is its last source bar's).</summary>
    Private Sub CompressBars(ByVal oSource As OTVotingEngine2008.CDP, ByVal oTarget As OTVotingEngine2008.CDP, ByVal oTP As INSTradePeriodPC)
        Dim nRatio As Integer = 1
        Dim nInBar As Integer
        Dim dKey As Date, dLastKey As Date
        Dim lstDate As New List(Of Date), lstO As New List(Of Single), lstH As New List(Of Single), lstL As New List(Of Single), lstC As New List(Of Single), lstV As New List(Of Single), lstOI As New List(Of Single)
        Dim n As Integer

        If oSource.Periodicity = oTarget.Periodicity Then nRatio = oTarget.Compression \ oSource.Compression
        For i As Integer = 0 To oSource.NumRec - 1
            Dim bNewBar As Boolean
            If oSource.Periodicity = oTarget.Periodicity Then
                bNewBar = (nInBar Mod nRatio) = 0
                nInBar += 1
            Else
                dKey = BarStart(oSource.Date(i), oTarget.Periodicity, oTarget.Compression)
                bNewBar = (lstDate.Count = 0 OrElse dKey <> dLastKey)
                dLastKey = dKey
            End If
            If bNewBar Then
                lstDate.Add(oSource.Date(i)) : lstO.Add(oSource.Open(i)) : lstH.Add(oSource.High(i)) : lstL.Add(oSource.Low(i))
                lstC.Add(oSource.Close(i)) : lstV.Add(oSource.Volume(i)) : lstOI.Add(oSource.OpenInt(i))
            Else
                n = lstDate.Count - 1
                lstDate(n) = oSource.Date(i)
                If oSource.High(i) > lstH(n) Then lstH(n) = oSource.High(i)
                If oSource.Low(i) < lstL(n) Then lstL(n) = oSource.Low(i)
                lstC(n) = oSource.Close(i)
                lstV(n) += oSource.Volume(i)
                lstOI(n) = oSource.OpenInt(i)
            End If
        Next
        If lstDate.Count = 0 Then Exit Sub
        Dim adDate() As Date = lstDate.ToArray, afO() As Single = lstO.ToArray, afH() As Single = lstH.ToArray, afL() As Single = lstL.ToArray
        Dim afC() As Single = lstC.ToArray, afV() As Single = lstV.ToArray, afOI() As Single = lstOI.ToArray
        oTarget.SetPriceArr(adDate.Length, afO, afH, afL, afC, afV, adDate, afOI)
        If oTP IsNot Nothing Then oTarget.ProcessDP(True, False, 0, gbTraceData)
    End Sub

    ''' <summary>
    ''' Adds (or replaces, by date) bars in the packet. lFirstChangedRec returns the first record the bars
    ''' changed; the result is the number of records added.
    ''' </summary>
    Public Function AddBarsToDP(ByVal lDP As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nNumRecs As Integer, ByVal bProcess As Boolean, ByRef lFirstChangedRec As Integer) As Integer
        Dim oEntry As CDPEntry = Entry(lDP)
        Dim nBefore As Integer
        If oEntry Is Nothing OrElse nNumRecs <= 0 Then Return 0
        nBefore = oEntry.oDP.NumRec
        lFirstChangedRec = nBefore
        For i As Integer = 0 To nBefore - 1
            If oEntry.oDP.Date(i) >= adDate(0) Then lFirstChangedRec = i : Exit For
        Next
        If afOpenInt Is Nothing Then ReDim afOpenInt(nNumRecs - 1)
        oEntry.oDP.AddBarsToDP(nNumRecs, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt)
        If bProcess Then oEntry.oDP.ProcessDP(True, False, lFirstChangedRec, gbTraceData)
        Return oEntry.oDP.NumRec - nBefore
    End Function

    ''' <summary>Processes the packet's bars from lStartRec on (trade period dates and TBOs; filtered when bFilter).</summary>
    Public Sub ProcessDataPtrsVB(ByVal lDP As Integer, ByVal nSymbolType As enuSymbolType, ByVal lMaxDate As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal n3 As Integer, ByVal lStartRec As Integer, ByVal nPeriodsATR As Integer, ByVal bFilter As Boolean)
        Dim oEntry As CDPEntry = Entry(lDP)
        If oEntry Is Nothing OrElse oEntry.oDP.NumRec = 0 Then Exit Sub
        oEntry.oDP.ProcessDP(True, bFilter, Math.Max(0, lStartRec), gbTraceData)
    End Sub

    ''' <summary>Builds the packet's bars from buffered ticks; nNumBarsUpdated returns how many bars were added.</summary>
    Public Function UpdateMinuteDP(ByVal lDP As Integer, ByRef alTimes() As Integer, ByRef afPrices() As Single, ByRef afVolume() As Single, ByVal nTicks As Short, ByRef nNumBarsUpdated As Short) As Boolean
        Dim oEntry As CDPEntry = Entry(lDP)
        Dim adTimes(nTicks - 1) As Date
        If oEntry Is Nothing OrElse nTicks <= 0 Then Return False
        For i As Integer = 0 To nTicks - 1
            adTimes(i) = CProcessUtils.ConvertLongToVBDate(alTimes(i))
        Next
        nNumBarsUpdated = CShort(oEntry.oDP.ProcessTicks(adTimes, afPrices, afVolume, nTicks))
        Return True
    End Function

    ''' <summary>Releases one packet handle (not the rest of its chain). False when it was no packet.</summary>
    Public Function CloseHandle(ByVal lDP As Integer) As Boolean
        SyncLock moLock
            If lDP = 0 OrElse Not mcolDPs.ContainsKey(lDP) Then Return False
            For Each oEntry As CDPEntry In mcolDPs.Values
                If oEntry.lNext = lDP Then oEntry.lNext = mcolDPs(lDP).lNext
            Next
            mcolDPs.Remove(lDP)
            Return True
        End SyncLock
    End Function

    ''' <summary>Releases every packet of the chain.</summary>
    Public Sub FreeData(ByVal lChain As Integer)
        Dim lNext As Integer
        Do While lChain <> 0
            Dim oEntry As CDPEntry = Entry(lChain)
            If oEntry Is Nothing Then Exit Do
            lNext = oEntry.lNext
            SyncLock moLock
                mcolDPs.Remove(lChain)
            End SyncLock
            lChain = lNext
        Loop
    End Sub

    ''' <summary>The native DLL kept a real-time registration per symbol handle; the managed packets keep none, so there is nothing to release.</summary>
    Public Sub UnRegisterRTData(ByVal lHandle As Integer)
    End Sub

    ''' <summary>Gives back the memory of released packets.</summary>
    Public Sub CompactData()
        GC.Collect()
    End Sub

End Module
