' Tracks which real-time fields this data item asks the data server for, and issues history and
' intraday data requests for each periodicity/compression record. Field-interest subscriptions are
' kept in malFieldInterest and, after each add, remove or update, SetFieldInterest ORs them into
' one mask, sends it to goDataServer and blanks cached values whose bit is off. Data requests go
' through the records in maryPCS: PCRecord finds or creates a record, LoadDataByIndex builds its
' DP, and RequestIntradayDataByIndex works out the date range, registers a timeout and calls
' goDataServer.RequestData. Composite symbols pass StartRT and PC-specific requests on to their
' child items in mcolRTData. Each public method logs exceptions that pass the native-exception
' filter and then returns normally.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify

#Region "IOTRTData Interface Implementation"
    ''' <summary>
    ''' Appends the requested flags and returns a handle equal to mlFIELDINTERESTHANDLEOFFSET plus
    ''' the new slot index. With an offset of K, the first call returns K and the third returns K+2.
    ''' Slots are never removed, so a handle stays valid for the life of the object. If an exception
    ''' is logged, the return value is 0, which RemoveFieldInterest and UpdateFieldInterest ignore.
    ''' </summary>
    Public Function AddFieldInterest(ByVal lFieldInterest As enuField) As Integer Implements IOTRTData.AddFieldInterest
        Dim errorString As String = String.Empty
        Dim lReturnValue As Integer

        Try

            Dim lHandle As Integer
            ' The handle is taken from the count before it is incremented, so it points at the
            ' slot filled below.
            lHandle = mlFIELDINTERESTHANDLEOFFSET + mnNumFieldInterest

            ' The array grows by exactly one element per call, which keeps its upper bound equal
            ' to the old count.
            ReDim Preserve malFieldInterest(mnNumFieldInterest) 'if zero based, number of entries equals one more than max index
            malFieldInterest(mnNumFieldInterest) = lFieldInterest
            mnNumFieldInterest += 1

            ' The combined mask is rebuilt from every slot, so the new flags take effect straight
            ' away.
            SetFieldInterest()

            lReturnValue = lHandle

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Clears a subscription by setting its slot to None rather than removing it, so the indexes
    ''' behind other outstanding handles do not shift.
    ''' </summary>
    Public Sub RemoveFieldInterest(ByVal lHandle As Integer) Implements IOTRTData.RemoveFieldInterest
        Dim errorString As String = String.Empty

        Try

            ' A zero handle, which AddFieldInterest returns after a failure, is ignored.
            If lHandle = 0 Then Exit Sub

            ' Turns the handle back into an array index by undoing the offset added in
            ' AddFieldInterest.
            lHandle = lHandle - mlFIELDINTERESTHANDLEOFFSET

            ' Handles outside the range of issued slots are ignored without any error.
            If lHandle >= 0 And lHandle < mnNumFieldInterest Then
                malFieldInterest(lHandle) = enuField.None
                SetFieldInterest()
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the flags held by an existing handle, using the same handle-to-index mapping and
    ''' range check as RemoveFieldInterest.
    ''' </summary>
    Public Sub UpdateFieldInterest(ByVal lHandle As Integer, ByVal lFieldInterest As enuField) Implements IOTRTData.UpdateFieldInterest
        Dim errorString As String = String.Empty

        Try

            If lHandle = 0 Then Exit Sub

            lHandle = lHandle - mlFIELDINTERESTHANDLEOFFSET

            If lHandle >= 0 And lHandle < mnNumFieldInterest Then
                malFieldInterest(lHandle) = lFieldInterest
                SetFieldInterest()
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the effective field mask as the union of a fixed base set, the OHLV fields whenever a
    ''' daily or weekly record exists, and every subscriber's flags.
    ''' </summary>
    Public Sub SetFieldInterest()
        'Lookup the maximum field interest based on the subscription handles.
        'If changing from the existing SetFieldInterest, new values get EMPTY_VALUE error.
        'Handle in DataServer.
        Dim errorString As String = String.Empty
        Dim bNeedRT As Boolean

        Try

            ' Until the item has a data-server handle, nothing is sent and no cached values are
            ' cleared. A later call made after mnHandle is set applies the current subscriptions.
            If mnHandle = 0 Then Exit Sub

            Dim n As Integer
            Dim nFieldInterest As enuField

            ' Monthly and intraday records do not set bNeedRT; only daily and weekly records pull
            ' in the OHLV fields.
            For n = 0 To mnPCCount - 1
                If maryPCS(n).Periodicity = enuPeriodicity.Daily Or maryPCS(n).Periodicity = enuPeriodicity.Weekly Then
                    bNeedRT = True
                End If
            Next n

            ' Last, trade size and trade time are always requested, even when there are no
            ' subscriptions.
            nFieldInterest = enuField.Last Or enuField.TradeSize Or enuField.TradeTime

            If bNeedRT Then
                nFieldInterest = nFieldInterest Or enuField.Open Or enuField.High Or enuField.Low Or enuField.Last Or enuField.Volume
            End If

            ' Example: if one subscriber holds Bid and another holds Bid Or Ask, the mask gains
            ' Bid and Ask once each. Slots cleared to None add nothing.
            For n = 0 To mnNumFieldInterest - 1
                nFieldInterest = nFieldInterest Or malFieldInterest(n)
            Next n

            'Let the dataserver know what we want, Call should never fail to get a callback
            goDataServer.FieldInterest(mnHandle) = nFieldInterest

            'If the Data Server is going to be servicing subscriptions we can't change the field interest data values
            'This means we will get empty value errors until the data server updates us with new values.

            'Clear the values of the fields that are no longer of interest.
            If (nFieldInterest And enuField.Open) = 0 Then
                ' Numeric fields are reset to 0, exchange and indicator strings to empty, and
                ' trade time to the default Date value.
                mfFieldOpen = 0
            End If
            If (nFieldInterest And enuField.High) = 0 Then
                mfFieldHigh = 0
            End If
            If (nFieldInterest And enuField.Low) = 0 Then
                mfFieldLow = 0
            End If
            If (nFieldInterest And enuField.Last) = 0 Then
                mfFieldLast = 0
            End If
            If (nFieldInterest And enuField.PrevClose) = 0 Then
                mfFieldPrevClose = 0
            End If
            If (nFieldInterest And enuField.Bid) = 0 Then
                mfFieldBid = 0
            End If
            If (nFieldInterest And enuField.Ask) = 0 Then
                mfFieldAsk = 0
            End If
            If (nFieldInterest And enuField.Volume) = 0 Then
                mfFieldVolume = 0
            End If
            If (nFieldInterest And enuField.OI) = 0 Then
                mfFieldOpenInt = 0
            End If
            If (nFieldInterest And enuField.TradeSize) = 0 Then
                mfFieldTradeSize = 0
            End If
            If (nFieldInterest And enuField.BidSize) = 0 Then
                mfFieldBidSize = 0
            End If
            If (nFieldInterest And enuField.AskSize) = 0 Then
                mfFieldAskSize = 0
            End If
            If (nFieldInterest And enuField.BidExchange) = 0 Then
                msFieldBidExchange = ""
            End If
            If (nFieldInterest And enuField.AskExchange) = 0 Then
                msFieldAskExchange = ""
            End If
            If (nFieldInterest And enuField.TradeTime) = 0 Then
                mdFieldTradeTime = #12:00:00 AM#
            End If
            If (nFieldInterest And enuField.High52Week) = 0 Then
                mfField52WeekHigh = 0
            End If
            If (nFieldInterest And enuField.Low52Week) = 0 Then
                mfField52WeekLow = 0
            End If
            If (nFieldInterest And enuField.DayNet) = 0 Then
                mfFieldNet = 0
            End If
            If (nFieldInterest And enuField.DayNetPct) = 0 Then
                mfFieldNetPct = 0
            End If
            If (nFieldInterest And enuField.BidIndicator) = 0 Then
                msFieldBidIndicator = ""
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' For a composite symbol, the children are enabled and started, and the composite itself
    ''' registers nothing with the data server.
    ''' </summary>
    Public Sub StartRT(ByVal bRequestData As Boolean) Implements IOTRTData.StartRT
        Dim errorString As String = String.Empty

        Try

            If mnSymbolType = enuSymbolType.Composite Then
                'Composite no longer handles multi level subscriptions
                Dim oRT As CRTData
                For Each oRT In mcolRTData.Values()
                    oRT.Enabled = True
                    oRT.StartRT(bRequestData)
                Next
                Exit Sub
            End If

            'Do we have an object to actually do the work?
            If Not mbNativeDataSource Then Exit Sub

            ' An item without a data-server handle queues a command asking the process to add it.
            ' Items referenced by the UI get Immediate priority; other items get Closed.
            If mnHandle = 0 Then
                Dim oPriority As enuSymbolTestPriority
                If Me.HasUIReferences Then
                    oPriority = enuSymbolTestPriority.Immediate
                Else
                    oPriority = enuSymbolTestPriority.Closed
                End If

                Call goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.RTAddDataItem, Me, enuPeriodicity.None, -1S, #12:00:00 AM#, #12:00:00 AM#, -1, oPriority, enuProcessRequire.AlwaysSuspended, False, False)
            End If
            ' Runs even when registration was only just queued. The False argument limits the
            ' request to records not yet marked as requested.
            If bRequestData Then RequestMissingData(False)

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' With bForce, every record is requested again. Otherwise only records whose bDataRequested is
    ''' still False are requested. A symbol already marked bad is skipped entirely.
    ''' </summary>
    Public Sub RequestMissingData(ByVal bForce As Boolean) Implements IOTRTData.RequestMissingData
        Dim errorString As String = String.Empty
        Dim n As Integer

        Try

            If mbBadSymbol Then Exit Sub

            For n = 0 To mnPCCount - 1
                ' Records without a DP still get a request, because RequestIntradayDataByIndex
                ' treats zero records as a full MinRecs-bar load.
                If bForce Or maryPCS(n).bDataRequested = False Then RequestIntradayDataByIndex(n)
            Next n


        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Unlike RequestMissingData, this method ignores bDataRequested and builds any missing DP
    ''' first. If LoadDataByIndex throws for an invalid record, the loop stops before the later
    ''' records.
    ''' </summary>
    Public Sub RequestAllMissingData()
        Dim errorString As String = String.Empty

        Try
            'Request everything

            Dim n As Integer

            For n = 0 To mnPCCount - 1
                LoadDataByIndex(n)
                RequestIntradayDataByIndex(n)
            Next

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Requests one record from a start date given by the caller, creating the record if it does
    ''' not exist. A newly created record gets the default MinRecs of 350.
    ''' </summary>
    Public Sub RequestMissingDataEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date)
        Dim errorString As String = String.Empty

        Try

            If mbBadSymbol Then Exit Sub

            Dim nPCIndex As Integer = PCRecord(nPeriodicity, nCompression, -1)
            With maryPCS(nPCIndex)
                .bDataSavedUpToDate = True
                .dStartDate = dStartDate
                ' IIf evaluates both branches, so MakeTradeDate runs even for intraday and needs
                ' oTradePeriodPC to be set. Intraday ends at DataNow itself; other periodicities
                ' end at DataNow's trade date.
                .dEndDate = IIf(.Periodicity = enuPeriodicity.Intraday, DataNow, .oTradePeriodPC.MakeTradeDate(DataNow))
                ' The requested count is one more than the number of bars NumTradeBarsBetween
                ' returns for the range.
                .lNumRecsRequested = .oTradePeriodPC.NumTradeBarsBetween(.dStartDate, .dEndDate) + 1
                .DataLoadIsPending = True
                .DataOutdated = True
                .dRequested = goGlobals.OT_Now
                If Not mbBadSymbol Then
                    ' The timeout is registered before RequestData, so a request that never gets
                    ' an answer can still be detected.
                    goDataServer.AddTimeOut(Me)
                    If modOTError.goTraceSwitch.TraceInfo Or modOTError.goTraceSwitch.TraceVerbose Then
                        TraceInfo("RequestMissingDataEx: " & msSymbol & " " & .Periodicity & "/" & .Compression & ", " & Format(.dStartDate) & "-" & Format(.dEndDate) & ", Call Stack:" & ControlChars.NewLine & New StackTrace().ToString())
                    End If
                    goDataServer.RequestData(Me, .dStartDate, .dEndDate, .lNumRecsRequested, .Periodicity, .Compression)
                End If
                .bDataRequested = True
            End With

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Unlike RequestIntradayDataByPC, this creates the record if needed and builds its DP before
    ''' requesting. A composite makes its own request and then repeats the call on each enabled
    ''' child.
    ''' </summary>
    Public Sub RequestIntradayDataPCSpecific(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTRTData.RequestIntradayDataPCSpecific

        'This is the IOTRTData implementation
        Dim errorString As String = String.Empty
        Dim nPCIndex As Integer

        Try

            nPCIndex = PCRecord(nPeriodicity, nCompression, -1)

            LoadDataByIndex(nPCIndex)
            RequestIntradayDataByIndex(nPCIndex)

            If mnSymbolType = enuSymbolType.Composite Then
                For Each oRtData As CRTData In mcolRTData.Values
                    oRtData.Enabled = True
                    oRtData.RequestIntradayDataPCSpecific(nPeriodicity, nCompression)
                Next
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the index of the first record matching both periodicity and compression, or -1 when
    ''' none matches, and never creates a record. If an exception is logged, control falls out of
    ''' the Function and it returns 0.
    ''' </summary>
    Public Function GetPCIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim errorString As String = String.Empty
        Try
            For n As Integer = 0 To maryPCS.Length - 1
                With maryPCS(n)
                    If .Periodicity = nPeriodicity AndAlso .Compression = nCompression Then
                        Return n
                    End If
                End With
            Next
            Return -1
        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try
    End Function

    ''' <summary>
    ''' This is a no-op for a periodicity/compression pair that has no record, and it does not build
    ''' a missing DP.
    ''' </summary>
    Public Sub RequestIntradayDataByPC(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
        Dim errorString As String = String.Empty
        Try
            Dim idx As Integer = GetPCIndex(nPeriodicity, nCompression)
            If idx < 0 Then Exit Sub
            RequestIntradayDataByIndex(idx)
        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try
    End Sub

    ''' <summary>
    ''' This method has no Try block, so exceptions reach the caller. The caller's handler logs
    ''' them.
    ''' </summary>
    Private Sub RequestIntradayDataByIndex(ByVal nIndex As Integer)
        'This version is called for one PC only.
        'Right now, if requesting data fails for intraday, either because we have no db, or the nativesource fails to give us all the
        'data, (503 error), let's try to get it from the web as this is the normal mode for MA and PS, who don't have SQL servers.
        'We also want to get Monthly, Weekly, Daily from the web for all, including % of Total Market tickers. Only Intraday from SQL.

        Dim bDoRequest As Boolean
        Dim d1 As Date
        ' d1, lDate and vbDate are set only in the pending branch. They feed the skip trace below
        ' and otherwise log as defaults.
        Dim lDate As Integer = 0
        Dim vbDate As Date
        Dim echo5 As Date

        If mbBadSymbol Then Exit Sub
        With maryPCS(nIndex)
            .bDataSavedUpToDate = True
            ' IIf evaluates both branches, so MakeTradeDate is called here for intraday records
            ' too.
            Dim dNow As Date = IIf(.Periodicity = enuPeriodicity.Intraday, DataNow.AddMinutes(15), .oTradePeriodPC.MakeTradeDate(DataNow)) 'Must allow for time it takes to download data from server.

            Dim idxLast As Integer

            ' An empty or missing DP always triggers a request covering MinRecs bars back from
            ' DataNow.
            If GetNumRec(.DP) <= 0 Then

                echo5 = .oTradePeriodPC.DateBarsAfter(DataNow, -.MinRecs)
                bDoRequest = True

            ElseIf maryPCS(nIndex).DataLoadIsPending Then

                ' A load is pending, so the first stored record is compared with the date MinRecs
                ' bars back.
                echo5 = .oTradePeriodPC.DateBarsAfter(DataNow, -.MinRecs)
                d1 = echo5
                lDate = GetDateOfRec(.DP, .Periodicity, .Compression, 0)
                vbDate = CProcessUtils.ConvertLongToVBDate(lDate)
                ' Example with MinRecs 350: if the first stored record is 500 bars back, history
                ' already covers the window, so the start moves to after the last stored record.
                ' If the first record is only 100 bars back, the request starts 350 bars back to
                ' fill the gap.
                If d1 >= vbDate Then
                    idxLast = GetNumRec(.DP)
                    lDate = GetDateOfRec(.DP, .Periodicity, .Compression, idxLast - 1)
                    echo5 = AdjustStartDate(CProcessUtils.ConvertLongToVBDate(lDate), .dLastSaved, .oTradePeriodPC)
                End If

                ' A computed start later than dNow means the data is already current. In that case
                ' the pending flag is cleared and no request is made.
                bDoRequest = (echo5 <= dNow)
                maryPCS(nIndex).DataLoadIsPending = bDoRequest
            End If

            ' When records exist and no load is pending, bDoRequest stays False, so the data is
            ' not fetched again.
            If bDoRequest Then
                .dStartDate = echo5
                .dEndDate = dNow
                .DataLoadIsPending = True
                .DataOutdated = True
                .dRequested = goGlobals.OT_Now
                If Not mbBadSymbol Then
                    goDataServer.AddTimeOut(Me)
                    ' The count is computed only for symbols that are not bad, so a skipped
                    ' request leaves the previous count in place.
                    .lNumRecsRequested = .oTradePeriodPC.NumTradeBarsBetween(.dStartDate, .dEndDate) + 1
                    If modOTError.goTraceSwitch.TraceInfo Or modOTError.goTraceSwitch.TraceVerbose Then
                        TraceInfo("RequestIntradayDataByIndex: " & msSymbol & " " & .Periodicity & "/" & .Compression & ", " & Format(.dStartDate) & "-" & Format(.dEndDate) & ", Call Stack:" & ControlChars.NewLine & New StackTrace().ToString())
                    End If
                    goDataServer.RequestData(Me, .dStartDate, .dEndDate, .lNumRecsRequested, .Periodicity, .Compression)
                End If
            Else
                ' Logs why nothing was requested. Here d1 is the unadjusted start and echo5 the
                ' adjusted one.
                TraceInfo("{0}:{1} {2}/{3}: Data not requested. Now={4}, StartDate={5}, StartDateAdjusted={6}, FirstSavedDate={7}, LastSaved={8}", msExchange, msSymbol, CInt(.Periodicity), .Compression, dNow, d1, echo5, vbDate, .dLastSaved)
            End If
            ' The record is marked as requested even when the request was skipped, so
            ' RequestMissingData(False) will not retry it unless forced.
            .bDataRequested = True
        End With

    End Sub

    ''' <summary>
    ''' Delegates directly to IOTRTData_LoadData; the wrapper only adds the logging handler.
    ''' </summary>
    Public Sub LoadData(ByVal sPath As String, ByVal nSourceIndex As Short) Implements IOTRTData.LoadData
        Dim errorString As String = String.Empty

        Try

            IOTRTData_LoadData(sPath, nSourceIndex)

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub
    ''' <summary>
    ''' Builds the DP for one record. Records that already hold a DP are left untouched. The EOD or
    ''' RT creation path is chosen from the world profile.
    ''' </summary>
    Private Sub LoadDataByIndex(ByVal nIndex As Integer)

        ' nStep records the last stage reached, so the log names where a failure happened.
        Dim nStep As Integer
        Dim n As Integer

        Try

            n = nIndex

            nStep = 1
            If maryPCS(n).DP <> 0 Then Exit Sub 'we already have the DP.

            nStep = 2
            ' The record must have positive compression and MinRecs, a periodicity other than -1,
            ' and a trade period. Otherwise error -3 is raised, which the handler below logs as
            ' step 2.
            If maryPCS(n).Compression <= 0 Or maryPCS(n).Periodicity = -1 Or maryPCS(n).MinRecs <= 0 Or maryPCS(n).oTradePeriodPC Is Nothing Then
                Err.Raise(-3, "CRTData:LoadDataByIndex", "Invalid Periodicity, Compression, MinRecs or TP.")
                Exit Sub
            End If

            nStep = 3
            ' The progress status line is skipped in playback mode.
            If goGlobals.Mode <> enuMode.Playback Then goProcess.ProcessMajor = TL("%1: Loading data for %2...", msSymbol, CPeriod.GetDescription(maryPCS(n).Periodicity, maryPCS(n).Compression, CPeriod.enuCPeriodDescription.Full))
            nStep = 4
            If goWorld.IsEODProfile Then
                CreateDP_EOD(nIndex)
            Else
                CreateDP_RT(nIndex)
            End If

        Catch ex As System.Exception
            ' Every failure, including the validation error above, is logged with its step and
            ' rethrown as a CException that wraps the original exception.
            Log("LoadDataByIndex Label: " & CStr(nStep))
            Throw New CException(ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies today's daily bar into the symbol, but only in Client profile mode. If no daily DP
    ''' exists, or it has no record for today's trade date, the symbol is left completely untouched,
    ''' without even being initialized.
    ''' </summary>
    Public Sub UpdateSymbolPriceData(ByVal oSymbol As INSSymbol) Implements IOTRTData.UpdateSymbolPriceData
        'OnDemand should always have at least daily prices on disk that are updated from the Web daily
        'We need to use the historical data for a symbol to get the most recent days prices but only when we are not running RT
        'When running RT we should be using the CRTData.
        Dim errorString As String = String.Empty

        Try

            'Used for Client Mode only, when Realtime prices are not available.
            If goWorld.ProfileMode <> enuProfileMode.Client Then Exit Sub

            ' Only the daily record with compression 1 is used.
            Dim idp As AlbeTix.IOTDP = DPObject(enuPeriodicity.Daily, 1) 'Asking for daily in each PC.
            If idp Is Nothing Then
                Exit Sub
            End If
            ' Today is converted to a trade date first, so FindRecordByDate is given a bar date
            ' rather than the raw current time.
            Dim dToday As Date = TP(enuPeriodicity.Daily, 1).MakeTradeDate(goGlobals.OT_Now)
            Dim oRec As Integer = idp.FindRecordByDate(dToday)
            If oRec >= 0 Then

                oSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)

                oSymbol.BeginUpdate()

                oSymbol.SetDouble("OPEN", idp.Open(oRec))
                oSymbol.SetDouble("HIGH", idp.High(oRec))
                oSymbol.SetDouble("LOW", idp.Low(oRec))
                oSymbol.SetDouble("CLOSE", idp.Close(oRec))
                oSymbol.SetDouble("VOLUME", idp.Volume(oRec))

                ' The record just before today's supplies the previous close. When today is the
                ' first record, the previous-close fields are left as they were.
                If oRec > 0 Then
                    'This will be the previous trading day.
                    If oSymbol.FieldExists("RT_PREVCLOSE", enuFieldType.enuFieldTypeDouble) Then
                        oSymbol.SetDouble("RT_PREVCLOSE", idp.Close(oRec - 1))
                    End If
                    If oSymbol.FieldExists("PREVCLOSE", enuFieldType.enuFieldTypeDouble) Then
                        oSymbol.SetDouble("PREVCLOSE", idp.Close(oRec - 1))
                    End If
                End If

                oSymbol.EndUpdate()
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, errorString)
            'Log the CLR error.
            Call AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errorString, False)

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Returns the index of the record for a periodicity/compression pair, appending a new one if
    ''' none exists. A positive nMinRecs overwrites MinRecs on an existing record. Callers that pass
    ''' -1 keep the existing value, or get 350 on a new record.
    ''' </summary>
    Private Function PCRecord(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nMinRecs As Integer) As Integer
        Dim n As Integer
        'Check for existing record
        For n = 0 To mnPCCount - 1
            If nPeriodicity = maryPCS(n).Periodicity And nCompression = maryPCS(n).Compression Then
                PCRecord = n
                If nMinRecs > 0 Then maryPCS(n).MinRecs = nMinRecs
                Exit Function
            End If
        Next n

        'Add new record
        If mnPCCount > UBound(maryPCS) Then ReDim Preserve maryPCS(mnPCCount)
        n = mnPCCount
        mnPCCount += 1

        With maryPCS(n)
            .Periodicity = nPeriodicity
            .Compression = nCompression
            .MinRecs = IIf(nMinRecs > 0, nMinRecs, 350)
            ' New records start as pending and outdated, with an early sentinel last-saved date.
            ' This makes the first request load the full MinRecs window.
            .DataLoadIsPending = True
            .InitialDataLoaded = False
            .dLastSaved = #1/1/1900#
            ' Each record gets its own trade period for its periodicity and compression.
            ' LoadDataByIndex and the request methods rely on it being set.
            .oTradePeriodPC = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nPeriodicity, nCompression, enuNSTimeZone.None, Nothing)
            .DataOutdated = True
        End With

        PCRecord = n
    End Function
End Class
