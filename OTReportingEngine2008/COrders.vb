Imports System.IO
Imports System.Runtime.InteropServices

Imports dao
Imports OTDataStoreAPI2008
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' ComClass exposes the public members to COM clients; the three GUID strings are the class,
''' interface and event identifiers, so changing them breaks any existing COM registration of this
''' class.
''' </summary>
<ComClass("0C1AC242-009D-479c-8293-DD10D376FBF2", "F667FC7C-B169-48e1-A327-FD5055936113", "7FC55868-A49E-493a-AA6A-B9F5839CD038")> _
Public Class COrders

    ''' <summary>
    ''' Name of the linked table that InitializeDB recreates in the results database on every call;
    ''' LoadOrders joins against it to restrict loaded symbols, GetSymbols passes it on, and Dispose
    ''' drops it again.
    ''' </summary>
    Const SYMBOLS_FILTER_TABLE As String = "_SymbolsFilter"
    Const RESULTS_DB_EXT As String = ".otr"
    Const PROFILE_DB_EXT As String = ".otp"
    Const RESULTS_FOLDER As String = "\Results\"
    Const PROFILE_FOLDER As String = "\Profiles\"
    ''' <summary>
    ''' Prefix of the per-strategy orders table; with the default strategy name the raw name is
    ''' "Orders_All Strategies" before SafeTableName is applied.
    ''' </summary>
    Const TABLE_NAME_BASE As String = "Orders_"

    ''' <summary>
    ''' Profile tables tried by InitializeDB for the symbol filter link, in this order: analyzed
    ''' symbols first, simulation symbols second, and the FocusList table when neither exists.
    ''' </summary>
    Friend Const ANALYZED_SYMBOLS_TABLE As String = "_AnalyzedSymbols"
    Friend Const SIMULATION_SYMBOLS_TABLE As String = "_SimulationSymbols"

    ''' <summary>
    ''' 2 ^ 14 = 16384 bytes per AppendChunk call in SaveOrderDataToBinary; a 40000 byte blob is
    ''' written as 16384, 16384 and then 7232 bytes.
    ''' </summary>
    Const CHUNK_SIZE As Integer = (2 ^ 14)

    ''' <summary>
    ''' Created once in InitializeDB against goDBResults; supplies the SymbolIndex that keys each
    ''' orders row and the name of the symbol table used in the joins, so SetSymbolInfo must point
    ''' it at the right symbol before SaveOrders runs.
    ''' </summary>
    Private moSymbolMgr As CResultSymbolMgr
    ''' <summary>
    ''' Translates trade-plan condition strings to indexes while writing blobs and back to strings
    ''' while reading them, so the same manager and database must be used for both directions.
    ''' </summary>
    Private moConditionMgr As CConditionManager
    ''' <summary>
    ''' Orders table for the current strategy, set by InitializeDB and ChangeOrdersTable; while it
    ''' is Nothing or empty, DeleteAllOrders and DeleteSymbolOrders do nothing.
    ''' </summary>
    Private msTableName As String
    ''' <summary>
    ''' Copy of the settings passed to Initialize; NumberOfYearsInTestPeriod reads its back-test and
    ''' forward-test lengths.
    ''' </summary>
    Private mtSettings As TypeAnalyzeSettings
    ''' <summary>
    ''' When True, FilterByBackTest returns its input unchanged, so back-test and forward-test
    ''' trades are counted together by every statistic.
    ''' </summary>
    Private mbBTFilterDisabled As Boolean
    ''' <summary>
    ''' One COrderData per loaded symbol row; statistics never read it directly but through
    ''' FilterOrderData, which clones it first so the filters can trim trades without changing this
    ''' cache.
    ''' </summary>
    Private maoOrderData() As COrderData

