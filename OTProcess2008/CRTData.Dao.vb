Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008

Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify

#Region "IOTRTData implementation"
    Private Function IOTRTData_GetEODSingle(ByVal nFieldID As enuField, ByRef dTimeStamp As Date) As Single Implements IOTRTData.GetEODSingle
        Dim nResult As Single = 0

        'Initialize time stamp
        dTimeStamp = #1/1/1970#

        If mlDP <> 0 Then
            'Retrieve period-specific data
            Dim nPeriodDP As Integer = GetPeriodDP(mlDP, enuPeriodicity.eDaily, 1)
            Dim nNumRec As Integer = GetNumRec(nPeriodDP)
            ' At least two daily bars are needed for a previous close. With fewer, the result is 0
            ' and the time stamp stays 1/1/1970.
            If nNumRec >= 2 Then
                Dim nDate As Integer
                Dim nOpen As Single
                Dim nHigh As Single
                Dim nLow As Single
                Dim nClose As Single
                Dim nPrevClose As Single
                Dim nVol As Single
                Dim nOI As Single

                Dim dtLastDT, dtCurrent As Date

                If nFieldID = enuField.PrevClose Or nFieldID = enuField.Net Or nFieldID = enuField.NetPct Then _
                   GetDPData(nPeriodDP, nNumRec - 2, nDate, nOpen, nHigh, nLow, nPrevClose, nVol, nOI)
                ' This read must come after the optional one above. Both calls write into the same
                ' locals, so the last bar's date and OHLC win, and only nPrevClose keeps its value
                ' from the second-to-last bar.
                GetDPData(nPeriodDP, nNumRec - 1, nDate, nOpen, nHigh, nLow, nClose, nVol, nOI)
                'Get the end-of-day time of the most recent data bar
                dtLastDT = CProcessUtils.ConvertLongToVBDate(nDate)

                Dim oTP As INSTradePeriodPC
                oTP = GetDPTP(mlDP)

                ' Without a trade period the field is not read at all, so the result is 0 and the
                ' 1/1/1970 stamp is kept.
                If Not oTP Is Nothing Then
                    'Get current trade date
                    dtCurrent = oTP.MakeTradeDate(goGlobals.OT_Now())
                    dTimeStamp = oTP.MakeCloseDate(goGlobals.OT_Now())
                    If dtCurrent = dtLastDT Then
                        'If the last recorded data bar is the trading date
                        If dTimeStamp > goGlobals.OT_Now() Then
                            'The trade period is not over yet: use the close time of the current trade date
                            dTimeStamp = dTimeStamp
                        Else
                            'Return the current time
                            dTimeStamp = goGlobals.OT_Now()
                        End If
                    Else
                        'Step one day
                        dtLastDT = oTP.DateBarsAfter(dtLastDT, 1)
                        ' When the last bar is older than the current trade date, the stamp is the
                        ' close of the trading day one bar after it.
                        dTimeStamp = oTP.MakeCloseDate(dtLastDT)
                    End If

                    'Retrieve data field value from the last record in the daily DP
                    Select Case nFieldID
                        Case enuField.High
                            nResult = nHigh
                        Case enuField.Low
                            nResult = nLow
                        Case enuField.Open
                            nResult = nOpen
                        Case enuField.Last
                            nResult = nClose
                        Case enuField.PrevClose
                            nResult = nPrevClose
                        Case enuField.Volume
                            nResult = nVol
                        Case enuField.OI
                            nResult = nOI
                        Case enuField.Net
                            nResult = nClose - nPrevClose
                        Case enuField.NetPct
                            'Return percent change compared with the previous day ending price
                            If nPrevClose > 0 Then
                                ' NetPct is a fraction, not a percentage: a close of 105 against a
                                ' previous close of 100 gives 0.05. Without a positive previous
                                ' close it stays 0.
                                nResult = (nClose - nPrevClose) / nPrevClose
                            End If
                        ' Unsupported fields return 0 but still get a time stamp.
                        Case enuField.High52Week   'Not supported
                            nResult = 0
                        Case enuField.Low52Week   'Not supported
                            nResult = 0
                        Case enuField.Ask   'Not supported
                            nResult = 0
                        Case enuField.Bid   'Not supported
                            nResult = 0
                        Case enuField.VolumeUp   'Not supported
                            nResult = 0
                        Case enuField.VolumeDn   'Not supported
                            nResult = 0
                        Case enuField.Trades   'Not supported
                            nResult = 0
                        Case Else
                            nResult = 0
                    End Select
                End If
            End If
        End If

        Return nResult
    End Function

