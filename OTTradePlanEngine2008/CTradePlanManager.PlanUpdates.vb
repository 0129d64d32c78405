' Keeps trade plans and templates in sync with their databases and updates active plans from
' broker order and position events. A trade plan is stored as one serialized blob row in the
' brokerage database, keyed by brokerage, symbol, country, exchange, symbol type, periodicity and
' compression, with account name added on write. Each template is its own database file under the
' template path. Order events go through UpdateTradePlanFromOrder, which finds the plan order with
' FindOrder, records fill or submission data, saves via UpdateTradePlan, then processes or
' completes the plan. Position events go through UpdateTradePlanFromPosition, which decides
' whether the plan is finished. Both paths share moActiveCache, moClient and moBrokerageDB;
' GetActiveTradePlan prefers a plan open in a setup, editor or remote view over the cache.
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008

Partial Public Class CTradePlanManager
	Implements ITradePlanManager
    Implements IOrderEventsNotify
    Implements IPositionEventsNotify
    Implements IOTDataNotifyTicks
    Implements INSAnalyzeNotify
	
    '===========================================================
    'FILE NAME: TradePlanManager.vb
    '
    ' Purpose: Trade Plan Manager's responsibilities include the coordination 
    ' of all activities related to the trade plans. It interacts with the databases 
    '  in order to update orders, retrieve new trade plans and all other data related 
    ' to the trade plans as well. 
    '
    '=============================================================

    Private Sub UpdateTradePlan(ByVal oTradePlan As ITradePlan, ByVal sBroker As String)
        ' The Static flag keeps its value between calls on this instance, so a call that arrives
        ' while an earlier call on the same thread is still saving does not re-enter the database
        ' code.
        Static bUpdatingTP As Boolean 'states whether already updating trade plan or not

        'Test whether update has already been called for this trade.
        'Prevents infinite recursion, stack overflow while still allowing
        'update to be in same thread, avoiding wetware difficulties.
        If Not bUpdatingTP Then
            bUpdatingTP = True
        Else
            ' A nested call does not write anything; it only marks the plan with UpdateInDB = True
            ' and returns.
            oTradePlan.UpdateInDB = True
            Exit Sub
        End If

        ' The Finally block clears the flag even when a DAO call throws; otherwise every later
        ' call would take the nested branch and never save again.
        Try
            Dim oRs As DAO.Recordset
            Dim sSQL As String
            ' Selects the single row for this plan by the full key, including AccountName; text
            ' values pass through SQLFixup while the enum and Short values are inlined as numbers.
            sSQL = "Select * From [TradePlans] Where [Brokerage] = '" & _
                    OTUtility2008.modDBUtils.SQLFixup(sBroker) & "' AND " & _
                    "      [Symbol] = '" & OTUtility2008.modDBUtils.SQLFixup(oTradePlan.Symbol) & "' AND " & _
                    "      [Country] = '" & OTUtility2008.modDBUtils.SQLFixup(oTradePlan.Country) & "' AND " & _
                    "      [Exchange] = '" & OTUtility2008.modDBUtils.SQLFixup(oTradePlan.Exchange) & "' AND " & _
                    "      [SymbolType] = " & oTradePlan.SymbolType & " AND " & _
                    "      [Periodicity] = " & oTradePlan.Periodicity & " AND " & _
                    "      [Compression] = " & oTradePlan.Compression & " AND " & _
                    "      [AccountName] = '" & OTUtility2008.modDBUtils.SQLFixup(oTradePlan.AccountName) & "'"
            oRs = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' EOF means no row exists yet for this key, so a new row is started and every key
            ' column is filled; an existing row keeps its key columns and is only edited.
            If oRs.EOF Then
                oRs.AddNew()
                oRs.Fields("Brokerage").Value = sBroker
                oRs.Fields("AccountName").Value = oTradePlan.AccountName
                oRs.Fields("Symbol").Value = oTradePlan.Symbol
                oRs.Fields("Country").Value = oTradePlan.Country
                oRs.Fields("Exchange").Value = oTradePlan.Exchange
                oRs.Fields("SymbolType").Value = oTradePlan.SymbolType
                oRs.Fields("Periodicity").Value = oTradePlan.Periodicity
                oRs.Fields("Compression").Value = oTradePlan.Compression
            Else
                oRs.Edit()
                ' The old serialized plan is set to Nothing before TradePlanToBinary writes the
                ' new data into the same field.
                oRs.Fields("TradePlanData").Value = Nothing
            End If
            ' Active is written on both the insert and the edit path, so activation changes made
            ' by callers reach the database.
            oRs.Fields("Active").Value = oTradePlan.Active

            ' The blob is written while the recordset is still in AddNew or Edit mode, so the
            ' following Update stores it together with the key and Active columns.
            TradePlanToBinary(oTradePlan, oRs.Fields("TradePlanData"))

            ' Nothing is stored until Update runs; closing without it would discard the AddNew or
            ' Edit.
            oRs.Update()
            oRs.Close()

            ' UpdateInDB is cleared only after a successful write; if an earlier line throws, the
            ' flag keeps whatever value it had.
            oTradePlan.UpdateInDB = False
            ' The setup window is refreshed only when it exists and shows the same symbol,
            ' country, exchange and type as the saved plan.
            If (Not moTradePlanSetup Is Nothing) Then
                If moTradePlanSetup.SymbolMatch(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType) Then
                    moTradePlanSetup.RefreshPlanView()
                End If
            End If

            ' The chart for the plan's symbol is refreshed after every successful save.
            moOTUtility.RefreshChart((oTradePlan.Symbol), (oTradePlan.Country), (oTradePlan.Exchange), (oTradePlan.SymbolType))
        Finally
            ' Releasing the flag here lets the next top-level call save again.
            bUpdatingTP = False
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new database file named after the template, adds a one-column blob table and a
    ''' Version table, and writes the serialized template as the only row; UpdateTemplate handles a
    ''' file that already exists.
    ''' </summary>
    Friend Sub SaveNewTemplate(ByVal oTemplate As ITradePlanTemplate)
        'Create a new database file
        Dim sSQL As String
        Dim oNewDB As DAO.Database = goDBEngine.CreateDatabase(CTradePlanUtils.TemplatePath & oTemplate.TemplateName & CTradePlanUtils.TemplateExtension, ";LANGID=0x0409;CP=1252;COUNTRY=0")

        'Create table in new database file
        sSQL = "CREATE TABLE [" & CTradePlanUtils.TemplateTableName & "] ([TradePlanData] IMAGE)"
        ' The table has a single IMAGE column, which holds the whole serialized template.
        oNewDB.Execute(sSQL)
        sSQL = "CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)"
        oNewDB.Execute(sSQL)
        ' The version row is written as fixed text in every new file.
        sSQL = "INSERT INTO [Version] ([Number]) VALUES('2007 PR3K')"
        oNewDB.Execute(sSQL)

        'Open database
        sSQL = "Select * From [" & CTradePlanUtils.TemplateTableName & "]"
        Dim oRs As DAO.Recordset = oNewDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' A freshly created table is empty, so AddNew produces its first and only row.
        oRs.AddNew()
        TemplateToBinary(oTemplate, oRs.Fields("TradePlanData"))
        oRs.Update()
        oRs.Close()

        ' Closing the database releases the file so it can later be opened by LoadTemplate or
        ' UpdateTemplate.
        oNewDB.Close()
    End Sub

    ''' <summary>
    ''' Overwrites the template stored in an existing template file: the first row is edited if
    ''' present, otherwise a row is added, so the file still ends up with one blob row.
    ''' </summary>
    Friend Sub UpdateTemplate(ByVal oTemplate As ITradePlanTemplate)
        'Open the template database file
        Dim oNewDB As DAO.Database = goDBEngine.OpenDatabase(CTradePlanUtils.TemplatePath & oTemplate.TemplateName & CTradePlanUtils.TemplateExtension)

        'Open database
        Dim sSQL As String = "Select * From [" & CTradePlanUtils.TemplateTableName & "]"
        Dim oRs As DAO.Recordset = oNewDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' EOF here means the table exists but has no row, for example a file whose insert never
        ' completed; a row is then added instead of edited.
        If Not oRs.EOF Then
            oRs.Edit()
            TemplateToBinary(oTemplate, oRs.Fields("TradePlanData"))
            oRs.Update()
        Else
            oRs.AddNew()
            TemplateToBinary(oTemplate, oRs.Fields("TradePlanData"))
            oRs.Update()
        End If
        oRs.Close()

        oNewDB.Close()
    End Sub

    ''' <summary>
    ''' Serializes the template through its own ToBinary into a memory stream, then passes that
    ''' stream to CDBUtils.AppendBinaryData to fill the DAO field.
    ''' </summary>
    Private Sub TemplateToBinary(ByVal oTemplate As ITradePlanTemplate, ByVal oField As DAO.Field)
        Dim oMem As New System.IO.MemoryStream
        Dim oBW As New System.IO.BinaryWriter(oMem)

        ' The template decides the byte layout; LoadTemplate reads it back with FromBinary in the
        ' same order.
        oTemplate.ToBinary(oBW)

        ' The stream must be handed over before the writer is closed, because closing a
        ' BinaryWriter also closes the MemoryStream beneath it.
        CDBUtils.AppendBinaryData(oMem, oField)

        'Close the binary writer
        oBW.Close()
    End Sub

    ''' <summary>
    ''' Same steps as TemplateToBinary, but for a trade plan: ToBinary into memory, then
    ''' AppendBinaryData into the field, then close the writer.
    ''' </summary>
    Private Sub TradePlanToBinary(ByVal oTradePlan As ITradePlan, ByVal oField As DAO.Field)
        Dim oMem As New System.IO.MemoryStream
        Dim oBW As New System.IO.BinaryWriter(oMem)

        oTradePlan.ToBinary(oBW)

        CDBUtils.AppendBinaryData(oMem, oField)

        'Close the binary writer
        oBW.Close()
    End Sub

    ''' <summary>
    ''' Reads the stored plan for the current brokerage (moClient.Name) and the given key and
    ''' rebuilds it as a CTradePlan; returns Nothing when no row matches or the row yields no data.
    ''' </summary>
    Private Function LoadTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                   ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short) As ITradePlan

        Dim oBR As System.IO.BinaryReader = Nothing
        Dim oRs As DAO.Recordset
        ' Starts as Nothing so the empty cases fall through to a Nothing result.
        LoadTradePlan = Nothing
        Dim sAcctName As String = Nothing
        ' Unlike UpdateTradePlan, this query does not filter on AccountName; the account is read
        ' back from the matching row instead.
        Dim sSQL As String = "Select [AccountName], [TradePlanData] From [TradePlans] Where " & _
                "[Brokerage] = '" & modDBUtils.SQLFixup(moClient.Name) & "' And " & _
                "      [Symbol] = '" & modDBUtils.SQLFixup(sSymbol) & "' AND " & _
                "      [Country] = '" & modDBUtils.SQLFixup(sCountry) & "' AND " & _
                "      [Exchange] = '" & modDBUtils.SQLFixup(sExchange) & "' AND " & _
                "      [SymbolType] = " & nSymbolType & " AND " & _
                "      [Periodicity] = " & nPeriodicity & " AND " & _
                "      [Compression] = " & nCompression
        ' If several rows match, only the first one the recordset returns is read.
        oRs = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        If Not oRs.EOF Then
            ' The account name is taken from the row because the caller does not supply it.
            sAcctName = oRs.Fields("AccountName").Value
            oBR = CDBUtils.ReadBinaryData(oRs.Fields("TradePlanData"))
        End If
        ' The recordset is closed before deserializing; from here on only the BinaryReader is
        ' used.
        oRs.Close()

        ' oBR stays Nothing when there was no row or ReadBinaryData returned Nothing, and the
        ' function then returns Nothing.
        If Not (oBR Is Nothing) Then
            LoadTradePlan = New CTradePlan
            ' Key values come from the parameters rather than the blob, and the shared stop
            ' collection and utility object are passed in for the plan to use.
            LoadTradePlan.FromBinary(sAcctName, sSymbol, sCountry, sExchange, nSymbolType, _
                                     nPeriodicity, nCompression, mcolAllStops, moOTUtility, oBR)
            ' The reader is closed only after FromBinary has consumed it.
            oBR.Close()
        End If
    End Function

    ''' <summary>
    ''' Opens a template file, upgrades its schema, reads the single blob row and rebuilds a
    ''' CTradePlanTemplate; returns Nothing when the file is missing or holds no data.
    ''' </summary>
    Private Function LoadTemplate(ByVal sTemplateName As String) As ITradePlanTemplate
        Dim oBR As System.IO.BinaryReader = Nothing
        LoadTemplate = Nothing

        'Open database
        Dim oFile As New System.IO.FileInfo(CTradePlanUtils.TemplatePath & sTemplateName & CTradePlanUtils.TemplateExtension)

        ' The existence check comes first because OpenDatabase on a missing path would raise an
        ' error instead of returning Nothing.
        If oFile.Exists Then
            ' The path is built the same way as in SaveNewTemplate, UpdateTemplate and
            ' DeleteTemplate, so all four reach the same file for a given name.
            Dim oDB As DAO.Database = goDBEngine.OpenDatabase(CTradePlanUtils.TemplatePath & sTemplateName & CTradePlanUtils.TemplateExtension)

            'update one table at a time (must make sure all fields are present by this time)
            UpgradeTemplateDB(oDB, moOTUtility, sTemplateName)

            ' Only the blob column is needed; templates carry no key columns.
            Dim sSQL As String = "Select [TradePlanData] From [" & CTradePlanUtils.TemplateTableName & "]"
            Dim oRs As DAO.Recordset = oDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' EnsureTemplate runs on the open recordset before the EOF check below.
            EnsureTemplate(oRs, sTemplateName)
            If Not oRs.EOF Then
                oBR = CDBUtils.ReadBinaryData(oRs.Fields("TradePlanData"))
            End If
            If Not (oBR Is Nothing) Then
                LoadTemplate = New CTradePlanTemplate
                ' Templates are not tied to a symbol, so FromBinary receives empty key strings and
                ' fixed numeric values instead of a real symbol key.
                LoadTemplate.FromBinary("", "", "", "", -1, 255, 0, mcolAllStops, moOTUtility, oBR)
                oBR.Close()
                ' The name taken from the file name replaces whatever name the blob held for the
                ' long plan, the short plan and the template, so renaming the file renames the
                ' template.
                LoadTemplate.LongPlan.TradePlanBase = sTemplateName
                LoadTemplate.ShortPlan.TradePlanBase = sTemplateName
                LoadTemplate.TemplateName = sTemplateName
            End If
            ' Recordset and database are closed on every path that opened them, including the path
            ' where no data was found.
            oRs.Close()
            oDB.Close()
        Else
            ' A missing file gives Nothing, which callers must handle.
            LoadTemplate = Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes the template file for the given name; a missing file is not an error and nothing
    ''' happens.
    ''' </summary>
    Private Sub DeleteTemplate(ByVal sTemplateName As String)
        Dim oFile As New System.IO.FileInfo(CTradePlanUtils.TemplatePath & sTemplateName & CTradePlanUtils.TemplateExtension)

        If oFile.Exists Then
            oFile.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Applies a broker order event to the active plan that owns the order, saves the plan, then
    ''' either continues the plan after an execution or completes it after a rejection or error.
    ''' </summary>
    Private Sub UpdateTradePlanFromOrder(ByVal oOrder As IOrder)
        Dim dExecutedDate As Date
        Dim dLastPrice As Double
        Dim dExecutedPrice As Double
        Dim nBarPassed As Integer
        Dim oDP As CNSDPBase
        Dim oStep As ITradeStep
        Dim oTPOrder As ITradePlanOrder
        Dim oTradePlan As ITradePlan

        ' Every event is logged before any filtering, so ignored events still appear in the log.
        OTBrokerageUtility2008.CLogUtils.LogIt(String.Format("{0}, {1}: TradePlanManager update from order event " _
                                            + "(Country: {2}, SymbolType {3}, Order Event: {4}, Order Type: {5}, Order Action: {6}, Order TIF: {7}, Quantity: {8}).", _
            oOrder.Symbol, oOrder.Exchange, oOrder.Country, oOrder.SymbolType, _
            OTBrokerageUtility2008.COrderUtils.OrderEventToString(oOrder.OrderEvent), _
            OTBrokerageUtility2008.COrderUtils.OrderTypeToString(oOrder.OrderType), _
            OTBrokerageUtility2008.COrderUtils.OrderActionToString(oOrder.OrderAction), _
            OTBrokerageUtility2008.COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
            oOrder.Quantity), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.lfNormal)

        'Is this a live broker?
        If Not moClient.PaperBased And oOrder.OrderEvent = IOrder.enuOrderEvent.oeExecuted Then
            ' Live executions are reported to the web service before the plan lookup, so this runs
            ' even for orders that belong to no plan.
            moOTWeb.SetOrderExecution(Now(), moOTUtility.CustNum, moClient.Broker, oOrder.AccountName)
        End If

        'Does this order belong to an active trade plan?
        Dim sAcctName As String = oOrder.AccountName
        Dim sSymbol As String = oOrder.Symbol
        Dim sCountry As String = oOrder.Country
        Dim sExchange As String = oOrder.Exchange
        Dim nType As enuSymbolType = oOrder.SymbolType
        ' The cache is keyed by symbol, country, exchange and type only; orders with no active
        ' plan for that key are logged and otherwise ignored.
        If moActiveCache.Contains(sSymbol, sCountry, sExchange, nType) Then
            oTradePlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nType)
            'Search within the trade plan based on Order Token and Order Number
            If Not FindOrder(oTradePlan, oOrder.Token, True, oStep, oTPOrder) Then
                ' The token is tried first and the broker's order number second; if neither
                ' matches, the event changes nothing in the plan.
                If Not FindOrder(oTradePlan, oOrder.OrderNumber, False, oStep, oTPOrder) Then
                    'The link between order from broker and trade plan order was broken.
                    'Possibly the user deleted order from database
                    'Just disregard order and let the plan be cancelled
                    Exit Sub
                End If
            End If

            'If this is the first time this order is occurring get its data
            If Not oTPOrder.OrderFilled Then
                ' All updates are skipped once the plan order is marked filled, so repeated events
                ' for a filled order are ignored.
                oDP = moDataManager.GetDP((oTradePlan.Symbol), (oTradePlan.Country), (oTradePlan.Exchange), (oTradePlan.SymbolType), (oTradePlan.Periodicity), (oTradePlan.Compression))

                If Not oDP Is Nothing Then
                    ' With no bars loaded there is no date or price to work with, so the event is
                    ' dropped without being recorded.
                    If oDP.NumRec <= 0 Then Exit Sub

                    'Get latest executed bar date and price
                    moDataManager.GetLastBarInfo(oDP, nBarPassed, dExecutedDate, dLastPrice)

                    'Assign the order event
                    oTPOrder.OrderEvent = oOrder.OrderEvent
                    'Leave the order token same

                    'Assign the order number
                    oTPOrder.OrderNumber = oOrder.OrderNumber

                    'Update trade plan order and condition properties 
                    If (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeExecuted) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oePartiallyFilled) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderAccepted) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderStatusSelect) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderReplacedByUser) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeReplaceOrder) Then
                        ' An execution stores the fill date and price and marks the order filled;
                        ' for example a paper fill uses the bar date, while a live fill uses the
                        ' broker's execution date.
                        If oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeExecuted And Not oTPOrder.OrderFilled Then
                            'Execution date depends on whether the broker is paper based or live
                            If moClient.PaperBased Then
                                oTPOrder.DateExecuted = oOrder.BarExecutedDate
                            Else
                                oTPOrder.DateExecuted = oOrder.ExecutionDate
                            End If

                            oTPOrder.ExecutedPrice = oOrder.ExecutionPrice
                            oTPOrder.OrderFilled = True

                            ' An execution at step 0 sets the plan's InitialOrderLevel and reports
                            ' a new position; a later execution whose condition has no next step
                            ' (NextStep <= 0) reports the position as closed.
                            If oTradePlan.CurrentStep = 0 Then
                                oTradePlan.InitialOrderLevel = oTPOrder.ExecutedPrice
                                SendPilotPositionAdded(oOrder, oTPOrder)
                            ElseIf DirectCast(oTPOrder, ITradeCondition).NextStep <= 0 Then
                                SendPilotPositionClosed(oOrder, oTPOrder)
                            End If

                            ' dExecutedPrice is used only as the order level in the log entry
                            ' below.
                            dExecutedPrice = oTPOrder.ExecutedPrice
                        Else
                            ' Any other event in this group counts as a submission; the submitted
                            ' price comes from the order type, e.g. a limit order at 50.25 records
                            ' 50.25, stop and trailing orders record the stop price, and any other
                            ' type the last price.
                            oTPOrder.DateSubmitted = oOrder.BarSubmittedDate
                            If COrderUtils.IsLimitOrder(oTPOrder.OrderType) Then
                                oTPOrder.SubmittedPrice = oOrder.LimitPrice
                            ElseIf COrderUtils.IsStopOrder(oTPOrder.OrderType) Then
                                oTPOrder.SubmittedPrice = oOrder.StopPrice
                            ElseIf COrderUtils.IsTrailingOrder(oTPOrder.OrderType) Then
                                oTPOrder.SubmittedPrice = oOrder.StopPrice
                            Else
                                oTPOrder.SubmittedPrice = oOrder.LastPrice
                            End If
                            dExecutedPrice = oTPOrder.SubmittedPrice
                            oTPOrder.OrderSubmitted = True
                        End If
                        'Hedging entry order is adjusted by user. DateSubmitted needs to be updated as well.
                        If (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderReplacedByUser) Then
                            ' A user replacement also refreshes DateSubmitted from the broker's
                            ' bar date.
                            oTPOrder.DateSubmitted = oOrder.BarSubmittedDate
                        End If
                        ' ReplacePlaced is cleared for every event in this group, executions
                        ' included.
                        oTPOrder.ReplacePlaced = False
                    ElseIf oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderError Then
                        ' An order error resets the plan order through ResetOrder, keeping its
                        ' condition in the step.
                        ResetOrder(oTPOrder)
                    ElseIf oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderRejected Then
                        ' A rejection outside an adjustment either resets the order, when
                        ' mbKeepTradeCondition is set and the condition is not an entry, or
                        ' removes the condition from its step.
                        If Not oTPOrder.Adjusting Then
                            If mbKeepTradeCondition AndAlso DirectCast(oTPOrder, ITradeCondition).ConditionType <> ITradeCondition.enuConditionType.ctEntry Then
                                ResetOrder(oTPOrder)
                            Else
                                oStep.RemoveCondition(oTPOrder)
                            End If
                        Else
                            ' A rejection during an adjustment only marks the order unsubmitted
                            ' and sets DateSubmitted to 1/1/1970; the condition stays in the step.
                            oTPOrder.OrderSubmitted = False
                            oTPOrder.DateSubmitted = #1/1/1970#
                        End If
                    End If

                    ' For error and rejection events dExecutedPrice was never assigned, so the
                    ' logged order level is 0.
                    OTBrokerageUtility2008.CLogUtils.LogIt(String.Format("{0}, {1}: Trade Plan updated via order event (Trade Plan: {2}, Step: {3}, Order Event: {4}, Order Type: {5}, Order Action: {6}, Order TIF: {7}, Quantity: {8}, Order Level: {9}).", _
                sSymbol, sExchange, oTradePlan.TradePlanBase, oTradePlan.CurrentStep, _
                OTBrokerageUtility2008.COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                OTBrokerageUtility2008.COrderUtils.OrderTypeToString(oOrder.OrderType), _
                OTBrokerageUtility2008.COrderUtils.OrderActionToString(oOrder.OrderAction), _
                OTBrokerageUtility2008.COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
                oOrder.Quantity, dExecutedPrice), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.lfNormal)

                    'Update order information in database
                    UpdateTradePlan(oTradePlan, moClient.Name)

                    'Process the Trade plan
                    If oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeExecuted Then
                        ' Only executions continue the plan, using the last bar's price from
                        ' GetLastBarInfo.
                        ProcessPlan(oTradePlan, oDP, dLastPrice)
                    ElseIf (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderRejected) Or _
                            (oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderError) Then
                        ' After a rejection or error the plan is cancelled when there is no open
                        ' position for the account and key, or when that position has zero
                        ' closeable, pending buy and pending sell quantity; otherwise it is left
                        ' as it is.
                        If Not moClient.OpenPositionCollection.ContainsPosition(sAcctName, sSymbol, sCountry, sExchange, nType) Then
                            CompleteTradePlan(oTradePlan, dExecutedDate, True)
                        Else
                            Dim oPosition As IPosition = moClient.OpenPositionCollection.Position(sAcctName, sSymbol, sCountry, sExchange, nType)
                            If oPosition.CloseableQuantity = 0 And oPosition.PendingBuyQuantity = 0 And oPosition.PendingSellQuantity = 0 Then
                                CompleteTradePlan(oTradePlan, dExecutedDate, True)
                            End If
                        End If

                        'Unless the user unchecks the corresponding preference,
                        'the trader will receive a warning message in case one or more orders
                        'return with an order error while Paper Trade
                        Dim bIgnorePaperWarnings As Boolean
                        ' The warning preference is read from the INI file only for paper brokers;
                        ' for live brokers bIgnorePaperWarnings stays False and the alert is
                        ' always allowed.
                        If oTPOrder.OrderEvent = IOrder.enuOrderEvent.oeOrderError Then
                            If moClient.PaperBased Then
                                Dim oINI As OTUtility2008.CIni = New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath(), OTBrokerageUtility2008.CDBUtils.INITableName())

                                bIgnorePaperWarnings = oINI.LoadData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, False)

                                oINI.Dispose()
                            End If
                            ' OrderError is set when the alert is shown, so a later error for the
                            ' same plan order shows no second alert; orders with no message never
                            ' alert.
                            If Not oTPOrder.OrderError And Not oOrder.Message Is Nothing Then
                                If Not bIgnorePaperWarnings Then
                                    Dim oFrmAlert As OTBrokerageUI2008.frmAlert = New OTBrokerageUI2008.frmAlert
                                    oFrmAlert.ShowAlert(TL("Processing Order Failed!"), TL("Processing Trade Plan Order for '%1' failed with reason: '%2'.", sSymbol, LTrim(oOrder.Message)), 60)
                                    oTPOrder.OrderError = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update trade plan based on change in position events.
    ''' Identify conditions under which to complete the trade plan.
    ''' </summary>
    Private Sub UpdateTradePlanFromPosition(ByVal oPosition As IPosition, ByVal bRemoved As Boolean)
        ' Holds the last bar's date and price; the date becomes the completion date if the plan is
        ' completed below.
        Dim dExecutedDate As Date
        Dim dExecutedPrice As Double
        Dim nBarPassed As Integer
        Dim oDP As CNSDPBase
        Dim oTradePlan As ITradePlan
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition
        Dim bCancelPlan As Boolean

        OTBrokerageUtility2008.CLogUtils.LogIt(String.Format("{0}, {1}: TradePlanManager update from position event " _
                                            + "(Country: {2}, SymbolType: {3}, Closeable Quantity: {4}, Pending Buy Quantity {5}, Pending Sell Quantity {6}).", _
            oPosition.Symbol, oPosition.Exchange, oPosition.Country, oPosition.SymbolType, _
            oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.lfNormal)

        'Does this order belong to an active trade plan?
        Dim sSymbol As String = oPosition.Symbol
        Dim sCountry As String = oPosition.Country
        Dim sExchange As String = oPosition.Exchange
        Dim nType As enuSymbolType = oPosition.SymbolType
        ' Position events for symbols with no active plan only refresh the chart.
        If moActiveCache.Contains(sSymbol, sCountry, sExchange, nType) Then
            oTradePlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nType)
            'Check whether the trade plan execution has been completed.
            'Trade plan combinisons can exist where, due to the fact that
            'forward entry/(stop) exit orders are calculated on the assumption
            'that all orders are executed at their limit price and do not take into
            'account any slippage, after a time forex orders are not fully
            'executed and there is a remainder of some FX order in the broker
            'system which then must be manually executed. This situation has to be
            'handled, whereby all position data has been sent to the trade plan
            'manager, but there are still unhandled orders, to properly end the flow
            'of action.

            'Don't cancel the trade plan if there are open orders
            bCancelPlan = (((oPosition.CloseableQuantity = 0!) And _
                                 (oPosition.PendingBuyQuantity = 0!) And _
                                 (oPosition.PendingSellQuantity = 0!)) Or bRemoved)
            'Catch Forex Open Order Behavior - FX does not complete it seems.
            If bCancelPlan And Not oTradePlan.Completed And oTradePlan.CurrentStep > 0 Then
                ' The plan is a candidate for completion when all three quantities are zero or the
                ' position was removed; a plan past step 0 survives if any entry or stop order in
                ' its current step is submitted and partially filled, or already filled.
                oStep = oTradePlan.Steps(oTradePlan.CurrentStep)
                For Each oCondition In oStep.Conditions
                    If (oCondition.ConditionType = ITradeCondition.enuConditionType.ctEntry) Or _
                            (oCondition.ConditionType = ITradeCondition.enuConditionType.ctStop) Then
                        ' For example, an entry at step 1 that reports a partial fill keeps
                        ' bCancelPlan False even when the position shows zero quantities.
                        If (DirectCast(oCondition, ITradePlanOrder).OrderSubmitted And (DirectCast(oCondition, ITradePlanOrder).OrderEvent = IOrder.enuOrderEvent.oePartiallyFilled)) Or DirectCast(oCondition, ITradePlanOrder).OrderFilled Then
                            bCancelPlan = False
                            Exit For
                        End If
                    End If
                Next
            End If

            ' The data series uses the position's symbol key with the plan's own periodicity and
            ' compression.
            oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nType, (oTradePlan.Periodicity), (oTradePlan.Compression))

            If Not oDP Is Nothing Then
                ' With no bars loaded the event is dropped and the plan is neither completed nor
                ' reactivated.
                If oDP.NumRec <= 0 Then Exit Sub
                'Get latest executed bar date and price
                moDataManager.GetLastBarInfo(oDP, nBarPassed, dExecutedDate, dExecutedPrice)

                ' Completion here passes bCancelled = False, so the plan is saved as completed
                ' rather than deleted.
                If bCancelPlan Then
                    CompleteTradePlan(oTradePlan, dExecutedDate, False)
                Else
                    ' A position that remains open reactivates an inactive plan and saves it; an
                    ' already active plan is not saved again.
                    If Not (oTradePlan.Active) Then
                        oTradePlan.Active = True
                        UpdateTradePlan(oTradePlan, moClient.Name)
                    End If
                End If
            End If
        Else
            moOTUtility.RefreshChart(sSymbol, sCountry, sExchange, nType)
        End If
    End Sub

    ''' <summary>
    ''' Walks every step in order and, within it, every entry and stop condition, returning the
    ''' first whose OrderToken (bToken True) or OrderNumber (bToken False) equals the search string,
    ''' ignoring case.
    ''' </summary>
    Private Function FindOrder(ByVal oTradePlan As ITradePlan, ByVal sSearchString As String, ByVal bToken As Boolean, ByRef oOrderStep As ITradeStep, ByRef oTradePlanOrder As ITradePlanOrder) As Boolean
        'Search within the trade plan based on Order Token and Order Number
        FindOrder = Nothing
        ' Only entry and stop conditions are cast to ITradePlanOrder below; other condition types
        ' are skipped before any cast.
        Dim oCondition As ITradeCondition
        Dim nTokenMatch As Integer
        Dim nOrderNumMatch As Integer
        Dim oStep As ITradeStep
        For Each oStep In oTradePlan.Steps
            For Each oCondition In oStep.Conditions
                If (oCondition.ConditionType = ITradeCondition.enuConditionType.ctEntry) Or (oCondition.ConditionType = ITradeCondition.enuConditionType.ctStop) Then
                    If bToken Then
                        If StrComp(DirectCast(oCondition, ITradePlanOrder).OrderToken, sSearchString, CompareMethod.Text) = 0 Then
                            nTokenMatch = 1
                        End If
                    Else
                        nTokenMatch = 0
                    End If

                    If Not bToken Then
                        If StrComp(DirectCast(oCondition, ITradePlanOrder).OrderNumber, sSearchString, CompareMethod.Text) = 0 Then
                            nOrderNumMatch = 1
                        End If
                    Else
                        nOrderNumMatch = 0
                    End If

                    ' The integer Or is nonzero when either flag is 1, which counts as a match;
                    ' the ByRef outputs are assigned only on a match and are left unchanged when
                    ' False is returned.
                    If (nTokenMatch Or nOrderNumMatch) Then
                        oOrderStep = oStep
                        oTradePlanOrder = oCondition
                        FindOrder = True
                        Exit Function
                    End If
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Marks the plan completed and inactive, clears open notifications, cancels any remaining
    ''' orders if the plan is still at step 0, then deletes it (cancelled) or saves it (finished).
    ''' </summary>
    Private Sub CompleteTradePlan(ByVal oTradePlan As ITradePlan, ByVal dCompletedDate As Date, ByVal bCancelled As Boolean)
        'Complete the trade plan
        With oTradePlan
            .Completed = True
            .CompletedDate = dCompletedDate
            'Probably not needed
            .Active = False

            ' Notifications are cleared for the plan's account and symbol key before any orders
            ' are cancelled.
            moClient.ClearOpenNotifications(.AccountName, .Symbol, .Country, .Exchange, .SymbolType)

            'If this trade plan is at step 0 all orders need to be cancelled
            Dim sMessage As String = Nothing
            ' Orders are cancelled only when the plan never moved past step 0; at later steps open
            ' orders are left in place.
            If (.CurrentStep = 0) Then
                If Not CancelAllOrders(True, .AccountName, .Symbol, .Country, .Exchange, .SymbolType, sMessage) Then
                    'Alert for order cancelation failure
                    Dim oFrmAlert As OTBrokerageUI2008.frmAlert = New OTBrokerageUI2008.frmAlert
                    ' A failed cancellation shows an alert with the reason returned by
                    ' CancelAllOrders and is logged, but completion still goes ahead.
                    oFrmAlert.ShowAlert(TL("Existing orders remain!"), TL("Cancelling orders when closing plan for '%1' failed with reason: '%2'.", .Symbol, sMessage), 60)
                    OTBrokerageUtility2008.CLogUtils.LogIt(String.Format("{0}, {1}: Cancelling orders during plan completion failed (Trade Plan: {2}, Cancelled: {3}, Date: {4})", .Symbol, .Exchange, oTradePlan.TradePlanBase, bCancelled, dCompletedDate), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.lfNormal)
                End If
            End If

            If bCancelled Then
                ' A cancelled plan is deleted from the database and removed from the active cache,
                ' so later order and position events for its symbol are ignored.
                DeleteTradePlan(oTradePlan, moClient.Name)
                moActiveCache.Remove(.Symbol, .Country, .Exchange, .SymbolType)
            Else
                ' A finished but not cancelled plan stays in the database with Completed set and
                ' remains in the active cache.
                UpdateTradePlan(oTradePlan, moClient.Name)
            End If

            OTBrokerageUtility2008.CLogUtils.LogIt(String.Format("{0}, {1}: Trade Plan removed (Trade Plan: {2}, Cancelled: {3}, Date: {4})", .Symbol, .Exchange, oTradePlan.TradePlanBase, bCancelled, dCompletedDate), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.lfNormal)

            ' The chart is refreshed whichever branch ran.
            moOTUtility.RefreshChart(.Symbol, .Country, .Exchange, .SymbolType)
        End With
    End Sub

    ''' <summary>
    ''' Live brokers only: builds a position from the executed entry order and reports it to
    ''' moOTUtility as added, so it appears in the Positions graph before the broker's own position
    ''' event.
    ''' </summary>
    Private Sub SendPilotPositionAdded(ByVal oOrder As IOrder, ByVal oTPOrder As ITradePlanOrder)
        'Send a pilot open position (only if live broker) to the Open Position Collection
        'in order for positions to be drawn in the Positions graph.
        If moClient.PaperBased Then Exit Sub
        Dim oPosition As IPosition = New OTBrokerageUtility2008.CPosition
        oPosition.Symbol = oOrder.Symbol
        oPosition.Country = oOrder.Country
        oPosition.Exchange = oOrder.Exchange
        oPosition.SymbolType = oOrder.SymbolType
        oPosition.EntryPrice = oTPOrder.ExecutedPrice
        oPosition.CloseableQuantity = oOrder.Quantity
        ' Aggregate and closeable quantity both equal the order quantity, since this position is
        ' built from a single fill.
        oPosition.AggregateQuantity = oPosition.CloseableQuantity

        DirectCast(moOTUtility, IPositionEventsNotify).PositionAdded(oPosition)
    End Sub

    ''' <summary>
    ''' Live brokers only: reports the position as removed, copying entry price and profit figures
    ''' from the broker's open position and using the executed order price as the exit price;
    ''' nothing is sent when no open position is found.
    ''' </summary>
    Private Sub SendPilotPositionClosed(ByVal oOrder As IOrder, ByVal oTPOrder As ITradePlanOrder)
        'Send a pilot open position (only if live broker) to the Open Position Collection
        'in order for positions to be removed from the Positions graph.
        If moClient.PaperBased Then Exit Sub
        Dim oPosition As IPosition
        oPosition = moClient.OpenPositionCollection.Position(oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType)
        If Not oPosition Is Nothing Then
            Dim oPilotPosition As IPosition = New OTBrokerageUtility2008.CPosition
            oPilotPosition.Symbol = oOrder.Symbol
            oPilotPosition.Country = oOrder.Country
            oPilotPosition.Exchange = oOrder.Exchange
            oPilotPosition.SymbolType = oOrder.SymbolType
            oPilotPosition.EntryPrice = oPosition.EntryPrice
            oPilotPosition.ExitPrice = oTPOrder.ExecutedPrice
            oPilotPosition.RealizedPL = oPosition.RealizedPL
            oPilotPosition.CurrentPL = oPosition.CurrentPL
            ' Zero quantities mark the pilot position as fully closed.
            oPilotPosition.CloseableQuantity = 0
            oPilotPosition.AggregateQuantity = 0

            DirectCast(moOTUtility, IPositionEventsNotify).PositionRemoved(oPilotPosition)
        End If
    End Sub

    ''' <summary>
    ''' Takes the symbol key from the data series and defers to the overload below.
    ''' </summary>
    Private Function GetActiveTradePlan(ByVal oDP As CNSDPBase, ByRef bEditing As Boolean, _
                                        ByRef nCurrentStep As Integer, ByRef nCurrentCondition As Integer) As ITradePlan
        GetActiveTradePlan = GetActiveTradePlan((oDP.Symbol), (oDP.Country), _
                                                (oDP.Exchange), (oDP.SymbolType), bEditing, nCurrentStep, nCurrentCondition)
    End Function

    ''' <summary>
    ''' Picks the plan being edited for the symbol if one exists, otherwise the cached active plan;
    ''' bEditing is set True only when the plan comes from a view, and the step and condition
    ''' selections only from the setup window or editor.
    ''' </summary>
    Private Function GetActiveTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, ByRef bEditing As Boolean, _
                                        ByRef nCurrentStep As Integer, ByRef nCurrentCondition As Integer) As ITradePlan

        ' Starts as Nothing, so the cache fallback runs whenever no view supplied a plan.
        Dim oActiveTP As ITradePlan

        If moOTUtility.Mode <> enuMode.modeRemote Then
            If Not moTradePlanSetup Is Nothing Then
                If moTradePlanSetup.SymbolMatch(sSymbol, sCountry, sExchange, nSymbolType) Then
                    ' The setup window supplies its plan only until it has been submitted; after
                    ' that the cached plan is used.
                    If Not moTradePlanSetup.PlanSubmitted Then
                        moTradePlanSetup.GetValues(oActiveTP)
                        moTradePlanSetup.GetCurrentSelections(nCurrentStep, nCurrentCondition)
                        bEditing = True
                    End If
                End If
            ElseIf Not moTradePlanEditor Is Nothing Then
                ' The editor is consulted only when no setup window exists; a setup window open
                ' for a different symbol keeps the editor from being checked.
                If moTradePlanEditor.SymbolMatch(sSymbol, sCountry, sExchange, nSymbolType) Then
                    moTradePlanEditor.GetValues(oActiveTP)
                    moTradePlanEditor.GetCurrentSelections(nCurrentStep, nCurrentCondition)
                    bEditing = True
                End If
            End If
        Else
            If Not moTradePlanRemote Is Nothing Then
                If moTradePlanRemote.SymbolMatch(sSymbol, sCountry, sExchange, nSymbolType) Then
                    ' In remote mode only the remote view is consulted, and nCurrentStep and
                    ' nCurrentCondition are left as the caller passed them.
                    Call moTradePlanRemote.GetValues(0, oActiveTP)
                    bEditing = True
                End If
            End If
        End If

        'Fall back to the active plan cache
        If oActiveTP Is Nothing Then
            ' When no view matches and the cache holds no plan for the key, the function returns
            ' Nothing and bEditing keeps the caller's value.
            If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then
                oActiveTP = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)
            End If
        End If

        Return oActiveTP
    End Function

End Class