#Region " COrders COM Exposure "

    ''' <summary>
    ''' Drops the shared linked filter table and releases the managers; because the link has a fixed
    ''' name in the shared results database, any other instance using it loses the link until its
    ''' next InitializeDB.
    ''' </summary>
    Public Sub Dispose()
        Const sPROC_NAME As String = "COrders.Dispose"
        Dim sNativeStack As String = String.Empty

        Try

            If (Not goDBResults Is Nothing) Then DAODeleteTable(goDBResults, SYMBOLS_FILTER_TABLE)
            If (Not moSymbolMgr Is Nothing) Then moSymbolMgr.Dispose() : _
                                                 moSymbolMgr = Nothing

            If (Not moConditionMgr Is Nothing) Then moConditionMgr = Nothing

            maoOrderData = Nothing
            System.GC.SuppressFinalize(Me)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            ' The When clause runs before the stack unwinds: exceptions the filter rejects
            ' propagate to the caller, while accepted ones are logged with sNativeStack appended
            ' and swallowed, so the caller gets the default return value instead of an error.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shared accessor so other components can name the linked filter table without holding an
    ''' instance.
    ''' </summary>
    Public Shared Function SymbolFilterTable() As String
        Const sPROC_NAME As String = "COrders.SymbolFilterTable_Renamed"
        Dim sNativeStack As String = String.Empty

        Try

            SymbolFilterTable = SYMBOLS_FILTER_TABLE

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
               vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Requires goDBResults and goGlobals.gdbProfile to be open; otherwise InitializeDB returns
    ''' before creating moSymbolMgr and the SetSymbolInfo call below ends in the exception handler.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings)
        Const sPROC_NAME As String = "COrders.Initalize"
        Dim sNativeStack As String = String.Empty

        Try

            mtSettings = tSettings
            InitializeDB(sStrategyName)

            ' Points the symbol manager at this symbol, periodicity and compression so its
            ' SymbolIndex keys the row that a later SaveOrders writes.
            moSymbolMgr.SetSymbolInfo(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Overload for work that is not tied to one symbol, such as the shared DeleteAllOrders and
    ''' DumpTrades, which both pass Nothing for the settings.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyName As String, ByRef tSettings As TypeAnalyzeSettings)
        Const sPROC_NAME As String = "COrders.Initialize"
        Dim sNativeStack As String = String.Empty

        Try

            mtSettings = tSettings
            InitializeDB(sStrategyName)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False without side effects when either database is missing, True once the table and
    ''' link are in place, and False from the handler if any step throws.
    ''' </summary>
    Public Function InitializeDB(ByVal sStrategyName As String) As Boolean
        Const sPROC_NAME As String = "COrders.InitializeDB"
        Dim sNativeStack As String = String.Empty

        Try

            ' Both databases are needed: the orders table lives in goDBResults and the filter link
            ' points into the profile database.
            If goDBResults Is Nothing Or goGlobals.gdbProfile Is Nothing Then InitializeDB = False : Exit Function
            ' The managers are created only on the first successful call and stay bound to the
            ' goDBResults instance current at that moment.
            If moSymbolMgr Is Nothing Then moSymbolMgr = New CResultSymbolMgr(goDBResults)
            If moConditionMgr Is Nothing Then moConditionMgr = New CConditionManager(goDBResults)
            ' A missing strategy name falls back to the shared "All Strategies" table, so callers
            ' without a strategy still read and write one common table.
            If sStrategyName Is Nothing OrElse sStrategyName.Length = 0 Then sStrategyName = "All Strategies"

            ' ChangeOrdersTable builds the name the same way; both must stay identical so the two
            ' paths address the same table.
            msTableName = SafeTableName(TABLE_NAME_BASE & sStrategyName)
            ' DAO caches the TableDefs collection, so it is refreshed before TableExists to see
            ' tables created or dropped by SQL since the last read.
            goDBResults.TableDefs.Refresh()

            ' The table is created only when missing; existing rows for other symbols are kept.
            If Not TableExists(goDBResults, msTableName) Then CreateOrdersTable(msTableName)

            ' The old link is dropped first so the new one can be created under the same name and
            ' point at the profile database that is current now.
            DAODeleteTable(goDBResults, SYMBOLS_FILTER_TABLE)
            If DAOTableExists(goGlobals.gdbProfile, ANALYZED_SYMBOLS_TABLE) Then
                DAOCreateLinkedTable(goDBResults, SYMBOLS_FILTER_TABLE, COrders.ANALYZED_SYMBOLS_TABLE, goGlobals.gdbProfile.Name)

            ElseIf DAOTableExists(goGlobals.gdbProfile, COrders.SIMULATION_SYMBOLS_TABLE) Then
                DAOCreateLinkedTable(goDBResults, SYMBOLS_FILTER_TABLE, COrders.SIMULATION_SYMBOLS_TABLE, goGlobals.gdbProfile.Name)

            Else
                DAOCreateLinkedTable(goDBResults, SYMBOLS_FILTER_TABLE, "FocusList", goGlobals.gdbProfile.Name)

            End If

            ' Reached only after the link was recreated; the handler path leaves the default
            ' False.
            InitializeDB = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Writes one row per symbol: the row key comes from moSymbolMgr.SymbolIndex, not from the
    ''' symbol fields copied out of oDP, so the two must describe the same symbol.
    ''' </summary>
    Public Sub SaveOrders(ByVal oDP As CNSDPBase, ByVal aoOrders() As COrderStrategy, ByVal tStats As TSTATS, ByVal tSettings As TypeAnalyzeSettings)
        Const sPROC_NAME As String = "COrders.SaveOrders"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oOrderData As New COrderData
            ' With no usable orders the converted record has no trades and SaveOrderData writes
            ' nothing, leaving any earlier row for the symbol in place.
            oOrderData = ConvertOrders(oDP, aoOrders, tStats, tSettings)
            SaveOrderData(oOrderData)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps only orders with non-zero entry and exit executions, an exit bar not before the entry
    ''' bar, and an entry bar inside the back-test or forward-test window; each kept order becomes a
    ''' COrderRecord with its own trade plan.
    ''' </summary>
    Public Function ConvertOrders(ByVal oDP As CNSDPBase, ByVal aoOrders() As COrderStrategy, ByVal tStats As TSTATS, ByVal tSettings As TypeAnalyzeSettings) As COrderData
        Const sPROC_NAME As String = "COrders.ConvertOrders"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oOrderData As New COrderData
            Dim oOrder As COrderStrategy
            Dim anTBO() As Integer
            Dim nBTStart, nFTStart As Integer
            Dim nCount As Integer
            Dim nIdx As Integer

            ' Nothing or an empty order array returns the fresh COrderData with default fields and
            ' no trades.
            If (Not aoOrders Is Nothing) AndAlso (aoOrders.Length > 0) Then

                oOrderData = New COrderData
                oOrderData.sSymbol = oDP.Symbol
                oOrderData.sCountry = oDP.Country
                oOrderData.sExchange = oDP.Exchange
                oOrderData.nSymbolType = oDP.SymbolType
                anTBO = oDP.ArrTBO
                oOrderData.nCurrencyIndicator = oDP.ProfitData.CurrencyIndicator
                oOrderData.dPriceFactor = oDP.ProfitData.PriceFactor

                'Use a consistent function to determine the BT/FT intervals.
                CStrategyBlockUtils.GetOptimizationIntervals( _
                    oDP, tSettings, nBTStart, oOrderData.nBTLength, nFTStart, oOrderData.nFTLength)

                ' Stored with the record because BarsPerYear and the annualising statistics read
                ' it after the price data is gone.
                oOrderData.nNumBarsPerYear = tStats.BarsPerYear
                oOrderData.tBTStats = tStats

                ' Sized for every input order and trimmed after the loop to the number actually
                ' kept.
                ReDim oOrderData.aoOrders(aoOrders.Length - 1)
                For Each oOrder In aoOrders

                    ' The record is created before the checks; a rejected order leaves nCount
                    ' unchanged, so the next order simply replaces this record in the same slot.
                    oOrderData.aoOrders(nCount) = New COrderRecord

                    If oOrder.nEntryExecution <> 0 AndAlso oOrder.nExitExecution <> 0 Then
                        If (oOrder.nExitRec >= oOrder.nEntryRec) Then
                            ' Example: with nBTStart 100, BT length 50, nFTStart 150 and FT length
                            ' 30, entries on bars 100 to 149 or 150 to 179 are kept, and an entry
                            ' on bar 90 or 185 is dropped.
                            If (oOrder.nEntryRec >= nBTStart And oOrder.nEntryRec <= nBTStart + oOrderData.nBTLength - 1) OrElse _
                                (oOrder.nEntryRec >= nFTStart And oOrder.nEntryRec <= nFTStart + oOrderData.nFTLength - 1) Then
                                ' Only the back-test upper bound is tested here, relying on the
                                ' window check above; with the example windows an entry on bar 120
                                ' is back-test and one on bar 160 is forward-test.
                                oOrderData.aoOrders(nCount).bBackTest = (oOrder.nEntryRec <= nBTStart + oOrderData.nBTLength - 1)
                                ' The highest high and lowest low from the entry bar through the
                                ' exit bar are stored now because WDD, Efficiency and
                                ' UnrealizedGain use them after the price series is no longer
                                ' available.
                                oOrderData.aoOrders(nCount).fHighestHigh = HighestHigh(oOrder, oDP)
                                oOrderData.aoOrders(nCount).fLowestLow = LowestLow(oOrder, oDP)
                                oOrderData.aoOrders(nCount).dEntryDate = oDP.Date(oOrder.nEntryRec)
                                oOrderData.aoOrders(nCount).dExitDate = oDP.Date(oOrder.nExitRec)
                                ' Margin is kept per trade; CalculateProfitPercent divides profit
                                ' by it instead of the entry price whenever it is positive.
                                oOrderData.aoOrders(nCount).dMargin = oOrder.fMargin
                                oOrderData.aoOrders(nCount).nADV = oOrder.nADV

                                'check to see if the TradePlan array is set on the oOrder
                                If oOrder.aoOrderTradePlan Is Nothing Then
                                    'Set Number of Order TradePlan to 2
                                    oOrderData.aoOrders(nCount).nNumOrderTradePlan = 2
                                    ' Orders without a trade plan get a synthetic two-leg plan: an
                                    ' entry leg and an exit leg that closes it.
                                    ReDim oOrderData.aoOrders(nCount).aoOrderTradePlan(oOrderData.aoOrders(nCount).nNumOrderTradePlan - 1)
                                    oOrderData.aoOrders(nCount).aoOrderTradePlan(0) = New COrderTradePlan
                                    oOrderData.aoOrders(nCount).aoOrderTradePlan(1) = New COrderTradePlan
                                    With oOrderData.aoOrders(nCount).aoOrderTradePlan(0)
                                        ' Quantity +1 for a long and -1 for a short; the sign of
                                        ' the first leg is what IsLong reads back.
                                        .fQuantity = CSng(IIf(oOrder.bLong, 1, -1))
                                        ' The TBO values of the legs are what BarsInTrade and
                                        ' Exposure subtract to measure trade length.
                                        .nTBO = oDP.TBO(oOrder.nEntryRec)
                                        .dDate = oDP.Date(oOrder.nEntryRec)
                                        .fPrice = oOrder.fEntryValue
                                        ' Must precede CalculateCommissions, which reads the
                                        ' ProfitData just updated with this order's margin and
                                        ' entry exchange rate; the call changes oDP.ProfitData as
                                        ' a side effect.
                                        oDP.ProfitData.SetCalculatedFields(oOrder.fMargin, oOrder.fEntryExchangeRate)
                                        ' Commissions are computed from both entry and exit values
                                        ' and stored on the entry leg only; the exit leg gets
                                        ' zero, so summing the legs gives this single figure.
                                        .fCommissions = CSng(CalculateCommissions(tSettings.tCommissions, oDP.ProfitData, oOrder.fEntryValue, oOrder.fExitValue))
                                        .fExchangeRate = oOrder.fEntryExchangeRate
                                    End With
                                    With oOrderData.aoOrders(nCount).aoOrderTradePlan(1)
                                        ' The exit leg negates the entry quantity so the running
                                        ' position returns to zero and LargestInvestment sees a
                                        ' peak of 1.
                                        .fQuantity = -1 * oOrderData.aoOrders(nCount).aoOrderTradePlan(0).fQuantity
                                        .nTBO = oDP.TBO(oOrder.nExitRec)
                                        .dDate = oDP.Date(oOrder.nExitRec)
                                        .fPrice = oOrder.fExitValue
                                        .fCommissions = 0.0#
                                        .fExchangeRate = oOrder.fExitExchangeRate
                                        ' When the exit execution code has every bit of either
                                        ' mask set, the exit leg is labelled "In Trade"; the label
                                        ' is stored through the condition manager when the record
                                        ' is saved.
                                        If (oOrder.nExitExecution And &HF000000) = &HF000000 _
                                            Or (oOrder.nExitExecution And &H1F0) = &H1F0 Then
                                            .sCondition = "In Trade"
                                        Else
                                            .sCondition = ""
                                        End If
                                    End With
                                Else
                                    'Redim the array and copy the trades to the new structure
                                    ReDim oOrderData.aoOrders(nCount).aoOrderTradePlan(oOrder.aoOrderTradePlan.Length - 1)
                                    ' An existing plan is kept as given: its legs are copied
                                    ' element by element and the leg count follows its length.
                                    oOrderData.aoOrders(nCount).nNumOrderTradePlan = oOrder.aoOrderTradePlan.Length
                                    For nIdx = 0 To oOrder.aoOrderTradePlan.Length - 1
                                        oOrderData.aoOrders(nCount).aoOrderTradePlan(nIdx) = oOrder.aoOrderTradePlan(nIdx)
                                    Next
                                End If
                                ' Counts only kept orders, which is why rejected ones leave no gap
                                ' in the array.
                                nCount = nCount + 1
                            End If
                        End If
                    End If
                Next
                ' Trims to the kept count; with none kept, ReDim Preserve to -1 yields an empty
                ' array, which SaveOrderData treats as nothing to write.
                If oOrderData.aoOrders.Length <> nCount Then
                    ReDim Preserve oOrderData.aoOrders(nCount - 1)
                End If
            End If
            ' If an exception was handled above, the function returns Nothing instead of a record.
            Return oOrderData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Replaces the cache with every row of the current orders table whose symbol has this
    ''' periodicity and compression and also appears in the linked filter table; InitializeDB must
    ''' have run so the table name and link exist.
    ''' </summary>
    Public Sub LoadOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Const sPROC_NAME As String = "COrders.LoadOrders"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oRSOrder As Recordset
            Dim sQuery, sFilter As String, nCount As Integer

            If goDBResults Is Nothing Then Exit Sub

            ' Cleared first so a failing query leaves no data from a previous load behind.
            maoOrderData = Nothing

            sFilter = "[" & SQLFixup(moSymbolMgr.TableName) & "]"

            ' The subquery matches the symbol table to the filter table on symbol, country,
            ' exchange and type, adds the numeric periodicity and compression, and selects the
            ' SymbolIndex values that key the orders rows.
            sQuery = "Select [" & msTableName & "].[OrderData] From [" & msTableName & "] Where [" & msTableName & "].[SymbolIndex] In " & "(Select " & sFilter & ".[SymbolIndex] From " & sFilter & " Inner Join [{0}] On " & sFilter & ".[Symbol] = [{0}].[Symbol] Where " & sFilter & ".[Country] = [{0}].[Country] AND       " & sFilter & ".[Exchange] = [{0}].[ExchangeName] AND       " & sFilter & ".[SymbolType] = [{0}].[Type] AND       " & sFilter & ".[Periodicity] = " & nPeriodicity & " AND       " & sFilter & ".[Compression] = " & nCompression & ")"

            ' Fills the {0} placeholders with the linked filter table name.
            sQuery = String.Format(sQuery, SYMBOLS_FILTER_TABLE)

            oRSOrder = goDBResults.OpenRecordset(sQuery, RecordsetTypeEnum.dbOpenDynaset)

            ' A DAO dynaset reports RecordCount only for records visited, so moving to the last
            ' row and back gives the full count before the array is sized.
            If Not (oRSOrder.EOF) Then
                oRSOrder.MoveLast()
                oRSOrder.MoveFirst()
            End If

            ' An empty result gives ReDim to -1, a zero-length array, so an empty load leaves an
            ' empty array rather than Nothing.
            ReDim maoOrderData(oRSOrder.RecordCount - 1)
            While Not oRSOrder.EOF

                ' Guards against a count smaller than the rows actually read by growing the array
                ' by 1001 slots.
                If nCount >= maoOrderData.Length Then ReDim Preserve maoOrderData(nCount + 1000)

                ' A null blob yields Nothing in this slot.
                maoOrderData(nCount) = GetOrderData(oRSOrder.Fields("OrderData"))
                nCount = nCount + 1
                oRSOrder.MoveNext()
            End While
            ' Trims the spare slots left by the growth step.
            If (maoOrderData.Length <> nCount) Then ReDim Preserve maoOrderData(nCount - 1)

            oRSOrder.Close()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Repoints the symbol manager as a side effect, so a following SaveOrders writes to this
    ''' symbol; at most one row exists per SymbolIndex because it is the table's primary key.
    ''' </summary>
    Public Sub LoadOrdersForSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Const sPROC_NAME As String = "COrders.LoadOrdersForSymbol"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oRSOrder As Recordset
            Dim sQuery As String

            If (goDBResults Is Nothing) Then Exit Sub

            maoOrderData = Nothing
            moSymbolMgr.SetSymbolInfo(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

            sQuery = "Select [OrderData] From [" & msTableName & "] Where [SymbolIndex] = " & moSymbolMgr.SymbolIndex
            oRSOrder = goDBResults.OpenRecordset(sQuery, RecordsetTypeEnum.dbOpenDynaset)

            ' When the symbol has no row the cache stays Nothing and every statistic returns its
            ' default.
            If Not (oRSOrder.EOF) Then
                ReDim maoOrderData(0)
                maoOrderData(0) = GetOrderData(oRSOrder.Fields("OrderData"))
            End If

            oRSOrder.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one record to the cache; each call copies the whole array to grow it by one slot.
    ''' </summary>
    Public Sub AddOrderData(ByVal tOrderData As COrderData)
        Const sPROC_NAME As String = "COrders.AddOrderData"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length < 0) Then
                ReDim maoOrderData(0)
            Else
                ReDim Preserve maoOrderData(maoOrderData.Length)
            End If

            maoOrderData(maoOrderData.Length - 1) = tOrderData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Works through a temporary instance: Initialize links the filter table and creates the orders
    ''' table if it is missing, the table is then dropped, and Dispose removes the link again.
    ''' </summary>
    Public Shared Sub DeleteAllOrders(ByVal sProfileName As String, ByVal sStrategyName As String)
        Const sPROC_NAME As String = "COrders.DeleteAllOrders"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oOrders As New COrders
            oOrders.Initialize(sStrategyName, Nothing)
            oOrders.DeleteAllOrders()
            oOrders.Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Drops the whole table for the current strategy; the next InitializeDB or ChangeOrdersTable
    ''' recreates it empty.
    ''' </summary>
    Public Sub DeleteAllOrders()
        Const sPROC_NAME As String = "COrders.DeleteAllOrders"
        Dim sNativeStack As String = String.Empty

        Try

            If (msTableName Is Nothing) OrElse (msTableName.Length = 0) Then Exit Sub
            If (goDBResults Is Nothing) Then Exit Sub

            goDBResults.TableDefs.Refresh()
            ' TableExists compares names without regard to case, so a table differing only in case
            ' is also dropped.
            If TableExists(goDBResults, msTableName) Then
                goDBResults.Execute("DROP TABLE [" & msTableName & "]")
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes rows for every periodicity, compression and exchange of the symbol, since only
    ''' symbol, country and type are matched through the symbol table's SymbolIndex.
    ''' </summary>
    Public Sub DeleteSymbolOrders(ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Const sPROC_NAME As String = "COrders.DeleteSymbolOrders"
        Dim sNativeStack As String = String.Empty

        Try

            Dim sQuery As String
            Dim sFilter As String

            If (msTableName Is Nothing) OrElse (msTableName.Length = 0) Then Exit Sub
            If (goDBResults Is Nothing) Then Exit Sub

            sFilter = "[" & SQLFixup(moSymbolMgr.TableName) & "]"

            ' Text values are passed through SQLFixup and quoted; the symbol type is embedded as a
            ' number.
            sQuery = "Delete [" & SQLFixup(msTableName) & "].* From [" & SQLFixup(msTableName) & "] Inner Join " & sFilter & " On " & "[" & SQLFixup(msTableName) & "]" & ".[SymbolIndex] = " & sFilter & ".[SymbolIndex] Where " & sFilter & ".[Symbol] = " & "'" & SQLFixup(sSymbol) & "'" & " AND       " & sFilter & ".[Country] = " & "'" & SQLFixup(sCountry) & "'" & " AND       " & sFilter & ".[SymbolType] = " & nSymbolType

            goDBResults.Execute(sQuery)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub


    ''' <summary>
    ''' Does nothing before InitializeDB has created the symbol manager.
    ''' </summary>
    Public Sub DeleteSymbolsNotInFL(ByVal sProfileDBPath As String)
        Const sPROC_NAME As String = "COrders.DeleteSymbolsNotInFL"
        Dim sNativeStack As String = String.Empty

        Try

            If (moSymbolMgr Is Nothing) Then Exit Sub

            moSymbolMgr.DeleteSymbolsNotInFL(sProfileDBPath)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    Public Sub DeleteSymbolsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Const sPROC_NAME As String = "COrders.DeleteSymbolsByFilter"
        Dim sNativeStack As String = String.Empty

        Try

            If (moSymbolMgr Is Nothing) Then Exit Sub

            moSymbolMgr.DeleteSymbolsByFilter(sProfilePath, sOmniDataDBPath, sKeepFilter, bStaticList)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes orders rows whose SymbolIndex has no match in the symbol manager's table; the LEFT
    ''' JOIN with IS NULL selects exactly those orphan rows.
    ''' </summary>
    Public Sub CleanupTable(Optional ByVal sTableName As String = "")
        Const sPROC_NAME As String = "COrders.CleanupTable"
        Dim sNativeStack As String = String.Empty

        Try

            Dim sQuery As String
            Dim sFilter As String
            ' The default empty string selects the current strategy table.
            If sTableName.Length = 0 Then sTableName = msTableName

            If Not DAOTableExists(goDBResults, sTableName) Then Exit Sub

            sFilter = "[" & SQLFixup(moSymbolMgr.TableName) & "]"

            sQuery = "DELETE [" & SQLFixup(sTableName) & "].* FROM [" & SQLFixup(sTableName) & "] LEFT JOIN " & sFilter & " ON [" & sTableName & "].[SymbolIndex]=" & sFilter & ".[SymbolIndex] WHERE " & sFilter & ".[SymbolIndex] IS NULL"
            goDBResults.Execute(sQuery)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Re-initializes this instance for the given strategy, which also replaces the stored settings
    ''' with the default passed here and reloads the cache, then appends one CSV line per trade
    ''' whose entry date lies in the inclusive range.
    ''' </summary>
    Public Sub DumpTrades(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal sFile As String)
        Const sPROC_NAME As String = "COrders.DumpTrades"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oSW As StreamWriter
            Dim bWriteHeader As Boolean
            Dim sLine As String
            Dim oData As COrderData
            Dim i As Integer

            If sStrategy.Length > 0 Then
                Initialize(sStrategy, Nothing)
                LoadOrders(nPeriodicity, nCompression)
                If Not maoOrderData Is Nothing AndAlso maoOrderData.Length > 0 Then
                    ' The header is written only when the file does not exist yet, so repeated
                    ' dumps into one file keep a single header.
                    bWriteHeader = Not FileExists(sFile)
                    ' Append mode creates the file when missing; ReadWrite sharing lets other
                    ' readers and writers open it meanwhile, and AutoFlush writes each line as it
                    ' is produced.
                    oSW = New StreamWriter(New FileStream(sFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                    oSW.AutoFlush = True
                    If bWriteHeader Then oSW.WriteLine("Symbol, Entry Date, Exit Date, Entry Price, Exit Price, Score")
                    For Each oData In maoOrderData
                        If Not oData.aoOrders Is Nothing Then
                            With oData
                                For i = 0 To .aoOrders.Length - 1
                                    If .aoOrders(i).dEntryDate >= dStartDate AndAlso .aoOrders(i).dEntryDate <= dEndDate Then
                                        ' The last column, labelled Score in the header, carries
                                        ' the trade's nADV value.
                                        sLine = .sSymbol & ", " & .aoOrders(i).dEntryDate & ", " & .aoOrders(i).dExitDate & _
                                            ", " & .aoOrders(i).EntryPrice & ", " & .aoOrders(i).ExitPrice & ", " & .aoOrders(i).nADV
                                        oSW.WriteLine(sLine)
                                    End If
                                Next
                            End With
                        End If
                    Next
                    oSW.Close()
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Switches only the target table: the filter link, the settings and the cached order data stay
    ''' as they were, so the cache still holds the previous table's trades until the next load.
    ''' </summary>
    Public Sub ChangeOrdersTable(ByVal sStrategyName As String)
        Const sPROC_NAME As String = "COrders.ChangeOrdersTable"
        Dim sNativeStack As String = String.Empty

        Try

            If (goDBResults Is Nothing) Then Exit Sub

            If (sStrategyName Is Nothing) OrElse (sStrategyName.Length = 0) Then sStrategyName = "All Strategies"

            msTableName = SafeTableName(TABLE_NAME_BASE & sStrategyName)
            goDBResults.TableDefs.Refresh()

            If Not TableExists(goDBResults, msTableName) Then CreateOrdersTable(msTableName)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deep-copies the cache, then narrows it: the symbol filter drops whole records, while the
    ''' back-test, side and advisor filters only trim each record's trades, so records with no
    ''' remaining trades stay in the result.
    ''' </summary>
    Public Function FilterOrderData(ByVal sSymbol As String, ByVal bBacktest As Boolean, ByVal nOrderType As enuTradeTypes, ByVal bAdvisorFilter As Boolean, ByVal nAdvisorLevel As Integer) As COrderData()
        Const sPROC_NAME As String = "COrders.FilterOrderData"
        Dim sNativeStack As String = String.Empty

        Try

            Dim aoOrderData() As COrderData

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return Nothing

            ReDim aoOrderData(maoOrderData.Length - 1)
            For i As Integer = 0 To maoOrderData.Length - 1
                ' Clone copies every COrderRecord, so the filters below can overwrite aoOrders in
                ' the copies without touching maoOrderData.
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterBySymbol(sSymbol, aoOrderData)
            aoOrderData = FilterByBackTest(bBacktest, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)
            ' The advisor filter is applied only on request; a level of 0 also lets every trade
            ' through.
            If bAdvisorFilter Then aoOrderData = FilterByAdvisor(nAdvisorLevel, aoOrderData)

            Return aoOrderData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pipeline with an entry-date range in place of the back-test flag, so back-test and
    ''' forward-test trades are both considered.
    ''' </summary>
    Public Function FilterOrderData(ByVal sSymbol As String, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal nOrderType As enuTradeTypes, ByVal bAdvisorFilter As Boolean, ByVal nAdvisorLevel As Integer) As COrderData()
        Const sPROC_NAME As String = "COrders.FilterOrderData"
        Dim sNativeStack As String = String.Empty

        Try

            Dim aoOrderData() As COrderData

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return Nothing

            ReDim aoOrderData(maoOrderData.Length - 1)
            For i As Integer = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterBySymbol(sSymbol, aoOrderData)
            aoOrderData = FilterByDateRange(dMinDate, dMaxDate, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)
            If bAdvisorFilter Then aoOrderData = FilterByAdvisor(nAdvisorLevel, aoOrderData)

            Return aoOrderData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Variant without symbol or advisor filtering, used for date-range queries across all loaded
    ''' symbols.
    ''' </summary>
    Public Function FilterOrderData(ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal nOrderType As enuTradeTypes) As COrderData()
        Const sPROC_NAME As String = "COrders.FilterOrderData"
        Dim sNativeStack As String = String.Empty

        Try

            Dim aoOrderData() As COrderData

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return Nothing

            ReDim aoOrderData(maoOrderData.Length - 1)
            For i As Integer = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterByDateRange(dMinDate, dMaxDate, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)

            Return aoOrderData

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Read by FilterByBackTest on every statistics call, so changing it affects all later results
    ''' at once.
    ''' </summary>
    Public Property BTFilterDisabled() As Boolean
        Get
            Const sPROC_NAME As String = "COrders.BTFilterDisabled.Get"
            Dim sNativeStack As String = String.Empty

            Try

                Return mbBTFilterDisabled

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbBTFilterDisabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live cached array, not a copy; changes made by a caller show up in later
    ''' statistics.
    ''' </summary>
    Public Property OrderData() As COrderData()
        Get
            Const sPROC_NAME As String = "COrders.OrderDate.Get"
            Dim sNativeStack As String = String.Empty

            Try

                Return maoOrderData

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As COrderData())
            maoOrderData = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds a symbol list table in the profile database from the focus list or the symbol
    ''' table, restricted by the profile's list filter; it does nothing unless scanning is enabled
    ''' and the scan interface, profile and profile database are all present.
    ''' </summary>
    Public Sub CreateListSymbolsTable(ByVal nWhatList As enuScanList, ByVal sListID As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTableName As String, ByRef iOmniScans As IOmniScans)
        Const sPROC_NAME As String = "COrders.CreateListSymbolsTable"
        Dim sNativeStack As String = String.Empty

        Try

            Dim sFilter, sQuery As String
            Dim bStaticList As Boolean
            Dim oTable As TableDef
            If Not goGlobals.OmniScans Or iOmniScans Is Nothing Or goProfile Is Nothing Or goGlobals.gdbProfile Is Nothing Then Exit Sub

            ' The table is dropped and recreated on every call, so earlier contents are discarded.
            DAODeleteTable(goGlobals.gdbProfile, sTableName)

            oTable = DAOCreateTable(goGlobals.gdbProfile, sTableName)
            CreateDBFieldText(oTable, "Symbol", 16, True, "")
            CreateDBFieldText(oTable, "Country", 16, True, "US")
            CreateDBFieldText(oTable, "ExchangeName", 16, True, "US")
            CreateDBField(oTable, "Type", DataTypeEnum.dbInteger, True, "0")
            ' Appending the TableDef to the collection is what creates the table in the database.
            goGlobals.gdbProfile.TableDefs.Append(oTable)

            ' GetProfileFilter also sets bStaticList, which chooses the source of the rows below.
            sFilter = GetProfileFilter(goGlobals.gdbProfile, goProfileIni, nWhatList, goGlobals.OmniScans, sListID, bStaticList, iOmniScans)
            sFilter = FormatListFilter(sFilter, nPeriodicity, nCompression)
            If Len(sFilter) > 0 Then
                ' Static lists draw rows from FocusList only; Stocks is joined so the filter can
                ' reference its columns.
                If bStaticList Then
                    sQuery = "INSERT INTO [" & sTableName & "]" & _
                        " SELECT FocusList.Symbol, FocusList.Country, FocusList.ExchangeName, FocusList.Type" & _
                        " FROM [FocusList] LEFT JOIN [Stocks]" & _
                        " ON FocusList.Symbol = Stocks.Symbol AND FocusList.Country = Stocks.Country" & _
                        " AND FocusList.ExchangeName = Stocks.ExchangeName " & _
                        " WHERE " & sFilter
                Else
                    ' Dynamic lists draw from the full Symbols table, left-joined to FocusList and
                    ' Stocks so the filter can test columns from either; Exchange is aliased to
                    ' match the target column name.
                    sQuery = "INSERT INTO [" & sTableName & "]" & _
                        " SELECT Symbols.Symbol, Symbols.Country, Symbols.Exchange As ExchangeName, Symbols.Type" & _
                        " FROM ([Symbols] LEFT JOIN [FocusList]" & _
                        " ON Symbols.Symbol = FocusList.Symbol AND Symbols.Country = FocusList.Country" & _
                        " AND Symbols.Exchange = FocusList.ExchangeName AND Symbols.Type = FocusList.Type)" & _
                        " LEFT JOIN [Stocks] ON Symbols.Symbol = Stocks.Symbol AND Symbols.Country = Stocks.Country" & _
                        " AND Symbols.Exchange = Stocks.ExchangeName" & _
                        " WHERE " & sFilter
                End If
            Else
                ' With no filter the whole FocusList is copied.
                sQuery = "INSERT INTO [" & sTableName & "] SELECT Symbol, Country, ExchangeName, Type FROM [FocusList]"
            End If

            goGlobals.gdbProfile.Execute(sQuery)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Substitutes the periodicity field prefix for a {p} placeholder; when the placeholder is
    ''' found the entire filter is lower-cased first, which also lower-cases any literal text in it.
    ''' </summary>
    Public Function FormatListFilter(ByVal sFilter As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Const sPROC_NAME As String = "COrders.FormatListFilter"
        Dim sNativeStack As String = String.Empty

        Try

            Dim oPeriod As New CPeriod

            ' The search ignores case, and lower-casing makes a "{P}" placeholder match the
            ' case-sensitive Replace below.
            If sFilter.IndexOf("{p}", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                oPeriod.Periodicity = nPeriodicity
                oPeriod.Compression = nCompression
                sFilter = sFilter.ToLower.Replace("{p}", oPeriod.FieldPrefix)
            End If

            Return sFilter

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns a parenthesised SQL condition for the chosen list, or an empty string when there is
    ''' no profile, scanning is off, or the list has no filter; sListID and bStaticList are also
    ''' returned by reference.
    ''' </summary>
    Public Function GetProfileFilter(ByVal dbProfile As Database, ByVal oProfileIni As INSINI, ByVal nWhatList As enuScanList, ByVal bOmniScan As Boolean, ByRef sListID As String, ByRef bStaticList As Boolean, ByRef iOmniScan As IOmniScans) As String
        Const sPROC_NAME As String = "COrders.GetProfileFilter"
        Dim sNativeStack As String = String.Empty

        Try

            Dim sFilter As String = ""

            If goProfile Is Nothing Then Return sFilter
            If Not bOmniScan Then Return sFilter

            Select Case nWhatList

                ' The focus list is list "1"; scan and active lists use the active list id stored
                ' in the profile settings, defaulting to "0"; positions and alerts keep the id
                ' passed in.
                Case enuScanList.eFocusList
                    sListID = "1"
                Case enuScanList.eScanList, enuScanList.eActiveList
                    sListID = oProfileIni.LoadString("OmniScans", "ActiveList", "0")
                Case enuScanList.eAllPositions
                Case enuScanList.eAllAlerts
            End Select

            ' All alerts is treated as a static list with no filter, so the caller copies the
            ' whole focus list.
            If nWhatList = enuScanList.eAllAlerts Then
                bStaticList = True
                sFilter = ""
            Else
                Dim bHasFilter As Boolean
                sFilter = iOmniScan.GetListFilter(sListID, True, bStaticList, bHasFilter)
                ' Returning here skips the wrapping below; bStaticList keeps whatever
                ' GetListFilter set.
                If Not bHasFilter Then Return ""

                ' For the focus list the filter is rebuilt from the analyzed static, scan-list and
                ' position conditions instead of the list's own filter.
                If sListID = "1" Then
                    Dim sSymbolsFromPositions, sSymbolsFromScanLists As String
                    sFilter = iOmniScan.GetStaticListsAnalyzedSQL(dbProfile)

                    sSymbolsFromScanLists = iOmniScan.GetScanListsAnalyzedSQL(dbProfile)
                    If Len(sSymbolsFromScanLists) > 0 Then
                        ' Adding scan-list conditions makes the list dynamic; without them it is
                        ' static. Example: static part A, scan part B and positions part C give "A
                        ' OR (B) OR (C)", then "(A OR (B) OR (C))" after wrapping.
                        sFilter = sFilter & " OR (" & sSymbolsFromScanLists & ")"
                        bStaticList = False
                    Else
                        bStaticList = True
                    End If

                    'Append symbols only if the position symbol's list is set as focus list
                    sSymbolsFromPositions = iOmniScan.GetPositionsAnalyzedSQL()
                    If Len(sSymbolsFromPositions) > 0 Then
                        sFilter = sFilter & " OR (" & sSymbolsFromPositions & ")"
                    End If
                End If
            End If

            If Not (sFilter = "") Then
                sFilter = "(" & sFilter & ")"
            End If
            Return sFilter

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Sample standard deviation of the per-trade net profit percentages, using n - 1 in the
    ''' denominator; fewer than two trades give 0. Example: 2, 4 and 6 have mean 4, squared
    ''' deviations summing to 8, 8 / 2 = 4, result 2.
    ''' </summary>
    Public Function StandardDeviation(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.StandardDeviation"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverage As Single
            Dim nCount As Integer
            Dim dTotal As Double

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                ' The count and average come from separate calls with the same filter arguments,
                ' so they describe the same set of trades as the loop below.
                nCount = NumberofTrades(sSymbol, bBackTest, nOrderType)

                If nCount < 2 Then Return 0.0#

                fAverage = AverageNetProfitPct(sSymbol, bBackTest, nOrderType)

                For Each oOrderData In aoOrderData
                    For Each oOrder In oOrderData.aoOrders
                        dTotal = dTotal + ((oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) - fAverage) ^ 2)
                    Next
                Next
            End If

            StandardDeviation = CSng(System.Math.Sqrt(dTotal / (nCount - 1)))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sample excess kurtosis of the per-trade net profit percentages: n(n + 1) times the sum of
    ''' fourth-power deviations over (n - 1)(n - 2)(n - 3)s^4, minus 3(n - 1)^2 / ((n - 2)(n - 3));
    ''' fewer than four trades give 0.
    ''' </summary>
    Public Function Kurtosis(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Double
        Const sPROC_NAME As String = "COrders.Kurtosis"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverage As Single
            Dim fStdDev As Double
            Dim nCount As Integer
            Dim dTotal As Double
            Dim dPart1 As Double, dPart2 As Double

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                nCount = NumberofTrades(sSymbol, bBackTest, nOrderType)

                If nCount < 4 Then Return 0.0#

                fAverage = AverageNetProfitPct(sSymbol, bBackTest, nOrderType)

                For Each oOrderData In aoOrderData
                    For Each oOrder In oOrderData.aoOrders
                        dTotal = dTotal + ((oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) - fAverage) ^ 4)
                    Next
                Next
            End If

            ' Despite its name, fStdDev holds the standard deviation raised to the fourth power.
            fStdDev = StandardDeviation(sSymbol, bBackTest, nOrderType) ^ 4
            dPart1 = dTotal * nCount * (nCount + 1) / (fStdDev * (nCount - 1) * (nCount - 2) * (nCount - 3))
            ' Example: with n = 4 the subtracted term is 3 x 9 / (2 x 1) = 13.5.
            dPart2 = (3 * (nCount - 1) ^ 2) / ((nCount - 2) * (nCount - 3))
            Kurtosis = dPart1 - dPart2

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function


    ''' <summary>
    ''' Counts trades of the requested side across all loaded symbols, back-test and forward-test
    ''' together, with no symbol filter.
    ''' </summary>
    Public Function NumOrders(ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.NumOrders"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            ' The copy has one more slot than the source; that last slot stays Nothing, and both
            ' FilterByOrderType and the loop below skip Nothing entries.
            Dim aoOrderData(maoOrderData.Length) As COrderData
            For i As Integer = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)

            Dim oOrderData As COrderData
            Dim nCount As Integer

            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData Is Nothing Then nCount += oOrderData.aoOrders.Length
                Next
            End If

            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The symbol list comes from the symbol manager, joined to the current orders table and the
    ''' linked filter table.
    ''' </summary>
    Public Function GetSymbols(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String()
        Const sPROC_NAME As String = "COrders.GetSymbols"
        Dim sNativeStack As String = String.Empty

        Try

            If (goDBResults Is Nothing) Then Return Nothing

            Return moSymbolMgr.GetOrderSymbols(nPeriodicity, nCompression, msTableName, SYMBOLS_FILTER_TABLE)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Counts records left after filtering; since only the symbol filter removes records, a symbol
    ''' whose trades were all filtered out is still counted.
    ''' </summary>
    Public Function UniqueSymbolCount(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.UniqueSymbolCount"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then Return aoOrderData.Length

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Takes the bars-per-year value of the first record, treating it as shared by all loaded
    ''' symbols; 0 when nothing is loaded.
    ''' </summary>
    Public Function BarsPerYear(ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.BarsPerYear"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData(maoOrderData.Length) As COrderData
            For i As Integer = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)

            If Not aoOrderData Is Nothing AndAlso aoOrderData.Length > 0 Then
                Return aoOrderData(0).nNumBarsPerYear
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function


    ''' <summary>
    ''' Total trades left after the symbol, back-test and side filters, summed over all records.
    ''' </summary>
    Public Function NumberofTrades(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Integer
        Const sPROC_NAME As String = "COrders.NumberofTrades"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then nCount += oOrderData.aoOrders.Length
                Next
            End If
            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same count over an entry-date range, with the optional advisor filter.
    ''' </summary>
    Public Function NumberofTrades(ByVal sSymbol As String, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal nOrderType As enuTradeTypes, ByVal bAdvisorFilter As Boolean, ByVal nAdvisorLevel As Integer) As Integer
        Const sPROC_NAME As String = "COrders.NumberofTrades"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, dMinDate, dMaxDate, nOrderType, bAdvisorFilter, nAdvisorLevel)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then nCount += oOrderData.aoOrders.Length
                Next
            End If

            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sums every trade's BarsInTrade, where a trade opened and closed on the same bar counts as
    ''' one bar.
    ''' </summary>
    Public Function NumberOfBarsInTrade(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Integer
        Const sPROC_NAME As String = "COrders.NumberOfBarsInTrade"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then nCount += oOrderData.BarsInTrade()
                Next
            End If

            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Converts the test length in bars into years, e.g. 504 back-test bars at 252 bars per year
    ''' give 2.0; with zero bars per year the floating division yields infinity rather than an
    ''' error.
    ''' </summary>
    Public Function NumberOfYearsInTestPeriod(ByVal bBackTest As Boolean, ByVal nNumBarsPerYear As Integer) As Single
        Const sPROC_NAME As String = "COrders.NumberOfYearsInTestPeriod"
        Dim sNativeStack As String = String.Empty

        Try

            If bBackTest Then
                Return mtSettings.nLenBT / nNumBarsPerYear
            Else
                Return mtSettings.nLenFT / nNumBarsPerYear
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' A trade counts as profitable only when its net profit percent is strictly above zero.
    ''' </summary>
    Public Function ProfitableTrades(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Integer
        Const sPROC_NAME As String = "COrders.ProfitableTrades"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            If oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) > 0 Then nCount = nCount + 1
                        Next
                    End If
                Next
            End If
            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Profitable trades as a percentage of all trades under the same filters, e.g. 6 of 10 gives
    ''' 60; 0 when there are no trades.
    ''' </summary>
    Public Function AverageHitRate(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageHitRate"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim nTrades, nProfitableTrades As Integer
            Dim fHitRate As Single
            nTrades = NumberofTrades(sSymbol, bBackTest, nOrderType)
            nProfitableTrades = ProfitableTrades(sSymbol, bBackTest, nOrderType)
            If (nTrades > 0) Then fHitRate = CSng(nProfitableTrades / nTrades)
            Return fHitRate * 100

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Plain arithmetic mean of the per-trade net profit percentages.
    ''' </summary>
    Public Function AverageNetProfitPct(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageNetProfitPct"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverageNet As Single
            Dim fTotalNet As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fTotalNet += oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            nCount = nCount + 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverageNet = fTotalNet / nCount
            Return fAverageNet

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sums the percentages of all trades and divides by the number of distinct symbols with
    ''' trades, giving the average total per symbol. Example: symbol A with 2 and 4 and symbol B
    ''' with 3 give 9 / 2 = 4.5.
    ''' </summary>
    Public Function AverageNetProfitPctSymbol(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageNetProfitPctSymbol"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverageNet As Single
            Dim fTotalNet As Single
            Dim oCol As New System.Collections.Specialized.StringCollection

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing AndAlso oOrderData.aoOrders.Length > 0 Then
                        For Each oOrder In oOrderData.aoOrders
                            fTotalNet += oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                        Next
                        If Not oCol.Contains(oOrderData.sSymbol) Then oCol.Add(oOrderData.sSymbol)
                    End If
                Next
            End If

            If oCol.Count > 0 Then fAverageNet = fTotalNet / oCol.Count
            Return fAverageNet

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mean of per-trade NetProfit, in the units CalculateProfit returns rather than as a
    ''' percentage.
    ''' </summary>
    Public Function AverageNetProfit(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageNetProfit"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverageNet As Single
            Dim fTotalNet As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fTotalNet += oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            nCount = nCount + 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverageNet = fTotalNet / nCount
            Return fAverageNet

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mean of BarsInTrade over the filtered trades.
    ''' </summary>
    Public Function AverageTradeLength(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.AverageTradeLength"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverageLength As Single
            Dim nCount, nTotalLength As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            nTotalLength = nTotalLength + oOrder.BarsInTrade()
                            nCount = nCount + 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverageLength = CSng(nTotalLength / nCount)
            Return fAverageLength

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Bar-weighted average: each trade's APR is weighted by its bars in trade. Example: APR 10
    ''' over 5 bars and APR 40 over 15 bars give (50 + 600) / 20 = 32.5.
    ''' </summary>
    Public Function AverageAPR(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageAPR"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrderRecord As COrderRecord
            Dim fAverageAPR As Single

            Dim fTotalAPR As Single
            Dim nBars As Integer

            Dim nTradeTotalBars As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            nTradeTotalBars = oOrderRecord.BarsInTrade()
                            fTotalAPR += oOrderRecord.APR(oOrderData.nNumBarsPerYear, oOrderData.nSymbolType, oOrderData.dPriceFactor) _
                                 * nTradeTotalBars
                            nBars += nTradeTotalBars
                        Next
                    End If
                Next
            End If

            ' The integer bar total is used as a condition, so any non-zero total divides.
            If nBars Then fAverageAPR = fTotalAPR / nBars
            Return fAverageAPR

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Raises the geometric mean of the per-trade growth factors to bars per year divided by the
    ''' average exposure. Example: a mean factor of 1.01 with 252 bars per year and exposure 21
    ''' gives 1.01 ^ 12, about 1.127.
    ''' </summary>
    Public Function EPR(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.EPR"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fExposure As Single
            Dim fGeometricMean As Single
            Dim fAnnualizedGm As Single


            fExposure = AverageExposure(sSymbol, bBackTest, nOrderType)
            ' Zero exposure would put a zero in the exponent's denominator, so 0 is returned
            ' instead.
            If fExposure = 0 Then Return 0.0#

            fGeometricMean = GeometryMean(sSymbol, bBackTest, nOrderType)

            fAnnualizedGm = CSng(fGeometricMean ^ (BarsPerYear(nOrderType) / fExposure))

            Return MakePercent(fAnnualizedGm)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same annualisation as EPR, but the exponent uses the average trade length in place of the
    ''' average exposure.
    ''' </summary>
    Public Function LPR(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.LPR"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fAveTradeLength As Single
            Dim fGeometricMean As Single
            Dim fAnnualizedGm As Single


            fAveTradeLength = AverageTradeLength(sSymbol, bBackTest, nOrderType)
            If fAveTradeLength = 0 Then Return 0.0#

            fGeometricMean = GeometryMean(sSymbol, bBackTest, nOrderType)

            fAnnualizedGm = CSng(fGeometricMean ^ (BarsPerYear(nOrderType) / fAveTradeLength))

            Return MakePercent(fAnnualizedGm)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Like EPR, but the geometric mean comes from GeometryMeanF, the best value over the tested
    ''' scale factors.
    ''' </summary>
    Public Function EPROptimal(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.EPROptimal"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fExposure As Single
            Dim fGeometricMean As Single
            Dim fAnnualizedGm As Single


            fExposure = AverageExposure(sSymbol, bBackTest, nOrderType)
            If fExposure = 0 Then Return 0.0#

            fGeometricMean = GeometryMeanF(sSymbol, bBackTest, nOrderType)
            fAnnualizedGm = CSng(fGeometricMean ^ (BarsPerYear(nOrderType) / fExposure))

            Return MakePercent(fAnnualizedGm)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Like LPR, but with the best scaled geometric mean from GeometryMeanF.
    ''' </summary>
    Public Function LPROptimal(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.LPROptimal"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fAveTradeLength As Single
            Dim fGeometricMean As Single
            Dim fAnnualizedGm As Single

            fAveTradeLength = AverageTradeLength(sSymbol, bBackTest, nOrderType)
            If fAveTradeLength = 0 Then Return 0.0#

            fGeometricMean = GeometryMeanF(sSymbol, bBackTest, nOrderType)

            fAnnualizedGm = CSng(fGeometricMean ^ (BarsPerYear(nOrderType) / fAveTradeLength))

            Return MakePercent(fAnnualizedGm)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the scale factor at which GeometryMeanF found its largest geometric mean; because a
    ''' factor of 0 gives exactly 1, the result stays 0 unless some larger factor beats 1.
    ''' </summary>
    Public Function OptimalAlpha(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.OptimalAlpha"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fBestAlpha As Single

            GeometryMeanF(sSymbol, bBackTest, nOrderType, fBestAlpha)

            Return fBestAlpha

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Date-range form of OptimalAlpha over both back-test and forward-test trades.
    ''' </summary>
    Public Function OptimalAlpha(ByVal sSymbol As String, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.OptimalAlpha"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Return 0.0#

            Dim fBestAlpha As Single

            GeometryMeanF(sSymbol, dMinDate, dMaxDate, nOrderType, fBestAlpha)

            Return fBestAlpha

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function


    ''' <summary>
    ''' Sums each trade's PctNetProfitSimple, scales by bars per year and divides by the total bars
    ''' in trade. Example: a total of 12 with 252 bars per year over 126 bars gives 12 x 252 / 126 =
    ''' 24.
    ''' </summary>
    Public Function AverageAPROffProfitPct(Optional ByVal sSymbol As String = "", Optional ByVal bBackTest As Boolean = False, Optional ByVal nOrderType As enuTradeTypes = enuTradeTypes.TT_ALL) As Single
        Const sPROC_NAME As String = "COrders.AverageAPROffProfitPct"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrderRecord As COrderRecord
            Dim fAverage, fTotal As Single
            Dim nBarsPerYear As Integer
            Dim nTotalTradeLength As Integer

            nBarsPerYear = BarsPerYear(nOrderType)
            nTotalTradeLength = TotalTradeLength(sSymbol, bBackTest, nOrderType)
            If nTotalTradeLength > 0 Then
                aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
                If Not aoOrderData Is Nothing Then
                    For Each oOrderData In aoOrderData
                        If Not oOrderData.aoOrders Is Nothing Then
                            For Each oOrderRecord In oOrderData.aoOrders
                                fTotal = fTotal + oOrderRecord.PctNetProfitSimple(oOrderData, nBarsPerYear)
                            Next
                        End If
                    Next
                End If
                fAverage = (fTotal * nBarsPerYear) / nTotalTradeLength
            End If

            Return fAverage

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Largest BarsInTrade among the filtered trades; 0 when there are none.
    ''' </summary>
    Public Function LongestTrade(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.LongestTrade"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrderRecord As COrderRecord
            Dim nLongest As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If nLongest < oOrderRecord.BarsInTrade() Then nLongest = oOrderRecord.BarsInTrade()
                        Next
                    End If
                Next
            End If
            Return nLongest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts from the longest trade and lowers it, which avoids a sentinel value; with no trades
    ''' both are 0.
    ''' </summary>
    Public Function ShortestTrade(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.ShortestTrade"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrderRecord As COrderRecord
            Dim nShortest As Integer

            nShortest = LongestTrade(sSymbol, bBackTest, nOrderType)
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If nShortest > oOrderRecord.BarsInTrade() Then nShortest = oOrderRecord.BarsInTrade()
                        Next
                    End If
                Next
            End If
            Return nShortest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sums the back-test or forward-test window length of every filtered record, including records
    ''' whose trades were all filtered out.
    ''' </summary>
    Public Function TotalPeriodLength(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.TotalPeriodLength"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If bBackTest Then
                        nCount += oOrderData.nBTLength
                    Else
                        nCount += oOrderData.nFTLength
                    End If
                Next
            End If

            Return nCount

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Total bars in trade; PercentInTrade and AverageAPROffProfitPct divide by or into this
    ''' figure.
    ''' </summary>
    Public Function TotalTradeLength(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.TotalTradeLength"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim nTotalLength As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            nTotalLength = nTotalLength + oOrder.BarsInTrade()
                        Next
                    End If
                Next
            End If
            Return nTotalLength

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Averages only trades with positive net profit.
    ''' </summary>
    Public Function AverageProfitNotLoss(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.AverageProfitNotLoss"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fProfit As Single, fAverage, fTotal As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fProfit = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            ' In a single-line If every statement after Then is conditional, so
                            ' the counter rises only together with the total.
                            If fProfit > 0 Then fTotal += fProfit : nCount = nCount + 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverage = fTotal / nCount
            Return fAverage

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Largest positive net profit; 0 when no trade made a profit.
    ''' </summary>
    Public Function HighestProfit(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.HighestProfit"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fNetProfit, fHighest As Single

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fNetProfit = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fNetProfit > 0 AndAlso fHighest < fNetProfit Then fHighest = fNetProfit
                        Next
                    End If
                Next
            End If

            Return fHighest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts from the highest profit and lowers it among positive trades only, giving the smallest
    ''' winning profit; 0 when there are no winners.
    ''' </summary>
    Public Function LowestProfit(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.LowestProfit"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fNetProfit, fLowest As Single

            fLowest = HighestProfit(sSymbol, bBackTest, nOrderType)
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fNetProfit = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fNetProfit > 0 AndAlso fNetProfit < fLowest Then fLowest = fNetProfit
                        Next
                    End If
                Next
            End If

            Return fLowest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The streak counter is not reset between records, so a run can continue from the last trades
    ''' of one symbol into the first trades of the next. Example: win, win, loss, win, win, win
    ''' gives 3.
    ''' </summary>
    Public Function ConsecutiveWins(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.ConsecutiveWins"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim nCount, nMaxConsecutive As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            If oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) > 0 Then
                                nCount += 1
                                If nCount > nMaxConsecutive Then nMaxConsecutive = nCount
                            Else
                                ' A zero-profit trade also breaks the streak.
                                nCount = 0
                            End If
                        Next
                    End If
                Next
            End If

            Return nMaxConsecutive

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Averages only losing trades, so the result is zero or negative.
    ''' </summary>
    Public Function AverageLoss(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.AverageLoss"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fLoss As Single, fAverage, fTotal As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fLoss = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fLoss < 0 Then fTotal += fLoss : nCount = nCount + 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverage = fTotal / nCount
            Return fAverage

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Most negative net profit; e.g. losses of -5 and -2 give -5, and no losses give 0.
    ''' </summary>
    Public Function HighestLoss(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.HighestLoss"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fNetProfit, fHighest As Single

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fNetProfit = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fNetProfit < 0 AndAlso fNetProfit < fHighest Then fHighest = fNetProfit
                        Next
                    End If
                Next
            End If

            Return fHighest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts from the most negative loss and keeps the one closest to zero, so -5 and -2 give -2.
    ''' </summary>
    Public Function LowestLoss(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.LowestLoss"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fNetProfit, fLowest As Single

            fLowest = HighestLoss(sSymbol, bBackTest, nOrderType)
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fNetProfit = oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fNetProfit < 0 AndAlso fNetProfit > fLowest Then fLowest = fNetProfit
                        Next
                    End If
                Next
            End If

            Return fLowest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Longest run of trades with negative net profit; a zero-profit trade resets the run.
    ''' </summary>
    Public Function ConsecutiveLosses(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Integer
        Const sPROC_NAME As String = "COrders.ConsecutiveLosses"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim nCount, nMaxConsecutive As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            If oOrder.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) < 0 Then
                                nCount += 1
                                If nCount > nMaxConsecutive Then nMaxConsecutive = nCount
                            Else
                                nCount = 0
                            End If
                        Next
                    End If
                Next
            End If

            Return nMaxConsecutive

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mean of per-trade WDD values from the stored highs and lows.
    ''' </summary>
    Public Function AverageWDD(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.AverageWDD"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fTotalWDD, fAverage As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fTotalWDD = fTotalWDD + oOrder.WDD()
                            nCount += 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverage = fTotalWDD / nCount
            Return fAverage

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' WDD values are zero or positive, so starting from 0 finds the largest.
    ''' </summary>
    Public Function WorstWDD(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.WorstWDD"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fWorst As Single

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            If oOrder.WDD() > fWorst Then fWorst = oOrder.WDD()
                        Next
                    End If
                Next
            End If

            Return fWorst

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Bars in trade as a percentage of the test windows, e.g. 30 of 120 bars gives 25; the guard
    ''' checks the database rather than the cache, but both totals are 0 when nothing is loaded.
    ''' </summary>
    Public Function PercentInTrade(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.PercentInTrade"
        Dim sNativeStack As String = String.Empty

        Try

            If (goDBResults Is Nothing) Then Exit Function

            Dim nPeriodLength, nTradeLength As Integer
            Dim fPercent As Single
            nPeriodLength = TotalPeriodLength(sSymbol, bBackTest, nOrderType)
            nTradeLength = TotalTradeLength(sSymbol, bBackTest, nOrderType)
            If nPeriodLength > 0 Then fPercent = CSng((nTradeLength / nPeriodLength) * 100)
            Return fPercent

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Largest UnrealizedGain among the filtered trades.
    ''' </summary>
    Public Function LargestUnrealGain(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.LargestUnrealGain"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fLargest As Single

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            If oOrder.UnrealizedGain() > fLargest Then fLargest = oOrder.UnrealizedGain()
                        Next
                    End If
                Next
            End If

            Return fLargest

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mean of per-trade Efficiency, which can be negative for losing trades.
    ''' </summary>
    Public Function AverageEfficiency(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Const sPROC_NAME As String = "COrders.AverageEfficiency"
        Dim sNativeStack As String = String.Empty

        Try

            If (maoOrderData Is Nothing) OrElse (maoOrderData.Length <= 0) Then Exit Function

            Dim aoOrderData() As COrderData
            Dim oOrderData As COrderData
            Dim oOrder As COrderRecord
            Dim fAverage As Single
            Dim fTotal As Single
            Dim nCount As Integer

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            If Not aoOrderData Is Nothing Then
                For Each oOrderData In aoOrderData
                    If Not oOrderData.aoOrders Is Nothing Then
                        For Each oOrder In oOrderData.aoOrders
                            fTotal = fTotal + oOrder.Efficiency()
                            nCount += 1
                        Next
                    End If
                Next
            End If

            If nCount > 0 Then fAverage = fTotal / nCount
            Return fAverage

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

#Region " Private Methods "

    ''' <summary>
    ''' Keeps records whose symbol matches exactly, with case-sensitive comparison; an empty symbol
    ''' returns the input array unchanged.
    ''' </summary>
    Private Function FilterBySymbol(ByVal sSymbol As String, ByVal aoOrderData() As COrderData) As COrderData()
        Dim aoRetData() As COrderData = Nothing
        Dim oOrderData As COrderData
        Dim nCount As Integer
        If aoOrderData Is Nothing Then Return Nothing
        If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then Return aoOrderData

        ReDim aoRetData(-1)
        For Each oOrderData In aoOrderData
            If Not oOrderData Is Nothing AndAlso String.Compare(oOrderData.sSymbol, sSymbol) = 0 Then
                ' Grows in steps of 1001 slots and trims once at the end.
                If nCount >= aoRetData.Length Then ReDim Preserve aoRetData(nCount + 1000)
                aoRetData(nCount) = oOrderData
                nCount += 1
            End If
        Next
        ' Zero matches trim to an empty array, so callers get no records rather than Nothing.
        If (aoRetData.Length <> nCount) Then ReDim Preserve aoRetData(nCount - 1)
        Return aoRetData
    End Function

    ''' <summary>
    ''' Rewrites each record's trade list in place on the clones passed in, keeping trades whose
    ''' back-test flag equals the request.
    ''' </summary>
    Private Function FilterByBackTest(ByVal bBackTest As Boolean, ByVal aoOrderData() As COrderData) As COrderData()
        Dim nCount As Integer, i As Integer
        Dim aoOrders() As COrderRecord
        Dim oOrder As COrderRecord
        If aoOrderData Is Nothing Then Return Nothing
        If mbBTFilterDisabled Then Return aoOrderData

        For i = 0 To aoOrderData.Length - 1
            If Not aoOrderData(i) Is Nothing AndAlso Not aoOrderData(i).aoOrders Is Nothing _
                AndAlso aoOrderData(i).aoOrders.Length > 0 Then

                ' Reads from a separate copy because kept trades are written back into the same
                ' array at nCount, which never runs ahead of the read position.
                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For j As Integer = 0 To aoOrderData(i).aoOrders.Length - 1
                    If Not aoOrderData(i).aoOrders(j) Is Nothing Then aoOrders(j) = aoOrderData(i).aoOrders(j).Clone()
                Next

                nCount = 0
                For Each oOrder In aoOrders
                    ' Trades with exactly one leg are dropped here and in FilterByDateRange, but
                    ' not in the side or advisor filters.
                    If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <> 1 Then
                        If oOrder.bBackTest = bBackTest Then aoOrderData(i).aoOrders(nCount) = oOrder : nCount += 1
                    End If
                Next
                ' A record whose trades are all removed ends with an empty trade array.
                If (aoOrderData(i).aoOrders.Length <> nCount) Then ReDim Preserve aoOrderData(i).aoOrders(nCount - 1)
            End If
        Next

        Return aoOrderData
    End Function

    ''' <summary>
    ''' Keeps trades whose entry date lies within the range, both ends included.
    ''' </summary>
    Private Function FilterByDateRange(ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal aoOrderData() As COrderData) As COrderData()
        Dim nCount As Integer, i As Integer
        Dim aoOrders() As COrderRecord
        Dim oOrder As COrderRecord
        If aoOrderData Is Nothing Then Return Nothing
        For i = 0 To aoOrderData.Length - 1
            If Not aoOrderData(i) Is Nothing AndAlso Not aoOrderData(i).aoOrders Is Nothing _
                AndAlso aoOrderData(i).aoOrders.Length > 0 Then

                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For j As Integer = 0 To aoOrderData(i).aoOrders.Length - 1
                    If Not aoOrderData(i).aoOrders(j) Is Nothing Then aoOrders(j) = aoOrderData(i).aoOrders(j).Clone()
                Next

                nCount = 0
                For Each oOrder In aoOrders
                    If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <> 1 Then
                        If (oOrder.dEntryDate >= dMinDate And oOrder.dEntryDate <= dMaxDate) Then
                            aoOrderData(i).aoOrders(nCount) = oOrder
                            nCount += 1
                        End If
                    End If
                Next
                If (aoOrderData(i).aoOrders.Length <> nCount) Then ReDim Preserve aoOrderData(i).aoOrders(nCount - 1)
            End If
        Next

        Return aoOrderData
    End Function

    ''' <summary>
    ''' Only eBoth returns early; any other value keeps long trades when it equals eLong and short
    ''' trades otherwise.
    ''' </summary>
    Private Function FilterByOrderType(ByVal nOrderType As enuTradeTypes, ByVal aoOrderData() As COrderData) As COrderData()
        Dim nCount As Integer, i As Integer
        Dim aoOrders() As COrderRecord
        Dim oOrder As COrderRecord
        If aoOrderData Is Nothing Then Return Nothing
        If nOrderType = enuTradeTypes.eBoth Then Return aoOrderData '* Do nothing

        For i = 0 To aoOrderData.Length - 1
            If Not aoOrderData(i) Is Nothing AndAlso Not aoOrderData(i).aoOrders Is Nothing _
                AndAlso aoOrderData(i).aoOrders.Length > 0 Then

                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For j As Integer = 0 To aoOrderData(i).aoOrders.Length - 1
                    If Not aoOrderData(i).aoOrders(j) Is Nothing Then aoOrders(j) = aoOrderData(i).aoOrders(j).Clone()
                Next

                nCount = 0
                For Each oOrder In aoOrders
                    If (oOrder.IsLong = (nOrderType = enuTradeTypes.eLong)) Then
                        'order is included
                        aoOrderData(i).aoOrders(nCount) = oOrder
                        nCount = nCount + 1
                    End If
                Next
                If (aoOrderData(i).aoOrders.Length <> nCount) Then ReDim Preserve aoOrderData(i).aoOrders(nCount - 1)
            End If
        Next

        Return aoOrderData
    End Function

    ''' <summary>
    ''' Keeps trades whose nADV is at least the level; a level of 0 returns the input unchanged.
    ''' </summary>
    Private Function FilterByAdvisor(ByVal nAdvisorLevel As Integer, ByVal aoOrderData() As COrderData) As COrderData()
        Dim nCount As Integer, i As Integer
        Dim aoOrders() As COrderRecord
        Dim oOrder As COrderRecord

        If aoOrderData Is Nothing Then Return Nothing
        If nAdvisorLevel = 0 Then Return aoOrderData

        For i = 0 To aoOrderData.Length - 1
            If Not aoOrderData(i) Is Nothing AndAlso Not aoOrderData(i).aoOrders Is Nothing _
                AndAlso aoOrderData(i).aoOrders.Length > 0 Then

                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For j As Integer = 0 To aoOrderData(i).aoOrders.Length - 1
                    If Not aoOrderData(i).aoOrders(j) Is Nothing Then aoOrders(j) = aoOrderData(i).aoOrders(j).Clone()
                Next

                nCount = 0
                For Each oOrder In aoOrders
                    If oOrder.nADV >= nAdvisorLevel Then
                        aoOrderData(i).aoOrders(nCount) = oOrder
                        nCount = nCount + 1
                    End If
                Next
                If (aoOrderData(i).aoOrders.Length <> nCount) Then ReDim Preserve aoOrderData(i).aoOrders(nCount - 1)
            End If
        Next

        Return aoOrderData
    End Function

    ''' <summary>
    ''' Walks the legs in order, valuing each price change at the position held before that leg.
    ''' Example: long 1 at 100 with commission 2, exit -1 at 110, factor 1, weighted: largest
    ''' investment 1, result -2 + 10 = 8.
    ''' </summary>
    Public Shared Function CalculateProfit(ByVal aoOrderTradePlan() As COrderTradePlan, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double, ByVal bNet As Boolean, ByVal bWeighted As Boolean) As Single
        Const sPROC_NAME As String = "COrders.CalculateProfit"
        Dim sNativeStack As String = String.Empty

        Try

            If (aoOrderTradePlan Is Nothing) OrElse (aoOrderTradePlan.Length <= 0) Then
                Return 0.0#
            End If

            Dim fResult, fExchangeBased As Single
            Dim fPosition As Single
            Dim fLargestInvestment As Single

            ' Leveraged trading profit percent
            ' Looking for largest investment instead of margin
            fLargestInvestment = LargestInvestment(aoOrderTradePlan, bWeighted)

            For nIdx As Integer = 0 To aoOrderTradePlan.Length - 1
                ' When net, the commission of every leg, including the first, is charged in units
                ' of the largest investment.
                If bNet Then fResult = fResult - aoOrderTradePlan(nIdx).fCommissions / fLargestInvestment

                ' The first leg only opens the position, so there is no price change to value yet.
                If nIdx > 0 Then
                    fExchangeBased = (aoOrderTradePlan(nIdx).fPrice - aoOrderTradePlan(nIdx - 1).fPrice) * (fPosition / fLargestInvestment) * CSng(dPriceFactor)
                    ' For currency symbols the gain is converted by dividing by the exchange rate
                    ' of the leg that closes the interval.
                    If nSymbolType = enuSymbolType.eCurrency Then fExchangeBased = fExchangeBased / aoOrderTradePlan(nIdx).fExchangeRate
                    fResult = fResult + fExchangeBased
                End If
                ' The position is updated after valuing, so a leg's quantity applies to the
                ' interval that follows it.
                fPosition = fPosition + aoOrderTradePlan(nIdx).fQuantity
            Next

            Return fResult

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Largest absolute running position over the legs; weighting sets a floor of 1 and Nothing
    ''' returns 1. Example: quantities 1, 1, -2 give positions 1, 2, 0 and a result of 2; quantities
    ''' 0.5, -0.5 give 0.5 unweighted and 1 weighted.
    ''' </summary>
    Public Shared Function LargestInvestment(ByVal aoOrderTradePlan() As COrderTradePlan, ByVal bWeighted As Boolean) As Single
        Const sPROC_NAME As String = "COrders.LargestInvestment"
        Dim sNativeStack As String = String.Empty

        Try

            If aoOrderTradePlan Is Nothing Then Return 1.0#

            Dim fPosition As Single = 0.0#
            Dim fLargestInvestment As Single = 0.0#

            'order weighting check
            If bWeighted Then fLargestInvestment = 1.0#

            For nIdx As Integer = 0 To aoOrderTradePlan.Length - 1
                fPosition += aoOrderTradePlan(nIdx).fQuantity

                If System.Math.Abs(fPosition) > fLargestInvestment Then _
                    fLargestInvestment = System.Math.Abs(fPosition)
            Next

            Return fLargestInvestment

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Orders without a trade plan use their stored net or gross percent, divided by 100 to match
    ''' the fraction the plan-based path returns.
    ''' </summary>
    Public Shared Function CalculateProfitPercent(ByVal oOrder As COrderStrategy, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double, ByVal dMargin As Double, ByVal bNet As Boolean) As Single
        Const sPROC_NAME As String = "COrders.CalculateProfitPercent"
        Dim sNativeStack As String = String.Empty

        Try

            If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <= 0 Then
                If bNet Then
                    Return oOrder.fProfitPctNet / 100.0!
                Else
                    Return oOrder.fProfitPctGross / 100.0!
                End If
            Else
                Return CalculateProfitPercent(oOrder.aoOrderTradePlan, nSymbolType, dPriceFactor, dMargin, bNet)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns profit as a fraction of capital: divided by the margin when it is positive,
    ''' otherwise by the first leg's price. Example: a profit of 8 on entry 100 gives 0.08, or 0.16
    ''' with margin 50.
    ''' </summary>
    Public Shared Function CalculateProfitPercent(ByVal aoOrderTradePlan() As COrderTradePlan, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double, ByVal dMargin As Double, ByVal bNet As Boolean) As Single
        Const sPROC_NAME As String = "COrders.CalculateProfitPercent"
        Dim sNativeStack As String = String.Empty

        Try

            If (aoOrderTradePlan Is Nothing) OrElse (aoOrderTradePlan.Length <= 0) Then
                Return 0.0#
            End If
            ' A zero entry price returns 0 instead of dividing, even when a margin is present.
            If aoOrderTradePlan(0).fPrice = 0.0! Then
                Return 0.0#
            End If
            If dMargin <= 0.0# Then
                Return CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, True) / aoOrderTradePlan(0).fPrice
            End If

            'Profit percent of trade based on margin rather than stock cost
            Return CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, True) / CSng(dMargin)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same fallback as CalculateProfitPercent, but the plan-based path runs unweighted and takes
    ''' the margin from the order itself.
    ''' </summary>
    Public Shared Function CalculateProfitPercentUnWeighted(ByVal oOrder As COrderStrategy, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double, ByVal dMargin As Double, ByVal bNet As Boolean) As Single
        Const sPROC_NAME As String = "COrders.CalculateProfitPercentUnWeighted"
        Dim sNativeStack As String = String.Empty

        Try

            If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <= 0 Then
                If bNet Then
                    Return oOrder.fProfitPctNet / 100.0!
                Else
                    Return oOrder.fProfitPctGross / 100.0!
                End If
            End If
            Return CalculateProfitPercentUnWeighted(oOrder, oOrder.aoOrderTradePlan, nSymbolType, dPriceFactor, bNet)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Unweighted, LargestInvestment has no floor of 1, so positions smaller than one unit are
    ''' scaled up to a peak of 1 before valuing.
    ''' </summary>
    Public Shared Function CalculateProfitPercentUnWeighted(ByVal oOrder As COrderStrategy, ByVal aoOrderTradePlan() As COrderTradePlan, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double, ByVal bNet As Boolean) As Single
        Const sPROC_NAME As String = "COrders.CalculateProfitPercentUnWeighted"
        Dim sNativeStack As String = String.Empty

        Try

            If (aoOrderTradePlan Is Nothing) OrElse (aoOrderTradePlan.Length <= 0) Then
                Return 0.0#
            End If

            If aoOrderTradePlan(0).fPrice = 0.0! Then
                Return 0.0#
            End If

            If oOrder.fMargin <= 0.0! Then
                Return CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, False) / aoOrderTradePlan(0).fPrice
            End If

            'Profit percent of trade based on margin rather than stock cost
            Return CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, False) / CSng(oOrder.fMargin)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads the whole blob in one GetChunk of FieldSize bytes and rebuilds the record with
    ''' FromBinary, which must read exactly the layout ToBinary writes.
    ''' </summary>
    Private Function GetOrderData(ByVal oDataField As Field) As COrderData
        Dim oData As COrderData = New COrderData
        Dim anBuffer() As Byte = Nothing

        ' A null field returns Nothing instead of an empty record.
        If IsDBNull(oDataField.Value) Or oDataField.Value Is Nothing Then Return Nothing

        Dim nFieldSize As Integer = oDataField.FieldSize()
        anBuffer = CType(oDataField.GetChunk(0, nFieldSize), Byte())

        Dim oMem As MemoryStream = New MemoryStream(anBuffer)
        Dim oBin As BinaryReader = New BinaryReader(oMem)
        oData.FromBinary(oBin, moConditionMgr)

        ' Closing the reader also closes the memory stream beneath it.
        oBin.Close()
        Return oData
    End Function

    ''' <summary>
    ''' Adds a row when the symbol has none and edits it otherwise; records with no trades write
    ''' nothing.
    ''' </summary>
    Private Sub SaveOrderData(ByVal tOrderData As COrderData)

        If Not tOrderData.aoOrders Is Nothing Then
            If tOrderData.aoOrders.Length <= 0 Then Exit Sub

            Dim rsOrders As Recordset
            Dim sQuery As String
            ' SymbolIndex is the table's primary key, so the query returns at most one row.
            sQuery = "Select * From [" & SQLFixup(msTableName) & "] Where [SymbolIndex] = " & moSymbolMgr.SymbolIndex
            rsOrders = goDBResults.OpenRecordset(sQuery, RecordsetTypeEnum.dbOpenDynaset)

            If rsOrders.EOF Then
                rsOrders.AddNew()
                rsOrders.Fields("SymbolIndex").Value = moSymbolMgr.SymbolIndex
            Else
                rsOrders.Edit()
            End If

            ' Runs after AddNew or Edit, which the blob write requires, and before Update commits
            ' it.
            SaveOrderDataToBinary(tOrderData, rsOrders.Fields("OrderData"))
            rsOrders.Update(1, False)
            rsOrders.Close()
        End If

    End Sub

    ''' <summary>
    ''' Serializes the record into memory, then replaces the field contents by appending the bytes
    ''' in CHUNK_SIZE pieces.
    ''' </summary>
    Private Sub SaveOrderDataToBinary(ByVal tOrderData As COrderData, ByVal oField As Field)
        Dim anBuffer() As Byte
        Dim nLenChunk As Integer = CHUNK_SIZE

        If Not tOrderData.aoOrders Is Nothing Then
            If tOrderData.aoOrders.Length = 0 Then Exit Sub

            Dim oMem As MemoryStream = New System.IO.MemoryStream
            Dim oBin As BinaryWriter = New BinaryWriter(oMem)
            tOrderData.ToBinary(oBin, moConditionMgr)

            oMem.Position = 0
            ' Clearing the field first makes the appended chunks replace the old blob instead of
            ' extending it.
            oField.Value = Nothing

            Do While oMem.Position < oMem.Length
                ' Shortens the last piece to the bytes left, e.g. 7232 of a 40000 byte blob.
                If oMem.Position + nLenChunk > oMem.Length Then nLenChunk = CInt(oMem.Length - oMem.Position)
                ReDim anBuffer(nLenChunk - 1)
                oMem.Read(anBuffer, 0, nLenChunk)
                oField.AppendChunk(anBuffer)
            Loop

            oMem.Close()
        End If
    End Sub

    ''' <summary>
    ''' One row per symbol index, enforced by the primary key; IMAGE is the Jet SQL long binary type
    ''' that holds the serialized blob.
    ''' </summary>
    Private Sub CreateOrdersTable(ByVal sTableName As String)
        Dim sQuery As String
        sQuery = "CREATE TABLE [" & sTableName & "] (" & "[SymbolIndex]  INT NOT NULL, " & " [OrderData]    IMAGE, " & "Primary Key ([SymbolIndex]))"

        goDBResults.Execute(sQuery)
    End Sub

    ''' <summary>
    ''' Linear, case-insensitive scan of the cached TableDefs, which callers refresh first.
    ''' </summary>
    Private Shared Function TableExists(ByVal oDB As Database, ByVal sTableName As String) As Boolean
        Dim i As Integer
        For i = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(i).Name, sTableName, CompareMethod.Text) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans from the entry bar through the exit bar inclusive; a same-bar trade returns that bar's
    ''' high.
    ''' </summary>
    Private Shared Function HighestHigh(ByVal oOrder As COrderStrategy, ByVal oDP As CNSDPBase) As Single
        Dim nCount As Integer
        Dim fHighestHigh As Single = oDP.High(oOrder.nEntryRec)
        For nCount = oOrder.nEntryRec + 1 To oOrder.nExitRec
            If oDP.High(nCount) > fHighestHigh Then fHighestHigh = oDP.High(nCount)
        Next
        Return fHighestHigh
    End Function

    ''' <summary>
    ''' Same scan for the lowest low over the trade's bars.
    ''' </summary>
    Private Shared Function LowestLow(ByVal oOrder As COrderStrategy, ByVal oDP As CNSDPBase) As Single
        Dim nCount As Integer
        Dim fLowestLow As Single = oDP.Low(oOrder.nEntryRec)
        For nCount = oOrder.nEntryRec + 1 To oOrder.nExitRec
            If oDP.Low(nCount) < fLowestLow Then fLowestLow = oDP.Low(nCount)
        Next
        Return fLowestLow
    End Function

    ''' <summary>
    ''' For a long, the fall from entry to the lowest low as a percent of entry; for a short, the
    ''' rise to the highest high. Example: long entry 50, low 45 gives 10; no adverse move gives 0.
    ''' </summary>
    Private Shared Function WDD(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single
        Dim fWDD As Single

        If tOrder.EntryPrice <= 0 Then Return 0.0#

        If tOrder.IsLong Then
            If tOrder.EntryPrice - fLowestLow > 0.0! Then
                fWDD = (tOrder.EntryPrice - fLowestLow) / tOrder.EntryPrice
            End If
        Else
            If fHighestHigh - tOrder.EntryPrice > 0.0! Then
                fWDD = Math.Abs((tOrder.EntryPrice - fHighestHigh) / tOrder.EntryPrice)
            End If
        End If

        Return fWDD * 100.0!
    End Function

    ''' <summary>
    ''' Share of the high-to-low range captured between entry and exit, in percent. Long entry 50,
    ''' exit 55, high 60, low 45 gives 5 / 15 = 33.3; a loss gives a negative share.
    ''' </summary>
    Private Shared Function Efficiency(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single
        Dim fEfficiency As Single

        If fHighestHigh = fLowestLow Then Return 0.0#

        If tOrder.IsLong Then
            fEfficiency = (tOrder.ExitPrice - tOrder.EntryPrice) / (fHighestHigh - fLowestLow)
        Else
            fEfficiency = (tOrder.EntryPrice - tOrder.ExitPrice) / (fHighestHigh - fLowestLow)
        End If

        Return fEfficiency * 100.0!
    End Function

    ''' <summary>
    ''' When the exit fell short of the best price reached, returns that best excursion as a percent
    ''' of entry, not the gap. Example: long entry 50, exit 55, high 60 gives 20; an exit at the
    ''' high gives 0.
    ''' </summary>
    Private Shared Function UnrealizedGain(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single
        Dim fUnrealGain As Single

        If tOrder.EntryPrice <= 0 Then Return 0.0#

        If tOrder.IsLong Then
            If tOrder.ExitPrice - tOrder.EntryPrice < fHighestHigh - tOrder.EntryPrice Then
                fUnrealGain = (fHighestHigh - tOrder.EntryPrice) / CSng(tOrder.EntryPrice)
            End If
        Else
            If tOrder.EntryPrice - tOrder.ExitPrice < tOrder.EntryPrice - fLowestLow Then
                fUnrealGain = (tOrder.EntryPrice - fLowestLow) / tOrder.EntryPrice
            End If
        End If

        Return fUnrealGain * 100.0!

    End Function

    ''' <summary>
    ''' Collects per-trade net profit fractions and takes their geometric mean at factor 1. Example:
    ''' +10% and -5% give the square root of 1.1 x 0.95, about 1.022.
    ''' </summary>
    Private Function GeometryMean(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim nTotalTrades As Integer
        Dim oOrder As COrderRecord
        Dim sngNet() As Single
        If maoOrderData Is Nothing Then Exit Function

        aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
        nTotalTrades = 0

        ReDim sngNet(-1)
        If Not aoOrderData Is Nothing Then
            For Each oOrderData In aoOrderData
                If Not oOrderData.aoOrders Is Nothing Then
                    For Each oOrder In oOrderData.aoOrders
                        If nTotalTrades >= sngNet.Length Then
                            ReDim Preserve sngNet(nTotalTrades + 1000)
                        End If
                        sngNet(nTotalTrades) = oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) / 100
                        nTotalTrades = nTotalTrades + 1
                    Next
                End If
            Next
        End If

        ' Only the first nTotalTrades values are used, so the spare slots from the growth step are
        ' ignored.
        Return GeometryMean(sngNet, nTotalTrades, 1)

    End Function

    ''' <summary>
    ''' Filters by back-test flag and side, then searches for the best scale factor.
    ''' </summary>
    Private Function GeometryMeanF(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes, Optional ByRef fBestAlpha As Single = 0) As Single
        Dim aoOrderData() As COrderData

        If maoOrderData Is Nothing Then Return Nothing

        aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

        Return GeometryMeanF(aoOrderData, fBestAlpha)

    End Function

    ''' <summary>
    ''' Filters by entry-date range and side, then searches for the best scale factor.
    ''' </summary>
    Private Function GeometryMeanF(ByVal sSymbol As String, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal nOrderType As enuTradeTypes, ByRef fBestAlpha As Single) As Single
        Dim aoOrderData() As COrderData

        If maoOrderData Is Nothing Then Return Nothing
        aoOrderData = FilterOrderData(sSymbol, dMinDate, dMaxDate, nOrderType, False, 0)

        Return GeometryMeanF(aoOrderData, fBestAlpha)

    End Function

    ''' <summary>
    ''' Searches scale factors 0 to 10 in steps of 0.05 (201 values) for the largest geometric mean
    ''' of 1 + factor x return, reporting the winning factor through fBestAlpha; with no trades it
    ''' returns 0 and leaves fBestAlpha unchanged.
    ''' </summary>
    Private Function GeometryMeanF(ByVal aoOrderData() As COrderData, ByRef fBestAlpha As Single) As Single
        Dim oOrderData As COrderData
        Dim oOrder As COrderRecord
        Dim nTotalTrades As Integer
        Dim sngNet() As Single
        Dim sngTestAlpha, sngTestGm, sngMaxGm As Single
        Dim i As Integer

        nTotalTrades = 0
        ReDim sngNet(-1)
        If Not aoOrderData Is Nothing Then
            For Each oOrderData In aoOrderData
                If Not oOrderData.aoOrders Is Nothing Then
                    For Each oOrder In oOrderData.aoOrders
                        If nTotalTrades >= sngNet.Length Then
                            ReDim Preserve sngNet(nTotalTrades + 1000)
                        End If
                        sngNet(nTotalTrades) = oOrder.PctNetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) / 100
                        nTotalTrades = nTotalTrades + 1
                    Next
                End If
            Next
        End If

        If nTotalTrades = 0 Then Return Nothing

        ' Trimmed so the array holds exactly the collected returns.
        ReDim Preserve sngNet(nTotalTrades - 1)

        ' Example: i = 7 tests factor 0.35; ties keep the smaller factor because the comparison is
        ' strict.
        For i = 0 To 200
            sngTestAlpha = i / 20
            sngTestGm = GeometryMean(sngNet, nTotalTrades, sngTestAlpha)
            If sngTestGm > sngMaxGm Then
                sngMaxGm = sngTestGm : fBestAlpha = sngTestAlpha
            End If
        Next

        Return sngMaxGm

    End Function

    ''' <summary>
    ''' Multiplies 1 + factor x return over all values and takes the nth root; once the product
    ''' turns negative it is set to 0 and the loop stops. Example: factor 2 with a return of -0.6
    ''' gives 1 - 1.2 = -0.2, so the result is 0.
    ''' </summary>
    Private Function GeometryMean(ByVal afData() As Single, ByVal nNumValues As Integer, ByVal fFactor As Single) As Single
        Dim sngGm, sngProduct As Single
        Dim nCount As Integer

        If nNumValues = 0 Then Return 0.0#

        sngProduct = 1.0#
        For nCount = 0 To nNumValues - 1
            sngProduct = sngProduct * (1.0! + fFactor * afData(nCount))

            If sngProduct < 0 Then
                sngProduct = 0.0#
                Exit For
            End If

        Next

        sngGm = sngProduct ^ (1 / nNumValues)

        Return sngGm

    End Function

    ''' <summary>
    ''' Mean of per-trade Exposure; 0 when no trades pass the filters.
    ''' </summary>
    Private Function AverageExposure(ByVal sSymbol As String, ByVal bBackTest As Boolean, ByVal nOrderType As enuTradeTypes) As Single
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrder As COrderRecord
        Dim sngTotalExposure As Single
        Dim nTrades As Integer

        If maoOrderData Is Nothing Then Exit Function

        aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

        If Not aoOrderData Is Nothing Then
            For Each oOrderData In aoOrderData
                If Not oOrderData.aoOrders Is Nothing Then
                    For Each oOrder In oOrderData.aoOrders
                        sngTotalExposure = sngTotalExposure + oOrder.Exposure()
                        nTrades = nTrades + 1
                    Next
                End If
            Next
        End If

        If nTrades = 0 Then Return 0.0#

        Return sngTotalExposure / nTrades

    End Function
#End Region

#Region " COrderData Class "

    ''' <summary>
    ''' All trades of one symbol, with the data needed to value them later; one instance is stored
    ''' as one blob row.
    ''' </summary>
    Public Class COrderData

        Friend sSymbol As String
        Friend sCountry As String
        Friend sExchange As String
        Friend nSymbolType As enuSymbolType
        Friend nCurrencyIndicator As enuGlobalCurrencyIndicator
        Friend dPriceFactor As Double
        ''' <summary>
        ''' Window lengths in bars from GetOptimizationIntervals; TotalPeriodLength sums one of them
        ''' per record.
        ''' </summary>
        Friend nBTLength As Integer
        Friend nFTLength As Integer
        Friend nNumBarsPerYear As Integer
        Friend aoOrders() As COrderRecord
        Friend tBTStats As TSTATS

        ''' <summary>
        ''' Reads in this order: back-test stats, three strings, two 16-bit codes, the price factor,
        ''' three lengths, the trade count and each trade; any change must be made in ToBinary as
        ''' well.
        ''' </summary>
        Friend Sub FromBinary(ByVal oBin As BinaryReader, ByVal oConditionMgr As CConditionManager)
            Dim nCount As Integer, nTotal As Integer

            tBTStats.FromBinaryBTOnly(oBin)

            sSymbol = oBin.ReadString()
            sCountry = oBin.ReadString()
            sExchange = oBin.ReadString()
            ' Enums are stored as 16-bit values, matching the CShort writes in ToBinary.
            nSymbolType = CType(oBin.ReadInt16(), enuSymbolType)
            nCurrencyIndicator = CType(oBin.ReadInt16(), enuGlobalCurrencyIndicator)
            dPriceFactor = oBin.ReadDouble()
            nBTLength = oBin.ReadInt32()
            nFTLength = oBin.ReadInt32()
            nNumBarsPerYear = oBin.ReadInt32()

            nTotal = oBin.ReadInt32()
            ' A count of zero leaves aoOrders as Nothing rather than an empty array.
            If nTotal > 0 Then
                ReDim aoOrders(nTotal - 1)
                For nCount = 0 To nTotal - 1
                    aoOrders(nCount) = New COrderRecord
                    aoOrders(nCount).FromBinary(oBin, oConditionMgr)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Writes what FromBinary reads, in the same order.
        ''' </summary>
        Friend Sub ToBinary(ByVal oBin As BinaryWriter, ByVal oConditionMgr As CConditionManager)
            tBTStats.ToBinaryBTOnly(oBin)
            oBin.Write(sSymbol)
            oBin.Write(sCountry)
            oBin.Write(sExchange)
            oBin.Write(CShort(nSymbolType))
            oBin.Write(CShort(nCurrencyIndicator))
            oBin.Write(dPriceFactor)
            oBin.Write(nBTLength)
            oBin.Write(nFTLength)
            oBin.Write(nNumBarsPerYear)
            ' A missing trade list is written as count 0, and an empty list also writes 0, so both
            ' come back as Nothing.
            If aoOrders Is Nothing Then
                oBin.Write(0I)
            Else
                oBin.Write(aoOrders.Length)
                For Each oRecord As COrderRecord In aoOrders
                    oRecord.ToBinary(oBin, oConditionMgr)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Copies every trade through COrderRecord.Clone so filtering a copy never changes the
        ''' source record.
        ''' </summary>
        Friend Function Clone() As COrderData
            Dim oNew As New COrderData
            oNew.sSymbol = Me.sSymbol
            oNew.sCountry = Me.sCountry
            oNew.sExchange = Me.sExchange
            oNew.nSymbolType = Me.nSymbolType
            oNew.nCurrencyIndicator = Me.nCurrencyIndicator
            oNew.dPriceFactor = Me.dPriceFactor
            oNew.nBTLength = Me.nBTLength
            oNew.nFTLength = Me.nFTLength
            oNew.nNumBarsPerYear = Me.nNumBarsPerYear
            oNew.tBTStats = Me.tBTStats

            ' An empty source trade array leaves the clone's array as Nothing.
            If Not Me.aoOrders Is Nothing AndAlso Me.aoOrders.Length > 0 Then
                ReDim oNew.aoOrders(Me.aoOrders.Length - 1)
                For i As Integer = 0 To Me.aoOrders.Length - 1
                    oNew.aoOrders(i) = Me.aoOrders(i).Clone()
                Next
            End If

            Return oNew
        End Function

        ''' <summary>
        ''' Sum of the trades' BarsInTrade, each counting at least one bar.
        ''' </summary>
        Friend Function BarsInTrade() As Integer
            Dim nCount, nBarsInTrade As Integer
            If Not Me.aoOrders Is Nothing AndAlso Me.aoOrders.Length > 0 Then
                For nCount = 0 To Me.aoOrders.Length - 1
                    nBarsInTrade += Me.aoOrders(nCount).BarsInTrade()
                Next
            End If
            Return nBarsInTrade
        End Function

        Public Sub SetBTStats(ByVal tStats As TSTATS)
            Const sPROC_NAME As String = "COrderData.SetBTStats"
            Dim sNativeStack As String = String.Empty

            Try
                Me.tBTStats = tStats
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Sub

    End Class

#End Region

#Region " COrderRecord Class "

    ''' <summary>
    ''' One trade: its legs in order, the price extremes between entry and exit, margin, advisor
    ''' value and back-test flag.
    ''' </summary>
    Public Class COrderRecord

        Friend dEntryDate, dExitDate As Date
        Friend dMargin As Double
        ''' <summary>
        ''' Must equal the number of legs, since serialization writes this count and FromBinary and
        ''' Clone rely on it.
        ''' </summary>
        Friend nNumOrderTradePlan As Integer
        Friend aoOrderTradePlan() As COrderTradePlan
        Friend fHighestHigh As Single
        Friend fLowestLow As Single
        Friend nADV As Integer
        Friend bBackTest As Boolean

        ''' <summary>
        ''' Dates are written as OLE Automation doubles; each leg's condition is registered with the
        ''' manager first, so its index is set before the leg is written.
        ''' </summary>
        Friend Sub ToBinary(ByVal oBin As BinaryWriter, ByVal oConditionMgr As CConditionManager)
            Dim nCount As Integer
            oBin.Write(dEntryDate.ToOADate())
            oBin.Write(dExitDate.ToOADate())
            oBin.Write(dMargin)
            oBin.Write(nNumOrderTradePlan)

            If Not aoOrderTradePlan Is Nothing Then
                For nCount = 0 To aoOrderTradePlan.Length - 1
                    ' SetCondition must run before ConditionIndex is read, because the index
                    ' returned is the one for the condition just set.
                    oConditionMgr.SetCondition(aoOrderTradePlan(nCount).sCondition)
                    aoOrderTradePlan(nCount).nConditionIndex = oConditionMgr.ConditionIndex
                    aoOrderTradePlan(nCount).ToBinary(oBin)
                Next
            End If

            oBin.Write(fHighestHigh)
            oBin.Write(fLowestLow)
            oBin.Write(nADV)
            oBin.Write(bBackTest)
        End Sub

        ''' <summary>
        ''' Reads the same layout ToBinary writes; a count of zero gives an empty leg array.
        ''' </summary>
        Friend Sub FromBinary(ByVal oBin As BinaryReader, ByVal oConditionMgr As CConditionManager)
            Dim nCount As Integer

            dEntryDate = Date.FromOADate(oBin.ReadDouble())
            dExitDate = Date.FromOADate(oBin.ReadDouble())
            dMargin = oBin.ReadDouble()
            nNumOrderTradePlan = oBin.ReadInt32()
            ReDim aoOrderTradePlan(nNumOrderTradePlan - 1)
            For nCount = 0 To nNumOrderTradePlan - 1
                aoOrderTradePlan(nCount) = New COrderTradePlan
                aoOrderTradePlan(nCount).FromBinary(oBin)
                ' Restores the condition text from the index the leg just read.
                aoOrderTradePlan(nCount).sCondition = oConditionMgr.GetCondition(aoOrderTradePlan(nCount).nConditionIndex)
            Next

            fHighestHigh = oBin.ReadSingle()
            fLowestLow = oBin.ReadSingle()
            nADV = oBin.ReadInt32()
            bBackTest = oBin.ReadBoolean()
        End Sub

        ''' <summary>
        ''' Deep copy of the trade, including each leg through its own Clone; a leg count of zero
        ''' leaves the clone's leg array Nothing.
        ''' </summary>
        Public Function Clone() As COrderRecord
            Const sPROC_NAME As String = "COrderRecord.Clone"
            Dim sNativeStack As String = String.Empty

            Try

                Dim oNew As COrderRecord = New COrderRecord
                Dim i As Integer
                oNew.bBackTest = bBackTest
                oNew.dEntryDate = dEntryDate
                oNew.dExitDate = dExitDate
                oNew.dMargin = dMargin
                oNew.nNumOrderTradePlan = nNumOrderTradePlan
                oNew.fHighestHigh = fHighestHigh
                oNew.fLowestLow = fLowestLow
                oNew.nADV = nADV
                If oNew.nNumOrderTradePlan > 0 Then
                    ReDim oNew.aoOrderTradePlan(oNew.nNumOrderTradePlan - 1)
                    For i = 0 To oNew.nNumOrderTradePlan - 1
                        oNew.aoOrderTradePlan(i) = aoOrderTradePlan(i).Clone()
                    Next
                End If

                Return oNew

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' A trade is long when its first leg's quantity is positive; no legs count as long, and a
        ''' zero quantity counts as short.
        ''' </summary>
        Public ReadOnly Property IsLong() As Boolean
            Get
                Const sPROC_NAME As String = "COrderRecord.IsLong.Get"
                Dim sNativeStack As String = String.Empty

                Try

                    If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then Return True
                    Return aoOrderTradePlan(0).fQuantity > 0

                Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

                End Try
            End Get
        End Property

        ''' <summary>
        ''' Price of the first leg; 0 when there are no legs.
        ''' </summary>
        Public ReadOnly Property EntryPrice() As Single
            Get
                Const sPROC_NAME As String = "COrderRecord.EntryPrice.Get"
                Dim sNativeStack As String = String.Empty

                Try

                    If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then Return 0.0#
                    Return aoOrderTradePlan(0).fPrice

                Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

                End Try
            End Get
        End Property

        ''' <summary>
        ''' Price of the last leg; 0 when there are no legs.
        ''' </summary>
        Public ReadOnly Property ExitPrice() As Single
            Get
                Const sPROC_NAME As String = "COrderRecord.ExitPrice.Get"
                Dim sNativeStack As String = String.Empty

                Try

                    If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then Return 0.0#
                    Return aoOrderTradePlan(aoOrderTradePlan.Length - 1).fPrice

                Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

                End Try

            End Get
        End Property

        ''' <summary>
        ''' Weighted profit before commissions.
        ''' </summary>
        Public Function GrossProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
            Const sPROC_NAME As String = "COrderRecord.GrossProfit"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, False, True)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' Weighted profit after subtracting the commissions of every leg.
        ''' </summary>
        Public Function NetProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
            Const sPROC_NAME As String = "COrderRecord.NetProfit"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, True, True)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' Gross profit fraction from CalculateProfitPercent, scaled to a percent.
        ''' </summary>
        Public Function PctGrossProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
            Const sPROC_NAME As String = "COrders.PctStockGrossProfit"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.CalculateProfitPercent(aoOrderTradePlan, nSymbolType, dPriceFactor, dMargin, False) * 100.0!

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try

        End Function

        ''' <summary>
        ''' Net profit fraction scaled to a percent; this is the value most statistics aggregate.
        ''' </summary>
        Public Function PctNetProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
            Const sPROC_NAME As String = "COrderStrategy.PctNetProfit"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.CalculateProfitPercent(aoOrderTradePlan, nSymbolType, dPriceFactor, dMargin, True) * 100.0!

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

        ''' <summary>
        ''' Builds profit parameters from the record's symbol type, currency and price factor, its
        ''' margin and the first leg's exchange rate, then passes bars in trade, bars per year,
        ''' total commissions, side, entry and exit prices to TypeProfit.Calculate and returns its
        ''' net percent.
        ''' </summary>
        Public Function PctNetProfitSimple(ByVal oOrderData As COrderData, ByVal nNumBarsPerYear As Integer) As Single
            Const sPROC_NAME As String = "COrderRecord.PctNetProfitSimple"
            Dim sNativeStack As String = String.Empty
            Dim nSigSign As enuSigSign
            Dim oProfitData As CProfitData
            Dim tProfit As TypeProfit

            Try

                oProfitData = New CProfitData
                If IsLong() Then nSigSign = enuSigSign.eLongSigSign Else nSigSign = enuSigSign.eShortSigSign
                oProfitData.SymbolType = oOrderData.nSymbolType
                oProfitData.CurrencyIndicator = oOrderData.nCurrencyIndicator
                oProfitData.PriceFactor = oOrderData.dPriceFactor
                oProfitData.SetCalculatedFields(Me.dMargin, Me.aoOrderTradePlan(0).fExchangeRate)

                tProfit.Calculate( _
                    BarsInTrade(), nNumBarsPerYear, oProfitData, Comissions(), nSigSign, _
                    -1, EntryPrice, -1, ExitPrice)

                Return tProfit.fPctNet

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

        ''' <summary>
        ''' Difference between the last and first legs' TBO values. Example: 105 - 100 gives 5; a
        ''' same-bar trade gives 1, and no legs give 0.
        ''' </summary>
        Public Function BarsInTrade() As Integer
            Const sPROC_NAME As String = "COrderRecord.BarsInTrade"
            Dim sNativeStack As String = String.Empty

            Try

                If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Return 0
                Dim nBarsInTrade As Integer = aoOrderTradePlan(aoOrderTradePlan.Length - 1).nTBO - aoOrderTradePlan(0).nTBO
                If nBarsInTrade = 0 Then nBarsInTrade = 1
                Return nBarsInTrade

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try

        End Function

        ''' <summary>
        ''' Net profit percent per bar of exposure, scaled to a year. Example: 5% with exposure 21
        ''' at 252 bars per year gives 60; zero exposure returns 0.
        ''' </summary>
        Public Function APR(ByVal nNumBarsPerYear As Integer, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
            Const sPROC_NAME As String = "COrderRecord.APR"
            Dim sNativeStack As String = String.Empty

            Try

                If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Return 0.0#
                Dim fExposure As Single = Exposure()
                If fExposure = 0 Then Return 0.0#
                ' VWD-1639: Getting incorrect PctInvested when selecting one symbol
                ' (when minimal BT Date, that is truncated)
                Dim fReturnValue As Single = (PctNetProfit(nSymbolType, dPriceFactor) / fExposure) * nNumBarsPerYear
                Return fReturnValue

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' Sums, over each interval between consecutive legs, the held position divided by the
        ''' largest investment times the bars in that interval, counting at least one bar. Example:
        ''' legs 1 at bar 100, 1 at 105 and -2 at 110 give 0.5 x 5 + 1 x 5 = 7.5.
        ''' </summary>
        Public Function Exposure() As Single
            Const sPROC_NAME As String = "COrderRecord.Exposure"
            Dim sNativeStack As String = String.Empty

            Try

                If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Return 0.0#

                'Trading Units position should only consider the largest ever position
                Dim fLargestInvestment As Single = LargestInvestment()
                Dim nIdx As Integer
                Dim fTotQty, fPosition As Single
                Dim nBarsInTrade As Integer

                For nIdx = 1 To aoOrderTradePlan.Length - 1
                    fTotQty = fTotQty + aoOrderTradePlan(nIdx - 1).fQuantity
                    fPosition = fTotQty / fLargestInvestment
                    nBarsInTrade = aoOrderTradePlan(nIdx).nTBO - aoOrderTradePlan(nIdx - 1).nTBO
                    If nBarsInTrade = 0 Then nBarsInTrade = 1
                    ' The total accumulates in the function's implicit return variable, so no
                    ' explicit Return is needed.
                    Exposure = Exposure + Math.Abs(fPosition) * nBarsInTrade
                Next

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' Sum of the commissions on all legs; for a synthetic two-leg plan the whole amount sits
        ''' on the entry leg.
        ''' </summary>
        Public Function Comissions() As Single
            Const sPROC_NAME As String = "COrderStrategy.Commissions"
            Dim sNativeStack As String = String.Empty

            Try
                If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Return 0.0#

                Dim i As Integer
                For i = 0 To aoOrderTradePlan.Length - 1
                    Comissions += aoOrderTradePlan(i).fCommissions
                Next

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)

            End Try
        End Function

        ''' <summary>
        ''' Weighted form of the shared routine, so the result is at least 1.
        ''' </summary>
        Public Function LargestInvestment() As Single
            Const sPROC_NAME As String = "COrders.LargestInvestment"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.LargestInvestment(aoOrderTradePlan, True)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

        ''' <summary>
        ''' Uses the extremes stored when the trade was converted.
        ''' </summary>
        Public Function WDD() As Single
            Const sPROC_NAME As String = "COrderRecord.WDD"
            Dim sNativeStack As String = String.Empty

            Try
                Return COrders.WDD(Me, Me.fHighestHigh, Me.fLowestLow)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

        ''' <summary>
        ''' Uses the stored extremes; the result is negative for a losing trade.
        ''' </summary>
        Public Function Efficiency() As Single
            Const sPROC_NAME As String = "COrderRecord.Efficiency"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.Efficiency(Me, Me.fHighestHigh, Me.fLowestLow)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

        ''' <summary>
        ''' Uses the stored extremes; the result is 0 when the exit was at the best price reached.
        ''' </summary>
        Public Function UnrealizedGain() As Single
            Const sPROC_NAME As String = "COrderRecord.UnrealizedGain"
            Dim sNativeStack As String = String.Empty

            Try

                Return COrders.UnrealizedGain(Me, Me.fHighestHigh, Me.fLowestLow)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)

                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try

        End Function

    End Class

#End Region

End Class