#End Region

    Public Sub RecalculateGroupData()
        Dim lRow As Integer
        Dim sNativeExInfo As String = String.Empty     'Holds native exception info

        ' The Catch filter runs FilterNativeException before the stack unwinds, and that call
        ' fills sNativeExInfo. Only exceptions it accepts are logged here; all others propagate to
        ' the caller.
        Try
            If mnSymbolType = enuSymbolType.eIC Then
                'Recalculate ALL periodicity-compression combination data
                'for composite symbols
                For lRow = 0 To maryPCS.Length - 1
                    CompositeCreateDP(maryPCS(lRow).Periodicity, maryPCS(lRow).Compression)
                Next lRow
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExInfo)
            LogError(ex, Err.Number, Err.Description, _
                                 ex.StackTrace & vbCrLf & vbCrLf & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Sub

    Private ReadOnly Property IOTDataNotify_Name() As String Implements IOTDataNotify.Name
        Get
            Return "CRTData: " & msSymbol
        End Get
    End Property

    Private ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Ticks are ignored; the composite is rebuilt only from bar and change notifications.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyTick(ByVal oData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
    End Sub

    Private Sub IOTDataNotify_NotifyBars(ByVal oData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        '**************  GROUP DATA  **************
        Dim dtStartDate As Date
        Dim nPCRec As Integer
        '****************************************

        If mnSymbolType <> enuSymbolType.eIC Then
            'Group ONLY for now
            Exit Sub
        End If

        'Check to see if all INCLUDED symbols have been processed for this periodicity, compression...
        'Otherwise, ignore it.
        Dim nRTDataCount As Integer
        nRTDataCount = mcolRTData.Count
        If nRTDataCount <= 0 Then
            Exit Sub
        End If

        Dim oRTData As CRTData
        ' Bars are averaged only once every member has initial data for this periodicity and
        ' compression, so the member that loads last triggers the update.
        For Each oRTData In mcolRTData.Values
            If Not oRTData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                'Data is NOT initially loaded for singular symbol
                Exit Sub
            End If
        Next oRTData

        nPCRec = PCRecord(nPeriodicity, nCompression, 0)

        'If the composite DP has no data, then don't try to generate it
        If GetNumRec(maryPCS(nPCRec).DP) = 0 Then
            Exit Sub
        End If

        Dim lDP As IOTDP

        'Return latest bar processed via OnRTNewBar event
        lDP = oData.DP(nPeriodicity, nCompression)
        ' With no member bars there is no date to start the recalculation from.
        If lDP.NumRec = 0 Then
            Exit Sub
        End If

        'Check number of trade bars on which to recalculate
        If lDP.NumRec - 1 - nNumBars >= 0 Then
            dtStartDate = lDP.Date(lDP.NumRec - 1 - nNumBars)
        Else
            dtStartDate = lDP.Date(lDP.NumRec - nNumBars)
        End If

        'Send in source symbol for error messages.
        Call CompositeAverageDPs(nPCRec, dtStartDate, lDP.Symbol)

        NotifyForHistoricalUpdates(nPCRec, True)
    End Sub

    Private Sub IOTDataNotify_NotifyChange(ByVal oData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        If mnSymbolType <> enuSymbolType.eIC Then Exit Sub

        Dim nInx As Integer
        Dim oSym As IOTDataNotify        'RT or Historical(Chart/Table DP)

        Select Case nMessage
            Case enuDataChangedType.eDPUnload   '(1) notification of impending DP unload
                '1.  Set PC DPs to 0 (effective "DISCONNECT" from group members)
                '2.  Set DataLoadIsPending=True
                '3.  Set DataLoaded=False
                '4.  Set DataOutdated=True
                For nInx = 0 To mnPCCount - 1
                    With maryPCS(nInx)
                        ' The handle is only cleared, not freed. CompositeCreateDP later sees DP =
                        ' 0 and allocates a fresh composite DP.
                        .DP = 0     'not deleted here, in this class
                        .DataLoadIsPending = True
                        .InitialDataLoaded = False
                        .DataOutdated = True
                    End With
                Next nInx
            ' A compression change does not rebuild the composite; it is only forwarded below.
            Case enuDataChangedType.eCompressionChange   '(4) notification of changes to a DP's compression

            Case enuDataChangedType.ePeriodicityChange    '(5) Change of DATA AVAIL for group members...
                If oData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                    'Refresh Composite needs to reassess existing data DPs for aggregating
                    CompositeCreateDP(nPeriodicity, nCompression)
                End If

            Case enuDataChangedType.eDataAdded
                If oData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                    'Refresh Composite needs to reassess existing data DPs for aggregating
                    CompositeCreateDP(nPeriodicity, nCompression)
                End If

        End Select

        'Notify any and all clients of changes...
        For Each oSym In mcolNotify
            ' Every message, including those not handled above, is passed on after the composite's
            ' own state has changed, so on an unload clients already see the disconnected state.
            If Not oSym Is Nothing Then _
                          oSym.NotifyChange(Me, nMessage, nPeriodicity, nCompression)
        Next
    End Sub

    Private Sub CompositeCreateDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        '1.. Confirm initial data is loaded for each member of group for the DP
        '2.. If first DP to update, allocate for the given Periodicity and Compression

        If mcolRTData.Count <= 0 Then
            Exit Sub
        End If

        'Step 1 - Confirm initial data present for ALL member symbols
        '--------------------------------------------------------------
        Dim oRTData As CRTData
        For Each oRTData In mcolRTData.Values
            If Not oRTData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                'Initial data not yet loaded for one member:
                'refresh will be attempted by the last symbol in the chain
                Exit Sub
            End If
        Next oRTData

        'Step 2 - Allocate and set the DP chain for the Composite DP
        '-----------------------------------------------------------
        Dim nPCRec As Integer

        Dim bAllocated As Boolean = False

        nPCRec = PCRecord(nPeriodicity, nCompression, 0)

        With maryPCS(nPCRec)
            ' A zero DP means the composite was never built or was disconnected by an eDPUnload
            ' notification.
            If (.DP = 0) Then
                'Allocate for the given Periodicity and Compression.
                .DP = AllocDP(msSymbol, msCountry, msExchange, _
                                        mnSymbolType, .oTradePeriodPC, nPeriodicity, nCompression, 0)

                'Add the allocated DP to the existing chain and set it to mlDP
                mlDP = AddDPToChain(.DP, mlDP)

                ' bAllocated tells NotifyForHistoricalUpdates whether the composite DP was created
                ' in this call.
                bAllocated = True
            End If
        End With

        ' Date.MinValue makes the averaging cover every bar. "N/A" is passed as the source symbol
        ' because no single member caused the rebuild.
        CompositeAverageDPs(nPCRec, Date.MinValue, "N/A")      'whole array under DP

        'Update Composite Data for the CURRENTLY updated singular symbol
        NotifyForHistoricalUpdates(nPCRec, True, bAllocated)
    End Sub

    Private Sub CompositeUpdateLastBar()
        Dim oDP As IOTDP
        Dim oCRTDP As IOTDP

        Dim lNumRTs As Integer
        Dim nNumRec As Integer
        Dim nNumRTDPRec As Integer

        Dim lIDX As Integer

        Dim nHigh As Single
        Dim nLow As Single
        Dim nOpen As Single
        Dim nClose As Single
        Dim nVol As Single

        lNumRTs = mcolRTData.Count

        For lIDX = 0 To mnPCCount - 1
            oDP = DPObject(maryPCS(lIDX).Periodicity, maryPCS(lIDX).Compression)

            nNumRec = oDP.NumRec - 1    'The end record of the Composite array

            If nNumRec >= 0 Then
                'Update the last bar in the COMPOSITE ARRAY
                oDP.SetPrice(nNumRec, 0, 0, 0, 0, 0, 0)

                ' The live fields are reset on every periodicity-compression pass, so after the
                ' outer loop they hold only the sums from the last pass.
                mfFieldLast = 0
                mfFieldHigh = 0
                mfFieldLow = 0

                mfFieldLast = 0
                mfFieldVolume = 0
                mfFieldBid = 0
                mfFieldAsk = 0
                mfFieldNet = 0
                mfFieldNetPct = 0

                Dim oRTD As CRTData
                For Each oRTD In mcolRTData.Values
                    'oCRTDP is the member symbol recently updated DP
                    oCRTDP = oRTD.DPObject(maryPCS(lIDX).Periodicity, maryPCS(lIDX).Compression)

                    'Always get last record in RT DP and update the Composite DP
                    nNumRTDPRec = oCRTDP.NumRec - 1

                    If nNumRTDPRec >= 0 Then
                        'Set rt DP OHLC fields (RT DP is member DP)
                        nOpen = oDP.Open(nNumRec) + oCRTDP.Open(nNumRTDPRec) / lNumRTs
                        nHigh = oDP.High(nNumRec) + oCRTDP.High(nNumRTDPRec) / lNumRTs
                        nLow = oDP.Low(nNumRec) + oCRTDP.Low(nNumRTDPRec) / lNumRTs

                        nClose = oDP.Close(nNumRec) + oCRTDP.Close(nNumRTDPRec) / lNumRTs

                        nVol = oDP.Volume(nNumRec) + oCRTDP.Volume(nNumRTDPRec) / lNumRTs

                        oDP.SetPrice(nNumRec, nOpen, nHigh, nLow, _
                                nClose, nVol, oDP.OpenInt(nNumRec))

                        'Set the composite DP figures to add individual DP fields
                        mfFieldHigh += oRTD.GetRTFieldDouble(enuField.High) / lNumRTs
                        mfFieldLow += oRTD.GetRTFieldDouble(enuField.Low) / lNumRTs
                        mfFieldLast += oRTD.GetRTFieldDouble(enuField.Last) / lNumRTs

                        mfFieldVolume += oRTD.GetRTFieldDouble(enuField.Volume) / lNumRTs

                        mfFieldBid += oRTD.GetRTFieldDouble(enuField.Bid) / lNumRTs
                        mfFieldAsk += oRTD.GetRTFieldDouble(enuField.Ask) / lNumRTs

                        mfFieldNet += oRTD.GetRTFieldDouble(enuField.Net) / lNumRTs
                        mfFieldNetPct += oRTD.GetRTFieldDouble(enuField.NetPct) / lNumRTs

                        ' mdFieldTradeTime is never reset here, so it only moves forward to the
                        ' newest member trade time.
                        If oRTD.GetRTFieldDate(enuField.TradeTime) > mdFieldTradeTime Then
                            mdFieldTradeTime = oRTD.GetRTFieldDate(enuField.TradeTime)
                        End If
                    End If
                Next oRTD
            End If
        Next lIDX
    End Sub

    Private Sub LoadDataFields()
        '*****************************************************************************************************
        '*  PURPOSE:  To gather DataFields data and Populate DataFields
        '******************************************************************************************************

        Dim oDP As IOTDP
        Dim oIndiLib As New OTIndi2008.CIndicatorLib

        ' Shares outstanding is loaded before the daily DP checks, so it is set even when there
        ' are no daily bars.
        mdFieldSharesOutstanding = GetSharesOutstanding()

        Dim aHi() As Single
        Dim aLo() As Single
        '
        oDP = DPObject(enuPeriodicity.eDaily, 1)
        ' The 250-bar lookback covers about 52 weeks of trading days, and the last element of each
        ' rolling result is the value for the newest bar. With no daily DP or no bars, the
        ' previous 52-week values are kept.
        If Not oDP Is Nothing Then
            'Verify dp is loaded
            If oDP.NumRec < 1 Then Exit Sub
            'Attempt retrieval
            If oIndiLib.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh, 250, aHi) Then _
                       mfField52WeekHigh = aHi(oDP.NumRec - 1)
            If oIndiLib.indLowestLow(0, oDP.NumRec, oDP.ArrLow, 250, aLo) Then _
                    mfField52WeekLow = aLo(oDP.NumRec - 1)
        End If
    End Sub

    '-----------------------------------------------------------------------------------
    '       SHARES OUTSTANDING
    '-----------------------------------------------------------------------------------
    Private Function GetSharesOutstanding() As Double
        Dim nSharesOut As Double
        Dim oSym As CSymbol

        ' Only stocks have shares outstanding; every other symbol type returns 0.
        If mnSymbolType <> enuSymbolType.eStock Then
            Return 0
        End If

        ' The scan value is preferred; the database is read only when scans are off or return no
        ' "SHRS" value.
        If goGlobals.OmniScans Then
            Dim udtOmniSym As tSymbol
            udtOmniSym.sSymbol = msSymbol
            udtOmniSym.sCountry = msCountry
            udtOmniSym.sExchange = msExchange
            udtOmniSym.nSymbolType = mnSymbolType

            If goOmniScans.GetFieldDouble(udtOmniSym, "SHRS", nSharesOut) Then
                Return nSharesOut
            End If
        End If

        'Don't make a DB IO unless the symbol is in the database
        Try
            oSym = New CSymbol
            oSym.SymType = mnSymbolType
            oSym.Symbol = msSymbol
            If oSym.InDatabase Then
                GetSharesOutstanding = oSym.GetDBFieldDouble("SharesOut")
            Else
                GetSharesOutstanding = 0
            End If
        Finally
            oSym.Dispose()
        End Try
    End Function

    '-----------------------------------------------------------------------------------
    '*  reduce number of DB bars called for symbol init...
    '-----------------------------------------------------------------------------------
    Private Function ReduceBarsVB(ByVal lNumRec As Integer, _
                            ByRef adDate() As Date, _
                            ByRef afOpen() As Single, ByRef afHigh() As Single, _
                            ByRef afLow() As Single, ByRef afClose() As Single, _
                            ByRef afVolume() As Single, ByRef afOpenInt() As Single, _
                            ByVal dStartDate As Date, ByVal dEndDate As Date, _
                            ByVal nMaxNumRec As Integer) As Integer

        Dim lIdxStart As Integer = -1   'Index of the newest record used in the returned array
        Dim lIdxMinSize As Integer      'Starting index for the copy loop below (prevents overrun)
        Dim Idx As Integer

        'Establish last record index that is still less than or equal to the end date
        For Idx = lNumRec - 1 To 0 Step -1
            If adDate(Idx) <= dEndDate Then
                lIdxStart = Idx
                Exit For
            End If
        Next Idx

        'Establish the oldest index to consider: idx start - nMaxNumRec + 1
        lIdxMinSize = lIdxStart - nMaxNumRec + 1
        If (lIdxMinSize < 0) Then lIdxMinSize = 0

        'Move forward from lIdxMinSize (oldest) to lIdxStart, copying the records
        'on or after the start date to the front of the arrays
        Dim lIdxNewMax As Integer

        ' Records are copied toward the front in date order. The write index never passes the read
        ' index, so no record is overwritten before it is read.
        For Idx = lIdxMinSize To lIdxStart
            If adDate(Idx) >= dStartDate Then
                adDate(lIdxNewMax) = adDate(Idx)
                afOpen(lIdxNewMax) = afOpen(Idx)
                afHigh(lIdxNewMax) = afHigh(Idx)
                afLow(lIdxNewMax) = afLow(Idx)
                afClose(lIdxNewMax) = afClose(Idx)
                afVolume(lIdxNewMax) = afVolume(Idx)
                afOpenInt(lIdxNewMax) = afOpenInt(Idx)
                lIdxNewMax = lIdxNewMax + 1
            End If
        Next Idx

        ' When nothing is kept, every array is set to Nothing, so callers must check for a return
        ' of 0 before indexing them.
        If (lIdxNewMax = 0) Then  'empty DATA array...
            adDate = Nothing
            afOpen = Nothing
            afHigh = Nothing
            afLow = Nothing
            afClose = Nothing
            afVolume = Nothing
            afOpenInt = Nothing
        ElseIf lIdxNewMax <> lNumRec Then
            'Adjust the size of the array(s) to the new count (zero based upper bound)
            ReDim Preserve adDate(0 To lIdxNewMax - 1)
            ReDim Preserve afOpen(0 To lIdxNewMax - 1)
            ReDim Preserve afHigh(0 To lIdxNewMax - 1)
            ReDim Preserve afLow(0 To lIdxNewMax - 1)
            ReDim Preserve afClose(0 To lIdxNewMax - 1)
            ReDim Preserve afVolume(0 To lIdxNewMax - 1)
            ReDim Preserve afOpenInt(0 To lIdxNewMax - 1)
        End If
        ReduceBarsVB = lIdxNewMax
    End Function

    '-----------------------------------------------------------------------------------
    '*  Return NOW properly depending on state of LabMode
    '------------------------------------------------------------------------------------
    Private Function DataNow() As Date
        If goGlobals.LabModeBegin Then
            DataNow = Now
        Else
            DataNow = goGlobals.OT_Now()
        End If
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------------------
    '       DATA RETRIEVAL
    '-------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function GetRequestTimeout(ByVal nIndex As Integer) As Integer
        If maryPCS(nIndex).lNumRecsRequested < 1000 Then
            GetRequestTimeout = TIMEOUTPERIOD
        Else
            ' From 1000 records up, the timeout grows by 60 per 1000 records, e.g. 2500 records
            ' give 150. Below that, the fixed TIMEOUTPERIOD applies.
            GetRequestTimeout = CInt(maryPCS(nIndex).lNumRecsRequested / 1000 * 60)
        End If
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------------------
    '       Calculate the next lower supported compression for a given compression
    '-------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function CalcLowerCompression(ByVal nCompression As Short) As Short
        Dim nCounter As Short

        'Loop from one less than compression, and check each compression
        'until we reach 1. The first divisor found is the highest compressibility
        CalcLowerCompression = 1
        ' This returns the largest proper divisor: 60 gives 30, 15 gives 5, and a prime such as 7
        ' gives 1. For 1 or less the loop does not run and 1 is returned.
        For nCounter = nCompression - 1 To 1 Step -1
            If nCompression Mod nCounter = 0 Then CalcLowerCompression = nCounter : Exit For
        Next nCounter

    End Function

    '-----------------------------------------------------------------------------------
    '       START DATE GETS ADJUSTED IF THE IDC IS CONNECTED AND SAVED TRADE DATE HAS BEEN REACHED
    '       BY A BAR
    '-----------------------------------------------------------------------------------
    Private Function AdjustStartDate( _
            ByVal dStartDate As Date, _
            ByVal dLastSaved As Date, _
            ByVal oTP As INSTradePeriodPC) As Date

        Dim dNextStart As Date

        'This function tests a stamped trade date and shifts it if necessary.

        'Test:  If the sequence has been destroyed, then we cannot adjust it with a saved date
        If dLastSaved < dStartDate Then Return dStartDate

        'Set the test date
        If oTP.Periodicity = enuPeriodicity.eIntraDay Then
            ' For intraday data the next bar starts one compression later, e.g. a 5-minute bar at
            ' 10:00 gives 10:05.
            dNextStart = dStartDate.AddMinutes(oTP.Compression)
        Else
            ' For other periodicities the projected start is 30 minutes after the close of the
            ' start date's session.
            dNextStart = oTP.MakeCloseDate(dStartDate).AddMinutes(30)
        End If

        'Test the relationship between the Next Start and the last Update time and date
        'If the last update is from BEFORE the projected start then we still have the
        'current sequence. In this situation we need to use the NEXT sequence.

        If dLastSaved < dNextStart Then
            Return dStartDate
        Else
            ' The start moves to the next trade date only once the saved update has reached the
            ' projected next start.
            Return oTP.NextTradeDate(dStartDate)
        End If

    End Function
End Class
