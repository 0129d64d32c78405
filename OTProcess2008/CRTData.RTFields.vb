Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

Partial Public Class CRTData
    Implements IOTRTData, IOTDataNotify


    Private Sub IOTRTData_LoadData(ByVal sPath As String, ByVal nSourceIndex As Short)
        'Primary Load data, first load previously stored data, then construct the
        'Composite DPs if this RTData's SymbolType is a COMPOSITE, Then request
        'data updates from the SourceDLL

        If mbLoading Then Exit Sub    'already loading data, no need to load again
        Dim bDataLoadIsPending As Boolean
        Dim oSym As CSymbol
        Dim oRTD As CRTData
        Dim nIdx As Integer

        ' Both the Exit Sub path and any exception leave through Finally. So mbLoading is
        ' always cleared, and a failed or partial load does not block later LoadData calls.
        Try

            'This routine can be called multiple times for a given CDataServer, to lock up the data being loaded
            'we set mbLoading to show that we in the process of loading a given symbols data (otherwise a race
            'condition can occur as data loads DataNotify to Analyze, Analyze goes to load data, RTData on background
            'continues load...)
            mbLoading = True    'RTDATA is currently loading data into this RTDATA
            ' Kept so ReloadData can repeat the load with the same path and source index.
            msPath = sPath
            mnSourceIndex = nSourceIndex


            If mnSymbolType = enuSymbolType.SYMBOLTYPE_COMPOSITE Then

                'Make sure the underlying datasources are loaded before constructing this composite
                AlbeTix.modMain.goProcess.ProcessIsDone = False
                oSym = New CSymbol

                ' Each part is loaded through one CSymbol reused for every iteration. Its
                ' PathName and PathIndex come from that part's own type and symbol.
                For Each oRTD In mcolRTData.Values 'first load all underlying data
                    'Composites can only be made of those symbols of the same base ,eg COMPOSITE
                    'SymTypes return the underlying base sym type so directly work with the underlying
                    'Symbols from the base Collections
                    oSym.SymType = oRTD.SymbolType
                    oSym.Symbol = oRTD.Symbol
                    AlbeTix.modMain.goProcess.ProcessMajor = TL("%1: Loading data", oRTD.Symbol)

                    ' A composite is built below only if at least one part reported
                    ' DataLoadDone as True before its own LoadData call. If none did, no DP is
                    ' created and no DATACHANGED_LOADED notice is sent, since that notice is
                    ' only sent in the Else branch.
                    bDataLoadIsPending = (bDataLoadIsPending Or oRTD.DataLoadDone)
                    oRTD.LoadData(oSym.PathName, oSym.PathIndex)
                Next
                AlbeTix.modMain.goProcess.ProcessMajor = ""
                AlbeTix.modMain.goProcess.ProcessIsDone = True
                oSym.Dispose()

                If bDataLoadIsPending Then

                    ' One composite DP is built for each periodicity and compression entry in
                    ' maryPCS.
                    For nIdx = 0 To mnPCCount - 1   'create the composite
                        CompositeCreateDP(maryPCS(nIdx).Periodicity, maryPCS(nIdx).Compression)
                    Next

                    'we are a composite, so we can exit here
                    Exit Sub
                End If
            Else

                'Initialize starting data load fot this RTDatas DataSourceDLL
                For nIdx = 0 To (mnPCCount - 1)
                    Call LoadDataByIndex(nIdx)
                Next

                'Note: The RTData will now notify Global DBVariables that LoadData has returned since 
                'all necessary FieldNames for this RTDatas Symbol should be automatically available
                'This should be called after the LoadDataByIndex calls since they will load the DBVaribles 
                'and the LoadDataFields will set the DBVariables Target values to the appropriate field
                LoadDataFields()

                For Each oNotify As IOTDataNotify In mcolNotify 'Notify current targets that a data load has completed
                    ' Periodicity 0 and value 0 are passed with the LOADED notice. Nothing
                    ' entries in mcolNotify are skipped.
                    If oNotify IsNot Nothing Then oNotify.NotifyChange(Me, enuDataChangedType.DATACHANGED_LOADED, CType(0, enuPeriodicity), 0)
                Next

            End If

        Finally
            'Always set flag so race condition can re-occur
            mbLoading = False   'indicate that initial load of this Symbol is done and data is now accessable
        End Try

    End Sub

    ' ****************************************************************************************
    ' Function: ReloadData
    ' Purpose: This method will preform the same as LoadData, but it first calls the destructor
    '   and it generates data requests for all dates included in the set.
    '   This fucntion will not wait for the return data, and is non-blocking.
    ' ****************************************************************************************
    Public Sub ReloadData(ByVal bDelete As Boolean, ByVal bDownload As Boolean) Implements IOTRTData.ReLoadData
        Dim sExMsg As String = String.Empty

        ' Only exceptions that FilterNativeException accepts are logged here. Any other
        ' exception propagates to the caller.
        Try
            Dim oAnalyze As CAnalyze = Nothing

            ' The order matters. Data is released first, and the handle is closed before
            ' CompactData runs. It is reopened before LoadData so the reload reads the
            ' compacted store.
            Destroy()
            ' We have to close RTData handle first to make EOD modification works.
            modMain.goDataServer.CloseHandle(Me, True) ' 5/12/08

            If bDelete = True Then
                CompactData()
            End If

            modMain.goDataServer.OpenHandle(Me, msSymbol, msCountry, msExchange, mnSymbolType)   ' 5/12/08
            ' msPath and mnSourceIndex hold the values from the last LoadData call. A
            ' ReloadData before any LoadData passes whatever they hold at that point.
            LoadData(msPath, mnSourceIndex)

            If bDownload = True Then
                RequestMissingData(True)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sExMsg)
            'received exception from OT Modules record error log and send report
            'fatal native error trapped and processed can rethrow exception, done processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExMsg, False)
        End Try

    End Sub


    ' ****************************************************************************************
    ' Function: SaveData
    ' Purpose: when called, this function will save the data from memory to the data store
    '  device (ex HDD).
    ' ****************************************************************************************
    Public Sub SaveData() Implements IOTRTData.SaveData
        Dim bNewMin As Boolean = False

        ' In EOD mode nothing is written and the bDataSavedUpToDate flags are left unchanged.
        If modMain.goDataServer.EOD Then Exit Sub    'in EOD mode, no data to save.

        Dim nIdx As Integer = 0
        Dim i As Integer
        Dim sMin As Short


        For i = 0 To mnPCCount - 1
            nIdx = i
            ' A periodicity is saved only when its initial load has finished, it has a DP
            ' handle and it has not been marked as saved.
            If (maryPCS(nIdx).DataLoadIsPending = False) AndAlso ((maryPCS(nIdx).DP <> 0) And (maryPCS(nIdx).bDataSavedUpToDate = False)) Then
                ' Buffered ticks are merged into the DP before the save so the stored history
                ' includes them. The count is narrowed with CShort, so more than 32767 ticks
                ' raises an OverflowException.
                If maryPCS(nIdx).nTicks > 0 Then
                    'we have real time ticks to load, update the DP with the new ticks
                    bNewMin = UpdateMinuteDP(maryPCS(nIdx).DP, maryPCS(nIdx).alTimes, maryPCS(nIdx).afPrices, maryPCS(nIdx).afVolume, CShort(maryPCS(nIdx).nTicks), sMin)
                End If
                If (GetNumRec(maryPCS(nIdx).DP) > 0) Then SaveDP(maryPCS(nIdx).DP, maryPCS(nIdx).Periodicity, maryPCS(nIdx).Compression, maryPCS(nIdx).MinRecs)
                ' This is set even when the DP held no records and SaveDP was skipped.
                maryPCS(nIdx).bDataSavedUpToDate = True  'we have just saved this hist data
            End If
        Next

    End Sub
    Private Sub Dispose() Implements IOTRTData.Dispose

        Dim i As Integer
        Dim oDP As IOTDP
        Dim oNotify As IOTDataNotify

        'Notify all targets that current object is being destroyed
        For Each oNotify In mcolNotify 'Notify current targets that data is being changed
            If oNotify IsNot Nothing Then oNotify.NotifyChange(Me, enuDataChangedType.DATACHANGED_DISPOSE, CType(0, enuPeriodicity), 0)
        Next

        For i = 0 To mnPCCount - 1
            If maryPCS(i).DP <> 0 Then
                oDP = GetDPObject(maryPCS(i).DP)
                If (Not (oDP Is Nothing)) Then
                    CType(oDP, IDisposable).Dispose()
                End If
            End If
            maryPCS(i).DP = 0
            ' These resets make the next LoadData treat every periodicity as not yet loaded
            ' and out of date.
            maryPCS(i).DataLoadIsPending = True   'since we delete data, reset the flag
            maryPCS(i).DataOutdated = True    'since we delete data, set the outdated flag
            maryPCS(i).InitialDataLoaded = False
        Next

        If mlDP <> 0 Then FreeData(mlDP) : mlDP = 0

        mbCallLoadOTData = False
        ' Both price modifiers go back to zero, so a later load starts without the previous
        ' adjustment.
        mfSavedPriceModifier = 0.0F
        mfPriceModifier = 0.0F
    End Sub

    ' ****************************************************************************************
    ' Function: GetRTFieldDate
    ' Purpose: This method will return the dates stored within the fields defined in the enumF_DATA.
    '   This should only be called with the dates found in the enumF_DATA.
    ' ****************************************************************************************
    Private Function IOTRTData_GetRTFieldDate(ByVal nField As enuField) As Date Implements IOTRTData.GetRTFieldDate
        ' Only F_TRADETIME is handled. Any other field returns the default Date value.
        Select Case nField
            Case enuField.F_TRADETIME
                IOTRTData_GetRTFieldDate = mdFieldTradeTime
        End Select

    End Function

    ' ****************************************************************************************
    ' Function: GetRTFieldDouble
    ' Purpose: This method will return the soft prices stored within the fields defined in the enumF_DATA.
    '   This should only be called with the prices found in the enumF_DATA.
    ' ****************************************************************************************
    Private Function IOTRTData_GetRTFieldDouble(ByVal nField As enuField) As Double Implements IOTRTData.GetRTFieldDouble
        'Output: double, the price from the field requested, or 0

        Select Case nField
            ' Any field not listed, such as the exchange or bid indicator fields, returns 0.
            Case enuField.F_OPEN
                Return mfFieldOpen
            Case enuField.F_HIGH
                Return mfFieldHigh
            Case enuField.F_LOW
                Return mfFieldLow
            Case enuField.F_LAST
                Return mfFieldLast
            Case enuField.F_PREVCLOSE
                Return mfFieldPrevClose
            Case enuField.F_BID
                Return mfFieldBid
            Case enuField.F_ASK
                Return mfFieldAsk
            Case enuField.F_VOLUME
                Return mfFieldVolume
            Case enuField.F_OPENINT
                Return mfFieldOpenInt
            Case enuField.F_TRADESIZE
                Return mfFieldTradeSize
            Case enuField.F_BIDSIZE
                Return mfFieldBidSize
            Case enuField.F_ASKSIZE
                Return mfFieldAskSize
            Case enuField.F_52WEEKHIGH
                Return mfField52WeekHigh
            Case enuField.F_52WEEKLOW
                Return mfField52WeekLow
            Case enuField.F_NET
                Return mfFieldNet
            Case enuField.F_NETPCT
                Return mfFieldNetPct
        End Select
    End Function

    ' ****************************************************************************************
    ' Function: GetRTFieldString
    ' Purpose: This method will return the exhanges stored within the fields defined in the enumF_DATA.
    '   This should only be called with the prices found in the enumF_DATA.
    ' ****************************************************************************************
    Private Function IOTRTData_GetRTFieldString(ByVal nField As enuField) As String Implements IOTRTData.GetRTFieldString
        'Output: string, the value from the field requested, or ""
        Select Case nField
            Case enuField.F_BIDEX
                IOTRTData_GetRTFieldString = msFieldBidExchange
            Case enuField.F_ASKEX
                IOTRTData_GetRTFieldString = msFieldAskExchange
            Case enuField.F_BIDINDICATOR
                IOTRTData_GetRTFieldString = msFieldBidIndicator
            Case Else
                IOTRTData_GetRTFieldString = ""
        End Select

    End Function
    Private Function GetRTStatistic(ByVal nField As enuField) As String Implements IOTRTData.GetRTStatistic

        'Secondary office method to pass a string optimized value for all fields or all values (strings values too)
        'for instant display at OfficeApplicaiton
        'This all is stringified because of the need to send back a value when an error occures (like the title/Symbol)
        'when no Value may be returned

        Select Case nField
            ' Numbers and the trade time are converted with CStr, so the text follows the
            ' current culture's format. F_REQUESTFIELDS and unknown fields give "".
            Case enuField.F_OPEN
                GetRTStatistic = CStr(mfFieldOpen)
            Case enuField.F_HIGH
                GetRTStatistic = CStr(mfFieldHigh)
            Case enuField.F_LOW
                GetRTStatistic = CStr(mfFieldLow)
            Case enuField.F_LAST
                GetRTStatistic = CStr(mfFieldLast)
            Case enuField.F_PREVCLOSE
                GetRTStatistic = CStr(mfFieldPrevClose)
            Case enuField.F_BID
                GetRTStatistic = CStr(mfFieldBid)
            Case enuField.F_ASK
                GetRTStatistic = CStr(mfFieldAsk)
            Case enuField.F_VOLUME
                GetRTStatistic = CStr(mfFieldVolume)
            Case enuField.F_OPENINT
                GetRTStatistic = CStr(mfFieldOpenInt)
            Case enuField.F_TRADESIZE
                GetRTStatistic = CStr(mfFieldTradeSize)
            Case enuField.F_BIDSIZE
                GetRTStatistic = CStr(mfFieldBidSize)
            Case enuField.F_ASKSIZE
                GetRTStatistic = CStr(mfFieldAskSize)
            Case enuField.F_BIDEX
                GetRTStatistic = msFieldBidExchange
            Case enuField.F_ASKEX
                GetRTStatistic = msFieldAskExchange
            Case enuField.F_TRADETIME
                GetRTStatistic = CStr(mdFieldTradeTime)
            Case enuField.F_52WEEKHIGH
                GetRTStatistic = CStr(mfField52WeekHigh)
            Case enuField.F_52WEEKLOW
                GetRTStatistic = CStr(mfField52WeekLow)
            Case enuField.F_NET
                GetRTStatistic = CStr(mfFieldNet)
            Case enuField.F_NETPCT
                GetRTStatistic = CStr(mfFieldNetPct)
            Case enuField.F_BIDINDICATOR
                GetRTStatistic = msFieldBidIndicator
            Case enuField.F_REQUESTFIELDS
                GetRTStatistic = ""
            Case Else
                GetRTStatistic = ""
        End Select


    End Function

    Private Function GetRTStatisticEx(ByVal nField As enuChartField, ByVal bShort As Boolean) As String Implements IOTRTData.GetRTStatisticEx

        'Strings for each of the field values

        Dim sStat As String = Nothing
        'nField can be a prices field or the same dynamic field name used in the GetDynamicField Value function
        'in the analyze. P: Prev, O:Open, V:Volume, etc.

        If modMain.goDataServer.EOD Then
            'DataServer is in EOD and RTData needs to pull data from High Speed cache, and not the inactive slower
            'DP (not recommended unless in EOD), so pull up the data

            Dim nPCIdx As Integer = PCRecord(enuPeriodicity.DAILY, 1, 0)
            ' The EOD branch reads the daily DP. Index NumRec - 1 is the latest bar and NumRec
            ' - 2 is the one before it.
            Dim oDP As IOTDP = GetDPObject(maryPCS(nPCIdx).DP)
            If oDP Is Nothing Then Return ""
            ' With fewer than two records this returns "" for every field, including those the
            ' live fields below could supply.
            If oDP.NumRec < 2 Then Return ""   'need at least a prev two pts to calc return

            Select Case nField
                Case enuChartField.CF_OPEN
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("O: "), AlbeTix.modLocalize.TL("Open: "))) & CUtility.FormatPrice(oDP.Open(oDP.NumRec - 1))

                Case enuChartField.CF_HIGH
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("H: "), AlbeTix.modLocalize.TL("High: "))) & CUtility.FormatPrice(oDP.High(oDP.NumRec - 1))
                Case enuChartField.CF_LOW
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("L: "), AlbeTix.modLocalize.TL("Low: "))) & CUtility.FormatPrice(oDP.Low(oDP.NumRec - 1))
                Case enuChartField.CF_CLOSE
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("C: "), AlbeTix.modLocalize.TL("Last: "))) & CUtility.FormatPrice(oDP.Close(oDP.NumRec - 1))

                Case enuChartField.CF_PREVCLOSE
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("P: "), AlbeTix.modLocalize.TL("Prev: "))) & CUtility.FormatPrice(oDP.Close(oDP.NumRec - 2))

                Case enuChartField.CF_VOL
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("V: "), AlbeTix.modLocalize.TL("Volume: "))) & CUtility.FormatVolume(CDbl(oDP.Volume(oDP.NumRec - 1)))

                Case enuChartField.CF_OI
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("OI: "), AlbeTix.modLocalize.TL("OpenInt: "))) & CUtility.FormatVolume(CDbl(oDP.OpenInt(oDP.NumRec - 1)))

                Case enuChartField.CF_NET
                    ' Example: closes of 104.00 then 105.25 give "1.25". Net uses Format$ here
                    ' rather than FormatPrice.
                    sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("N: "), AlbeTix.modLocalize.TL("Net: "))) & Format$(oDP.Close(oDP.NumRec - 1) - oDP.Close(oDP.NumRec - 2), "0.00")

                Case enuChartField.CF_NETPCT
                    ' A previous close of zero or less leaves sStat empty, so the live NetPct
                    ' value is used instead. Example: closes of 100 then 105 give (105 - 100)
                    ' / 100 = 0.05, shown as "5.00%".
                    If (oDP.Close(oDP.NumRec - 2) > 0) Then
                        sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("N%: "), AlbeTix.modLocalize.TL("NetPct: "))) & Format$((oDP.Close(oDP.NumRec - 1) - oDP.Close(oDP.NumRec - 2)) / oDP.Close(oDP.NumRec - 2), "0.00%")
                    End If
            End Select

            ' Fields not handled in the EOD select, such as trade time or symbol, fall through
            ' to the live fields below.
            If Len(sStat) > 0 Then Return sStat

        End If

        Select Case nField
            Case enuChartField.CF_OPEN : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("O: "), AlbeTix.modLocalize.TL("Open: "))) & CUtility.FormatPrice(CSng(mfFieldOpen))
            Case enuChartField.CF_HIGH : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("H: "), AlbeTix.modLocalize.TL("High: "))) & CUtility.FormatPrice(CSng(mfFieldHigh))
            Case enuChartField.CF_LOW : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("L: "), AlbeTix.modLocalize.TL("Low: "))) & CUtility.FormatPrice(CSng(mfFieldLow))
            ' The live close is labelled "Close: ", while the EOD branch labels the same field
            ' "Last: ".
            Case enuChartField.CF_CLOSE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("C: "), AlbeTix.modLocalize.TL("Close: "))) & CUtility.FormatPrice(CSng(mfFieldLast))
            Case enuChartField.CF_PREVCLOSE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("P: "), AlbeTix.modLocalize.TL("Prev: "))) & CUtility.FormatPrice(CSng(mfFieldPrevClose))
            Case enuChartField.CF_VOL : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("V: "), AlbeTix.modLocalize.TL("Volume: "))) & CUtility.FormatVolume(mfFieldVolume)
            Case enuChartField.CF_OI : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("OI: "), AlbeTix.modLocalize.TL("OpenInt: "))) & CUtility.FormatVolume(mfFieldOpenInt)
            Case enuChartField.CF_NET : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("N: "), AlbeTix.modLocalize.TL("Net: "))) & CUtility.FormatPrice(CSng(mfFieldNet))
            ' Here the stored NetPct is printed with two decimals and no percent sign. The EOD
            ' branch instead scales by 100 and adds "%".
            Case enuChartField.CF_NETPCT : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("N%: "), AlbeTix.modLocalize.TL("NetPct: "))) & Format$(mfFieldNetPct, "0.00")
            Case enuChartField.CF_52WKHI : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("52H: "), AlbeTix.modLocalize.TL("52W High: "))) & CUtility.FormatPrice(CSng(mfField52WeekHigh))
            Case enuChartField.CF_52WKLO : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("52L: "), AlbeTix.modLocalize.TL("52W Low: "))) & CUtility.FormatPrice(CSng(mfField52WeekLow))
            Case enuChartField.CF_TRADETIME : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("T: "), AlbeTix.modLocalize.TL("Trade: "))) & Format$(mdFieldTradeTime, "HH:mm:ss")
            Case enuChartField.CF_TRADESIZE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("TS: "), AlbeTix.modLocalize.TL("TradeSize: "))) & CUtility.FormatVolume(mfFieldTradeSize)
            Case enuChartField.CF_BIDIND : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("BI: "), AlbeTix.modLocalize.TL("BidInd: "))) & msFieldBidIndicator
            Case enuChartField.CF_BID : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("B: "), AlbeTix.modLocalize.TL("Bid: "))) & CUtility.FormatPrice(CSng(mfFieldBid))
            Case enuChartField.CF_ASK : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("A: "), AlbeTix.modLocalize.TL("Ask: "))) & CUtility.FormatPrice(CSng(mfFieldAsk))
            Case enuChartField.CF_BIDSIZE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("BS: "), AlbeTix.modLocalize.TL("BidSize: "))) & CUtility.FormatVolume(mfFieldBidSize)
            Case enuChartField.CF_ASKSIZE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("AS: "), AlbeTix.modLocalize.TL("AskSize: "))) & CUtility.FormatVolume(mfFieldAskSize)
            Case enuChartField.CF_BIDEX : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("BEx: "), AlbeTix.modLocalize.TL("BidEx: "))) & msFieldBidExchange
            Case enuChartField.CF_ASKEX : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("AEx: "), AlbeTix.modLocalize.TL("AskEx: "))) & msFieldAskExchange
            ' In game mode the real symbol, country, exchange and type are hidden.
            Case enuChartField.CF_SYMBOL : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("Sym: "), AlbeTix.modLocalize.TL("Symbol: "))) & CStr(IIf(OTUtility2008.modMain.goGlobals.Mode = enuMode.MODE_GAME, "Game Symbol", msSymbol))
            Case enuChartField.CF_COUNTRY : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("Cntr: "), AlbeTix.modLocalize.TL("Country: "))) & CStr(IIf(OTUtility2008.modMain.goGlobals.Mode = enuMode.MODE_GAME, "", msCountry))
            Case enuChartField.CF_EXCHANGE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("Ex: "), AlbeTix.modLocalize.TL("Exchange: "))) & CStr(IIf(OTUtility2008.modMain.goGlobals.Mode = enuMode.MODE_GAME, "", msExchange))
            Case enuChartField.CF_SYMTYPE : sStat = CStr(IIf(bShort, AlbeTix.modLocalize.TL("Tp: "), AlbeTix.modLocalize.TL("Type: "))) & CStr(IIf(OTUtility2008.modMain.goGlobals.Mode = enuMode.MODE_GAME, "", CSymbol.ConvertSymbolTypeToString(mnSymbolType)))
        End Select
        ' A field matched by no case returns Nothing rather than "".
        Return sStat


    End Function

End Class
