Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Imports OTVotingEngine2008

Partial Public Class CRTData
    Implements IOTRTData, IOTDataNotify

#Region " IOTRTData Implementation "

    Private Sub InitializeDP(ByVal oDP As CDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim dTickSize As Double
        Dim oSymbol As INSSymbol

        'NOTES: SHOULD WE ADD ERROR CHECKING? WE COULD LOOK AT THE COMMODITY/CONTRACT DATA OR SOMETHING
        'Initialize the CDP
        If mnSymbolType = SYMBOLTYPE_STOCK Or mnSymbolType = SYMBOLTYPE_INDEX Or mnSymbolType = SYMBOLTYPE_FUTURE_CONTRACT Or mnSymbolType = SYMBOLTYPE_FUTURE_COMMODITY Then
            oSymbol = New CSymbol
            oSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
            dTickSize = oSymbol.TickSize
        End If

        Dim oCOTData As CCOTCommodityData
        Dim oSeasonality As CSeasonalityData
        If mnSymbolType = SYMBOLTYPE_FUTURE_COMMODITY Or mnSymbolType = SYMBOLTYPE_FUTURE_CONTRACT Then
            ' Future types are also in the tick-size branch above, so oSymbol is set here.
            ' dTickSize stays 0 for types outside that branch.
            oCOTData = goCOTData.Item(oSymbol.Commodity, True)

            oSeasonality = goSeasonality.Item(oSymbol.Commodity, True)
        Else
            oCOTData = Nothing
            oSeasonality = Nothing
        End If

        Dim oDPMgr As IOTDPMgr = New CDPMgr
        Dim oTradePeriod As INSTradePeriodPC = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nPeriodicity, nCompression, 0, Nothing)
        Call oDP.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, dTickSize, nPeriodicity, nCompression, oTradePeriod, oDPMgr, oCOTData, oSeasonality)
        ' The first symbol only supplied the tick size and commodity. Profit data uses the symbol
        ' object from the DP manager, which is disposed after use.
        If Not oSymbol Is Nothing Then oSymbol.Dispose()
        oSymbol = oDPMgr.GetSymbolObject(oDP)
        Dim oProfit As CProfitData = New CProfitData
        Call oProfit.SetProfitData(oSymbol, oDP)
        oDP.ProfitData = oProfit
        oSymbol.Dispose()

        oDP.Group = msGroup
        oDP.Name = msName
    End Sub

    ''' <summary>
    ''' Somehow the connection with this symbol triggered a symbol error that we haven't seen before
    ''' </summary>
    ''' <param name="nErrCode">The error code we just triggered</param>
    ''' <remarks>
    ''' classes－CRTData
    ''' </remarks>
    Public Sub OnSymbolError(ByVal nErrCode As enuErrorCode)
        Const PROCNAME As String = "CRTData.OnSymbolError"

        Dim sStackTrace As String = String.Empty

        Try
            'we sometimes cause this error when attempting to request exchange level bars after the '
            ' symbol is cleared off the requesting database, in that case, don't mark as bad 
            If nErrCode = enuErrorCode.SymbolError Then

                mbBadSymbol = True

                For nPCIndex As Integer = 0 To mnPCCount - 1

                    ' Marking every series requested but no longer pending stops CheckTimeOut from
                    ' re-requesting a symbol that has failed.
                    maryPCS(nPCIndex).bDataRequested = True

                    ' load is pending, send load done message
                    If maryPCS(nPCIndex).DataLoadIsPending Then

                        ' Subscribers waiting on this series get a history change so they stop
                        ' waiting. Series that were not pending are only cleared.
                        maryPCS(nPCIndex).DataLoadIsPending = False

                        'Notify subscribers... we are partially done
                        For Each oDataNotify As IOTDataNotify In mcolNotify
                            If Not oDataNotify Is Nothing Then
                                oDataNotify.NotifyChange(Me, enuDataChangedType.enuDataChangeOnHistory, maryPCS(nPCIndex).Periodicity, maryPCS(nPCIndex).Compression)
                            End If
                        Next

                        'just clear it
                    Else
                        maryPCS(nPCIndex).DataLoadIsPending = False
                    End If

                Next

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub OnMultiFieldChange(ByVal lNumFieldChanges As Integer, ByRef pArrFieldChanges() As t_RTFieldChange)
        Const PROCNAME As String = "CRTData.OnMultiFieldChange"

        Dim sStackTrace As String = String.Empty

        Try
            ' Each field change can add at most one trade, so the arrays are sized to the change
            ' count. They are trimmed below to the trades actually found. A count of zero gives
            ' empty arrays and no trade notice.
            Dim fTradePrices(lNumFieldChanges - 1) As Single
            Dim dTradeTimes(lNumFieldChanges - 1) As Date
            Dim i As Integer
            Dim lNumTrades As Integer
            Dim lFieldChangeIndex As Integer
            Dim oNotify As IOTDataNotifyTicks

            'Convert updates to like updates
            For i = 0 To lNumFieldChanges - 1
                lFieldChangeIndex = i
                ' Only the last change passes bLastTick True. UpdateDPAndNotifyClients and
                ' NotifyTick run for earlier changes only when they carry open, high, low or
                ' volume data.
                ProcessTicks(pArrFieldChanges(lFieldChangeIndex).nNumFields, pArrFieldChanges(lFieldChangeIndex).anFields, pArrFieldChanges(lFieldChangeIndex).aoValues, pArrFieldChanges(lFieldChangeIndex).bCorrection, i = lNumFieldChanges - 1, lNumTrades, fTradePrices, dTradeTimes)
            Next

            If lNumTrades > 0 Then
                ' Busy is held only while trade subscribers run and is cleared after the loop.
                goAnalyzeServer.Busy = True
                ReDim Preserve fTradePrices(lNumTrades - 1)
                ReDim Preserve dTradeTimes(lNumTrades - 1)

                'Notify all notify ticks subscribers of the new data
                For Each oNotify In mcolNotifyTicks
                    If Not oNotify Is Nothing Then
                        oNotify.NotifyTrades(Me, fTradePrices, dTradeTimes)
                    End If
                Next
                goAnalyzeServer.Busy = False

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try
    End Sub

    Public Sub OnFieldChange(ByVal nNumFields As Integer, ByRef narrFields() As enuField, ByRef varrValues() As Object, ByVal bCorrection As Boolean)
        Const PROCNAME As String = "CRTData.OnFieldChange"

        Dim sStackTrace As String = String.Empty

        Try
            ' One slot is enough, since a single field update yields at most one trade.
            Dim fTradePrices(0) As Single
            Dim dTradeTimes(0) As Date
            Dim lNumTrades As Integer

            ProcessTicks(nNumFields, narrFields, varrValues, bCorrection, True, lNumTrades, fTradePrices, dTradeTimes)

            If lNumTrades > 0 Then

                Dim oNotify As IOTDataNotifyTicks

                'Notify all notify ticks subscribers of the new data
                For Each oNotify In mcolNotifyTicks
                    If Not oNotify Is Nothing Then
                        oNotify.NotifyTrades(Me, fTradePrices, dTradeTimes)
                    End If
                Next

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try
    End Sub

    Public Sub OnDataChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRecs As Integer, ByRef adDateTime() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal bEndOfData As Boolean, ByVal bCorrection As Boolean)
        'NOTES: ONLY CALL THIS BACK IF THE COMPRESSION IS EQUAL TO 1, OTHERWISE LET OTDATAPROCESSING WORK WITH REALTIMEDATA CLASS
        Const PROCNAME As String = "CRTData.OnDataChange"

        Dim sStackTrace As String = String.Empty

        Try
            Dim lPC As Integer
            Dim lNumTradeMatches As Integer

            ' Corrected bars are dropped whole. They are neither stored, saved nor notified.
            If bCorrection Then Exit Sub

            ' Finds the period record for this periodicity and compression. Every maryPCS access
            ' below depends on it.
            lPC = PCRecord(nPeriodicity, nCompression, -1)

            If nNumRecs > 0 Then
                'NOTES: IS THIS EXTRA FILTERING OF BARS HERE A WASTE OF TIME?

                'Make sure that the date range doesn't overlap or have gaps
                Dim lStartRecOkay As Integer
                lStartRecOkay = ValidateDP(lPC, nNumRecs, adDateTime(0))

                'NOTES: PUT DATA ADJUSTMENT CHECK IN ADDDATA() FUNCTION
                AdjustDPDataWithPriceModifier(False, 0, nNumRecs, afOpen, afHigh, afLow, afClose)

                'Update OTDP with new values
                lNumTradeMatches = UpdateDPWithBars(lPC, nNumRecs, lStartRecOkay, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

                'Save the new data
                With maryPCS(lPC)
                    ' Saves only when more than one trade matched. Otherwise the series is flagged
                    ' as not saved up to date, so a later save still has work to do.
                    If lNumTradeMatches > 1 Then
                        Call SaveDP(.DP, .Periodicity, .Compression, .MinRecs)
                        .bDataSavedUpToDate = True
                    Else
                        .bDataSavedUpToDate = False
                    End If
                End With

            End If

            'NOTES: bEODData seems unnecessary...
            If (nNumRecs > 0 And lNumTradeMatches >= 0) Or bEndOfData Then
                Call NotifyForHistoricalUpdates(lPC, bEndOfData)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try
    End Sub

#Region " ProcessTicks "
    Private Sub ProcessTicks(ByVal nNumFields As Integer, ByRef narrFields() As enuField, ByRef varrValues() As Object, ByVal bCorrection As Boolean, ByVal bLastTick As Boolean, ByRef nNumTrades As Integer, ByRef afLast() As Single, ByRef adTimes() As Date)


        'NOTES: WE HAVE TO HANDLE CORRECTION. IF IT JUST A QUOTE CORRECTION, WE CAN JUST SEND THE VARIABLES WITHOUT WRITING THIS BAR

        'NOTES: FRONT-END THE RT DB TRADES AND QUOTES TO SEE IF THE TRADE DOESN'T EXIST WITHIN THE SPREAD, DON'T TELL ME ABOUT IT.


        'NOTES:
        'Most of this code adjusts to value of the data (since some things are split or adjusted).

        Dim lFieldCount As Integer

        'If we can calculate a valid trade, record the trade in our tick class
        Dim bValidLast As Boolean
        Dim bValidTime As Boolean
        Dim bValidData As Boolean
        Dim bHasAuxData As Boolean

        Dim oDataNotify As IOTDataNotify

        For lFieldCount = 0 To nNumFields - 1
            Select Case narrFields(lFieldCount)
                Case enuField.enuFieldOpen
                    ' Only intraday prices pass True, so only they can seed the cached feed
                    ' modifier on first use. The 52-week and net values reuse the existing factor
                    ' without setting it.
                    mfFieldOpen = AdjustPrice(CDbl(varrValues(lFieldCount)), True)
                    bHasAuxData = True

                Case enuField.enuFieldHigh
                    mfFieldHigh = AdjustPrice(CDbl(varrValues(lFieldCount)), True)
                    bHasAuxData = True

                Case enuField.enuFieldLow
                    mfFieldLow = AdjustPrice(CDbl(varrValues(lFieldCount)), True)
                    bHasAuxData = True

                Case enuField.enuFieldLast
                    mfFieldLast = AdjustPrice(CDbl(varrValues(lFieldCount)), True)
                    bValidLast = True

                Case enuField.enuFieldPrevClose
                    mfFieldPrevClose = AdjustPrice(CDbl(varrValues(lFieldCount)), True)

                Case enuField.enuFieldBid
                    mfFieldBid = AdjustPrice(CDbl(varrValues(lFieldCount)), True)

                Case enuField.enuFieldAsk
                    mfFieldAsk = AdjustPrice(CDbl(varrValues(lFieldCount)), True)

                Case enuField.enuField52WeekHigh
                    mfField52WeekHigh = AdjustPrice(CDbl(varrValues(lFieldCount)), False)

                Case enuField.enuField52WeekLow
                    mfField52WeekLow = AdjustPrice(CDbl(varrValues(lFieldCount)), False)

                Case enuField.enuFieldNet
                    mfFieldNet = AdjustPrice(CDbl(varrValues(lFieldCount)), False)

                Case enuField.enuFieldVolume
                    mfFieldVolume = CDbl(varrValues(lFieldCount))
                    bHasAuxData = True

                Case enuField.enuFieldOpenInt
                    mfFieldOpenInt = CDbl(varrValues(lFieldCount))

                Case enuField.enuFieldTradeSize
                    mfFieldTradeSize = CDbl(varrValues(lFieldCount))
                    ' For forex a trade needs a positive size. For other types any size counts,
                    ' including zero.
                    bValidData = mnSymbolType <> SYMBOLTYPE_FOREX Or mfFieldTradeSize > 0

                Case enuField.enuFieldBidSize
                    mfFieldBidSize = CDbl(varrValues(lFieldCount))

                Case enuField.enuFieldAskSize
                    mfFieldAskSize = CDbl(varrValues(lFieldCount))

                Case enuField.enuFieldBidExchange
                    msFieldBidExchange = CStr(varrValues(lFieldCount))

                Case enuField.enuFieldAskExchange
                    msFieldAskExchange = CStr(varrValues(lFieldCount))

                Case enuField.enuFieldTradeTime
                    mdFieldTradeTime = CDate(varrValues(lFieldCount))
                    bValidTime = True

                Case enuField.enuFieldNetPct
                    mfFieldNetPct = CDbl(varrValues(lFieldCount))

                Case enuField.enuFieldBidIndicator
                    msFieldBidIndicator = CStr(varrValues(lFieldCount))

                Case enuField.enuFieldAskIndicator

                Case Else
                    'Ignore unneccessary fields
                    'Unsupported field change for this symbol

            End Select
        Next

        'NOTES: BARS FIELDS SHOULD BE MARKED AS TRADE DATA BUT THE DATA SHOULD BE AVAILABLE TO THE BAR MANAGER FOR LATER USE
        'NOTES: DON'T ADD OPEN, HIGH, LOW OR CLOSE FIELDS TO THE REALTIME DATABASE SINCE WE DON'T RECEIVE NOTIFICATION WHEN MULTIPLE OF THESE CHANGE FOR A FEED

        'If netting is missing from the response, just ignore it.
        'We used to try to calculate netting, but that's pointless when request data for post-close.

        'Figure out if all of the data is available to use this trade
        bValidLast = bValidLast And bValidTime And bValidData

        'If we calculated all of the data, create a new trade record
        If bValidLast Then
            afLast(nNumTrades) = mfFieldLast
            adTimes(nNumTrades) = mdFieldTradeTime
            nNumTrades += 1

            'Add the new trade to our DP
            Call AddTrades()

        End If

        ' Runs for the final tick of a batch, or for any tick with open, high, low or volume.
        ' Plain bid, ask or size changes in the middle of a batch notify no one.
        If bLastTick Or bHasAuxData Then
            Call UpdateDPAndNotifyClients(bLastTick, bHasAuxData)
            'Notify our notification object of the new data
            For Each oDataNotify In mcolNotify
                If Not oDataNotify Is Nothing Then
                    Dim fTimer As Double
                    If goGlobals.DebugStats Then
                        ' Timer is in seconds since midnight, so ×1000 logs milliseconds. For
                        ' example, 0.0042 s logs "4.2".
                        fTimer = Timer
                    End If
                    oDataNotify.NotifyTick(Me, bValidLast, bLastTick)

                    If goGlobals.DebugStats Then Log(oDataNotify.Name & " - " & msSymbol & " tick: " & Format((Timer - fTimer) * 1000, "0.0"))
                End If
            Next
        End If

    End Sub
#End Region

    Private Sub NotifyForHistoricalUpdates(ByVal nIndex As Integer, ByVal bEndOfData As Boolean)
        Call NotifyForHistoricalUpdates(nIndex, bEndOfData, False)
    End Sub

    Private Sub NotifyForHistoricalUpdates(ByVal nIndex As Integer, ByVal bEndOfData As Boolean, ByVal bDPChange As Boolean)
        Dim bDataLoadDone As Boolean
        Dim bDataLoadPending As Boolean
        Dim oDataNotify As IOTDataNotify
        Dim lPC As Integer

        'Just in case someone is trying to update an unloaded data
        'See if all data is loaded
        bDataLoadDone = DataLoadDone
        lPC = nIndex

        ' Holds "was not pending" before this update. Pending can only go from True to False here,
        ' and only when bEndOfData is set.
        bDataLoadPending = Not maryPCS(lPC).DataLoadIsPending
        maryPCS(lPC).DataLoadIsPending = maryPCS(lPC).DataLoadIsPending And Not bEndOfData  'NOTES: WE NO LONGER CLEAR -1 BARS
        'NOTES: CHANGE LOADPENDING TO LOADSTATUS 0-LOADED 1-LOADPENDING 2-FAILED(OR TIMEDOUT)

        'Notify subscribers... we are done
        If bDataLoadDone <> DataLoadDone Then
            If DataLoadDone Then goDataServer.RemoveTimeout(Me)

            For Each oDataNotify In mcolNotify
                If Not oDataNotify Is Nothing Then
                    oDataNotify.NotifyChange(Me, enuDataChangedType.enuDataAllDataLoaded, 0, 0)
                End If
            Next
        End If

        ' True only when this call cleared the pending flag, so this notice goes out once per
        ' load.
        If bDataLoadPending <> Not maryPCS(lPC).DataLoadIsPending Then
            For Each oDataNotify In mcolNotify
                If Not oDataNotify Is Nothing Then
                    oDataNotify.NotifyChange(Me, CType(5, enuDataChangedType), maryPCS(lPC).Periodicity, maryPCS(lPC).Compression)
                End If
            Next
        End If

        If bDPChange Then
            For Each oDataNotify In mcolNotify
                If Not oDataNotify Is Nothing Then
                    oDataNotify.NotifyChange(Me, enuDataChangedType.enuDataChangeOnHistory, maryPCS(lPC).Periodicity, maryPCS(lPC).Compression)
                End If
            Next
        End If

        'NOTES: REWORK BAR LOADED LOGIC
        For Each oDataNotify In mcolNotify
            If Not oDataNotify Is Nothing Then
                ' Sent on every call, loaded or not, with the current record count of the series.
                Call oDataNotify.NotifyBars(Me, maryPCS(lPC).Periodicity, maryPCS(lPC).Compression, modDLLs.GetNumRec(maryPCS(lPC).DP))
            End If
        Next

        'Record the last update time (so we know not to print a warning about this instance being outthere).
        maryPCS(lPC).fLastUpdated = Timer
    End Sub

    Private Sub AddTrades()
        ' Static, so it keeps its value between calls on this instance. It holds the last stored
        ' tick time that the same-second check compares against.
        Static dPrevTradeTime As Date
        Dim i As Integer

        'Loop through each CPC
        For i = 0 To mnPCCount - 1
            With maryPCS(i)
                'Make room for the next trade
                If .nTicks >= .nMaxTicks Then
                    ' Growth is 2n+1 and ReDim bounds are inclusive, so capacity goes 0, 1, 3, 7
                    ' and nMaxTicks stays the last valid index. The three arrays are always
                    ' resized together and must keep the same length.
                    .nMaxTicks = .nMaxTicks * 2 + 1
                    ReDim Preserve .alTimes(.nMaxTicks)
                    ReDim Preserve .afPrices(.nMaxTicks)
                    ReDim Preserve .afVolume(.nMaxTicks)
                End If

                'FUTURE SUPPORT TICKSIZE, HERE
                'Round the bar time
                If .Periodicity = CType(0, enuPeriodicity) Then
                    ' Tick series only. A trade in the same whole second as the previous one gets
                    ' a millisecond one past it, so tick times stay distinct and ascending. For
                    ' example, previous 10:00:05.002 and new 10:00:05.000 become 10:00:05.003. A
                    ' trade in a new second has its milliseconds cleared to .000.
                    If dPrevTradeTime.AddMilliseconds(-dPrevTradeTime.Millisecond) = mdFieldTradeTime.AddMilliseconds(-mdFieldTradeTime.Millisecond) Then
                        mdFieldTradeTime = mdFieldTradeTime.AddMilliseconds(-mdFieldTradeTime.Millisecond + dPrevTradeTime.Millisecond + 1)
                    Else
                        mdFieldTradeTime = mdFieldTradeTime.AddMilliseconds(-mdFieldTradeTime.Millisecond)
                    End If
                    dPrevTradeTime = mdFieldTradeTime

                End If


                'Create a new bar
                .alTimes(.nTicks) = CProcessUtils.ConvertVBDateToInteger(mdFieldTradeTime)
                .afPrices(.nTicks) = CSng(mfFieldLast)
                .afVolume(.nTicks) = CSng(mfFieldTradeSize)
                ' Index trades keep volume only on minute series, and there a zero size becomes 1
                ' so the bar still registers a trade. Every other periodicity gets zero volume for
                ' an index.
                If mnSymbolType = SYMBOLTYPE_INDEX Then
                    If .Periodicity <> enuPeriodicity.PERIODICITY_MINUTE Then
                        .afVolume(.nTicks) = 0
                    Else
                        If .afVolume(.nTicks) = 0 Then
                            .afVolume(.nTicks) = 1 'We make sure that something trades
                        End If
                    End If
                End If
                .nTicks = .nTicks + 1

            End With

        Next

    End Sub

    Private Sub SetDataStatus()
        ' Once a symbol is realtime it stays realtime and is never downgraded here.
        If mnDataStatus = enuDataStatus.enuRealTime Then Exit Sub   'If it's already realtime, don't bother checking

        If goDataServer.EOD Then Exit Sub 'this must've been sent in error? (I remember why after I commit this, once I figure that out, just put the reason here).

        If mdFieldTradeTime > goTradePeriodMgr.MakeTradeDate(msCountry, msExchange, goGlobals.OT_Now, enuPeriodicity.PERIODICITY_MINUTE, 1) Then
            ' Only a trade later than the current minute trade date counts. It is realtime when
            ' now is less than 10 minutes after the trade, and delayed otherwise. For example, a
            ' trade at 10:00 is realtime at 10:05 and delayed at 10:15.
            mnDataStatus = IIf(goGlobals.OT_Now < mdFieldTradeTime.AddMinutes(10), enuDataStatus.enuRealTime, enuDataStatus.enuDelayed)

            'QUOTES SHOULD RETURN SYMBOL ERRORS AFTER SO MANY TRIES BUT NOT FOR SO LONG THAT IT KILLS THE SERVERS...
            'IF YOU DON'T HAVE A TRADE AFTER SO OFTEN, THEN CLOSE DB SO QUOTE WILL SEARCH AGAIN
        End If

        'NOTES: FIGURE OUT WHAT TO DO WITH INCOMING INFORMATION IF TRADE DATE RELEVENT FIELDS
    End Sub

    Public Function CheckTimeOut() As Boolean Implements AlbeTix.IOTRTData.CheckTimeOut
        Const PROCNAME As String = "CRTData.CheckTimeOut"

        Dim sStackTrace As String = String.Empty

        Dim nPCIndex As Integer
        Dim bTimeout As Boolean
        Dim bWaitingData As Boolean

        Try
            For nPCIndex = 0 To mnPCCount - 1
                With maryPCS(nPCIndex)
                    ' Reports True while any requested series is still pending, even when it was
                    ' re-requested on this pass.
                    bWaitingData = bWaitingData Or (.bDataRequested And .DataLoadIsPending)
                    ' A series is re-requested only after it was requested, is still pending and
                    ' its per-series timeout in seconds has elapsed since dRequested.
                    If .bDataRequested And .DataLoadIsPending And goGlobals.OT_Now >= .dRequested.AddSeconds(GetRequestTimeout(nPCIndex)) Then
                        Call RequestIntradayDataByIndex(nPCIndex)
                    End If

                End With
            Next nPCIndex

            'NOTES: This code doesn't kick out perfectly but I'm not sure that we should perfect it.
            bTimeout = bWaitingData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try

        Return bTimeout
    End Function

    Public Sub Destroy()
        Const PROCNAME As String = "CRTData.Destroy"

        Dim sStackTrace As String = String.Empty

        Try
            Call Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            'Add this to the message, but don't make it the official stacktrace
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)

        End Try
    End Sub

#End Region

#Region " Data Access Functions "

    Private Function LoadRTData(ByVal bTest As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef nDataPeriodicity As enuPeriodicity, ByRef nDataCompression As Short, ByVal sPath As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nMaxRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date) As Integer
        Dim dLoadStartDate As Date
        Dim nRecs As Integer
        Dim nTempCompression As Short
        Dim oTempPeriodicity As enuPeriodicity
        Dim oLoadSave As INSLoadSave = goDataServer.goRTLoadSave

        ' -1 means the data came back at the requested periodicity and compression, or that
        ' nothing was found.
        nDataPeriodicity = -1
        nDataCompression = -1

        ' Indicator symbols skip loading, and the function then returns 0, the default for
        ' Integer.
        If mnSymbolType <> SYMBOLTYPE_INDICATOR Then

            If oLoadSave Is Nothing Then Return 0

            nRecs = oLoadSave.LoadData(msSymbol, _
                                       msCountry, _
                                       msExchange, _
                                       mnSymbolType, _
                                       sPath, _
                                       goWorld.ProfileMode, _
                                       -1, _
                                       dLoadStartDate, _
                                       nPeriodicity, _
                                       nCompression, _
                                       adDate, _
                                       afOpen, _
                                       afHigh, _
                                       afLow, _
                                       afClose, _
                                       afVolume, _
                                       afOpenInt, _
                                       dLastUpdated)

            'Return the content validated data matching the requested inputs
            If bTest Then
                'If we are testing requested data, then...
                ' we want it to match the input requested range and...
                ' we want to make sure that it isn't daily on smaller than 10 minutes.
                If nPeriodicity = enuPeriodicity.PERIODICITY_INTRADAY Then
                    nPeriodicity = enuPeriodicity.PERIODICITY_MINUTE
                    nCompression = 30
                End If


                oTempPeriodicity = nPeriodicity
                nTempCompression = nCompression
                ' With no data, daily falls back to intraday, then compression steps down through
                ' CalcLowerCompression. The loop stops on data found, a periodicity of -1, a
                ' minute request reaching compression 1, or the compression coming back to the
                ' requested one.
                While nRecs = 0 And oTempPeriodicity <> -1 And Not (nPeriodicity = enuPeriodicity.PERIODICITY_MINUTE And nTempCompression = 1)
                    If oTempPeriodicity = enuPeriodicity.PERIODICITY_DAY Then
                        oTempPeriodicity = enuPeriodicity.PERIODICITY_INTRADAY
                    Else
                        nTempCompression = CalcLowerCompression(nTempCompression)
                        If nTempCompression = nCompression Then Exit While
                    End If

                    nRecs = oLoadSave.LoadData(msSymbol, _
                                               msCountry, _
                                               msExchange, _
                                               mnSymbolType, _
                                               sPath, _
                                               goWorld.ProfileMode, _
                                               -1, _
                                               dLoadStartDate, _
                                               oTempPeriodicity, _
                                               nTempCompression, _
                                               adDate, _
                                               afOpen, _
                                               afHigh, _
                                               afLow, _
                                               afClose, _
                                               afVolume, _
                                               afOpenInt, _
                                               dLastUpdated)
                    ' Records which periodicity and compression actually supplied the bars, so the
                    ' caller can tell them from the requested ones.
                    If nRecs > 0 Then
                        nDataPeriodicity = oTempPeriodicity
                        nDataCompression = nTempCompression
                    End If
                End While
            End If

            ' Bars are reduced only when there are records and this is a test or the count exceeds
            ' nMaxRec.
            If nRecs > 0 AndAlso (bTest Or nRecs > nMaxRec) Then
                ' A test uses a window from 10 days before dStartDate to dEndDate with no cap
                ' below nRecs. Otherwise the window runs from 1/1/1970 to dEndDate and is capped
                ' at nMaxRec.
                nRecs = ReduceBarsVB(nRecs, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, CDate(IIf(bTest, dStartDate.AddDays(-10), #1/1/1970#)), dEndDate, CInt(IIf(bTest, nRecs, nMaxRec)))
            End If

            Return nRecs
        End If

    End Function

#End Region

#Region " Modifier Methods "
    Private Sub AdjustDPDataWithPriceModifier(ByVal bSaved As Boolean, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single)
        Dim i As Integer
        Dim fPriceModifier As Single

        If nNumRec <= 0 Then Exit Sub

        ' The factor comes from the close of the last bar in the batch. Both checks cache their
        ' result, so only the first batch decides it.
        If bSaved Then
            fPriceModifier = CheckPriceAdjustment_Saved(afClose(nNumRec - 1))
        Else
            fPriceModifier = CheckPriceAdjustment_DataFeed(afClose(nNumRec - 1))
        End If

        ' 0 and 1 both mean no scaling. With 0.01, for example, an open of 1234 becomes 12.34.
        If fPriceModifier <> 0 Then
            If fPriceModifier = 1 Then Exit Sub

            'If not set to zero then 56 and 57 is bad...
            For i = nStartRec To nNumRec - 1
                afOpen(i) *= fPriceModifier
                afHigh(i) *= fPriceModifier
                afLow(i) *= fPriceModifier
                afClose(i) *= fPriceModifier
            Next i
        End If

    End Sub

    Private Function AdjustPrice(ByVal fPrice As Double, ByVal bCalculateFactor As Boolean) As Double
        'NOTES: THIS HAS BUGS, THE ADJUSTMENT SCENARIO IS TOO COMPLICATED
        If bCalculateFactor Then
            CheckPriceAdjustment_DataFeed(fPrice)
        End If

        ' 0 means no factor has been set yet and 1 means no change. In both cases the price passes
        ' through unscaled.
        If mfPriceModifier = 0 OrElse mfPriceModifier = 1 Then
            Return fPrice
        End If

        Return fPrice * mfPriceModifier
    End Function

    Private Function CheckPriceAdjustment_Saved(ByVal fClose As Double) As Single
        ' Computed once and then reused. Only future commodities get a computed factor, and every
        ' other type is fixed at 1.
        If mfSavedPriceModifier = 0 Then
            If mnSymbolType = SYMBOLTYPE_FUTURE_COMMODITY Then
                mfSavedPriceModifier = CheckPriceAdjustment(fClose)
            Else
                mfSavedPriceModifier = 1
            End If
        End If

        Return mfSavedPriceModifier
    End Function

    Private Function CheckPriceAdjustment_DataFeed(ByVal fClose As Double) As Single
        ' Cached after the first nonzero result. A result of 0 is recomputed on the next call.
        If mfPriceModifier = 0 Then
            mfPriceModifier = CheckPriceAdjustment(fClose)
        End If

        Return mfPriceModifier
    End Function

#End Region

End Class
