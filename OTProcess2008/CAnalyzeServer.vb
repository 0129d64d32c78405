' Keeps one shared CAnalyze object for each combination of symbol, country, exchange and symbol
' type in the keyed cache mcolAnalysis, hands these objects out with reference counting, and
' relays vote results to subscribed INSAnalyzeNotify clients. GetReference creates or reuses a
' cached analysis and adds a client reference. FreeReference drops that reference, and once none
' remain it removes the analysis from the cache and disposes it. The batch methods walk every
' cached analysis and forward one call to each. GetDateField reads dates from either the
' focus-list recordset or the owned CSymbol object, whichever applies.
Imports dao
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The ComClass attribute exposes this class to COM under the given class and interface GUIDs, so
''' changing either GUID breaks existing COM clients that are bound to them.
''' </summary>
<ComClass("3E390281-D99D-4054-A14A-E7EA40971410", "6A83D9D6-D3A6-431a-913D-CB3DC1ED15F4")>
Public Class CAnalyzeServer
    Implements IOTAnalyzeNotify

#Region "Class Member Variables"

    'TimeStamp object for monitoring symbol table date fields
    Private moSymbolObject As CSymbol
    'subscribers to analysis
    Private mcolNotify As SortedList(Of String, INSAnalyzeNotify)

    ''' <summary>
    ''' DAO recordset supplied by the caller; GetDateField consults only its current record, not the
    ''' whole set.
    ''' </summary>
    Private mrsFocusList As dao.Recordset
    ''' <summary>
    ''' Plain flag that callers set and read through Busy; nothing in this class changes it.
    ''' </summary>
    Private mbBusy As Boolean

    ''' <summary>
    ''' Analysis option flags, stored and returned through the matching properties with no logic of
    ''' their own here.
    ''' </summary>
    Private mbAnalyze As Boolean
    Private mbAnalyzeDisabled As Boolean
    Private mbAnalyzePatterns As Boolean
    Private mbAnalyzeSignals As Boolean
    Private mbAnalyzeUpdateOrders As Boolean
    Private mbForceAnalyzeDaily As Boolean
    ''' <summary>
    ''' Interval value kept only for callers; this class does not read it.
    ''' </summary>
    Private mnAnalyzeDailyInterval As Integer
    ''' <summary>
    ''' Timing counters that only the property setters change; nothing in this class increments or
    ''' accumulates them.
    ''' </summary>
    Private mnNumRunsSignals As Integer
    Private mdTotalTimeSignals As Double
    Private mnNumRunsPatterns As Integer
    Private mdTotalTimePatterns As Double

#End Region

