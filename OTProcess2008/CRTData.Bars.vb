' Keeps one data packet (DP) per periodicity and compression entry in maryPCS, loads end-of-day
' history into it, folds buffered ticks and live quote fields into its bars, and tells every
' registered IOTDataNotify client when bars change. CreateDP_EOD loads or reuses a DP for an entry
' and clears DataLoadIsPending. Only after that does UpdateDPAndNotifyClients act on the entry: it
' merges ticks, optionally patches the last daily or weekly bar through UpdateDailyBar,
' reprocesses the DP, decides whether new, forming or prior-completion bars warrant a notice, and
' empties the tick buffers. Reset sets every entry back to pending. The notify-decision methods
' read timing fields on each entry, and the matching Set...Stats methods write those fields.
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTProcess2008.CProcessUtils
Imports OTVotingEngine2008
Imports OTIndi2008
Imports OTUtility2008

Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify
  
  'adjustment from fix in currency to real rate
  Private Function CheckPriceAdjustment(ByVal fClose As Double) As Single
    Dim oNSSymbol As INSSymbol
    Dim oNSTradePeriod As INSTradePeriodPC
    Dim oProfit As CProfitData
    Dim fRet As Single
    
    ' Currency symbols derive the adjustment from the symbol's typical price against the given
    ' close, which is narrowed from Double to Single. Every other symbol type takes the
    ' PriceModifier of its daily trade period reference, and fClose is ignored.
    If mnSymbolType = enuSymbolType.Currency Then
      oNSSymbol = New CSymbol
      oNSSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType)
      
      oProfit = New CProfitData
      fRet = oProfit.CalculatePriceAdjustment(oNSSymbol.TypicalPrice, CSng(fClose))
      ' The temporary symbol object is created only for this calculation, so it is disposed here.
      ' The CProfitData instance is not disposed.
      oNSSymbol.Dispose()
    Else
      ' The reference is always daily with compression 1 and open-institution time, whatever
      ' periodicities the entries use.
      oNSTradePeriod = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, enuPeriodicity.Day, 1, enuNSTimeZone.OpenInstTime, Nothing)
      fRet = oNSTradePeriod.PriceModifier
    End If

    Return fRet
  End Function
  
  ''' <summary>
  ''' Runs ValidateDP once per entry from 0 to mnPCCount - 1, passing 0 and the current data time.
  ''' If one entry throws, the entries after it are skipped.
  ''' </summary>
  Public Sub CreateEmptyDPs()
    Dim sNativeErrorStack As String = String.Empty
    
    'do this for each node found, and for each data packet found, implementing the correct calc routine
    Try
      For ii As Integer = 0 To mnPCCount - 1
        ValidateDP(ii, 0, DataNow())
      Next
    Catch exExcept As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      ' LogError runs only when FilterNativeException returns True, and that call also fills
      ' sNativeErrorStack. When the filter returns False, the exception propagates to the caller
      ' unlogged.
      Call LogError(exExcept, Err.Number, Err.Description, exExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Appends bars to the entry's DP, reprocesses the whole packet, and returns the last-date value
  ''' that AddBarsToDP reported, capped at the packet's record count after processing.
  ''' </summary>
  Private Function UpdateDPWithBars(ByVal nIndex As Integer, _
                                  ByVal nNumRecs As Integer, _
                                  ByVal nStartRec As Integer, _
                                  ByRef adDateTime() As Date, _
                                  ByRef afOpen() As Single, _
                                  ByRef afHigh() As Single, _
                                  ByRef afLow() As Single, _
                                  ByRef afClose() As Single, _
                                  ByRef afVolume() As Single, _
                                  ByRef afOpenInt() As Single) As Integer

    Dim nNewRecs As Integer
    Dim lLastDateTime As Integer
    Dim nNumAfterUpdate As Integer
    
    With maryPCS(nIndex)
      'PCS is updated further by alert process
      .dRequested = goGlobals.OT_Now
        
      ' Periodicity Invalid, compression -1 and a False flag are passed here. ConvertArraysToDP
      ' instead passes the real periodicity and compression with True.
      nNewRecs = AddBarsToDP(.DP, enuPeriodicity.Invalid, -1, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRecs, False, lLastDateTime)
      'NOTE: when sending 5 minute data, 15 minutes are NOT added - MUST MAKE DAILY ONLY
      ProcessDataPtrsVB(.DP, _
                        mnSymbolType, _
                        ConvertVBDateToInteger(DataNow().AddMinutes(15)), _
                        0, _
                        0, _
                        0, _
                        Int_Neg_One, _
                        gnPeriodsATR, _
                        Not goGlobals.BypassDataFilter)
      ' Processing can leave fewer records than were appended, so the returned value is capped at
      ' the new count. For example, a reported 120 with 100 records left returns 100.
      nNumAfterUpdate = GetNumRec(.DP)
      If lLastDateTime > nNumAfterUpdate Then
        lLastDateTime = nNumAfterUpdate
      End If
    End With
    
    UpdateDPWithBars = lLastDateTime
  End Function
  
  ''' <summary>
  ''' Exits without saving in optimization profile mode, when the default real-time service is
  ''' disconnected, or for news-headline symbols. It saves only when a load/save object exists.
  ''' </summary>
  Private Sub SaveDP(ByVal lDP As Integer, _
                     ByVal nPeriodicity As enuPeriodicity, _
                     ByVal nCompression As Short, _
                     ByVal nNumBars As Integer)
                     
    Dim nNumRec As Integer
    Dim adDateTime() As Date
    Dim afOpen() As Single
    Dim afHigh() As Single
    Dim afLow() As Single
    Dim afClose() As Single
    Dim afVolume() As Single
    Dim afOpenInt() As Single

    Dim nNumBarsSave As Integer

    If goWorld.ProfileMode = enuProfileMode.Optimization Then Exit Sub
    If goDataServer.RTConnected(enuService.RTS_DEFAULT_SERVICE) = False Then Exit Sub
    
    If mnSymbolType = enuSymbolType.NewsHeadline Then Exit Sub
    
    ' The requested bar count is raised to at least MaxBarsSaved and is never lowered. With
    ' MaxBarsSaved 1000, a request of 500 becomes 1000 and a request of 2000 stays 2000.
    nNumBarsSave = nNumBars
    If nNumBarsSave < goDataServer.MaxBarsSaved Then
      nNumBarsSave = goDataServer.MaxBarsSaved
    End If
    
    If goDataServer.goRTLoadSave Is Nothing = False Then
  
      ' Every record in the DP is copied out. nNumBarsSave is passed separately as the save limit,
      ' not as the length of these arrays.
      nNumRec = Me.ConvertDPToArrays(lDP, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
    
      Call goDataServer.goRTLoadSave.SaveData( _
            msSymbol, _
            msCountry, _
            msExchange, _
            mnSymbolType, _
            msSymbol, _
            "", _
            goWorld.ProfileMode, _
            nPeriodicity, _
            nCompression, _
            False, _
            nNumRec, _
            adDateTime, _
            afOpen, _
            afHigh, _
            afLow, _
            afClose, _
            afVolume, _
            afOpenInt, _
            nNumBarsSave)
    
    End If
  End Sub
  
  ''' <summary>
  ''' Minute entries are skipped. The first call for this object loads history through LoadOTData
  ''' and chains the packet into mlDP. Later calls take their packet from that chain with
  ''' GetPeriodDP. Either way the entry is then marked loaded, and its outdated flag is derived from
  ''' the symbol's "Updated" date.
  ''' </summary>
  Private Sub CreateDP_EOD(ByVal nIndex As Integer)
    'NOTE: this data is NOT restricted the the trade days, and will create any day
    
    Dim adDateTime() As Date
    Dim dLastTickDateSaved As Date
    Dim dLastTickDateLoaded As Date
    Dim dCurrDataDate As Date
    Dim fOpen As Single
    Dim fHigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim nCurrDataPeriodicity As enuPeriodicity
    Dim nCurrDataCompression As Short
    Dim lDate As Integer
    Dim fVolume As Single
    
    Dim afLow() As Single
    Dim afHigh() As Single
    Dim afClose() As Single
    Dim afOpen() As Single
    Dim adParam() As Date
    Dim afVolume() As Single
    Dim nNumRecs As Integer
    Dim ii As Integer
    
    Dim dCurrTradeDate As Date
    Dim lNewDataDP As Integer
    Dim nNumRec As Integer
    Dim dCurrDate As Date
    Dim dNewDataDate As Date
    Dim nNotifyPriority As enuNotifyPriority
    Dim oNotify As IOTDataNotify
    
    Dim fMin As Single
    Dim fMax As Single
    Dim fPaidUpCapital As Single
    Dim fOpenInt As Single
    Dim fOpenInt1 As Single
    Dim fOpenInt2 As Single
    
    With maryPCS(nIndex)
      If .Periodicity = enuPeriodicity.Minute Then
  
        Exit Sub
        
      End If
      
      With goDataSymbolObject
        ' goDataSymbolObject is a shared global, so it is reset and re-pointed at this symbol
        ' before any field is read or written.
        .Reset()
        .SymType = mnSymbolType ' CBUGID:1079 -- if not set properly then exchange date will be wrong in DB
        .Symbol = msSymbol
      End With
  
      If mbCallLoadOTData = False Then
      
        ' Outside optimize mode, on-demand operation sets the global symbol only when the symbol
        ' object has no path yet.
        If goGlobals.Mode <> enuMode.Optimize Then
          If goGlobals.OnDemand = True Then
            If Len(goDataSymbolObject.PathName()) = 0 Then
              
              'calls to open, populate etc
              goDataServer.SetGlobalSymbol(msSymbol, mnSymbolType)
              
            End If
          End If
        End If
        
        ' The load date is the trade date that the entry's trade period assigns to the current
        ' data time.
        dCurrDataDate = .oTradePeriodPC.MakeTradeDate(DataNow())
    
        'this is the method which loads from database, serialized file storage, or remote servers (which always return serialized data)
        lNewDataDP = goOTProcessCallback.LoadOTData(goDataSymbolObject, dCurrDataDate, -1, .Periodicity, .Compression)
        
        ' The flag is set right after the first load even if it returned handle 0. All later
        ' entries then go through GetPeriodDP on the chain instead of loading again.
        mlDP = AddDPToChain(lNewDataDP, mlDP)
        mbCallLoadOTData = True
        
        .DP = lNewDataDP
        Dim oNewDP As IOTDP = Nothing
        ' A DP object with profit data is built only for a nonzero handle. oNewDP is local to this
        ' block.
        If lNewDataDP <> 0 Then CreateDPWithProfitData(lNewDataDP, True, oNewDP, msCountry, msExchange, mnSymbolType, 0, New CDPMgr, Nothing, Nothing)
        nNumRec = GetNumRec(lNewDataDP)
        If nNumRec > 0 Then
          ' The last record decides whether the symbol's "Updated" date moves forward.
          GetDPData(lNewDataDP, nNumRec - 1, lDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)
          dNewDataDate = ConvertLongToVBDate(lDate)
          '- in this case, we presume the most recent data period is newer
          dCurrDate = goDataSymbolObject.GetFieldDate("Updated")
          If dNewDataDate > dCurrDate Then
            ' If the newest bar is later than "Updated", "Updated" takes that bar's date.
            Call goDataSymbolObject.SetField("Updated", dNewDataDate)
          ElseIf dNewDataDate = dCurrDate Then
            'IMPORTANT: this only works with weekly and monthly data !!!
            If fOpen <> goDataSymbolObject.GetFieldSingle("Open") _
                Or fHigh <> goDataSymbolObject.GetFieldSingle("High") _
                Or fLow <> goDataSymbolObject.GetFieldSingle("Low") _
                Or fClose <> goDataSymbolObject.GetFieldSingle("Close") _
                Or fVolume <> goDataSymbolObject.GetFieldSingle("Volume") Then
              ' With equal dates, any difference in open, high, low, close or volume against the
              ' stored fields stamps "Updated" with the current time.
              Call goDataSymbolObject.SetField("Updated", goGlobals.OT_Now)
            End If
          End If
        End If
      Else
          ' Reuse path: the entry takes the packet in the chain that matches its periodicity and
          ' compression.
          .DP = GetPeriodDP(mlDP, .Periodicity, .Compression)
      End If
        
      ' Clearing pending here is what lets UpdateDPAndNotifyClients start processing ticks for
      ' this entry.
      .DataLoadIsPending = False
      .InitialDataLoaded = True
      
      dLastTickDateLoaded = GetPreviousCloseDate(goGlobals.OT_Now(), .oTradePeriodPC)
        
      ' The entry is outdated when no valid previous close exists, when "Updated" is earlier than
      ' that close, or when the DP is empty.
      .DataOutdated = dLastTickDateLoaded = Date0 Or _
                      goDataSymbolObject.GetFieldDate("Updated") < dLastTickDateLoaded Or _
                      GetNumRec(.DP) = 0
    End With
  
    ' Every non-Nothing client receives EODReload for this entry after each non-minute call,
    ' whether or not data changed.
    For Each oNotify In mcolNotify
      If Not (oNotify Is Nothing) Then
        oNotify.NotifyChange(Me, enuDataChangedType.EODReload, maryPCS(nIndex).Periodicity, maryPCS(nIndex).Compression)
        
      End If
  
    Next
  End Sub

  ''' <summary>
  ''' Returns the most recent trade-period close at or before dStartDate, or Date0 when dStartDate
  ''' or any derived date falls before 1970.
  ''' </summary>
  Private Function GetPreviousCloseDate(dStartDate As Date, oTradePeriodPC As INSTradePeriodPC) As Date
    Dim dPrevClose As Date
    Dim dCurrOpen As Date
    Dim dTemp As Date
    
    If dStartDate < #1/1/1970# Then
      Return Date0
    End If
    
    dCurrOpen = oTradePeriodPC.MakeOpenDate(dStartDate)
    If dCurrOpen < #1/1/1970# Then
      Return Date0
    End If
  
    ' First candidate: the close of the period whose open MakeOpenDate derives from dStartDate.
    dPrevClose = oTradePeriodPC.MakeCloseDate(dCurrOpen)
      
    If dPrevClose < #1/1/1970# Then
      Return Date0
    End If
    ' A close later than dStartDate means that period has not ended yet, so the close of the
    ' previous trade date is used. For example, a 16:00 close with a start of 11:00 falls back to
    ' the prior day's close.
    If dPrevClose > dStartDate Then
      dTemp = oTradePeriodPC.MakeCloseDate(oTradePeriodPC.PrevTradeDate(dCurrOpen))
      If dTemp < #1/1/1970# Then
        Return Date0
      End If
      dPrevClose = dTemp
    End If
    Return dPrevClose
  End Function
  
  ''' <summary>
  ''' Per entry: merge buffered ticks when bLastTick, patch the last daily or weekly bar when
  ''' bUpdateDaily, reprocess from the first changed bar, notify clients, then empty the tick
  ''' buffer.
  ''' </summary>
  Private Sub UpdateDPAndNotifyClients(ByVal bLastTick As Boolean, ByVal bUpdateDaily As Boolean)
    Dim bSaveDP As Boolean
    Dim bNotifyFormingBars As Boolean
    Dim bNotifyPriorBarCompletion As Boolean
    Dim nNumRecBefore As Integer
    Dim nNumRecAfter As Integer
    Dim nNumBarsUpdated As Short
    Dim lPrevTicks As Integer
    Dim lDateTime As Integer
    Dim nStartRec As Integer
    
    For ii As Integer = 0 To mnPCCount - 1
      With maryPCS(ii)
      
        ' An entry is skipped when it has no DP, when it is still pending a load, or when it has
        ' no ticks and no daily update was asked for.
        If (.DP = 0 Or ((.nTicks <= Int_Zero And bUpdateDaily = False)) Or .DataLoadIsPending = True) Then
          'do nothing, no ticks saved for this pcs
        Else
          bNotifyFormingBars = False
          bNotifyPriorBarCompletion = False
          nNumRecBefore = GetNumRec(.DP)
          If bLastTick = True And .nTicks > Int_Zero Then
            bSaveDP = UpdateMinuteDP(.DP, .alTimes, .afPrices, .afVolume, CShort(.nTicks), nNumBarsUpdated)
          Else
            ' -1 means "no ticks merged". Later steps read it as "nothing new", so it must not be
            ' confused with 0.
            nNumBarsUpdated = -Int_One
          End If
          If bUpdateDaily = True Then
            If (.Periodicity = enuPeriodicity.Day Or .Periodicity = enuPeriodicity.Week) Then
              If UpdateDailyBar(ii) = True Then
                ' A successful daily patch raises -1 to 0, so the patched last bar still counts as
                ' updated without claiming a new bar.
                If nNumBarsUpdated < Int_Zero Then
                  nNumBarsUpdated = Int_Zero
                End If
              End If
            End If
          End If
          lDateTime = ConvertVBDateToInteger(DataNow().AddMinutes(15))
          ' Reprocessing starts one bar before the updated ones, clamped at 0. With 200 records
          ' and 2 bars updated it starts at 197. With -1 it gives 200.
          nStartRec = GetNumRec(.DP) - nNumBarsUpdated - Int_One
          nStartRec = IIf(nStartRec < 0, 0, nStartRec)
          Call ProcessDataPtrsVB(.DP, _
            mnSymbolType, _
            lDateTime, _
            0, _
            0, _
            CShort(nStartRec), _
            nNumBarsUpdated > 0, _
            gnPeriodsATR, _
            Not goGlobals.BypassDataFilter)
          ' True only when no ticks were merged and no daily patch was made.
          .bDataSavedUpToDate = (nNumBarsUpdated < Int_Zero)
          If bLastTick = True And .nTicks > Int_Zero Then
            .dLastTick = ConvertLongToVBDate(.alTimes(.nTicks - Int_One))
            ' dNextBar is the next trade date after the last tick. MustNotifyPriorBarCompletion
            ' compares it with dLastTick.
            .dNextBar = .oTradePeriodPC.NextTradeDate(.dLastTick)
            ' Forming and prior-completion notices are considered only when ticks changed the
            ' current bar without completing one (a count of exactly 0).
            If nNumBarsUpdated = Int_Zero Then
              bNotifyFormingBars = MustNotifyFormingBars(ii, .Periodicity, .Compression)
              bNotifyPriorBarCompletion = MustNotifyPriorBarCompletion(ii, .Periodicity, .Compression)
            End If
          End If
          ' And binds tighter than Or. Clients are notified when bars were added and the record
          ' count changed, or when a forming or prior-completion notice is due. The count passed
          ' can therefore be 0.
          If nNumBarsUpdated > Int_Zero And nNumRecBefore <> GetNumRec(.DP) Or bNotifyFormingBars = True Or bNotifyPriorBarCompletion = True Then
            Call SetDataStatus()
            Call NotifyBarsByIndex(ii, nNumBarsUpdated)
            ' Recording the notified tick and time restarts the throttling in
            ' MustNotifyFormingBars.
            .dLastTickNotified = .dLastTick
            .fLastUpdated = Timer
            If bNotifyPriorBarCompletion = True Then
              Call SetPriorBarCompletionStats(ii, .Periodicity, .Compression)
            End If
          End If
          If bLastTick = True And .nTicks > Int_Zero Then
            If nNumBarsUpdated >= Int_Zero Then  'last tick was processed for this pcs
              ' A buffer grown to 1000 or more that received fewer than 10 ticks shrinks to
              ' indices 0 to 25. ReDim discards the contents, which is harmless because nTicks is
              ' reset below.
              If .nTicks < 10 And .nMaxTicks >= 1000 Then
                .nMaxTicks = 25
                ReDim .alTimes(.nMaxTicks)
                ReDim .afPrices(.nMaxTicks)
                ReDim .afVolume(.nMaxTicks)
              End If
            End If
            ' The buffer is emptied after every last-tick pass, even when the merge reported -1.
            .nTicks = Int_Zero
          End If
        End If
      End With
    Next

  End Sub  'UpdateDPAndNotifyClients()
  
  ''' <summary>
  ''' Returns True when forming bars may be sent again. Every guard and every filtered exception
  ''' leaves the default False.
  ''' </summary>
  Public Function MustNotifyFormingBars(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    Dim sNativeErrorStack As String = String.Empty
    Dim nNumRec As Integer
    Dim fNextSendForming As Single

    Try
      If goProfile Is Nothing OrElse goProfile.AnalyzeFormingBars = False Then
        Exit Function
      End If
      If nIndex < 0 Then
        ' A negative index means the entry is looked up by periodicity and compression.
        nIndex = PCRecord(nPeriodicity, nCompression, 0)
      End If
      If maryPCS(nIndex).DP = Int_Zero Or maryPCS(nIndex).DataLoadIsPending = True Then
        Exit Function
      End If
      nNumRec = GetNumRec(maryPCS(nIndex).DP)
      If nNumRec = Int_Zero Then
        Exit Function
      End If
      ' A notice needs a tick newer than the last one notified. Before the first recorded notice
      ' (Date0), none is sent.
      If maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick Then
        Exit Function
      End If
      If maryPCS(nIndex).dLastTickNotified = Date0 Then
        Exit Function
      End If
      ' The throttle interval uses the entry's own periodicity: a third of the bar length in
      ' seconds for minute bars, otherwise 1800 seconds. A 5-minute entry waits 100 seconds.
      fNextSendForming = IIf(maryPCS(nIndex).Periodicity = enuPeriodicity.Minute, maryPCS(nIndex).Compression * 60 / 3, 1800)
      MustNotifyFormingBars = Timer - maryPCS(nIndex).fLastUpdated >= fNextSendForming
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Function
  
  ''' <summary>
  ''' Marks the current tick and time as notified. MustNotifyFormingBars then stays False until a
  ''' newer tick arrives and the interval has passed again.
  ''' </summary>
  Public Sub SetFormingBarsStats(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Dim sNativeErrorStack As String = String.Empty
    Try
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression, 0)
      End If
      maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick
      maryPCS(nIndex).fLastUpdated = Timer
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Sub
  
  ''' <summary>
  ''' Returns True when the last tick is close enough to the next bar's start that the prior bar can
  ''' be treated as complete. It is sent once for each distinct dNextBar.
  ''' </summary>
  Public Function MustNotifyPriorBarCompletion(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.MustNotifyPriorBarCompletion
    Dim sNativeErrorStack As String = String.Empty
    Dim nNumRec As Integer

    Try
      If goProfile Is Nothing OrElse goProfile.AnalyzePriorBarCompletion = False Then
        Exit Function
      End If
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression, 0)
      End If
      If maryPCS(nIndex).DP = Int_Zero Or maryPCS(nIndex).DataLoadIsPending = True Then
        Exit Function
      End If
      nNumRec = GetNumRec(maryPCS(nIndex).DP)
      If nNumRec = Int_Zero Then
        Exit Function
      End If
      If maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick Then
        Exit Function
      End If
      If maryPCS(nIndex).dLastTickNotified = Date0 Then
        Exit Function
      End If
      ' A next-bar time that was already notified is not announced again.
      If maryPCS(nIndex).dNextBar = maryPCS(nIndex).dNextBarNotified Then
        Exit Function
      End If
      ' Day() compares only the day of month. When the next bar falls on another day, completion
      ' is reported at once.
      If Day(maryPCS(nIndex).dLastTick) <> Day(maryPCS(nIndex).dNextBar) Then
        MustNotifyPriorBarCompletion = True
        Exit Function
      End If
      ' For example, a last tick at 15:58:30 and a next bar at 16:00:00 are 90 seconds apart, so
      ' this returns True when SecondsPriorBarCompletion is 120.
      MustNotifyPriorBarCompletion = DateDiff("s", maryPCS(nIndex).dLastTick, maryPCS(nIndex).dNextBar) <= goProfile.SecondsPriorBarCompletion
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Function
  
  ''' <summary>
  ''' Besides the tick and time stamps, this stores dNextBarNotified, which blocks a repeat
  ''' completion notice for the same upcoming bar.
  ''' </summary>
  Public Sub SetPriorBarCompletionStats(ByVal nIndex As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTRTData.SetPriorBarCompletionStats
    Dim sNativeErrorStack As String = String.Empty
    Try
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression, 0)
      End If
      maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick
      maryPCS(nIndex).fLastUpdated = Timer
      maryPCS(nIndex).dNextBarNotified = maryPCS(nIndex).dNextBar
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Sub
  
  ''' <summary>
  ''' Sends the entry's periodicity, compression and bar count to every non-Nothing client in
  ''' mcolNotify.
  ''' </summary>
  Private Sub NotifyBarsByIndex(ByVal nIndex As Integer, ByVal nNumBars As Integer)
    Dim oNotify As IOTDataNotify

    Dim ii As Integer = nIndex
    For Each oNotify In mcolNotify
      If Not (oNotify Is Nothing) Then
        oNotify.NotifyBars(Me, CType(maryPCS(ii).Periodicity, enuPeriodicity), CShort(maryPCS(ii).Compression), nNumBars)
      End If
    Next
        
  End Sub

  ''' <summary>
  ''' Copies every DP record into fresh arrays sized to the record count and converts each integer
  ''' date to a Date. Zero records give empty arrays. It returns the count.
  ''' </summary>
  Private Function ConvertDPToArrays(ByVal lDP As Integer, _
                                     ByRef adDate As Date(), _
                                     ByRef afOpen As Single(), _
                                     ByRef afHigh As Single(), _
                                     ByRef afLow As Single(), _
                                     ByRef afClose As Single(), _
                                     ByRef afVolume As Single(), _
                                     ByRef afOpenInt As Single() _
                                     ) As Integer
    Dim nNumRec As Integer
    Dim ii As Integer
    Dim lDate As Integer
    
    nNumRec = GetNumRec(lDP)
    ReDim adDate(nNumRec - 1)
    ReDim afOpen(nNumRec - 1)
    ReDim afHigh(nNumRec - 1)
    ReDim afLow(nNumRec - 1)
    ReDim afClose(nNumRec - 1)
    ReDim afVolume(nNumRec - 1)
    ReDim afOpenInt(nNumRec - 1)
    For ii = 0 To nNumRec - 1
      GetDPData(lDP, ii, lDate, afOpen(ii), afHigh(ii), afLow(ii), afClose(ii), afVolume(ii), afOpenInt(ii))
      adDate(ii) = ConvertLongToVBDate(lDate)
    Next
  
    ConvertDPToArrays = nNumRec
  End Function

  ''' <summary>
  ''' Appends the arrays to lDP with the real periodicity and compression. It returns the last-date
  ''' value from AddBarsToDP, not the number of records added.
  ''' </summary>
  Private Function ConvertArraysToDP(ByVal nNumRec As Integer, _
                                     ByVal lDP As Integer, _
                                     ByVal nDataPeriodicity As enuPeriodicity, _
                                     ByVal nDataCompression As Short, _
                                     ByRef adDate() As Date, _
                                     ByRef afOpen() As Single, _
                                     ByRef afHigh() As Single, _
                                     ByRef afLow() As Single, _
                                     ByRef afClose() As Single, _
                                     ByRef afVolume() As Single, _
                                     ByRef afOpenInt() As Single) As Integer

    Dim nNumRecAdd As Integer
    Dim bNotifyClients As Boolean
    Dim lLastDateTime As Integer
    
    nNumRecAdd = AddBarsToDP(lDP, nDataPeriodicity, nDataCompression, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRec, True, lLastDateTime)
    ConvertArraysToDP = lLastDateTime
  End Function
  
  'Different manager for 6 different kind of DP
  'The DP attach to the managers should only be reload by the corresonding PCS
  '1. Symbol DP in the portfolio
  '2. Forex DP
  'Create the DP mostly by OT; add profit's extra information related to DP
  'NOTE: ALL data packets with tick size created here will use the NEAREST manager regardless
  'of which scanner i.e. cascades
  Private Sub CreateDPWithProfitData(ByVal lDP As Integer, _
                                     ByVal bSetTrendlines As Boolean, _
                                     ByRef oDP As IOTDP, _
                                     ByVal sCountry As String, _
                                     ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType, _
                                     ByVal dTickSize As Double, _
                                     ByVal oDPMgr As IOTDPMgr, _
                                     ByVal oCOTCmdtyData As IOTCOTCommodityData, _
                                     ByVal oSeasonalityData As IOTSeasonalityData)
  
    ' CreateDPObject builds oDP from the handle. The manager then supplies the symbol object,
    ' profit data is attached to oDP, and the symbol object is disposed.
    Dim oProfit As CProfitData
    Dim oNSSymbol As INSSymbol
    
    CreateDPObject(lDP, True, oDP, sCountry, sExchange, nSymbolType, dTickSize, oDPMgr, oCOTCmdtyData, oSeasonalityData)
    oNSSymbol = oDPMgr.GetSymbolObject(oDP)
    
    oProfit = New CProfitData
    oProfit.SetProfitData(oNSSymbol, oDP)
    oDP.ProfitData = oProfit
    
    oNSSymbol.Dispose()

  End Sub
  
  Private Sub CreateDPWithProfitDataNET(ByVal bSetTrendlines As Boolean, _
                                        ByRef oDP As IOTDP, _
                                        ByVal sCountry As String, _
                                        ByVal sSymbol As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, _
                                        ByVal nPeriod As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal dTickSize As Double, _
                                        ByVal oTP As INSTradePeriodPC, _
                                        ByVal oDPMgr As IOTDPMgr, _
                                        ByVal oCOTCmdtyData As IOTCOTCommodityData, _
                                        ByVal oSeasonalityData As IOTSeasonalityData)

    ' Builds a new CDP directly from symbol and period details instead of from a handle. It
    ' attaches trend lines, then profit data.
    Dim dTicks As Double
    Dim oProfit As CProfitData
    Dim oNSSymbol As INSSymbol
    
    oDP = New OTVotingEngine2008.CDP
    oDP.Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, nPeriod, nCompression, oTP, oDPMgr, oCOTCmdtyData, oSeasonalityData)
    'Symbol-Action-Dependent:RT:00 Instrument Data (aka OTDF Calculations) --- Actions: Create Empty DP
    'Symbol-Type/Action-Dependent:RT:02 Intermarket Technical Analysis --- Actions: Create Empty DP
    AttachTrendLineToDP(oDP)
    
    'Symbol-Action-Dependent:RT:22 Profitability System Data --- Actions: Create Empty DP
    oNSSymbol = oDPMgr.GetSymbolObject(oDP)
  
    oProfit = New CProfitData
    oProfit.SetProfitData(oNSSymbol, oDP)
    oDP.ProfitData = oProfit
  
    oNSSymbol.Dispose()

  End Sub

  ''' <summary>
  ''' Adds one trend-line calculation for each term from short to long, then runs all of the DP's
  ''' calculations from record 0. A Nothing DP is ignored.
  ''' </summary>
  Public Sub AttachTrendLineToDP(oDP As CDP)
    Dim sNativeErrorStack As String = String.Empty
    Dim nn As Short
    
    Try
      If oDP Is Nothing Then
        Exit Sub
      End If
  
      For nn = enuTerm.nSHORTTERM To enuTerm.nLONGTERM
        Dim oCalcsTL As CCalc_DPTrendLines
        oCalcsTL = New CCalc_DPTrendLines
        oCalcsTL.Term = CType(nn, enuTerm)
      
        oDP.AddCalculation(oCalcsTL)
      Next
      oDP.UpdateCalculations(0)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  
  End Sub
  
  ''' <summary>
  ''' Puts every entry back to pending, outdated and unrequested with an empty tick count.
  ''' UpdateDPAndNotifyClients skips such entries until CreateDP_EOD loads them again. DP handles
  ''' are not touched.
  ''' </summary>
  Public Sub Reset()
    Dim sNativeErrorStack As String = String.Empty
    Dim oPCS As CProcessControlsPC
    Try
      For ii As Integer = 0 To mnPCCount - 1
        With maryPCS(ii)
          .DataLoadIsPending = True
          .DataOutdated = True
          .bDataRequested = False
          .nTicks = Int_Zero
        End With
      Next
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorStack)
      Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorStack, False)
    End Try
  End Sub
  
  ''' <summary>
  ''' Searches an ascending date array for an element less than one second from dSearchVal. With no
  ''' match, bDefaultLow picks the neighbor below and otherwise the one above. At least one value is
  ''' required, because adVals(0) is read first.
  ''' </summary>
  Private Function BinarySearchDate(ByRef adVals() As Date, ByVal lNumVals As Integer, ByVal dSearchVal As Date, ByVal bDefaultLow As Boolean) As Integer
    Dim lLowVal As Integer, lHighVal As Integer, _
        lHalfVal As Integer, dDelta As TimeSpan
    
    'value must be within 1 second of the search value
    dDelta = New TimeSpan(0, 0, 1)
  
    ' Set the lower value to point to the first item in the array
    ' and the high value to the last item in the array.
    lLowVal = 0
    lHighVal = lNumVals - 1
   
    ' Take care of two special cases at the start -
    ' If the target is less than the first value in
    ' the array (remember, it's an ordered array),
    ' then it is not in the array. Similarly, if it
    ' is larger than the last value in the array, then
    ' it cannot be in the array. The first condition
    ' guards against negative subscripts.
    If dSearchVal <= adVals(0) Then
      ' Targets at or beyond either end clamp to index 0 or the last index.
      BinarySearchDate = 0
    ElseIf dSearchVal >= adVals(lHighVal) Then
      BinarySearchDate = lHighVal
    Else
      ' The search has not failed immediately, so perform
      ' a complete binary search.
       ' Only continue while the target is not found
       ' or the low and high indicies have not crossed
       ' each other.
       Do While lLowVal <= lHighVal
        ' Compute the mid point of the indicies.
        lHalfVal = (lLowVal + lHighVal) \ 2
      
        ' If within one second of target value, we are done.
        If (dSearchVal - adVals(lHalfVal) < dDelta AndAlso adVals(lHalfVal) - dSearchVal < dDelta) Then
          BinarySearchDate = lHalfVal
          GoTo FoundDate
        End If
        
        ' Adjust the high and low value depending on whether
        ' the item to look at is greater than or less than the
        ' target value
        If adVals(lHalfVal) > dSearchVal Then
          lHighVal = lHalfVal - 1
        Else
          lLowVal = lHalfVal + 1
        End If
       Loop
      
      ' At this point, high and low have crossed, meaning the
      ' item is not in the table. Also, the high or low points
      ' just below the item that should be in the table.
      If lHighVal >= lNumVals Then
        BinarySearchDate = lNumVals - 1
      ElseIf lHighVal < 0 Then
        BinarySearchDate = 0
      ElseIf bDefaultLow Then
        ' For the values 10:00, 10:05 and 10:10, a search for 10:07 ends with a high index of 1.
        ' bDefaultLow returns 1 (10:05); otherwise the result is 2 (10:10).
        BinarySearchDate = lHighVal
      Else
        BinarySearchDate = IIf(lHighVal + 1 < lNumVals, lHighVal + 1, lHighVal)
      End If
    End If
' The match path jumps here with the result already assigned.
FoundDate:
  End Function
  
  'Make sure the maryPCS(nIndex) is valid and has valid DP
  Private Function UpdateDailyBar(ByVal nIndex As Integer) As Boolean
    ' Overwrites the DP's last bar with the live quote fields when that bar's date is the trade
    ' date of the last trade time. It returns True only when a write happened.
    Dim lDate As Integer
    Dim fOpen As Single
    Dim fHigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim fVolume As Single
    Dim fOpenInt As Single
    Dim nNumRecs As Integer
    Dim dLastTickDay As Date
    Dim dDataDate As Date
    Dim dLastNodeNotified As Date
    Dim lNodePtr As Integer
    Dim nNumBarsUpdated As Integer
    
    
    If maryPCS(nIndex).DP = Int_Zero Then
      Exit Function
    End If
    ' A missing trade time or any zero open, high, low or last price blocks the patch. Stocks also
    ' require nonzero volume.
    If mdFieldTradeTime = Date0 Or _
       mfFieldOpen = Float_Zero Or _
       mfFieldHigh = Float_Zero Or _
       mfFieldLow = Float_Zero Or _
       mfFieldLast = Float_Zero Then
      Exit Function
    End If
    If mnSymbolType = enuSymbolType.Stock Then
      If mfFieldVolume = Float_Zero Then
        Exit Function
      End If
    End If

    nNumRecs = GetNumRec(maryPCS(nIndex).DP)
    If nNumRecs <= Int_Zero Then
      Exit Function
    End If
    GetDPData(maryPCS(nIndex).DP, nNumRecs - Int_One, lDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)
    dDataDate = ConvertLongToVBDate(lDate)
    dLastTickDay = maryPCS(nIndex).oTradePeriodPC.MakeTradeDate(mdFieldTradeTime)
    ' A last bar dated differently from the field trade date is left unchanged, so no new bar is
    ' ever created here.
    If dLastTickDay <> dDataDate Then
      'don't look at minute dp to update daily
      Exit Function
    End If
    With maryPCS(nIndex)
      ' For non-daily bars, an unchanged high and low means nothing to extend. Daily bars stop
      ' only if open, volume and close also match.
      If fHigh = CSng(mfFieldHigh) And fLow = CSng(mfFieldLow) Then
        If .Periodicity <> enuPeriodicity.Day Then
          Exit Function
        End If
        If fOpen = CSng(mfFieldOpen) Then
          If fVolume = mfFieldVolume And fClose = CSng(mfFieldLast) Then
            Exit Function
          End If
        End If
      End If
      ' Daily bars take all the field values. Other periodicities only widen the range: a high of
      ' 50 and low of 45 with field values 52 and 46 become 52 and 45, and open, close and volume
      ' stay.
      If .Periodicity = enuPeriodicity.Day Then
        fOpen = mfFieldOpen
        fHigh = mfFieldHigh
        fLow = mfFieldLow
        fVolume = mfFieldVolume
        fClose = mfFieldLast
      Else
        If mfFieldHigh > fHigh Then
          fHigh = mfFieldHigh
        End If
        If mfFieldLow < fLow Then
          fLow = mfFieldLow
        End If
      End If
      ' The record is rewritten at its existing index with its original date.
      SetDPData(.DP, nNumRecs - Int_One, lDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)
      UpdateDailyBar = True
    End With

  End Function
  
End Class
