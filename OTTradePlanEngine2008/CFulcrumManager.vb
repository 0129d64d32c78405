' Keeps a set of price-line triggers ("fulcrums") for each charted symbol, stores them through
' CFulcrumData, shows them in a list window and an edit window, and turns a confirmed line break
' into a trade plan. The constructor loads the stored fulcrums into two caches: ID to fulcrum, and
' symbol key to a list of IDs. It also registers for tick and analysis-vote callbacks, and
' AddToCache subscribes to data for each symbol. Each callback for a tracked symbol runs
' ProcessFulcrums, which recomputes levels with CalculateFulcrumLevels and replays the bars since
' activation through AnalyzeFulcrum, TestFulcrumForLongs/TestFulcrumForShorts and Armed. On a fire
' it asks the trade plan manager for a plan and completes the symbol's other fulcrums. Only one
' edit form exists at a time in moFulcrumEditor; its events commit, cancel, validate or preview
' the pending fulcrum, and several interface methods also count that pending fulcrum.
Imports AlbeTix
Imports OTBrokerageUI2008
Imports OTUtility2008
Imports OTBrokerageUtility2008

''' <summary>
''' Stored fulcrums are loaded by moClient.Name, and ClearFulcrums removes them by the same name.
''' All state changes go through the two caches, the data store, the list form and any chart graph,
''' so an edit that updates only one of them leaves the others stale.
''' </summary>
Friend Class CFulcrumManager
    Implements IFulcrumManager, IOTDataNotify, INSAnalyzeNotify

#Region " Constants "

    ''' <summary>
    ''' Section and key names for the per-brokerage default settings of new fulcrums.
    ''' LoadFulcrumDefaults reads them and UpdateFulcrumDefaults writes them, so a rename must be
    ''' made in both directions or saved defaults stop round-tripping.
    ''' </summary>
    Private Const INI_SECTION_FULCRUM_SETTINGS As String = "Fulcrum Settings"

    Private Const INI_ITEM_ARMED_RULE As String = "Armed Rule"
    Private Const INI_ITEM_TRADE_RULE As String = "Trade Rule"
    Private Const INI_ITEM_ALWAYS_ACTIVE As String = "Always Active"
    Private Const INI_ITEM_ATR_PERIODS As String = "ATR Periods"
    Private Const INI_ITEM_PERIODS_ACTIVE As String = "Periods Active"
    Private Const INI_ITEM_FULCRUM_CUSHION As String = "Fulcrum Cushion"
    Private Const INI_ITEM_FULCRUM_CUSHION_UNIT As String = "Fulcrum Cushion Unit"
    Private Const INI_ITEM_FULCRUM_CUSHION_ACTIVE As String = "Fulcrum Cushion Active"
    Private Const INI_ITEM_TRADING_CUSHION As String = "Trading Cushion"
    Private Const INI_ITEM_TRADING_CUSHION_UNIT As String = "Trading Cushion Unit"
    Private Const INI_ITEM_TRADING_CUSHION_ACTIVE As String = "Trading Cushion Active"
    Private Const INI_ITEM_REACTIVATE_COUNT As String = "ReActivate Count"

    ''' <summary>
    ''' Stored in the same section as the other defaults. When the key is absent, the loader falls
    ''' back to False.
    ''' </summary>
    Private Const INI_ITEM_ARM_WITHIN_ZONE As String = "Arm Within Zone"

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' Broker client whose Name selects which stored fulcrums are loaded or cleared. It also
    ''' supplies the default account, OrderSupport per symbol type, and SupportedMode, which gates
    ''' both real-time callbacks.
    ''' </summary>
    Private moClient As IBrokerClient

    Private moOTUtility As IOTUtility
    Private moTradePlanManager As ITradePlanManager
    ''' <summary>
    ''' The single pending edit session; Nothing means no editor is open. AddFulcrum and EditFulcrum
    ''' create a new form only when this is Nothing. The add, cancel and update handlers set it back
    ''' to Nothing. ActiveFulcrumExists, FulcrumState and UpdateFulcrum read its fulcrum as a
    ''' pending one.
    ''' </summary>
    Private WithEvents moFulcrumEditor As frmEditFulcrum
    ''' <summary>
    ''' List window created once in the constructor and initialised with the ID-keyed cache. Every
    ''' add, update and delete is also pushed to it explicitly, so its rows follow the cache and the
    ''' store.
    ''' </summary>
    Private WithEvents moFulcrumList As frmFulcrumList
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    ''' <summary>
    ''' Persistence for fulcrums, opened on the brokerage database path. AddFulcrum, UpdateFulcrum
    ''' and RemoveFulcrum calls here are what make a state change survive a restart.
    ''' </summary>
    Private moFulcrumData As CFulcrumData

    'Key: symbol/country/exchange/symboltype, Values: Collection of fulcrum IDs
    Private mcolFulcrumTracker As SortedList

    'Key: fulcrum id, Value: IFulcrum
    Private mcolFulcrums As SortedList

    ''' <summary>
    ''' Set at the end of Dispose(Boolean), so forms and notifications are released at most once.
    ''' </summary>
    Private mbDisposed As Boolean

#End Region

#Region " Public Interface "

    ''' <summary>
    ''' The order matters. The caches are created before InitializeCache runs, because AddToCache
    ''' writes to them and calls moDataManager.Notify. The list form is created only after loading,
    ''' so it is initialised with the filled cache and with the main window handle from
    ''' MainWindowDetails.
    ''' </summary>
    Friend Sub New(ByVal oClient As IBrokerClient, _
                    ByVal oTradePlanManager As ITradePlanManager, _
                    ByVal oOTUtility As IOTUtility, _
                    ByVal oDataManager As IDataManager, _
                    ByVal oAnalyzeManager As IAnalyzeManager, _
                    ByVal sBrokerageDBPath As String)
        moClient = oClient
        moTradePlanManager = oTradePlanManager
        moOTUtility = oOTUtility
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moFulcrumData = New CFulcrumData(sBrokerageDBPath)

        mcolFulcrumTracker = New SortedList
        mcolFulcrums = New SortedList

        ' Registers for the general data callbacks (NotifyTick and the rest) and for analysis
        ' votes. The per-symbol data subscriptions are added later, one by one, in AddToCache.
        moDataManager.AddNotify(Me)
        moAnalyzeManager.Notify(Me)

        Dim colFulcrums As ArrayList = Nothing
        ' LoadFulcrums fills colFulcrums by reference for this broker name. When it returns False,
        ' both caches stay empty and no symbol subscriptions are made.
        If moFulcrumData.LoadFulcrums(moClient.Name, colFulcrums) = True Then
            InitializeCache(colFulcrums)
        End If

        moFulcrumList = New frmFulcrumList

        Dim oWindowInfo As IWindowInfo
        moOTUtility.MainWindowDetails(oWindowInfo)

        ' The window handle is read through the ByRef oWindowInfo that MainWindowDetails fills
        ' just above.
        moFulcrumList.Initialize(mcolFulcrums, oWindowInfo.Handle)
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: run the managed cleanup, then skip finalization.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Cleanup runs in this order: the list form is shut down and disposed, the store is disposed,
    ''' then the object unregisters from both managers. mbDisposed is set even when bDisposing is
    ''' False, so any later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal bDisposing As Boolean)
        If Not Me.mbDisposed Then
            If bDisposing = True Then
                If Not moFulcrumList Is Nothing Then
                    moFulcrumList.Shutdown()
                    moFulcrumList.Dispose()
                End If

                If Not moFulcrumData Is Nothing Then
                    moFulcrumData.Dispose()
                End If

                ' Unregistering stops further NotifyVote and NotifyTick calls from reaching
                ' ProcessFulcrums after the forms and store are gone.
                If Not moAnalyzeManager Is Nothing Then moAnalyzeManager.UnNotify(Me)
                If Not moDataManager Is Nothing Then moDataManager.RemoveNotify(Me)

                moFulcrumList = Nothing
                moFulcrumData = Nothing
                moDataManager = Nothing
                moAnalyzeManager = Nothing
            End If
        End If
        mbDisposed = True
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Commits a new fulcrum from the editor. The fulcrum becomes Active at the last bar with its
    ''' full period count, and its levels are computed for that bar. AnalyzeFulcrum then tests only
    ''' that single bar, which can leave it Armed but never creates a plan here. The graph tag,
    ''' chart graph, list row and cache entry are added only when the store accepts the fulcrum.
    ''' </summary>
    Private Sub moFulcrumEditor_OnAddFulcrum() Handles moFulcrumEditor.OnAddFulcrum
        ' sNativeExceptionInfo is filled by modOTError.FilterNativeException in the Catch filter.
        ' Only exceptions for which the filter returns True are caught and logged here; any others
        ' propagate to the event source. The same pattern repeats in every handler below.
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oFulcrum As IFulcrum
            Dim oGraph As IOTGraph
            Dim oDP As CNSDPBase
            Dim bInitialHistoric As Boolean
            Dim bDeleteGraph As Boolean

            moFulcrumEditor.GetValues(oFulcrum, oGraph, oDP, bDeleteGraph, bInitialHistoric)
            ' The reference is cleared before the remaining work, so if a later step throws, the
            ' manager still no longer sees a pending editor.
            moFulcrumEditor = Nothing

            Dim nLastRecord As Integer
            Dim dLastDate As DateTime
            Dim fLastClose As Double

            ' GetLastBarInfo fills the last record index, its date and its close through ByRef
            ' arguments. Every method that follows uses these three values.
            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

            oFulcrum.State = IFulcrum.enuFulcrumState.Active
            oFulcrum.DateActivated = dLastDate
            ' The lifetime counts from the activation bar. ProcessFulcrums later lowers
            ' PeriodsRemaining as bars pass.
            oFulcrum.PeriodsRemaining = oFulcrum.PeriodsActive

            CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nLastRecord)

            Dim fOrderCushionLevel As Single
            ' Passing nLastRecord as both the activation and current record limits the replay to
            ' one bar. The returned order action and fOrderCushionLevel are not used; only the
            ' possible Armed state is kept.
            AnalyzeFulcrum(oFulcrum, oDP, nLastRecord, nLastRecord, fOrderCushionLevel)

            ' FulcrumID is read after the store call, and the graph tag, chart, list and cache all
            ' use it. If the store rejects the fulcrum, none of these is updated and the graph
            ' stays untagged.
            If moFulcrumData.AddFulcrum(oFulcrum) Then
                ' The tag links the chart graph to this fulcrum. UpdateFulcrum and the
                ' two-argument UpdateGraph look the fulcrum up again with CInt(GetTag).
                oGraph.SetTag(oFulcrum.FulcrumID)
                moOTUtility.AddGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, oGraph)
                UpdateGraph(oDP, oGraph, oFulcrum, False)
                moFulcrumList.AddFulcrum(oFulcrum)
                ' AddToCache also subscribes to this symbol's data, so from now on ticks for it
                ' reach ProcessFulcrums.
                AddToCache(oFulcrum)

                moOTUtility.ChangeGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, oGraph)
            End If

            ' When the editor reports bDeleteGraph, this fulcrum's settings are saved as the
            ' defaults that LoadFulcrumDefaults gives the next new fulcrum.
            If bDeleteGraph = True Then
                UpdateFulcrumDefaults(oFulcrum)
            End If

            ' AddFulcrum and EditFulcrum set graph property 227 to True when they open the editor.
            ' Each editor exit handler sets it back to False.
            oGraph.SetProperties(227, False)
            moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Abandons an edit session. When the editor reports bInitialHistoric, its graph is deleted
    ''' from the chart. Otherwise the graph, if any, is redrawn from the cached fulcrum, so preview
    ''' changes from OnUpdateGraph do not remain on screen.
    ''' </summary>
    Private Sub moFulcrumEditor_OnCancelEdit() Handles moFulcrumEditor.OnCancelEdit
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oDP As AlbeTix.CNSDPBase
            Dim oFulcrum As AlbeTix.IFulcrum
            Dim oGraph As AlbeTix.IOTGraph
            Dim bInitialHistoric As Boolean
            Dim bDeleteGraph As Boolean

            moFulcrumEditor.GetValues(oFulcrum, oGraph, oDP, bDeleteGraph, bInitialHistoric)
            moFulcrumEditor = Nothing

            If bInitialHistoric = True Then
                moOTUtility.DeleteGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, oGraph)
                moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
            Else
                If Not oGraph Is Nothing Then
                    oGraph.SetProperties(227, False)
                    ' The two-argument UpdateGraph finds the fulcrum by graph tag and draws the
                    ' cached, unedited values. An untagged graph is left as it is.
                    UpdateGraph(oDP, oGraph)
                    moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Commits an edit of an existing fulcrum. The editor holds a clone (see EditFulcrum), so the
    ''' edited values are copied into the cached instance with CopyProperties instead of replacing
    ''' it in mcolFulcrums. If the ID is no longer cached, for example because it was deleted while
    ''' the editor was open, nothing is saved and the chart is only refreshed.
    ''' </summary>
    Private Sub moFulcrumEditor_OnUpdateFulcrum() Handles moFulcrumEditor.OnUpdateFulcrum
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oFulcrum As AlbeTix.IFulcrum
            Dim oFulcrumEdit As AlbeTix.IFulcrum
            Dim oDP As AlbeTix.CNSDPBase
            Dim oGraph As AlbeTix.IOTGraph
            Dim bInitialHistoric As Boolean
            Dim bDeleteGraph As Boolean

            moFulcrumEditor.GetValues(oFulcrumEdit, oGraph, oDP, bDeleteGraph, bInitialHistoric)

            ' Unlike the add and cancel handlers, this one closes the form itself before releasing
            ' it.
            moFulcrumEditor.Close()
            moFulcrumEditor = Nothing

            Dim nLastRecord As Integer
            Dim dLastDate As DateTime
            Dim fLastClose As Double

            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

            If mcolFulcrums.Contains(oFulcrumEdit.FulcrumID) Then
                oFulcrum = mcolFulcrums(oFulcrumEdit.FulcrumID)
                oFulcrumEdit.CopyProperties(oFulcrum)

                ' Only an inactive fulcrum is forced to Active; an Armed one keeps its state.
                ' DateActivated moves to the last bar either way, so later replays and period
                ' counts start from there.
                If oFulcrum.Active = False Then oFulcrum.State = IFulcrum.enuFulcrumState.Active
                oFulcrum.DateActivated = dLastDate

                CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nLastRecord)

                Dim fOrderCushionLevel As Single
                ' As in OnAddFulcrum, only the last bar is analysed, so committing an edit can arm
                ' the fulcrum but cannot fire it.
                AnalyzeFulcrum(oFulcrum, oDP, nLastRecord, nLastRecord, fOrderCushionLevel)

                moFulcrumData.UpdateFulcrum(oFulcrum)
                moFulcrumList.UpdateFulcrum(oFulcrum)

                ' bEditing = True makes UpdateGraph draw the line end from DateActivated plus
                ' PeriodsActive even when the fulcrum is not active.
                UpdateGraph(oDP, oGraph, oFulcrum, True)

                If bDeleteGraph = True Then
                    UpdateFulcrumDefaults(oFulcrum)
                End If
            End If

            If Not oGraph Is Nothing Then
                oGraph.SetProperties(227, False)
            End If

            moOTUtility.RefreshChart(oFulcrumEdit.Symbol, oFulcrumEdit.Country, oFulcrumEdit.Exchange, oFulcrumEdit.SymbolType)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the editor before it submits. The result goes back through the ByRef enum. The
    ''' activation bar is the last bar when bInitialHistoric is set, and otherwise the bar of the
    ''' fulcrum's DateActivated. After the cushion checks, a dry run of AnalyzeFulcrum over all bars
    ''' from activation to now reports enuFireOnSubmit when the fulcrum would fire at once. That dry
    ''' run can set the editor's fulcrum to Armed.
    ''' </summary>
    Private Sub moFulcrumEditor_OnValidate(ByRef nValidationError As frmEditFulcrum.enuFulcrumValidationError) Handles moFulcrumEditor.OnValidate
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oDP As AlbeTix.CNSDPBase
            Dim oFulcrum As AlbeTix.IFulcrum
            Dim oGraph As AlbeTix.IOTGraph
            Dim bInitialHistoric As Boolean
            Dim nActivatedRec As Integer
            Dim bDeleteGraph As Boolean
            Dim dLastDate As DateTime
            Dim fLastClose As Double
            Dim nLastRecord As Integer
            Dim nOrderAction As IOrder.enuOrderAction
            Dim fCushionPriceLevel As Single

            nOrderAction = IOrder.enuOrderAction.Undefined
            ' Set first, so an exception caught below still reports no error to the editor.
            nValidationError = frmEditFulcrum.enuFulcrumValidationError.enuNoError

            moFulcrumEditor.GetValues(oFulcrum, oGraph, oDP, bDeleteGraph, bInitialHistoric)

            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

            If bInitialHistoric = True Then
                nActivatedRec = nLastRecord
            Else
                nActivatedRec = oDP.FindRecordByDate(oFulcrum.DateActivated)
            End If

            CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nActivatedRec)

            ' The trading cushion must reach at least as high as the fulcrum cushion. Example:
            ' with level 100, a fulcrum upper bound of 101 and a trading upper bound of 100.5,
            ' this returns enuTradingCushionInvalid.
            If (oFulcrum.TradingUpperCushionLevel < oFulcrum.FulcrumUpperCushionLevel) Then
                nValidationError = frmEditFulcrum.enuFulcrumValidationError.enuTradingCushionInvalid
                Exit Sub
            End If

            ' The fulcrum cushion's upper bound may not sit below the line itself. Example: with
            ' level 100 and an upper bound of 99.5, this returns enuFulcrumCushionInvalid.
            If (oFulcrum.FulcrumUpperCushionLevel > oFulcrum.TradingUpperCushionLevel) _
                Or (oFulcrum.FulcrumUpperCushionLevel < oFulcrum.FulcrumLevel) Then
                nValidationError = frmEditFulcrum.enuFulcrumValidationError.enuFulcrumCushionInvalid
                Exit Sub
            End If

            ' AnalyzeFulcrum returns Undefined unless the state is Active or Armed and a long or
            ' short test triggers on some bar in the range.
            nOrderAction = AnalyzeFulcrum(oFulcrum, oDP, nActivatedRec, nLastRecord, fCushionPriceLevel)

            If nOrderAction <> AlbeTix.IOrder.enuOrderAction.Undefined Then
                nValidationError = frmEditFulcrum.enuFulcrumValidationError.enuFireOnSubmit
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Preview only. Levels are recomputed on the editor's own fulcrum and the graph is redrawn
    ''' with bEditing = True. Nothing reaches the cache, the list or the store.
    ''' </summary>
    Private Sub moFulcrumEditor_OnUpdateGraph() Handles moFulcrumEditor.OnUpdateGraph
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oDP As CNSDPBase
            Dim oFulcrum As AlbeTix.IFulcrum
            Dim oGraph As AlbeTix.IOTGraph
            Dim bInitialHistoric As Boolean
            Dim nActivatedRec As Integer
            Dim bDeleteGraph As Boolean
            Dim dLastDate As DateTime
            Dim fLastclose As Double
            Dim nLastRecord As Integer

            moFulcrumEditor.GetValues(oFulcrum, oGraph, oDP, bDeleteGraph, bInitialHistoric)

            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastclose)

            If bInitialHistoric = True Then
                nActivatedRec = nLastRecord
            Else
                nActivatedRec = oDP.FindRecordByDate(oFulcrum.DateActivated)
            End If

            CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nActivatedRec)

            If Not oGraph Is Nothing Then
                UpdateGraph(oDP, oGraph, oFulcrum, True)

                moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one fulcrum when the list window asks for it; DeleteFulcrum updates the chart, the
    ''' cache, the list and the store.
    ''' </summary>
    Private Sub moFulcrumList_OnDeleteFulcrum(ByVal nFulcrumID As Integer) Handles moFulcrumList.OnDeleteFulcrum
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            DeleteFulcrum(nFulcrumID)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ' deletes all inactive fulcrums
    Private Sub moFulcrumList_OnDeleteAllFulcrums(ByVal bExpired As Boolean) Handles moFulcrumList.OnDeleteAllFulcrums
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colFulcrumIDs As ArrayList

            ' IDs are gathered first and deleted in a second loop, because DeleteFulcrum removes
            ' entries from mcolFulcrums, and changing a SortedList while enumerating its Values
            ' would throw.
            colFulcrumIDs = New ArrayList

            Dim oFulcrum As IFulcrum
            For Each oFulcrum In mcolFulcrums.Values
                If oFulcrum.Active = False Then colFulcrumIDs.Add(oFulcrum.FulcrumID)
            Next

            Dim nFulcrumID As Integer
            For Each nFulcrumID In colFulcrumIDs
                DeleteFulcrum(nFulcrumID)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the editor for a listed fulcrum. It does nothing, without a message, when the ID is
    ''' not cached, the symbol lookup fails, or no data provider exists for the fulcrum's
    ''' periodicity and compression.
    ''' </summary>
    Private Sub moFulcrumList_OnEditFulcrum(ByVal nFulcrumID As Integer) Handles moFulcrumList.OnEditFulcrum
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If mcolFulcrums.Contains(nFulcrumID) = False Then Exit Sub

            Dim oFulcrum As IFulcrum = mcolFulcrums(nFulcrumID)

            Dim oSymbol As INSSymbol

            If moOTUtility.GetSymbolInfo(oFulcrum.Symbol, oFulcrum.Country, oSymbol) Then
                Dim oDP As CNSDPBase
                oDP = moDataManager.GetDP(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression)

                If Not oDP Is Nothing Then EditFulcrum(nFulcrumID, oSymbol, oDP, moOTUtility.ProfileName)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the current chart with the symbol, periodicity and compression from the clicked
    ''' row's event arguments.
    ''' </summary>
    Private Sub moFulcrumList_OnGridDoubleClick(ByVal sender As Object, ByVal e As frmFulcrumList.GridClickEventArgs) Handles moFulcrumList.OnGridDoubleClick
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            moOTUtility.ReplaceChart(e.sSymbol, e.sCountry, e.sExchange, e.nSymbolType, e.nPeriodicity, e.nCompression)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' True when the cache holds an active fulcrum for the symbol key. Otherwise it is True when
    ''' the open editor holds a fulcrum with the same symbol, country and exchange (case-insensitive
    ''' text comparison) and the same symbol type. The pending fulcrum counts whatever its state.
    ''' </summary>
    Private Function ActiveFulcrumExists(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean Implements AlbeTix.IFulcrumManager.ActiveFulcrumExists
        Dim bExists As Boolean

        bExists = ActiveInCache(sSymbol, sCountry, sExchange, nSymbolType)

        ' Is pending unsubmitted fulcrum
        Dim bHeadings As Boolean
        Dim oPendingFulcrum As AlbeTix.IFulcrum

        If bExists = False Then
            If moFulcrumEditor Is Nothing = False Then
                ' Nothing is passed for the graph and data provider, and bHeadings takes both
                ' Boolean outputs, which are discarded; only the fulcrum is used.
                moFulcrumEditor.GetValues(oPendingFulcrum, Nothing, Nothing, bHeadings, bHeadings)
                If Not oPendingFulcrum Is Nothing Then
                    bExists = StrComp(sSymbol, oPendingFulcrum.Symbol, CompareMethod.Text) = 0 _
                                    And StrComp(sCountry, oPendingFulcrum.Country, CompareMethod.Text) = 0 _
                                    And StrComp(sExchange, oPendingFulcrum.Exchange, CompareMethod.Text) = 0 _
                                    And nSymbolType.CompareTo(oPendingFulcrum.SymbolType) = 0
                End If
            End If
        End If

        Return bExists
    End Function

    ''' <summary>
    ''' Starts a creation session from a graph the user has drawn. It returns without action when
    ''' oDP is Nothing, has no records, or oSymbol is Nothing. Composite symbols get their graph
    ''' removed and a message. When an editor is already open, the new graph is deleted and the
    ''' existing editor brought to the front, so only one session runs at a time. Otherwise the
    ''' method builds the fulcrum: identity from the symbol and data provider, anchors from the
    ''' graph, INI defaults, the default template, quantity and trade condition. It then opens the
    ''' editor with the last-bar values.
    ''' </summary>
    Private Sub AddFulcrum(ByVal oGraph As AlbeTix.IOTGraph, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oDP As CNSDPBase, ByVal dCreationDate As DateTime, ByVal sProfile As String) Implements AlbeTix.IFulcrumManager.AddFulcrum
        Dim oFulcrum As AlbeTix.IFulcrum = New CFulcrum

        If oDP Is Nothing = False Then
            If oDP.NumRec <= 0 Then Exit Sub
            If oSymbol Is Nothing Then Exit Sub

            If (oSymbol.SymbolType = AlbeTix.enuSymbolType.CompositeBasket Or oSymbol.SymbolType = AlbeTix.enuSymbolType.CompositeCurrency _
                        Or oSymbol.SymbolType = AlbeTix.enuSymbolType.CompositeStock) Then
                moOTUtility.DeleteGraph(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, oDP.Periodicity, oDP.Compression, oGraph)
                MsgBox(modLocalize.TL("Could not obtain symbol information for the symbol. " & vbCrLf & "Ensure this is not a composite chart or custom symbol of some kind."), MsgBoxStyle.Information, modLocalize.TL("Could not create Fulcrum"))
                Exit Sub
            End If

            ' Is pending unsubmitted fulcrum
            If moFulcrumEditor Is Nothing = False Then
                moFulcrumEditor.WindowState = FormWindowState.Normal
                moFulcrumEditor.BringToFront()

                moOTUtility.DeleteGraph(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, oDP.Periodicity, oDP.Compression, oGraph)

                Exit Sub
            End If

            oFulcrum.Broker = moClient.Name
            oFulcrum.Symbol = oSymbol.Symbol
            oFulcrum.Country = oSymbol.Country
            oFulcrum.Exchange = oSymbol.Exchange
            oFulcrum.SymbolType = oSymbol.SymbolType
            oFulcrum.Periodicity = oDP.Periodicity
            oFulcrum.Compression = oDP.Compression

            goMouse.Busy()
            ' Clears any completed plan for the symbol before the new fulcrum is configured.
            moTradePlanManager.ClearCompletedPlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)

            ' The property is set back to False by each editor exit handler.
            oGraph.SetProperties(227, True)
            ' The two anchor dates and prices are read from graph properties 209, 212, 210 and
            ' 213. UpdateFulcrum reads the same properties after a drag.
            oFulcrum.Date1 = oGraph.GetProperties(209)
            oFulcrum.Price1 = oGraph.GetProperties(212)
            oFulcrum.Date2 = oGraph.GetProperties(210)
            oFulcrum.Price2 = oGraph.GetProperties(213)

            ' Defaults must be loaded before CalculateFulcrumLevels, because the cushion sizes,
            ' units, active flags and ATRPeriods from the INI are used in the cushion
            ' calculations.
            LoadFulcrumDefaults(oFulcrum)
            oFulcrum.TradePlan = moTradePlanManager.DefaultTemplate

            Dim oOrderSupport As AlbeTix.IOrderSupport
            oOrderSupport = moClient.OrderSupport(oSymbol.SymbolType)

            Dim colTemplates As Specialized.StringCollection
            moTradePlanManager.TemplateNames(colTemplates)

            Dim nLastRecord As Integer
            Dim dLastDate As DateTime
            Dim fLastClose As Double

            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

            CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nLastRecord)

            '   Determine the quantity
            Dim oTradeSize As New CTradeSize(oSymbol, oDP.Date(nLastRecord), fLastClose, 0, moClient.OrderSupport(oDP.SymbolType), sProfile)
            ' Sizing is evaluated at the last bar's date and close, against the client's default
            ' account.
            oTradeSize.UpdateAccount(moClient.DefaultAccount.AccountName)

            ' Allocation parameters come from the "AllocationControl" section of the profile
            ' database. The INI object is disposed as soon as they are loaded.
            Dim oIni As New CIni(OTBrokerageUtility2008.CDBUtils.ProfileDBPath(sProfile), OTBrokerageUtility2008.CDBUtils.INITableName())

            Dim tAllocationParameters As CTradeSize.TypeTradeSizeParameters = oTradeSize.LoadParameters(oIni, "AllocationControl", oDP)
            oIni.Dispose()

            ' The quantity comes from the default sizing method with the loaded allocation
            ' parameters, and is carried into any trade plan the fulcrum later creates.
            oFulcrum.InitialQuantity = oTradeSize.GetDefaultMethodQuantity(oDP, tAllocationParameters)

            ' A non-negative result from comparing the line level with the last close, using a
            ' 0.00001 tolerance, selects BreakAbove; anything else selects BreakBelow. So a line
            ' at 50.2 over a close of 49.8 waits for an upside break, and a line at 49.5 under it
            ' waits for a downside break.
            If CompareSingleToDouble(oFulcrum.FulcrumLevel, fLastClose, 0.00001) >= 0 Then
                oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakAbove
            Else
                oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakBelow
            End If

            Dim oWindowInfo As IWindowInfo
            moOTUtility.MainWindowDetails(oWindowInfo)

            moFulcrumEditor = New frmEditFulcrum
            ' The last argument is True here and False in EditFulcrum. The new fulcrum uses the
            ' client's default account, while EditFulcrum passes the fulcrum's own account.
            moFulcrumEditor.Initialize(moTradePlanManager, colTemplates, oOrderSupport, oDP, oSymbol, oFulcrum, oGraph, moClient.Name, moClient.DefaultAccount.AccountName, oWindowInfo.Handle, sProfile, fLastClose, dLastDate, True)

            goMouse.Done()
            ' The busy cursor is cleared before Show, so it does not stay up while the editor is
            ' open.
            moFulcrumEditor.Show()
        End If
    End Sub

    ''' <summary>
    ''' Runs after a fulcrum graph is dragged on a chart. If the graph belongs to the open editor,
    ''' matched on symbol key and equal tags, the editor's fulcrum takes the changes and the editor
    ''' is refreshed. Otherwise the cached fulcrum with the graph's tag is changed and either saved
    ''' or handed to a new edit session. Returns False for an unknown tag or when oDP is Nothing,
    ''' and True after processing.
    ''' </summary>
    Private Function UpdateFulcrum(ByVal oDP As CNSDPBase, ByVal oGraph As AlbeTix.IOTGraph) As Boolean Implements AlbeTix.IFulcrumManager.UpdateFulcrum
        If oDP Is Nothing = False Then
            If oDP.NumRec <= 0 Then Exit Function
            If oGraph Is Nothing = True Then Exit Function

            Dim bPendingEdit As Boolean
            Dim oFulcrum As IFulcrum
            Dim oGraphEdit As IOTGraph
            Dim bDeleteGraph As Boolean
            Dim bInitialHistoric As Boolean

            goMouse.Busy()

            Dim nLastRecord As Integer

            If Not moFulcrumEditor Is Nothing Then
                moFulcrumEditor.GetValues(oFulcrum, oGraphEdit, Nothing, bDeleteGraph, bInitialHistoric)

                If oFulcrum Is Nothing = False And oGraphEdit Is Nothing = False Then
                    bPendingEdit = StrComp(oDP.Symbol, oFulcrum.Symbol, CompareMethod.Text) = 0 _
                                        And StrComp(oDP.Country, oFulcrum.Country, CompareMethod.Text) = 0 _
                                        And StrComp(oDP.Exchange, oFulcrum.Exchange, CompareMethod.Text) = 0 _
                                        And oDP.SymbolType.CompareTo(oFulcrum.SymbolType) = 0 _
                                        And CInt(oGraphEdit.GetTag) = CInt(oGraph.GetTag)
                End If
            End If

            Dim oSavedFulcrum As IFulcrum

            If bPendingEdit = False Then
                Dim nFulcrumID As Integer = CInt(oGraph.GetTag)
                ' An untagged or unknown graph is not a stored fulcrum. The busy cursor is cleared
                ' before the early return so it does not stay on.
                If mcolFulcrums.Contains(nFulcrumID) = False Then
                    goMouse.Done()
                    Return False
                End If

                oFulcrum = mcolFulcrums(nFulcrumID)
                ' Snapshot taken before the dragged values are copied in, so the inactive branch
                ' further down can restore the cached object.
                oSavedFulcrum = oFulcrum.Clone
            End If

            Dim dLastDate As Date
            Dim fLastClose As Double

            moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

            ' Anchors and both cushion sizes and units are taken from the graph, so the drag
            ' decides them; the cushion active flags are not read here.
            oFulcrum.Date1 = oGraph.GetProperties(209)
            oFulcrum.Price1 = oGraph.GetProperties(212)
            oFulcrum.Date2 = oGraph.GetProperties(210)
            oFulcrum.Price2 = oGraph.GetProperties(213)
            oFulcrum.FulcrumCushion = oGraph.GetProperties(217)
            oFulcrum.TradingCushion = oGraph.GetProperties(216)
            oFulcrum.FulcrumCushionUnit = oGraph.GetProperties(219)
            oFulcrum.TradingCushionUnit = oGraph.GetProperties(218)

            Dim nActivatedRec As Integer

            ' A pending new session measures from the last bar, everything else from the bar of
            ' DateActivated. A negative FindRecordByDate result (date not found) falls back to the
            ' last bar.
            If bPendingEdit = True And bInitialHistoric = True Then
                nActivatedRec = nLastRecord
            Else
                nActivatedRec = oDP.FindRecordByDate(oFulcrum.DateActivated)
            End If
            If nActivatedRec < 0 Then nActivatedRec = nLastRecord

            ' For an active fulcrum with a limited life, the dragged line end sets its length.
            ' UpdateGraph writes property 228 as TBO(activation) + PeriodsActive, so reading it
            ' back reverses that. Example: with 228 = 130 and TBO(nActivatedRec) = 120,
            ' PeriodsActive is 10. If 4 bars have passed, PeriodsRemaining is 6; after 12 bars it
            ' is clamped to 0.
            If oFulcrum.Active = True And oFulcrum.AlwaysActive = False Then
                Dim nLastFulcrumRec As Integer = CInt(oGraph.GetProperties(228))

                oFulcrum.PeriodsActive = nLastFulcrumRec - oDP.TBO(nActivatedRec)

                oFulcrum.PeriodsRemaining = Math.Max(oFulcrum.PeriodsActive - (nLastRecord - nActivatedRec), 0)
            End If

            ' An Armed fulcrum drops back to Active, so the replay below re-derives arming from
            ' the moved line and cushions.
            If oFulcrum.State = IFulcrum.enuFulcrumState.Armed Then
                oFulcrum.State = IFulcrum.enuFulcrumState.Active
            End If

            CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nActivatedRec)

            Dim fOrderCushionLevel As Single

            ' The replay from activation to the last bar can re-arm the fulcrum, but its order
            ' action is ignored. A drag never creates a trade plan; firing happens only in
            ' ProcessFulcrums.
            AnalyzeFulcrum(oFulcrum, oDP, nActivatedRec, nLastRecord, fOrderCushionLevel)

            goMouse.Done()

            ' Three outcomes. A pending edit only refreshes the editor. An inactive stored fulcrum
            ' opens an edit session that clones the dragged values, and the cache is then
            ' restored. An active stored fulcrum is saved and its list row updated.
            If bPendingEdit = True Then
                moFulcrumEditor.RefreshValues()
            Else
                If oFulcrum.Active = False Then
                    Dim oSymbol As INSSymbol

                    If moOTUtility.GetSymbolInfo(oFulcrum.Symbol, oFulcrum.Country, oSymbol) Then
                        EditFulcrum(oFulcrum.FulcrumID, oSymbol, oDP, moOTUtility.ProfileName)
                    End If

                    ' The editor works on its own clone of the dragged values; the cached
                    ' fulcrum goes back to its stored values.
                    oSavedFulcrum.CopyProperties(oFulcrum)
                Else
                    moFulcrumData.UpdateFulcrum(oFulcrum)
                    moFulcrumList.UpdateFulcrum(oFulcrum)
                End If
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Opens the editor on a clone of the cached fulcrum, so cancelling leaves the cache untouched.
    ''' If an editor is already open, it is brought to the front and the function returns False.
    ''' Reactivating an inactive fulcrum is refused while the symbol has an active trade plan.
    ''' Returns True only when a new editor was opened.
    ''' </summary>
    Private Function EditFulcrum(ByVal nFulcrumID As Integer, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oDP As AlbeTix.CNSDPBase, ByVal sProfile As String) As Boolean Implements AlbeTix.IFulcrumManager.EditFulcrum
        If oDP Is Nothing = False Then
            If oDP.NumRec <= 0 Then Exit Function
            If oSymbol Is Nothing Then Exit Function

            If Not moFulcrumEditor Is Nothing Then
                moFulcrumEditor.WindowState = FormWindowState.Normal
                moFulcrumEditor.BringToFront()
            Else
                If mcolFulcrums.Contains(nFulcrumID) = False Then Exit Function

                Dim oFulcrum As AlbeTix.IFulcrum = CType(mcolFulcrums(nFulcrumID), AlbeTix.IFulcrum).Clone

                If oFulcrum.Active = False And moTradePlanManager.HasActiveTradePlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType) Then
                    MsgBox(modLocalize.TL("You cannot edit and activate a fulcrum when an active Trade Plan exists for this symbol: '%1'.", oFulcrum.Symbol), MsgBoxStyle.Information, modLocalize.TL("Active Trade Plan Exists"))

                    Exit Function
                End If

                goMouse.Busy()

                Dim oGraph As IOTGraph
                ' The graph is found by fulcrum ID on the fulcrum's chart. When no chart shows it,
                ' oGraph is Nothing and the editor still opens without a graph.
                oGraph = moOTUtility.GetGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, enuGraphType.ihGraph, nFulcrumID)
                If Not oGraph Is Nothing Then oGraph.SetProperties(227, True)

                Dim oOrderSupport As IOrderSupport
                oOrderSupport = moClient.OrderSupport(oSymbol.SymbolType)

                Dim colTemplates As Specialized.StringCollection
                moTradePlanManager.TemplateNames(colTemplates)

                Dim nLastRecord As Integer
                Dim dLastDate As Date
                Dim fLastClose As Double

                moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

                ' For an inactive fulcrum, editing also restarts it: it gets a new activation
                ' date, its expiry is cleared and the symbol's completed plan is cleared. The
                ' dates change only on the clone until OnUpdateFulcrum copies them back.
                If oFulcrum.Active = False Then
                    oFulcrum.DateActivated = dLastDate
                    oFulcrum.DateExpired = Nothing
                    moTradePlanManager.ClearCompletedPlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
                End If

                Dim oWindowInfo As IWindowInfo
                moOTUtility.MainWindowDetails(oWindowInfo)

                moFulcrumEditor = New frmEditFulcrum
                moFulcrumEditor.Initialize(moTradePlanManager, colTemplates, oOrderSupport, oDP, oSymbol, oFulcrum, oGraph, moClient.Name, oFulcrum.AccountName, oWindowInfo.Handle, sProfile, fLastClose, dLastDate, False)

                goMouse.Done()
                moFulcrumEditor.Show()

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' A negative ID closes the open editor; FulcrumState reports the pending fulcrum with ID -1.
    ''' For a cached ID, the graph and cache entries are removed and the chart refreshed. Removal
    ''' from the list and the store is attempted for any ID, and the function returns True in every
    ''' case.
    ''' </summary>
    Private Function DeleteFulcrum(ByVal nFulcrumID As Integer) As Boolean Implements AlbeTix.IFulcrumManager.DeleteFulcrum
        If nFulcrumID < 0 Then
            If moFulcrumEditor Is Nothing = False Then
                moFulcrumEditor.Close()
            End If
        End If

        If mcolFulcrums.Contains(nFulcrumID) = True Then
            Dim oFulcrum As IFulcrum = mcolFulcrums(nFulcrumID)
            moOTUtility.RemoveFulcrum(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.FulcrumID)
            ' RemoveFromCache also drops the symbol's data subscription when this was its last
            ' fulcrum.
            RemoveFromCache(nFulcrumID)
            moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
        End If

        moFulcrumList.RemoveFulcrum(nFulcrumID)
        moFulcrumData.RemoveFulcrum(nFulcrumID)

        Return True
    End Function

    ''' <summary>
    ''' Empties both caches, deletes every stored fulcrum for this broker name and clears the list
    ''' window. Returns False without doing anything when there is no client.
    ''' </summary>
    Private Function ClearFulcrums() As Boolean Implements AlbeTix.IFulcrumManager.ClearFulcrums
        If moClient Is Nothing Then Exit Function

        mcolFulcrumTracker.Clear()
        mcolFulcrums.Clear()

        moFulcrumData.RemoveFulcrums(moClient.Name)
        moFulcrumList.ClearFulcrums()

        Return True
    End Function

    ''' <summary>
    ''' Restores the list window if minimised, shows it and brings it to the front.
    ''' </summary>
    Private Sub ShowFulcrumList() Implements AlbeTix.IFulcrumManager.ShowFulcrumList
        If moFulcrumList Is Nothing = False Then
            moFulcrumList.WindowState = FormWindowState.Normal
            moFulcrumList.Show()
            moFulcrumList.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Closes the editor only when its fulcrum is for the given symbol, country and exchange
    ''' (case-insensitive) and the same symbol type; sessions for other symbols stay open.
    ''' </summary>
    Private Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) Implements AlbeTix.IFulcrumManager.CloseEditSession
        Dim bHeadings As Boolean
        Dim oFulcrum As IFulcrum

        If moFulcrumEditor Is Nothing = False Then
            moFulcrumEditor.GetValues(oFulcrum, Nothing, Nothing, bHeadings, bHeadings)
            If StrComp(sSymbol, oFulcrum.Symbol, CompareMethod.Text) = 0 _
                And StrComp(sCountry, oFulcrum.Country, CompareMethod.Text) = 0 _
                And StrComp(sExchange, oFulcrum.Exchange, CompareMethod.Text) = 0 _
                And nSymbolType.CompareTo(oFulcrum.SymbolType) = 0 Then

                moFulcrumEditor.Close()
            End If
        End If
    End Sub

    Private Sub CloseAnyEditSession() Implements AlbeTix.IFulcrumManager.CloseAnyEditSession
        If moFulcrumEditor Is Nothing = False Then
            moFulcrumEditor.Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills tStateInfo for one symbol, but only when ActiveFulcrumExists is True. Each active
    ''' cached fulcrum is added with a False first argument and its own ID. The pending editor
    ''' fulcrum is added with True and ID -1, but only when it is new (ID not cached) or an edit of
    ''' an inactive one. An edit of an active fulcrum was already reported from the cache.
    ''' </summary>
    Private Sub FulcrumState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef tStateInfo As AlbeTix.ITradePlan.TypeTradePlanState) Implements AlbeTix.IFulcrumManager.FulcrumState
        If ActiveFulcrumExists(sSymbol, sCountry, sExchange, nSymbolType) = True Then
            tStateInfo.bFulcrum = True

            Dim oFulcrums() As AlbeTix.IFulcrum
            ' GetFromCache returns the count and fills the array by reference. A count of 0 leaves
            ' the array unset and the loop does not run.
            Dim nFulcrums As Integer = GetFromCache(sSymbol, sCountry, sExchange, nSymbolType, oFulcrums)

            Dim nFulcrum As Integer
            For nFulcrum = 0 To nFulcrums - 1
                If oFulcrums(nFulcrum).Active = True Then
                    tStateInfo.AddFulcrum(False, _
                                    (oFulcrums(nFulcrum).State = AlbeTix.IFulcrum.enuFulcrumState.Armed), _
                                    oFulcrums(nFulcrum).ArmedCondition, _
                                    oFulcrums(nFulcrum).TradeCondition, _
                                    oFulcrums(nFulcrum).FulcrumLevel, _
                                    oFulcrums(nFulcrum).TradingUpperCushionLevel, _
                                    oFulcrums(nFulcrum).TradingLowerCushionLevel, _
                                    oFulcrums(nFulcrum).Periodicity, _
                                    oFulcrums(nFulcrum).Compression, _
                                    oFulcrums(nFulcrum).FulcrumID)
                End If
            Next

            'pending edit
            If Not moFulcrumEditor Is Nothing Then
                Dim bTemp As Boolean
                Dim oFulcrumEdit As IFulcrum

                moFulcrumEditor.GetValues(oFulcrumEdit, Nothing, Nothing, bTemp, bTemp)
                If oFulcrumEdit Is Nothing = False _
                        And (mcolFulcrums.Contains(oFulcrumEdit.FulcrumID) = False _
                            Or oFulcrumEdit.Active = False) Then
                    If StrComp(sSymbol, oFulcrumEdit.Symbol, CompareMethod.Text) = 0 _
                                And StrComp(sCountry, oFulcrumEdit.Country, CompareMethod.Text) = 0 _
                                And StrComp(sExchange, oFulcrumEdit.Exchange, CompareMethod.Text) = 0 _
                                And nSymbolType.CompareTo(oFulcrumEdit.SymbolType) = 0 Then

                        tStateInfo.AddFulcrum(True, _
                                    (oFulcrumEdit.State = AlbeTix.IFulcrum.enuFulcrumState.Armed), _
                                    oFulcrumEdit.ArmedCondition, _
                                    oFulcrumEdit.TradeCondition, _
                                    oFulcrumEdit.FulcrumLevel, _
                                    oFulcrumEdit.TradingUpperCushionLevel, _
                                    oFulcrumEdit.TradingLowerCushionLevel, _
                                    oFulcrumEdit.Periodicity, _
                                    oFulcrumEdit.Compression, _
                                    -1)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports whether an ID is in the ID-keyed cache. Returns False when that cache does not
    ''' exist.
    ''' </summary>
    Private Function FulcrumLoaded(ByVal nFulcrumID As Integer) As Boolean Implements AlbeTix.IFulcrumManager.FulcrumLoaded
        If mcolFulcrums Is Nothing Then Exit Function

        Return mcolFulcrums.Contains(nFulcrumID)
    End Function

    ''' <summary>
    ''' Looks the fulcrum up by the graph's tag and draws its cached values with bEditing = False.
    ''' Returns False for a Nothing or unknown graph.
    ''' </summary>
    Private Function UpdateGraph(ByVal oDP As CNSDPBase, ByVal oGraph As AlbeTix.IOTGraph) As Boolean Implements AlbeTix.IFulcrumManager.UpdateGraph
        If oGraph Is Nothing = True Then Exit Function

        If mcolFulcrums.Contains(CInt(oGraph.GetTag)) = False Then Exit Function

        Dim oFulcrum As AlbeTix.IFulcrum
        oFulcrum = mcolFulcrums(CInt(oGraph.GetTag))

        Return UpdateGraph(oDP, oGraph, oFulcrum, False)
    End Function

    ''' <summary>
    ''' Returns the cache object the manager itself works on, so changes the caller makes appear in
    ''' the manager.
    ''' </summary>
    Private Function Fulcrums() As SortedList Implements AlbeTix.IFulcrumManager.Fulcrums
        Return mcolFulcrums
    End Function

    ' IOTDataNotify
    Private ReadOnly Property DataNotifyName() As String Implements AlbeTix.IOTDataNotify.Name
        Get
            ' Both notification interfaces report the same name string.
            Return "FulcrumManager"
        End Get
    End Property

    ''' <summary>
    ''' This listener reports that it is not a chart.
    ''' </summary>
    Private ReadOnly Property oIsChart() As Boolean Implements AlbeTix.IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

    Private Sub oNotifyBars(ByVal oRTData As AlbeTix.IOTRTData, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements AlbeTix.IOTDataNotify.NotifyBars
        ' Nothing to do
    End Sub

    Private Sub oNotifyChange(ByVal oRTData As AlbeTix.IOTRTData, ByVal nMessage As AlbeTix.enuDataChangedType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTDataNotify.NotifyChange
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Processing is skipped when the client does not support the utility's current mode. Otherwise
    ''' the ticked symbol's fulcrums are evaluated; the bTrade and bLastTick flags play no part.
    ''' </summary>
    Private Sub oNotifyTick(ByVal oRTData As AlbeTix.IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements AlbeTix.IOTDataNotify.NotifyTick
        If moClient.SupportedMode(moOTUtility.Mode) = False Then Exit Sub

        ProcessFulcrums(oRTData)
    End Sub

    ' INSAnalyzeNotify
    Private ReadOnly Property AnalyzeNotifyName() As String Implements AlbeTix.INSAnalyzeNotify.Name
        Get
            Return "FulcrumManager"
        End Get
    End Property

    ''' <summary>
    ''' Also drives fulcrum processing after an analysis vote. Periodicities ordered below
    ''' NinetySecond are ignored outside simulation mode, as are votes when the client does not
    ''' support the current mode. The vote's signal values are not used; only the symbol's data
    ''' object is looked up and processed.
    ''' </summary>
    Private Sub oNotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer) Implements AlbeTix.INSAnalyzeNotify.NotifyVote
        Dim oData As AlbeTix.IOTRTData = Nothing

        If nPeriodicity < AlbeTix.enuPeriodicity.NinetySecond AndAlso moOTUtility.SimMode() = False Then Exit Sub

        If moClient.SupportedMode(moOTUtility.Mode) = False Then Exit Sub

        If moDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) = True Then
            oData = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            If Not oData Is Nothing Then
                ProcessFulcrums(oData)
            End If
        End If
    End Sub

#End Region

#Region " Private Methods "

    Private Function UpdateGraph(ByVal oDP As AlbeTix.CNSDPBase, ByVal oGraph As AlbeTix.IOTGraph, ByVal oFulcrum As IFulcrum, ByVal bEditing As Boolean) As Boolean
        ' Nothing happens without both a graph and a fulcrum; the function then returns False.
        If oGraph Is Nothing = True Then Exit Function
        If oFulcrum Is Nothing = True Then Exit Function

        Dim dLastDate As Date
        Dim fLastClose As Double
        Dim nLastRecord As Integer

        moDataManager.GetLastBarInfo(oDP, nLastRecord, dLastDate, fLastClose)

        ' Pushes the fulcrum's condition, cushion flags, sizes, units, ATR periods and dates into
        ' the numbered graph properties. UpdateFulcrum reads some of them back after a drag.
        oGraph.SetProperties(223, oFulcrum.TradeCondition)
        oGraph.SetProperties(221, oFulcrum.FulcrumCushionActive)
        oGraph.SetProperties(220, oFulcrum.TradingCushionActive)
        oGraph.SetProperties(217, oFulcrum.FulcrumCushion)
        oGraph.SetProperties(216, oFulcrum.TradingCushion)
        oGraph.SetProperties(219, oFulcrum.FulcrumCushionUnit)
        oGraph.SetProperties(218, oFulcrum.TradingCushionUnit)
        oGraph.SetProperties(222, oFulcrum.ATRPeriods)
        oGraph.SetProperties(224, oFulcrum.DateActivated)
        oGraph.SetProperties(225, oFulcrum.DateExpired)
        ' True only for an inactive fulcrum with a positive ID.
        oGraph.SetProperties(226, Not oFulcrum.Active And oFulcrum.FulcrumID > 0)

        Dim nLastFulcrumRec As Integer
        ' Property 228, the record where the drawn line ends, has three cases. An active or edited
        ' AlwaysActive fulcrum ends at TBO of the last bar. Any other active or edited fulcrum
        ' ends at TBO(activation bar) + PeriodsActive; for example, TBO 480 with 5 periods gives
        ' 485. An inactive fulcrum ends at TBO of its expiry bar. A date that is not found falls
        ' back to the last bar.
        If oFulcrum.Active = True Or bEditing = True Then
            If oFulcrum.AlwaysActive = True Then
                nLastFulcrumRec = oDP.TBO(nLastRecord)
            Else
                Dim nActivatedRec As Integer
                nActivatedRec = oDP.FindRecordByDate(oFulcrum.DateActivated)
                If nActivatedRec < 0 Then nActivatedRec = nLastRecord
                nLastFulcrumRec = oDP.TBO(nActivatedRec) + oFulcrum.PeriodsActive
            End If
        Else
            Dim nExpiredRec As Integer = oDP.FindRecordByDate(oFulcrum.DateExpired)
            If nExpiredRec < 0 Then nExpiredRec = nLastRecord
            nLastFulcrumRec = oDP.TBO(nExpiredRec)
        End If

        oGraph.SetProperties(228, nLastFulcrumRec)

        Return True
    End Function

    ''' <summary>
    ''' Evaluates the line from the two anchors at dCalcDate, then sets the four cushion bounds
    ''' around that level. The cushion offsets are sized from the bar at nActivatedRec using
    ''' ATRPeriods and each cushion's unit. An inactive cushion collapses both of its bounds onto
    ''' the line. Returns True only when the level could be computed; otherwise the cushion fields
    ''' are untouched, and ProcessFulcrums then marks the fulcrum Completed.
    ''' </summary>
    Private Function CalculateFulcrumLevels(ByVal oFulcrum As AlbeTix.IFulcrum, _
                                            ByVal oDP As AlbeTix.CNSDPBase, _
                                            ByVal dCalcDate As DateTime, _
                                            ByVal nActivatedRec As Integer) As Boolean
        If COrderUtils.CalculateFulcrumLevel(oDP, oFulcrum.Date1, oFulcrum.Date2, oFulcrum.Price1, oFulcrum.Price2, dCalcDate, oFulcrum.FulcrumLevel) = True Then

            If oFulcrum.FulcrumCushionActive = True Then
                oFulcrum.FulcrumUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.FulcrumCushionUnit, oFulcrum.FulcrumLevel, False)
                oFulcrum.FulcrumLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.Down, oFulcrum.FulcrumCushionUnit, oFulcrum.FulcrumLevel, False)
            Else
                oFulcrum.FulcrumUpperCushionLevel = oFulcrum.FulcrumLevel
                oFulcrum.FulcrumLowerCushionLevel = oFulcrum.FulcrumLevel
            End If

            If oFulcrum.TradingCushionActive = True Then
                oFulcrum.TradingUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.TradingCushionUnit, oFulcrum.FulcrumLevel, False)
                oFulcrum.TradingLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.Down, oFulcrum.TradingCushionUnit, oFulcrum.FulcrumLevel, False)
            Else
                oFulcrum.TradingUpperCushionLevel = oFulcrum.FulcrumLevel
                oFulcrum.TradingLowerCushionLevel = oFulcrum.FulcrumLevel
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs on every tick or vote for a symbol and walks that symbol's fulcrum IDs in list order.
    ''' For each one it takes a snapshot, reactivates it if allowed, ages and analyses it while no
    ''' trade plan is active, and on a fire completes the other fulcrums and requests a trade plan.
    ''' Inactive fulcrums move from Fired to CancelPending to Completed. Changes are saved and
    ''' redrawn only when the fulcrum differs from its snapshot. The loop stops after a fire.
    ''' </summary>
    Private Sub ProcessFulcrums(ByVal oData As AlbeTix.IOTRTData)
        If oData Is Nothing Then Exit Sub

        Dim bStillValid As Boolean

        Dim sSymbolKey As String

        If Not oData Is Nothing Then
            sSymbolKey = CFulcrumUtil.CollectionKey(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
        Else
            sSymbolKey = CFulcrumUtil.CollectionKey(CFulcrumUtil.AllSymbols, CFulcrumUtil.DefaultCountry, CFulcrumUtil.DefaultExchange, CFulcrumUtil.DefaultSymbolType)
        End If

        If mcolFulcrumTracker.Contains(sSymbolKey) = False Then Exit Sub

        If mcolFulcrumTracker.Item(sSymbolKey) Is Nothing = True Then Exit Sub

        Dim colFulcrums As ArrayList
        colFulcrums = CType(mcolFulcrumTracker.Item(sSymbolKey), ArrayList)

        Dim nFulcrumIndex As Integer

        For nFulcrumIndex = 0 To colFulcrums.Count - 1
            bStillValid = False

            Dim nFulcrumID As Integer
            nFulcrumID = CInt(colFulcrums.Item(nFulcrumIndex))

            Dim oFulcrum As AlbeTix.IFulcrum
            oFulcrum = mcolFulcrums(nFulcrumID)

            Dim oTestFulcrum As AlbeTix.IFulcrum
            ' The clone is compared with IComparable.CompareTo further down. Only a real
            ' difference costs a store write, list update and chart redraw.
            oTestFulcrum = oFulcrum.Clone

            ' Completed fulcrums are skipped unless they still have reactivations left.
            If Not (oFulcrum.State = IFulcrum.enuFulcrumState.Completed) Or oFulcrum.ReActivateCount > 0 Then
                Dim oDP As AlbeTix.CNSDPBase
                ' The data provider matches the fulcrum's own periodicity and compression, so
                ' fulcrums on different timeframes of one symbol are measured on their own bars.
                oDP = CType(oData.DP(oFulcrum.Periodicity, oFulcrum.Compression), CNSDPBase)

                If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                    Dim dDateExpired As Date
                    Dim nLastRec As Integer
                    Dim dLastDate As Date
                    Dim fLastClose As Double

                    moDataManager.GetLastBarInfo(oDP, nLastRec, dLastDate, fLastClose)

                    If oFulcrum.Active = False Then
                        ' A reactivation waits until the symbol has no active trade plan, and each
                        ' one uses up one count. Example: a count of 2 becomes 1, the activation
                        ' date moves to the last bar, and the PeriodsActive countdown starts
                        ' again.
                        If oFulcrum.ReActivateCount > 0 Then
                            If moTradePlanManager.HasActiveTradePlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType) = False Then
                                oFulcrum.State = AlbeTix.IFulcrum.enuFulcrumState.Active
                                oFulcrum.DateActivated = dLastDate
                                oFulcrum.DateExpired = Nothing
                                oFulcrum.ReActivateCount -= 1
                                moTradePlanManager.ClearCompletedPlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
                            End If
                        End If
                    End If

                    If oFulcrum.Active Then
                        Dim fLastBarClose As Single = oDP.Close(nLastRec)

                        ' The default expiry is the last bar. It is used when the level cannot be
                        ' computed, and replaced by the computed expiry when the period count runs
                        ' out.
                        dDateExpired = dLastDate

                        oFulcrum.DateLastAnalyzed = dLastDate

                        ' While the symbol has an active trade plan, active fulcrums are neither
                        ' aged nor analysed; only DateLastAnalyzed moves.
                        If Not moTradePlanManager.HasActiveTradePlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType) Then
                            Dim nActivatedRec As Integer
                            nActivatedRec = oDP.FindRecordByDate(oFulcrum.DateActivated)

                            ' When DateActivated does not match a record of this data provider,
                            ' nothing else changes on this pass.
                            If nActivatedRec >= 0 Then
                                If oFulcrum.AlwaysActive = False Then
                                    ' The activation bar counts as the first period. Example:
                                    ' PeriodsActive 5, activated at record 100; at record 103, 2
                                    ' periods remain. At record 105 the count is 0, the expiry
                                    ' becomes Date(104), the fifth bar, and the state becomes
                                    ' Completed.
                                    oFulcrum.PeriodsRemaining = Math.Max(oFulcrum.PeriodsActive - (nLastRec - nActivatedRec), 0)

                                    If oFulcrum.PeriodsRemaining = 0 Then
                                        dDateExpired = oDP.Date(nActivatedRec + oFulcrum.PeriodsActive - 1)
                                        oFulcrum.State = AlbeTix.IFulcrum.enuFulcrumState.Completed
                                    End If
                                End If

                                ' Checked again because the block above may have completed the
                                ' fulcrum. In that case bStillValid stays False, and the Completed
                                ' step below stamps the computed expiry date.
                                If oFulcrum.Active Then
                                    bStillValid = CalculateFulcrumLevels(oFulcrum, oDP, dLastDate, nActivatedRec)

                                    If bStillValid = True Then
                                        Dim nOrderAction As IOrder.enuOrderAction
                                        Dim fOrderCushionLevel As Single

                                        ' The full bar range from activation to now is replayed on
                                        ' every pass. This is how arming on earlier bars is found
                                        ' again, and it lets a break on any bar since activation
                                        ' fire on the next tick.
                                        nOrderAction = AnalyzeFulcrum(oFulcrum, oDP, nActivatedRec, nLastRec, fOrderCushionLevel)

                                        If nOrderAction <> IOrder.enuOrderAction.Undefined Then
                                            oFulcrum.State = IFulcrum.enuFulcrumState.Fired
                                            oFulcrum.DateExpired = dLastDate

                                            ' The utility is notified through its IFulcrumNotify
                                            ' interface. The symbol's other fulcrums are then
                                            ' completed, so only one fulcrum per symbol fires. The
                                            ' trade plan uses the cushion price returned by
                                            ' AnalyzeFulcrum, plus the fulcrum's template,
                                            ' account, action and InitialQuantity.
                                            CType(moOTUtility, IFulcrumNotify).FulcrumFired(oFulcrum)
                                            DisableAllOtherFulcrums(colFulcrums, dLastDate, oFulcrum.FulcrumID)

                                            Dim sError As String
                                            ' A plan that cannot be created is logged and shown in
                                            ' an alert, and a started plan is logged. In both
                                            ' cases the fulcrum stays Fired, and the next pass
                                            ' moves it to CancelPending.
                                            If moTradePlanManager.CreateTradePlanFromFulcrum(oDP, nLastRec, fOrderCushionLevel, moOTUtility.ProfileName, oFulcrum.TradePlan, oFulcrum.AccountName, nOrderAction, oFulcrum.InitialQuantity, False, sError) = False Then
                                                CLogUtils.LogIt(String.Format("{0}, {1}: Fulcrum failed to start trade plan (FulcrumID: {2}, Trade Plan: {3}, Error: {4})", oFulcrum.Symbol, oFulcrum.Exchange, oFulcrum.FulcrumID, oFulcrum.TradePlan, sError), CLogUtils.enuLogFrequency.Always)
                                                Dim oAlert As New frmAlert
                                                oAlert.ShowAlert(modLocalize.TL("Processing Trade Plan for Fulcrum Failed!"), modLocalize.TL("Processing Trade Plan for '%1' Fulcrum failed with reason: '%2'.", oFulcrum.Symbol, LTrim(sError)), 60)
                                            Else
                                                CLogUtils.LogIt(String.Format("{0}, {1}: Fulcrum started trade plan (FulcrumID: {2}, Trade Plan: {3})", oFulcrum.Symbol, oFulcrum.Exchange, oFulcrum.FulcrumID, oFulcrum.TradePlan), CLogUtils.enuLogFrequency.Always)
                                            End If
                                        End If
                                    End If
                                End If

                                If bStillValid = False Then
                                    oFulcrum.State = IFulcrum.enuFulcrumState.Completed
                                    oFulcrum.DateExpired = dDateExpired
                                End If
                            End If
                        End If
                    Else    ' inactive
                        ' A fired, now inactive fulcrum moves to CancelPending. It becomes
                        ' Completed once the symbol has no active plan and no reactivations are
                        ' left. With reactivations left it stays CancelPending, and the
                        ' reactivation branch above restarts it when the plan is gone.
                        If oFulcrum.State = IFulcrum.enuFulcrumState.Fired Then
                            oFulcrum.State = IFulcrum.enuFulcrumState.CancelPending
                        End If

                        If oFulcrum.State = IFulcrum.enuFulcrumState.CancelPending Then
                            If Not moTradePlanManager.HasActiveTradePlan(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType) Then
                                If oFulcrum.ReActivateCount = 0 Then
                                    oFulcrum.State = IFulcrum.enuFulcrumState.Completed
                                End If
                            End If
                        End If
                    End If

                    ' Saving and redrawing happen only on a real change. The graph is redrawn only
                    ' when one is found for this fulcrum ID, but the store and the list are always
                    ' updated.
                    If CType(oFulcrum, IComparable).CompareTo(oTestFulcrum) <> 0 Then
                        Dim oGraph As AlbeTix.IOTGraph
                        oGraph = moOTUtility.GetGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, AlbeTix.enuGraphType.ihGraph, oFulcrum.FulcrumID)
                        If Not oGraph Is Nothing Then
                            UpdateGraph(oDP, oGraph, oFulcrum, False)
                            moOTUtility.RefreshChart(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
                        End If

                        moFulcrumData.UpdateFulcrum(oFulcrum)
                        moFulcrumList.UpdateFulcrum(oFulcrum)
                    End If

                    ' if the fulcrum just fired, drop out and let trade plan process
                    If oFulcrum.State = IFulcrum.enuFulcrumState.Fired Then Exit For
                End If
            End If
        Next nFulcrumIndex
    End Sub

    ''' <summary>
    ''' Evaluates only Active or Armed fulcrums; any other state returns Undefined. BreakAbove runs
    ''' the long test (a fire gives Buy), BreakBelow runs the short test (a fire gives Short), and
    ''' BreakBoth runs both. When both fire, Short and its cushion level win because they are
    ''' assigned second. fOrderCushionLevel is written only on a fire.
    ''' </summary>
    Private Function AnalyzeFulcrum(ByVal oFulcrum As AlbeTix.IFulcrum, _
                                    ByVal oDP As AlbeTix.CNSDPBase, _
                                    ByVal nActivatedRec As Integer, _
                                    ByVal nCurrentRec As Integer, _
                                    ByRef fOrderCushionLevel As Single) As AlbeTix.IOrder.enuOrderAction

        If oFulcrum.State <> IFulcrum.enuFulcrumState.Active And oFulcrum.State <> IFulcrum.enuFulcrumState.Armed Then Exit Function

        Dim bArmedLow As Boolean
        Dim bArmedHigh As Boolean
        Dim bFiredLow As Boolean
        Dim bFiredHigh As Boolean
        Dim fOrderCushionLevelLow As Single
        Dim fOrderCushionLevelHigh As Single
        Dim nOrderAction As IOrder.enuOrderAction = IOrder.enuOrderAction.Undefined

        If oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakBoth Then
            bFiredLow = TestFulcrumForLongs(oFulcrum, oDP, nActivatedRec, nCurrentRec, bArmedLow, fOrderCushionLevelLow)
            If bFiredLow = True Then
                nOrderAction = AlbeTix.IOrder.enuOrderAction.Buy
                fOrderCushionLevel = fOrderCushionLevelLow
            End If

            bFiredHigh = TestFulcrumForShorts(oFulcrum, oDP, nActivatedRec, nCurrentRec, bArmedHigh, fOrderCushionLevelHigh)
            If bFiredHigh = True Then
                nOrderAction = AlbeTix.IOrder.enuOrderAction.Short
                fOrderCushionLevel = fOrderCushionLevelHigh
            End If
        ElseIf oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakAbove Then
            bFiredLow = TestFulcrumForLongs(oFulcrum, oDP, nActivatedRec, nCurrentRec, bArmedLow, fOrderCushionLevelLow)
            If bFiredLow = True Then
                nOrderAction = AlbeTix.IOrder.enuOrderAction.Buy
                fOrderCushionLevel = fOrderCushionLevelLow
            End If
        ElseIf oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakBelow Then
            bFiredHigh = TestFulcrumForShorts(oFulcrum, oDP, nActivatedRec, nCurrentRec, bArmedHigh, fOrderCushionLevelHigh)
            If bFiredHigh = True Then
                nOrderAction = AlbeTix.IOrder.enuOrderAction.Short
                fOrderCushionLevel = fOrderCushionLevelHigh
            End If
        End If

        ' Arming on either side stores Armed with ArmedCondition BreakAbove (long), BreakBelow
        ' (short) or BreakBoth. Nothing here sets an Armed fulcrum back to Active when neither
        ' side arms on the replay.
        If bArmedLow = True Or bArmedHigh = True Then
            oFulcrum.State = IFulcrum.enuFulcrumState.Armed

            Select Case True
                Case bArmedLow And bArmedHigh
                    oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakBoth
                Case bArmedLow
                    oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakAbove
                Case bArmedHigh
                    oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakBelow
            End Select
        End If

        Return nOrderAction
    End Function

    ''' <summary>
    ''' Replays bars from nActivatedRec to nCurrentRec. Each bar evaluates the line at that bar's
    ''' date and a zone from the fulcrum cushion (or the trading cushion, or the line itself), with
    ''' the trigger at the trading cushion above the line. Once armed it stays armed, and the first
    ''' bar that meets the trade rule returns True. fTradingCushionLevel is the trigger for the bar
    ''' reached, and bArmed tells the caller whether arming happened. Returns False at once for
    ''' BreakBelow.
    ''' </summary>
    Private Function TestFulcrumForLongs(ByVal oFulcrum As AlbeTix.IFulcrum, _
                                        ByVal oDP As AlbeTix.CNSDPBase, _
                                        ByVal nActivatedRec As Integer, _
                                        ByVal nCurrentRec As Integer, _
                                        ByRef bArmed As Boolean, _
                                        ByRef fTradingCushionLevel As Single) As Boolean

        Dim fFulcrumLevel As Single
        Dim nFulcrumPointer As Integer
        Dim bFulcrumCalculated As Boolean
        Dim fFulcrumLowerCushionLevel As Single
        Dim fFulcrumUpperCushionLevel As Single
        Dim fLastTradingCushionLevel As Single

        If oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakBelow Then Exit Function

        bArmed = False

        For nFulcrumPointer = nActivatedRec To nCurrentRec
            bFulcrumCalculated = COrderUtils.CalculateFulcrumLevel(oDP, oFulcrum.Date1, oFulcrum.Date2, oFulcrum.Price1, oFulcrum.Price2, oDP.Date(nFulcrumPointer), fFulcrumLevel)

            If bFulcrumCalculated = True Then
                If oFulcrum.FulcrumCushionActive = True Then
                    fFulcrumLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.Down, oFulcrum.FulcrumCushionUnit, fFulcrumLevel, False)
                    fFulcrumUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.FulcrumCushionUnit, fFulcrumLevel, False)
                ElseIf oFulcrum.TradingCushionActive = True Then
                    fFulcrumLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.Down, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                    fFulcrumUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                Else
                    fFulcrumLowerCushionLevel = fFulcrumLevel
                    fFulcrumUpperCushionLevel = fFulcrumLevel
                End If

                If oFulcrum.TradingCushionActive = True Then
                    fTradingCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                Else
                    fTradingCushionLevel = fFulcrumLevel
                End If

                ' Arming has three paths. The Close rule uses the previous bar's close, so the
                ' activation bar cannot arm. Otherwise, on the activation bar an earlier stored
                ' long-side arming is kept, or that bar's close is tested. On later bars the Low
                ' is tested, or the Close when ArmWithinZone is set.
                If bArmed = False Then
                    If oFulcrum.ArmedRule = IFulcrum.enuFulcrumArmedRule.Close Then
                        If nFulcrumPointer > nActivatedRec Then
                            bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer - 1), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, True)
                        End If
                    Else
                        If nFulcrumPointer = nActivatedRec Then
                            ' Keeps an arming found on an earlier call, since every replay
                            ' restarts at the activation bar and might otherwise miss a touch that
                            ' happened on bars since replaced by fresher data.
                            bArmed = oFulcrum.State = IFulcrum.enuFulcrumState.Armed AndAlso (oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakBoth OrElse oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakAbove)

                            If bArmed = False Then
                                bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, True)
                            End If
                        Else
                            If oFulcrum.ArmWithinZone = False Then
                                bArmed = Armed(oFulcrum, oDP.Low(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, True)
                            Else
                                bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, True)
                            End If
                        End If
                    End If
                End If

                ' Arming and firing can happen on the same bar. Example: zone 99.5 to 100.5 with
                ' trigger 101; a bar with Low 100.3 arms it (100.3 <= 100.5), and its High of
                ' 101.2 reaches 101, so it fires on that bar.
                If bArmed = True Then
                    If oFulcrum.TradeRule = IFulcrum.enuFulcrumTradeRule.Close Then
                        If nFulcrumPointer > nActivatedRec Then
                            ' Under the Close rule, the previous bar's close is compared with the
                            ' previous bar's trigger, kept in fLastTradingCushionLevel, so a fire
                            ' lags the break by one bar.
                            If oDP.Close(nFulcrumPointer - 1) >= fLastTradingCushionLevel Then
                                Return True
                            End If
                        End If
                    Else
                        If nFulcrumPointer = nActivatedRec Then
                            If oDP.Close(nFulcrumPointer) >= fTradingCushionLevel Then
                                Return True
                            End If
                        Else
                            If oDP.High(nFulcrumPointer) >= fTradingCushionLevel Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

            ' Saved at the end of each pass for the next bar's Close-rule comparison. It is also
            ' updated on bars where the level could not be computed.
            fLastTradingCushionLevel = fTradingCushionLevel
        Next nFulcrumPointer
    End Function

    ''' <summary>
    ''' Mirror of the long test. The trigger is the trading cushion below the line, a bar arms when
    ''' its High (or Close with ArmWithinZone) is at or above the zone's lower bound, and it fires
    ''' when the Low reaches the trigger. Example: zone 99.5 to 100.5 with trigger 99; a bar with
    ''' High 99.7 and Low 98.8 arms and fires. Returns False at once for BreakAbove.
    ''' </summary>
    Private Function TestFulcrumForShorts(ByVal oFulcrum As AlbeTix.IFulcrum, _
                                        ByVal oDP As AlbeTix.CNSDPBase, _
                                        ByVal nActivatedRec As Integer, _
                                        ByVal nCurrentRec As Integer, _
                                        ByRef bArmed As Boolean, _
                                        ByRef fTradingCushionLevel As Single) As Boolean

        Dim fFulcrumLevel As Single
        Dim nFulcrumPointer As Integer
        Dim bFulcrumCalculated As Boolean
        Dim fFulcrumLowerCushionLevel As Single
        Dim fFulcrumUpperCushionLevel As Single
        Dim fLastTradingCushionLevel As Single

        If oFulcrum.TradeCondition = IFulcrum.enuFulcrumTradeCondition.BreakAbove Then Exit Function

        bArmed = False

        For nFulcrumPointer = nActivatedRec To nCurrentRec
            bFulcrumCalculated = COrderUtils.CalculateFulcrumLevel(oDP, oFulcrum.Date1, oFulcrum.Date2, oFulcrum.Price1, oFulcrum.Price2, oDP.Date(nFulcrumPointer), fFulcrumLevel)

            If bFulcrumCalculated = True Then
                If oFulcrum.FulcrumCushionActive = True Then
                    fFulcrumLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.Down, oFulcrum.FulcrumCushionUnit, fFulcrumLevel, False)
                    fFulcrumUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.FulcrumCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.FulcrumCushionUnit, fFulcrumLevel, False)
                ElseIf oFulcrum.TradingCushionActive = True Then
                    fFulcrumLowerCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.Down, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                    fFulcrumUpperCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.ctAboveEntry, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                Else
                    fFulcrumLowerCushionLevel = fFulcrumLevel
                    fFulcrumUpperCushionLevel = fFulcrumLevel
                End If

                If oFulcrum.TradingCushionActive = True Then
                    fTradingCushionLevel = COrderUtils.GetPriceFromOffset(oDP, nActivatedRec, oFulcrum.ATRPeriods, oFulcrum.TradingCushion, IOrder.enuOffsetDirection.Down, oFulcrum.TradingCushionUnit, fFulcrumLevel, False)
                Else
                    fTradingCushionLevel = fFulcrumLevel
                End If

                If bArmed = False Then
                    If oFulcrum.ArmedRule = IFulcrum.enuFulcrumArmedRule.Close Then
                        If nFulcrumPointer > nActivatedRec Then
                            bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer - 1), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, False)
                        End If
                    Else
                        If nFulcrumPointer = nActivatedRec Then
                            ' Keeps an earlier stored short-side arming when the replay restarts
                            ' at the activation bar.
                            bArmed = oFulcrum.State = IFulcrum.enuFulcrumState.Armed AndAlso (oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakBoth OrElse oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.BreakBelow)

                            If bArmed = False Then
                                bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, False)
                            End If
                        Else
                            If oFulcrum.ArmWithinZone = False Then
                                bArmed = Armed(oFulcrum, oDP.High(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, False)
                            Else
                                bArmed = Armed(oFulcrum, oDP.Close(nFulcrumPointer), fFulcrumLowerCushionLevel, fFulcrumUpperCushionLevel, False)
                            End If
                        End If
                    End If
                End If

                If bArmed = True Then
                    If oFulcrum.TradeRule = IFulcrum.enuFulcrumTradeRule.Close Then
                        If nFulcrumPointer > nActivatedRec Then
                            ' Close-rule short fire: the previous close must be at or below the
                            ' previous bar's trigger level.
                            If oDP.Close(nFulcrumPointer - 1) <= fLastTradingCushionLevel Then
                                Return True
                            End If
                        End If
                    Else
                        If nFulcrumPointer = nActivatedRec Then
                            If oDP.Close(nFulcrumPointer) <= fTradingCushionLevel Then
                                Return True
                            End If
                        Else
                            If oDP.Low(nFulcrumPointer) <= fTradingCushionLevel Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

            fLastTradingCushionLevel = fTradingCushionLevel
        Next nFulcrumPointer
    End Function

    ''' <summary>
    ''' Long side arms when the price is at or below the zone's upper bound; short side arms when it
    ''' is at or above the lower bound. With ArmWithinZone and at least one cushion active, either
    ''' side requires the price inside the zone. Example: for a zone of 99.5 to 100.5, a price of 99
    ''' arms longs normally but not within-zone.
    ''' </summary>
    Private Function Armed(ByVal oFulcrum As AlbeTix.IFulcrum, ByVal fPrice As Single, _
                                    ByVal fFulcrumLowerCushionLevel As Single, _
                                    ByVal fFulcrumUpperCushionLevel As Single, _
                                    ByVal bLong As Boolean) As Boolean
        ' Without any active cushion, both bounds equal the line, so a within-zone test would need
        ' an exact price match. The one-sided test is used instead.
        Dim bNoCushion As Boolean = Not (oFulcrum.FulcrumCushionActive OrElse oFulcrum.TradingCushionActive)

        If bLong = True Then
            If oFulcrum.ArmWithinZone = True And bNoCushion = False Then
                Return fPrice >= fFulcrumLowerCushionLevel AndAlso fPrice <= fFulcrumUpperCushionLevel
            Else
                Return fPrice <= fFulcrumUpperCushionLevel
            End If
        Else
            If oFulcrum.ArmWithinZone = True And bNoCushion = False Then
                Return fPrice >= fFulcrumLowerCushionLevel AndAlso fPrice <= fFulcrumUpperCushionLevel
            Else
                Return fPrice >= fFulcrumLowerCushionLevel
            End If
        End If
    End Function

    ''' <summary>
    ''' Marks every listed fulcrum except nExcludeID as Completed with the given expiry. Each one is
    ''' saved, its list row updated, and its graph redrawn when one exists. Symbols are collected by
    ''' CollectionKey, so each affected chart is refreshed once after the loop, not once per
    ''' fulcrum.
    ''' </summary>
    Private Sub DisableAllOtherFulcrums(ByVal colFulcrumIDs As ArrayList, ByVal dDateExpired As Date, ByVal nExcludeID As Integer)
        Dim colSymbols As New SortedList
        Dim nIndex As Integer
        Dim nFulcrumID As Integer

        If colFulcrumIDs Is Nothing Then Exit Sub

        For nIndex = 0 To colFulcrumIDs.Count - 1
            nFulcrumID = CInt(colFulcrumIDs.Item(nIndex))

            If nFulcrumID <> nExcludeID Then
                Dim oFulcrum As IFulcrum
                oFulcrum = mcolFulcrums(nFulcrumID)

                ' Every other ID is completed whatever its current state, including ones already
                ' completed or still CancelPending.
                oFulcrum.State = IFulcrum.enuFulcrumState.Completed
                oFulcrum.DateExpired = dDateExpired

                moFulcrumData.UpdateFulcrum(oFulcrum)
                moFulcrumList.UpdateFulcrum(oFulcrum)

                Dim oGraph As AlbeTix.IOTGraph
                oGraph = moOTUtility.GetGraph(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression, AlbeTix.enuGraphType.ihGraph, oFulcrum.FulcrumID)
                If Not oGraph Is Nothing Then
                    Dim oDP As AlbeTix.CNSDPBase
                    oDP = moDataManager.GetDP(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, oFulcrum.Periodicity, oFulcrum.Compression)

                    UpdateGraph(oDP, oGraph, oFulcrum, False)

                    Dim sKey As String = CFulcrumUtil.CollectionKey(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)
                    If colSymbols.Contains(sKey) = False Then
                        Dim oSymbol As AlbeTix.tSymbol
                        oSymbol = New AlbeTix.tSymbol
                        oSymbol.sName = oFulcrum.Symbol
                        oSymbol.sCountry = oFulcrum.Country
                        oSymbol.sExchange = oFulcrum.Exchange
                        oSymbol.nSymbolType = oFulcrum.SymbolType
                        colSymbols.Add(sKey, oSymbol)
                    End If
                End If
            End If
        Next nIndex

        For Each oSymbol As AlbeTix.tSymbol In colSymbols.Values
            moOTUtility.RefreshChart(oSymbol.sName, oSymbol.sCountry, oSymbol.sExchange, oSymbol.nSymbolType)
        Next
    End Sub

#End Region

#Region " Fulcrum Tracking "

    ''' <summary>
    ''' A Nothing or empty list leaves both caches as they are; otherwise both are cleared and
    ''' rebuilt, one AddToCache call per loaded fulcrum.
    ''' </summary>
    Private Sub InitializeCache(ByVal colFulcrums As ArrayList)
        If colFulcrums Is Nothing = True Then Exit Sub
        If colFulcrums.Count = 0 Then Exit Sub

        mcolFulcrumTracker.Clear()
        mcolFulcrums.Clear()

        Dim oFulcrum As AlbeTix.IFulcrum
        For Each oFulcrum In colFulcrums
            AddToCache(oFulcrum)
        Next
    End Sub

    ''' <summary>
    ''' Keeps both maps in step: the ID is appended to its symbol's list once, and the object
    ''' replaces any cache entry with the same ID. moDataManager.Notify is called on every add,
    ''' including for symbols that are already tracked.
    ''' </summary>
    Private Sub AddToCache(ByVal oFulcrum As AlbeTix.IFulcrum)
        Dim colFulcrums As ArrayList
        Dim sCollectionKey As String = CFulcrumUtil.CollectionKey(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)

        If mcolFulcrumTracker.Contains(sCollectionKey) = True Then
            If mcolFulcrumTracker.Item(sCollectionKey) Is Nothing = False Then
                colFulcrums = CType(mcolFulcrumTracker.Item(sCollectionKey), ArrayList)
            Else
                colFulcrums = New ArrayList
            End If
        Else
            colFulcrums = New ArrayList
            mcolFulcrumTracker.Add(sCollectionKey, colFulcrums)
        End If

        If colFulcrums.Contains(oFulcrum.FulcrumID) = False Then colFulcrums.Add(oFulcrum.FulcrumID)

        ' SortedList.Add throws on a duplicate key, so an existing entry is removed first.
        ' Re-adding an edited fulcrum therefore replaces it.
        If mcolFulcrums.Contains(oFulcrum.FulcrumID) = True Then mcolFulcrums.Remove(oFulcrum.FulcrumID)

        mcolFulcrums.Add(oFulcrum.FulcrumID, oFulcrum)
        moDataManager.Notify(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, Me)
    End Sub

    ''' <summary>
    ''' Unknown IDs are ignored. The ID is removed from its symbol list, and the symbol key is
    ''' dropped when its list becomes empty. Only then is the symbol's data subscription removed, so
    ''' other fulcrums on the same symbol keep receiving ticks.
    ''' </summary>
    Private Sub RemoveFromCache(ByVal nFulcrumID As Integer)
        If mcolFulcrums.Contains(nFulcrumID) = True Then
            Dim oFulcrum As AlbeTix.IFulcrum
            Dim colFulcrums As ArrayList

            oFulcrum = mcolFulcrums(nFulcrumID)
            If oFulcrum Is Nothing = True Then Exit Sub

            Dim sCollectionKey As String = CFulcrumUtil.CollectionKey(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)

            If mcolFulcrumTracker.Contains(sCollectionKey) = True Then
                If mcolFulcrumTracker.Item(sCollectionKey) Is Nothing = False Then
                    colFulcrums = mcolFulcrumTracker.Item(sCollectionKey)

                    ' ArrayList.Remove matches the boxed integer by value and removes only the
                    ' first occurrence; AddToCache never adds an ID to the same list twice.
                    colFulcrums.Remove(nFulcrumID)
                    If colFulcrums.Count = 0 Then
                        mcolFulcrumTracker.Remove(sCollectionKey)
                    End If
                Else
                    mcolFulcrumTracker.Remove(sCollectionKey)
                End If
            End If

            If mcolFulcrumTracker.Contains(sCollectionKey) = False Then
                moDataManager.UnNotify(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType, Me)
            End If

            mcolFulcrums.Remove(nFulcrumID)
        End If
    End Sub

    Private Function ExistsInCache(ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean
        ' True when any fulcrum, in any state, is tracked for the symbol key.
        Dim sCollectionKey As String = CFulcrumUtil.CollectionKey(sSymbol, sCountry, sExchange, nSymbolType)

        Return mcolFulcrumTracker.Contains(sCollectionKey)
    End Function

    ' only returns true if there is an active fulcrum
    Private Function ActiveInCache(ByVal sSymbol As String, _
                                   ByVal sCountry As String, _
                                   ByVal sExchange As String, _
                                   ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean
        Dim sCollectionKey As String = CFulcrumUtil.CollectionKey(sSymbol, sCountry, sExchange, nSymbolType)
        Dim colFulcrums As ArrayList
        Dim nFulcrumIndex As Integer
        Dim nFulcrumID As Integer
        Dim oFulcrum As AlbeTix.IFulcrum

        If mcolFulcrumTracker.Contains(sCollectionKey) = True Then
            If mcolFulcrumTracker.Item(sCollectionKey) Is Nothing = True Then
                Return False
            End If

            colFulcrums = CType(mcolFulcrumTracker.Item(sCollectionKey), ArrayList)

            ' Returns on the first active fulcrum. Falling off the end returns the default False.
            For nFulcrumIndex = 0 To colFulcrums.Count - 1
                nFulcrumID = colFulcrums.Item(nFulcrumIndex)
                oFulcrum = CType(mcolFulcrums.Item(nFulcrumID), AlbeTix.IFulcrum)
                If oFulcrum.Active = True Then Return True
            Next
        End If

    End Function

    ''' <summary>
    ''' Copies the symbol's cached fulcrums into aoFulcrums in the order of its ID list and returns
    ''' the count. A missing key, a Nothing value or an empty list returns 0 and leaves the array
    ''' untouched.
    ''' </summary>
    Private Function GetFromCache(ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                    ByRef aoFulcrums() As AlbeTix.IFulcrum) As Integer
        Dim sCollectionKey As String = CFulcrumUtil.CollectionKey(sSymbol, sCountry, sExchange, nSymbolType)

        If mcolFulcrumTracker.Contains(sCollectionKey) = True Then
            If mcolFulcrumTracker.Item(sCollectionKey) Is Nothing = True Then
                Return 0
            End If

            Dim colFulcrums As ArrayList = CType(mcolFulcrumTracker.Item(sCollectionKey), ArrayList)
            If Not colFulcrums Is Nothing Then
                If colFulcrums.Count > 0 Then
                    ReDim aoFulcrums(colFulcrums.Count - 1)

                    Dim nFulcrumIndex As Integer
                    For nFulcrumIndex = 0 To colFulcrums.Count - 1
                        Dim nFulcrumID As Integer = colFulcrums.Item(nFulcrumIndex)
                        aoFulcrums(nFulcrumIndex) = CType(mcolFulcrums.Item(nFulcrumID), AlbeTix.IFulcrum)
                    Next

                    Return colFulcrums.Count
                End If
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Reads each default from the brokerage database INI, with a fallback when a key is missing.
    ''' The fallbacks are the library's default ATR periods, rule values of 1, limited life of 5
    ''' periods, an active fulcrum cushion of 0.5, an active trading cushion of 1.0, unit values of
    ''' 1, no reactivations and no within-zone arming.
    ''' </summary>
    Private Sub LoadFulcrumDefaults(ByVal oFulcrum As AlbeTix.IFulcrum)
        Dim oIni As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath(), OTBrokerageUtility2008.CDBUtils.INITableName())

        oFulcrum.ATRPeriods = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ATR_PERIODS, OTBrokerageUtility2008.COrderUtils.DefaultATRPeriods)
        oFulcrum.ArmedRule = CType(oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ARMED_RULE, 1), AlbeTix.IFulcrum.enuFulcrumArmedRule)
        oFulcrum.TradeRule = CType(oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADE_RULE, 1), AlbeTix.IFulcrum.enuFulcrumTradeRule)
        oFulcrum.AlwaysActive = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ALWAYS_ACTIVE, False)
        oFulcrum.PeriodsActive = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_PERIODS_ACTIVE, 5)
        oFulcrum.FulcrumCushion = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION, 0.5F)
        oFulcrum.FulcrumCushionActive = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION_ACTIVE, True)
        oFulcrum.FulcrumCushionUnit = CType(oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION_UNIT, 1), AlbeTix.IOrder.enuOffsetUnit)
        oFulcrum.TradingCushion = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION, 1.0F)
        oFulcrum.TradingCushionActive = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION_ACTIVE, True)
        oFulcrum.TradingCushionUnit = CType(oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION_UNIT, 1), AlbeTix.IOrder.enuOffsetUnit)
        oFulcrum.ReActivateCount = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_REACTIVATE_COUNT, 0)

        oFulcrum.ArmWithinZone = oIni.LoadData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ARM_WITHIN_ZONE, False)

        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the same keys LoadFulcrumDefaults reads. Enum values are stored with CInt, so the
    ''' loader can convert them back with CType.
    ''' </summary>
    Private Sub UpdateFulcrumDefaults(ByVal oFulcrum As AlbeTix.IFulcrum)
        Dim oIni As OTUtility2008.CIni

        oIni = New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath(), OTBrokerageUtility2008.CDBUtils.INITableName())
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ATR_PERIODS, oFulcrum.ATRPeriods)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ARMED_RULE, CInt(oFulcrum.ArmedRule))
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADE_RULE, CInt(oFulcrum.TradeRule))
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ALWAYS_ACTIVE, oFulcrum.AlwaysActive)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_PERIODS_ACTIVE, oFulcrum.PeriodsActive)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION, oFulcrum.FulcrumCushion)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION_ACTIVE, oFulcrum.FulcrumCushionActive)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_FULCRUM_CUSHION_UNIT, CInt(oFulcrum.FulcrumCushionUnit))
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION, oFulcrum.TradingCushion)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION_ACTIVE, oFulcrum.TradingCushionActive)
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_TRADING_CUSHION_UNIT, CInt(oFulcrum.TradingCushionUnit))
        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_REACTIVATE_COUNT, oFulcrum.ReActivateCount)

        oIni.SaveData(INI_SECTION_FULCRUM_SETTINGS, INI_ITEM_ARM_WITHIN_ZONE, oFulcrum.ArmWithinZone)

        oIni.Dispose()
    End Sub

End Class