#Region "Class Methods..."

    '###################################################################################
    'Purpose : function to call terminate methods in all modules etc.
    '###################################################################################
    '
    Public Sub Terminate()
        ' Every Try block below uses an exception filter, so its handler runs only when
        ' FilterNativeException returns True; otherwise the exception passes up to the caller
        ' unlogged. The sPrevStack text is appended to the logged stack.
        Dim sPrevStack As String = String.Empty
        Try
            'Flush and kill all shared resources
            If moSymbolObject IsNot Nothing Then
                ' The server owns the symbol object, so it is disposed here before the reference
                ' is dropped.
                moSymbolObject.Dispose()
            End If

            ' Dropping the cache releases the server's hold on every analysis without disposing
            ' them one by one.
            mcolAnalysis = Nothing
            moSymbolObject = Nothing

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Change notifications are accepted but ignored; only votes are acted upon.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyChange(ByVal oAnalysis As AlbeTix.IAnalyze, ByVal nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyChange
    End Sub

    Private ReadOnly Property IOTAnalyzeNotify_Name() As String Implements IOTAnalyzeNotify.Name
        Get
            ' Fixed name that this server reports as an IOTAnalyzeNotify client.
            IOTAnalyzeNotify_Name = "CAnalyserver"
        End Get
    End Property

    ''' <summary>
    ''' Receives a vote from one analysis and forwards the summarised signal to every subscriber.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyVote(ByVal oAnalysis As AlbeTix.IAnalyze, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyVote
        Dim nIndex As Integer
        Dim nOverallSignal As Integer
        Dim nOverallStrength As Short
        Dim nOverallTrend As Integer
        Dim nTrendStrength As Short
        Dim nSignalsCount As Integer
        Dim nSignalStrength As Integer
        Dim sTradingZone As String

        Dim oNotifee As INSAnalyzeNotify
        Dim sPatternEnsemble As String

        ' With no subscribers, GetSignalInfo is not called at all.
        If mcolNotify.Count() > 0 Then
            ' The signal summary is read once, so every subscriber receives identical values. This
            ' call is outside any Try, so an exception here propagates to the caller of
            ' NotifyVote.
            oAnalysis.GetSignalInfo(nPeriodicity, nCompression, nOverallSignal, nOverallStrength, nOverallTrend, nTrendStrength, nSignalsCount, nSignalStrength, sTradingZone)
            'Send vote to application
            nIndex = 0
            ' Count is re-read on each pass because failing subscribers are removed inside the
            ' loop. SortedList keeps values ordered by handle, so subscribers are called in key
            ' order.
            While nIndex < mcolNotify.Count()
                oNotifee = mcolNotify.Values(nIndex)
                ' The ensemble name comes from goWorld and is the same for every subscriber.
                sPatternEnsemble = goWorld.Name
                Try
                    oNotifee.NotifyVote(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nPeriodicity, nCompression, sPatternEnsemble, sTradingZone, nOverallSignal, nOverallStrength, nOverallTrend, nTrendStrength, nSignalsCount, nSignalStrength)
                    ' The index advances only after a successful call. When a call throws,
                    ' RemoveAt shifts the next subscriber into the same slot. Example: with three
                    ' subscribers where the second throws, index 0 succeeds and becomes 1, index 1
                    ' is removed leaving two, and index 1 now holds the former third subscriber,
                    ' which succeeds and ends the loop.
                    nIndex = nIndex + 1
                Catch ex As System.Exception
                    'kill this client from our notify collection
                    mcolNotify.RemoveAt(nIndex)
                End Try
            End While
        End If
    End Sub

    '###################################################################################
    'Purpose : Control is 'Busy'
    '###################################################################################
    '
    Public Property Busy() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                ' Trivial read wrapped in the same filtered Try used by every getter in this
                ' class.
                Busy = mbBusy
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bBusy As Boolean)
            ' Setters assign directly, without the Try wrapper.
            mbBusy = bBusy
        End Set
    End Property

    '###################################################################################
    'Purpose : TimeStamp object for monitoring symbol table date fields
    '###################################################################################
    '
    Public Property SymbolObject() As CSymbol
        Get
            Dim sPrevStack As String = String.Empty
            Try
                ' Returns the owned CSymbol; GetDateField also changes its Symbol property.
                SymbolObject = moSymbolObject
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal oSymbolObject As CSymbol)
            ' The previous symbol object is disposed before the new one is stored, because the
            ' server owns whichever object it holds.
            If moSymbolObject IsNot Nothing Then
                moSymbolObject.Dispose()
            End If
            moSymbolObject = oSymbolObject
        End Set
    End Property

    '###################################################################################
    'Purpose : recordset for screening analysis
    '###################################################################################
    '
    Public Property rsFocusList() As dao.Recordset
        Get
            Dim sPrevStack As String = String.Empty
            Try
                ' Returns the recordset as stored; no copy or requery is made.
                rsFocusList = mrsFocusList
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal rsFocusList As dao.Recordset)
            ' The caller positions this recordset. GetDateField trusts its current row only when
            ' the Symbol field matches.
            mrsFocusList = rsFocusList
        End Set
    End Property

    '###################################################################################
    'Purpose : property to return an object array(enumeration) of analysis objects
    '###################################################################################
    '
    Public ReadOnly Property NewEnum() As System.Collections.IEnumerator
        Get
            Dim sPrevStack As String = String.Empty
            Try
                ' Enumerates the cache mcolAnalysis directly, so adding or removing analyses while
                ' enumerating would invalidate the enumerator.
                NewEnum = mcolAnalysis.GetEnumerator()
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
    End Property

    '###################################################################################
    'Purpose : method to return an object from the internal cache
    '###################################################################################
    '
    Public Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTAnalyzeNotify) As CAnalyze
        ' If an exception is handled by the filter, the function returns Nothing because no result
        ' was assigned.
        Dim sPrevStack As String = String.Empty
        Try
            Dim oAnalysis As CAnalyze
            Dim sKey As String

            ' The cache key combines all four identity parts, so the same symbol on another
            ' exchange or with another type gets its own analysis.
            sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolAnalysis.ContainsKey(sKey) = True Then
                oAnalysis = mcolAnalysis(sKey)
            Else
                'Symbol analysis for requested symbol does not exist, so create it
                oAnalysis = New CAnalyze
                ' Identity fields are set before InitForSymbol, and the object is cached only
                ' after initialisation has run.
                oAnalysis.Symbol = sSymbol
                oAnalysis.Country = sCountry
                oAnalysis.Exchange = sExchange
                oAnalysis.SymbolType = nSymbolType
                oAnalysis.InitForSymbol()
                mcolAnalysis.Add(sKey, oAnalysis)
            End If
            ' The result is assigned before AddReference, so if AddReference throws and the filter
            ' handles it, the caller still receives the object.
            GetReference = oAnalysis
            'Add a client reference to the analysis object
            oAnalysis.AddReference(oNotify)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Function

    '###################################################################################
    'Purpose : method to tell analysis object that client has no more need for it
    '###################################################################################
    '
    Public Sub FreeReference(ByVal oAnalysis As CAnalyze, ByVal oNotify As IOTAnalyzeNotify)
        Dim sPrevStack As String = String.Empty
        Try
            Dim sKey As String

            ' The reference is removed first; the count checked afterwards decides whether this
            ' was the last client.
            oAnalysis.FreeReference(oNotify)
            If oAnalysis.ReferenceCount < 1 Then
                'No more references to this analysis object, so destroy here
                sKey = CProcessUtils.Key(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType)
                ' The object is removed from the cache before Dispose, so a later GetReference
                ' creates a fresh analysis instead of returning a disposed one.
                mcolAnalysis.Remove(sKey)
                oAnalysis.Dispose()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : returns a date field of the symbol, from the focus list or the symbol table
    '###################################################################################
    '
    Friend Function GetDateField(ByVal sField As String, ByVal sSymbol As String, ByVal dDefault As Date) As Date
        ' The focus list is used only when its current row's Symbol equals sSymbol under a text,
        ' case-insensitive comparison. For example, a row holding "msft" matches a request for
        ' "MSFT". No search takes place, and there is no Try here, so errors go to the caller.
        If mrsFocusList IsNot Nothing AndAlso StrComp(CStr(mrsFocusList.Fields("Symbol").Value), sSymbol, CompareMethod.Text) = 0 Then
            ' A null field in the focus list is replaced by dDefault before conversion to Date.
            GetDateField = CDate(ScreenForNull(mrsFocusList.Fields(sField).Value, dDefault))
        Else
            ' Otherwise the shared CSymbol is repointed at the requested symbol. This changes the
            ' object's state for later callers, and dDefault is not applied on this path.
            moSymbolObject.Symbol = sSymbol
            GetDateField = moSymbolObject.GetFieldDate(sField)
        End If
    End Function

    '###################################################################################
    'Purpose : method for subscrition notifications
    '###################################################################################
    '
    Public Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String)
        ' Static counter kept across calls; it makes each handle distinct even when several
        ' subscribers share one Name.
        Static nIncr As Integer
        Dim sPrevStack As String = String.Empty
        Try
            ' The counter is incremented before Add, so a failed Add uses up a number. Example:
            ' the third subscription from a client named "Chart" yields handle "Chart_3".
            nIncr = nIncr + 1
            sHandle = oNotifee.Name & "_" & nIncr
            ' The ByRef handle is the caller's only key for UnSubscribeAnalyzeNotification.
            mcolNotify.Add(sHandle, oNotifee)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : method to unsubscribe
    '###################################################################################
    '
    Public Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)
        Dim sPrevStack As String = String.Empty
        Try
            ' An unknown or already-removed handle is ignored, so unsubscribing twice is harmless.
            ' Subscribers dropped by NotifyVote after a failed call also end up here as a no-op.
            If mcolNotify.ContainsKey(sHandle) = True Then
                mcolNotify.Remove(sHandle)
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the save to every cached analysis with the same timeframe and settings. Settings
    ''' pass ByRef, so an analysis that modifies them affects the analyses processed after it.
    ''' </summary>
    Public Sub SaveOrders(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As AlbeTix.TypeAnalyzeSettings)
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            ' An exception handled by the filter stops the loop, so analyses not yet reached are
            ' not saved.
            For Each oAnalysis In mcolAnalysis.Values
                oAnalysis.SaveOrders(nPeriodicity, nCompression, tSettings)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : send AI post-analysis end-of-bar ticks
    '###################################################################################
    '
    Public Sub CheckAnalyzeStatus(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
        ' Nothing is forwarded unless the profile waits for bar completion.
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            'only when analysis waits for bar completion
            If goProfile.AnalyzePriorBarCompletion = False Then Exit Sub

            'Send signal messages to clients
            For Each oAnalysis In mcolAnalysis.Values
                ' Each analysis checks its own status for the given periodicity and compression.
                oAnalysis.CheckAnalyzeStatus(nPeriodicity, nCompression)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : simulate an iteration...
    '###################################################################################
    '
    Public Sub RunAllAnalysis()
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            'Run analysis of each symbol
            For Each oAnalysis In mcolAnalysis.Values
                ' Runs each analysis synchronously in cache order, with the same fixed arguments
                ' for every symbol.
                oAnalysis.RunAnalysis(False, False, enuNeuralNetworkPass.PASS_ERROR, True)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : queue an analysis request for every symbol
    '###################################################################################
    '
    Public Sub RunAllAnalysisQueued(ByVal nAnalysisCommand As AlbeTix.enuSymbolCommand)
        Dim sPrevStack As String = String.Empty
        Dim nSignal As Integer
        Dim nPriority As enuSymbolTestPriority
        Dim oAnalysis As CAnalyze
        Try
            'Queue analysis of each symbol
            For Each oAnalysis In mcolAnalysis.Values
                ' A current signal and a priority are computed for each symbol before the request
                ' is queued.
                nSignal = oAnalysis.CurrentSignal(goGlobals.MainPeriodicity, goGlobals.MainCompression)
                nPriority = goOTProcessCallback.DetermineAnalysisPriority(oAnalysis)
                ' Queues a request instead of running the analysis directly. The request uses the
                ' fixed priority ANALYZING, requires both the business and persistence layers by
                ' adding the two flags, and passes empty strings for the first two arguments.
                goOTProcessCallback.CmdRequestAddSymbolToAnalyze("", "", oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nAnalysisCommand, enuSymbolTestPriority.ANALYZING, (enuProcessRequire.BUSINESS_LAYER + enuProcessRequire.PERSISTENCE_LAYER), enuNeuralNetworkPass.PASS_ERROR)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    '###################################################################################
    'Purpose : reset pattern statistics of every symbol
    '###################################################################################
    '
    Public Sub ResetPatternStats(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            For Each oAnalysis In mcolAnalysis.Values
                ' Resets pattern statistics for the given timeframe only, on every cached
                ' analysis.
                oAnalysis.ResetPatternStats(nPeriodicity, nCompression)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears signals for all timeframes on every cached analysis; ClearTimeFrameSignals limits
    ''' this to one timeframe.
    ''' </summary>
    Public Sub ClearAllSignals()
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            'TO CLEAR FOR REPLAY
            For Each oAnalysis In mcolAnalysis.Values
                oAnalysis.ClearAllSignals()
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same walk as ClearAllSignals, but each analysis clears only the given periodicity and
    ''' compression.
    ''' </summary>
    Public Sub ClearTimeFrameSignals(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)
        Dim sPrevStack As String = String.Empty
        Dim oAnalysis As CAnalyze
        Try
            'TO CLEAR FOR REPLAY
            For Each oAnalysis In mcolAnalysis.Values
                oAnalysis.ClearTimeFrameSignals(nPeriodicity, nCompression)
            Next oAnalysis

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
        End Try
    End Sub

#End Region

#Region "Class Properties..."

    ''' <summary>
    ''' The remaining properties are plain stored values that the caller sets and reads; none of
    ''' them triggers any action in this class.
    ''' </summary>
    Public Property AnalyzeDailyInterval() As Integer
        Get
            Dim sPrevStack As String = String.Empty
            Try
                AnalyzeDailyInterval = mnAnalyzeDailyInterval
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal nAnalyzeDailyInterval As Integer)
            mnAnalyzeDailyInterval = nAnalyzeDailyInterval
        End Set
    End Property

    ''' <summary>
    ''' Analysis switch read by callers; setting it starts nothing here.
    ''' </summary>
    Public Property Analyze() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                Analyze = mbAnalyze
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            mbAnalyze = bAnalyze
        End Set
    End Property

    ''' <summary>
    ''' Stored disable flag, independent of Analyze; this class does not reconcile the two.
    ''' </summary>
    Public Property AnalyzeDisabled() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                AnalyzeDisabled = mbAnalyzeDisabled
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeDisabled As Boolean)
            mbAnalyzeDisabled = bAnalyzeDisabled
        End Set
    End Property

    ''' <summary>
    ''' Stored flag with no effect inside this class.
    ''' </summary>
    Public Property ForceAnalyzeDaily() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                ForceAnalyzeDaily = mbForceAnalyzeDaily
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bForceAnalyzeDaily As Boolean)
            mbForceAnalyzeDaily = bForceAnalyzeDaily
        End Set
    End Property

    ''' <summary>
    ''' Stored flag for signal analysis, with a getter of the same filtered form.
    ''' </summary>
    Public Property AnalyzeSignals() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                AnalyzeSignals = mbAnalyzeSignals
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeSignals As Boolean)
            mbAnalyzeSignals = bAnalyzeSignals
        End Set
    End Property

    ''' <summary>
    ''' Stored flag for pattern analysis.
    ''' </summary>
    Public Property AnalyzePatterns() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                AnalyzePatterns = mbAnalyzePatterns
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzePatterns As Boolean)
            mbAnalyzePatterns = bAnalyzePatterns
        End Set
    End Property

    ''' <summary>
    ''' Stored flag for updating orders; SaveOrders does not read it.
    ''' </summary>
    Public Property AnalyzeUpdateOrders() As Boolean
        Get
            Dim sPrevStack As String = String.Empty
            Try
                AnalyzeUpdateOrders = mbAnalyzeUpdateOrders
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeUpdateOrders As Boolean)
            mbAnalyzeUpdateOrders = bAnalyzeUpdateOrders
        End Set
    End Property

    ''' <summary>
    ''' Accumulated signal time as supplied by callers; no unit is applied here.
    ''' </summary>
    Public Property TotalTimeSignals() As Double
        Get
            Dim sPrevStack As String = String.Empty
            Try
                TotalTimeSignals = mdTotalTimeSignals
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal dTotalTimeSignals As Double)
            mdTotalTimeSignals = dTotalTimeSignals
        End Set
    End Property

    ''' <summary>
    ''' Pattern counterpart of TotalTimeSignals; it is also set only by callers.
    ''' </summary>
    Public Property TotalTimePatterns() As Double
        Get
            Dim sPrevStack As String = String.Empty
            Try
                TotalTimePatterns = mdTotalTimePatterns
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal dTotalTimePatterns As Double)
            mdTotalTimePatterns = dTotalTimePatterns
        End Set
    End Property

    ''' <summary>
    ''' Run count that a caller could pair with TotalTimeSignals to form an average, for example
    ''' 12.0 over 4 runs gives 3.0.
    ''' </summary>
    Public Property NumRunsSignals() As Integer
        Get
            Dim sPrevStack As String = String.Empty
            Try
                NumRunsSignals = mnNumRunsSignals
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal nNumRunsSignals As Integer)
            mnNumRunsSignals = nNumRunsSignals
        End Set
    End Property

    ''' <summary>
    ''' Run count that pairs with TotalTimePatterns in the same way.
    ''' </summary>
    Public Property NumRunsPatterns() As Integer
        Get
            Dim sPrevStack As String = String.Empty
            Try
                NumRunsPatterns = mnNumRunsPatterns
            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sPrevStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrevStack, False)
            End Try
        End Get
        Set(ByVal nNumRunsPatterns As Integer)
            mnNumRunsPatterns = nNumRunsPatterns
        End Set
    End Property

#End Region

End Class
