' Migrates stored binary blobs for orders, positions and trade plans from one layout to the next,
' as part of versioned database updates. Each UpdateTo routine stamps a version string and walks
' the affected rows through a DAO dynaset. It decodes each blob with a reader for the old layout,
' writes it back in the new layout, and then updates the Version table. Readers and writers must
' consume and emit fields in exactly the stored order, because the blobs carry no field tags and
' one mismatched read shifts every later field. Trade plans nest steps and steps nest conditions,
' and each list is preceded by an Int32 count.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008
Imports OTTradePlanEngine2008

Partial Friend Module modDBUpdates

    ''' <summary>
    ''' Fills a trade-plan order from its packed binary form: three flags, three length-prefixed
    ''' strings via CBinaryUtils, four Int16 codes, an Int32 time limit, then sizes, offsets, dates
    ''' and prices in fixed widths. It uses the same layout as OrderDetailsFromBinary5K.
    ''' </summary>
    Public Sub OrderDetailsFromBinary5D(ByVal oBin As System.IO.BinaryReader, ByRef oTradePlanOrder As AlbeTix.ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        ' These two doubles are read and thrown away, but they must still be consumed so that
        ' StopOffsetDirection and everything after it line up.
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        ' Dates are stored as OLE Automation doubles. A stored value outside the OA range makes
        ' Date.FromOADate throw ArgumentException and stops the read.
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
        ' The route comparison ignores case (CompareMethod.Text), so any casing of this one
        ' literal route becomes "Default". All other routes pass through unchanged.
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

#Region " VersionUpdates "

    ''' <summary>
    ''' Rewrites the order and position blobs of the three paper brokerages, in both open and
    ''' historical tables, then records the new version. sVersion is ByRef, so the caller sees the
    ''' version just applied.
    ''' </summary>
    Private Sub UpdateTo2006PR5H(ByVal oDatabase As dao.Database, ByRef sVersion As String)

        'Update the orders and positions structure

        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")
        sVersion = "2006 PR5H"

        ' Each brokerage name is run against both the open (False) and the historical (True)
        ' table. Three names times two tables gives six passes for orders and six for positions.
        UpdateOrders5H(oDatabase, "Paper", False)
        UpdateOrders5H(oDatabase, "Paper", True)
        UpdateOrders5H(oDatabase, "Paper-LabMode", False)
        UpdateOrders5H(oDatabase, "Paper-LabMode", True)
        UpdateOrders5H(oDatabase, "Paper-GameMode", False)
        UpdateOrders5H(oDatabase, "Paper-GameMode", True)

        UpdatePositions5H(oDatabase, "Paper", False)
        UpdatePositions5H(oDatabase, "Paper", True)
        UpdatePositions5H(oDatabase, "Paper-LabMode", False)
        UpdatePositions5H(oDatabase, "Paper-LabMode", True)
        UpdatePositions5H(oDatabase, "Paper-GameMode", False)
        UpdatePositions5H(oDatabase, "Paper-GameMode", True)

        ' There is no Where clause, so every row of [Version] receives the new number. SQLFixup is
        ' applied to the literal before it is spliced into the statement.
        Dim sSQL As String = _
            "Update [Version] Set " & _
            "[Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        ' Clearing the progress text marks the end of this update step.
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Re-encodes every order blob for one brokerage in either the open or the historical table.
    ''' Each row is decoded with the old layout, the account name from the embedded account record
    ''' is copied onto the order, and the order is re-serialized with CBinaryUtils.OrderToBinary.
    ''' </summary>
    Private Sub UpdateOrders5H(ByVal oDatabase As dao.Database, _
                               ByVal sBroker As String, _
                               ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim oOrder As AlbeTix.IOrder
        Dim oAccount As AlbeTix.IAccount
        Dim oReader As System.IO.BinaryReader
        Dim oRS As dao.Recordset
        Dim sTable As String
        Dim oStream As System.IO.MemoryStream
        Dim oWriter As System.IO.BinaryWriter

        If bHistorical Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        ' Only the blob column is selected, yet the dynaset still allows each row to be edited in
        ' place. Rows belonging to other brokerages are not touched.
        sSQL = "Select [OrderData] From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        oRS = oDatabase.OpenRecordset(sSQL, _
                                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Do While Not oRS.EOF
            oReader = CDBUtils.ReadBinaryData( _
                oRS.Fields("OrderData"))
            ' oAccount is filled through the ByRef parameter, so it only holds the decoded account
            ' after this call returns.
            oOrder = OrderFromBinary5H( _
                oReader, oAccount)
            oReader.Close()
            oReader = Nothing
            ' Only oOrder is passed to OrderToBinary, so the embedded account record survives the
            ' rewrite only as the name copied here.
            oOrder.AccountName = oAccount.AccountName
            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter( _
                oStream)
            CBinaryUtils.OrderToBinary( _
                oOrder, oWriter)
            ' Edit must come before changing the field, and Update commits the change.
            ' AppendBinaryData is given the stream that holds the new encoding.
            oRS.Edit()
            CDBUtils.AppendBinaryData( _
                oStream, oRS.Fields("OrderData"))
            oRS.Update()
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing
            ' MoveNext comes after Update, so the edit is committed before the cursor leaves the
            ' row.
            oRS.MoveNext()
        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' Runs the same pass as UpdateOrders5H over the position tables. It decodes each blob with the
    ''' old layout, carries the account name onto the position, and re-encodes it with
    ''' CBinaryUtils.PositionToBinary.
    ''' </summary>
    Private Sub UpdatePositions5H(ByVal oDatabase As dao.Database, _
                                  ByVal sBroker As String, _
                                  ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim oPosition As AlbeTix.IPosition
        Dim oAccount As AlbeTix.IAccount
        Dim oReader As System.IO.BinaryReader
        Dim oRS As dao.Recordset
        Dim sTable As String
        Dim oStream As System.IO.MemoryStream
        Dim oWriter As System.IO.BinaryWriter

        If bHistorical Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        sSQL = "Select [PositionData] From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        oRS = oDatabase.OpenRecordset(sSQL, _
                                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Do While Not oRS.EOF
            oReader = CDBUtils.ReadBinaryData( _
                oRS.Fields("PositionData"))
            oPosition = PositionFromBinary5H( _
                oReader, oAccount)
            oReader.Close()
            oReader = Nothing
            oPosition.AccountName = oAccount.AccountName
            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter( _
                oStream)
            CBinaryUtils.PositionToBinary( _
                oPosition, oWriter)
            oRS.Edit()
            CDBUtils.AppendBinaryData( _
                oStream, oRS.Fields("PositionData"))
            oRS.Update()
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing
            oRS.MoveNext()
        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' Decodes an order in the old layout. The blob holds an embedded account record, then symbol
    ''' identity and identifier strings, Int16 codes, an Int32 time limit, five OA dates, prices as
    ''' doubles and quantities as singles. The account is handed back separately through oAccount,
    ''' and each call creates a new COrder.
    ''' </summary>
    Private Function OrderFromBinary5H(ByVal oReader As System.IO.BinaryReader, _
                                       ByRef oAccount As AlbeTix.IAccount) As AlbeTix.IOrder

        Dim oOrder As AlbeTix.IOrder

        oOrder = New OTBrokerageUtility2008.COrder
        ' Reading the account first moves the stream past that record. The order fields only line
        ' up once it has been consumed.
        oAccount = CBinaryUtils.AccountFromBinary(oReader)
        oOrder.Symbol = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Country = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Exchange = CBinaryUtils.StringFromBinary(oReader)
        oOrder.SymbolType = oReader.ReadInt16
        oOrder.Periodicity = oReader.ReadInt16
        oOrder.Compression = oReader.ReadInt16
        oOrder.OrderNumber = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Token = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Message = CBinaryUtils.StringFromBinary(oReader)
        oOrder.RemoteID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.TraderID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrigTraderID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Route = CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderAction = oReader.ReadInt16
        oOrder.OrderType = oReader.ReadInt16
        oOrder.OrderEvent = oReader.ReadInt16
        oOrder.TimeInForce = oReader.ReadInt16
        oOrder.VolumeType = oReader.ReadInt16
        oOrder.TimeLimit = oReader.ReadInt32
        oOrder.Acknowledged = oReader.ReadBoolean
        oOrder.BarExecutedDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.BarSubmittedDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionPrice = oReader.ReadDouble
        oOrder.PriceFactor = oReader.ReadDouble
        oOrder.Margin = oReader.ReadDouble
        oOrder.LastPrice = oReader.ReadDouble
        oOrder.LimitPrice = oReader.ReadDouble
        oOrder.StopPrice = oReader.ReadDouble
        ' Quantities are 4-byte singles, while prices and commission are 8-byte doubles. Reading
        ' the wrong width here would shift every field after it.
        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityFilled = oReader.ReadSingle
        oOrder.Commission = oReader.ReadDouble
        oOrder.Submitted = oReader.ReadBoolean
        Return oOrder

    End Function

    ''' <summary>
    ''' Decodes a position in the old layout. It reads the account and symbol header as
    ''' OrderFromBinary5H does, then dates, quantities, prices, P&amp;L and a memo string. Last
    ''' comes a counted list of transactions, which are replayed into the position through
    ''' AddTransaction.
    ''' </summary>
    Private Function PositionFromBinary5H(ByVal oReader As System.IO.BinaryReader, _
                                          ByRef oAccount As AlbeTix.IAccount) As AlbeTix.IPosition

        Dim oPosition As AlbeTix.IPosition
        Dim nTransactions, I As Integer
        Dim uTrans As AlbeTix.IPosition.TypePositionTransaction

        oPosition = New OTBrokerageUtility2008.CPosition
        oAccount = CBinaryUtils.AccountFromBinary(oReader)
        oPosition.Symbol = CBinaryUtils.StringFromBinary(oReader)
        oPosition.Country = CBinaryUtils.StringFromBinary(oReader)
        oPosition.Exchange = CBinaryUtils.StringFromBinary(oReader)
        oPosition.SymbolType = oReader.ReadInt16
        oPosition.Periodicity = oReader.ReadInt16
        oPosition.Compression = oReader.ReadInt16
        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle
        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble
        oPosition.OrderPrice = oReader.ReadDouble
        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        oPosition.LastPrice = oReader.ReadDouble
        oPosition.Memo = CBinaryUtils.StringFromBinary(oReader)
        ' Each transaction takes a fixed 40 bytes: an 8-byte date, two Int16 codes (4 bytes), a
        ' 4-byte single and three 8-byte doubles (24 bytes). With nTransactions = 3 the loop reads
        ' 120 bytes; with 0 or a negative count it reads nothing.
        nTransactions = oReader.ReadInt32
        For I = 0 To nTransactions - 1
            ' uTrans is a structure reused on every pass. All of its fields are overwritten before
            ' AddTransaction is called, so no value carries over from the previous transaction.
            With uTrans
                .dTransDate = Date.FromOADate(oReader.ReadDouble)
                .nOrderAction = oReader.ReadInt16
                .nOrderType = oReader.ReadInt16
                .fQuantity = oReader.ReadSingle
                .dPrice = oReader.ReadDouble
                .dCommission = oReader.ReadDouble
                .dAmount = oReader.ReadDouble
            End With
            oPosition.AddTransaction(uTrans.dTransDate, uTrans.nOrderAction, uTrans.nOrderType, uTrans.fQuantity, uTrans.dPrice, uTrans.dCommission, uTrans.dAmount)
        Next
        Return oPosition

    End Function

    ''' <summary>
    ''' Rewrites every trade-plan blob in the 5K layout, then records the version. Unlike the 5H
    ''' step it sets no progress text, but it still clears that text at the end.
    ''' </summary>
    Private Sub UpdateTo2006PR5K(ByVal oDatabase As dao.Database, _
                                 ByVal oOTUtility As AlbeTix.IOTUtility, _
                                 ByRef sVersion As String)

        'Update the trade plan structure

        sVersion = "2006 PR5K"

        UpdateActivePlans5K(oDatabase, oOTUtility)

        Dim sSQL As String = _
            "Update [Version] Set " & _
            "[Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Walks every row of [TradePlans]. The plan's identity (account, symbol, market and bar
    ''' settings) comes from the columns, while only the plan state comes from the blob, so both are
    ''' gathered before decoding.
    ''' </summary>
    Private Sub UpdateActivePlans5K(ByVal oDatabase As dao.Database, _
                                    ByVal oOTUtility As AlbeTix.IOTUtility)

        Dim sSQL As String
        Dim sAccount, sSymbol, sCountry, sExchange As String
        Dim nSymbolType As AlbeTix.enuSymbolType
        Dim nPeriodicity As AlbeTix.enuPeriodicity
        Dim nCompression As Short
        Dim oReader As System.IO.BinaryReader
        Dim oRS As dao.Recordset
        Dim oTradePlan As AlbeTix.ITradePlan

        sSQL = "Select " & _
                "[AccountName], " & _
                "[Symbol], " & _
                "[Country], " & _
                "[Exchange], " & _
                "[SymbolType],        " & _
                "[Periodicity], " & _
                "[Compression], " & _
                "[TradePlanData] From [TradePlans]"
        oRS = oDatabase.OpenRecordset(sSQL, _
                                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRS.EOF

            sAccount = oRS.Fields("AccountName").Value
            sSymbol = oRS.Fields("Symbol").Value
            sCountry = oRS.Fields("Country").Value
            sExchange = oRS.Fields("Exchange").Value
            nSymbolType = oRS.Fields("SymbolType").Value
            nPeriodicity = oRS.Fields("Periodicity").Value
            nCompression = oRS.Fields("Compression").Value
            oReader = CDBUtils.ReadBinaryData( _
                oRS.Fields("TradePlanData"))

            ' A row whose blob yields no reader is left as it is and skipped.
            If oReader IsNot Nothing Then

                oTradePlan = New OTTradePlanEngine2008.CTradePlan
                TradePlanFromBinary5K(sAccount, _
                                      sSymbol, _
                                      sCountry, _
                                      sExchange, _
                                      nSymbolType, _
                                      nPeriodicity, _
                                      nCompression, _
                                      oOTUtility, _
                                      oReader, _
                                      oTradePlan)
                oReader.Close()
                ' The blob is fully decoded and its reader closed before the row is edited, so the
                ' rewrite never overlaps the read of the same field.
                oRS.Edit()
                TradePlanToBinary5K( _
                    oTradePlan, oRS.Fields("TradePlanData"))
                oRS.Update()

            End If

            oRS.MoveNext()

        Loop
        oRS.Close()

    End Sub

    ''' <summary>
    ''' Builds a plan from its key columns plus the blob. The blob holds a length-prefixed string
    ''' from BinaryReader.ReadString, the active flag, the current and previous step indexes as
    ''' Int32, the initial quantity as a single, and a step count. That many steps follow, each
    ''' decoded by TradeStepFromBinary5K and added in stored order.
    ''' </summary>
    Private Sub TradePlanFromBinary5K(ByVal sAccountName As String, _
                                      ByVal sSymbol As String, _
                                      ByVal sCountry As String, _
                                      ByVal sExchange As String, _
                                      ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                      ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
                                      ByVal nCompression As Short, _
                                      ByVal oOTUtility As AlbeTix.IOTUtility, _
                                      ByVal oReader As System.IO.BinaryReader, _
                                      ByRef oTradePlan As AlbeTix.ITradePlan)

        Dim I, nSteps As Integer
        Dim oStep As AlbeTix.ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.Active = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle
        ' CurrentStep and PreviousStep are taken as stored; nothing here checks them against
        ' nSteps.
        nSteps = oReader.ReadInt32
        For I = 0 To nSteps - 1
            oStep = New OTTradePlanEngine2008.CTradeStep
            TradeStepFromBinary5K( _
                oReader, oOTUtility, oStep)
            oTradePlan.AddTradeStep(oStep)
        Next

    End Sub

    ''' <summary>
    ''' Writes the plan state in exactly the order TradePlanFromBinary5K reads it.
    ''' BinaryWriter.Write chooses its overload from each property's static type, so these
    ''' properties must stay Boolean, Int32 and Single as the reader expects. NumSteps is the count
    ''' the reader loops on, so it must match the number of items in Steps.
    ''' </summary>
    Private Sub TradePlanToBinary5K(ByRef oTradePlan As AlbeTix.ITradePlan, _
                                    ByVal oField As dao.Field)

        Dim oStream As New System.IO.MemoryStream
        Dim oTradeStep As AlbeTix.ITradeStep
        Dim oWriter As New System.IO.BinaryWriter(oStream)

        oWriter.Write(oTradePlan.TradePlanBase)
        oWriter.Write(oTradePlan.Active)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        oWriter.Write(oTradePlan.NumSteps)
        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary5K( _
                oTradeStep, oWriter)
        Next
        ' The stream is handed to the field before the writer is closed, because closing a
        ' BinaryWriter also closes its underlying MemoryStream.
        CDBUtils.AppendBinaryData( _
            oStream, oField)
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Decodes one step: quantity percent as a single, the long, started and completed flags, start
    ''' and completion OA dates, then a counted list of conditions added through AddCondition.
    ''' </summary>
    Private Sub TradeStepFromBinary5K(ByVal oReader As System.IO.BinaryReader, _
                                      ByVal oOTUtility As AlbeTix.IOTUtility, _
                                      ByRef oTradeStep As AlbeTix.ITradeStep)

        Dim I, nConditions As Integer
        Dim oCondition As AlbeTix.ITradeCondition

        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = _
            Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = _
            Date.FromOADate(oReader.ReadDouble)
        nConditions = oReader.ReadInt32
        For I = 0 To nConditions - 1
            ' Each condition starts as a fresh CTradeCondition. TradeConditionFromBinary5K may
            ' change its type while reading, and the condition is added whatever type it ends
            ' with.
            oCondition = New OTTradePlanEngine2008.CTradeCondition
            TradeConditionFromBinary5K( _
                oReader, oOTUtility, oCondition)
            oTradeStep.AddCondition(oCondition)
        Next

    End Sub

    ''' <summary>
    ''' Writes a step in the layout TradeStepFromBinary5K reads. Conditions of type cUnknown are
    ''' skipped, so the count written before them must equal the number actually emitted, or the
    ''' reader would consume the wrong number of conditions. For example, three conditions with one
    ''' cUnknown among them need a count of 2.
    ''' </summary>
    Friend Sub TradeStepToBinary5K(ByVal oTradeStep As AlbeTix.ITradeStep, _
                                   ByVal oWriter As System.IO.BinaryWriter)

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        Dim oCondition As AlbeTix.ITradeCondition
        oWriter.Write(WrittenConditionCount(oTradeStep))
        For Each oCondition In oTradeStep.Conditions
            ' TradeConditionFromBinary5K assigns cUnknown to a virtual stop-satisfied condition
            ' whose stop could not be rebuilt. Such conditions therefore disappear on the next
            ' write.
            If oCondition.ConditionType <> AlbeTix.ITradeCondition.enuConditionType.cUnknown Then
                TradeConditionToBinary5K(oCondition, oWriter)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Decodes one condition. Two Int16 type codes come first. Order details follow for
    ''' submit-order and bracket types, and a stop block follows for stop-satisfied or bracket types
    ''' with the cVirtMarket virtual type. A fixed tail is read for every condition.
    ''' </summary>
    Private Sub TradeConditionFromBinary5K(ByVal oReader As System.IO.BinaryReader, _
                                           ByVal oOTUtility As AlbeTix.IOTUtility, _
                                           ByRef oTradeCondition As AlbeTix.ITradeCondition)

        Dim oStops As SortedList
        Dim fParameterValue As Single
        Dim nChars, nParameter, nParameters As Integer
        Dim sStop As String
        Dim sParameterName As String

        ' The stop catalogue is fetched once per condition and looked up by stop name further
        ' down.
        oStops = oOTUtility.GetSDKCollection( _
            AlbeTix.IOTUtility.enuSDKCollectionType.cStops)
        oTradeCondition.ConditionType = oReader.ReadInt16
        oTradeCondition.VirtualType = oReader.ReadInt16
        If oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cSubmitOrder Or _
           oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cSubmitBracket Then
            ' The condition itself is passed as the order, so at run time it must also be usable
            ' as an ITradePlanOrder. Option Strict Off lets this conversion compile.
            OrderDetailsFromBinary5K(oReader, oTradeCondition)
        End If
        If (oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cStopSatisfied Or _
            oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cSubmitBracket) AndAlso _
           oTradeCondition.VirtualType = AlbeTix.ITradeCondition.enuVirtualType.cVirtMarket Then
            ' Names are stored as one length byte followed by that many characters, so a name has
            ' at most 255 characters. nChars counts characters in the reader's encoding, not
            ' bytes.
            nChars = oReader.ReadByte
            sStop = New String(oReader.ReadChars(nChars))
            nParameters = oReader.ReadInt32
            ' If the stop name is missing from the catalogue, no stop is created here and the code
            ' falls into the skip branch below.
            If oStops.ContainsKey(sStop) Then
                oTradeCondition.Stop = oOTUtility.CreateStop( _
                    oStops(sStop))
            End If
            If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then
                For nParameter = 0 To nParameters - 1
                    nChars = oReader.ReadByte
                    sParameterName = New String(oReader.ReadChars(nChars))
                    fParameterValue = oReader.ReadSingle
                    ' A stored value is applied only when its name matches, ignoring case, the
                    ' stop's parameter at the same index; otherwise the stop keeps its own value.
                    ' For example, stored (Period, 14) at index 0 sets parameter 0 to 14 when that
                    ' parameter is named Period.
                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(nParameter), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nParameter) = fParameterValue
                    End If
                Next
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = oReader.ReadInt16
            Else
                ' When the stop cannot be rebuilt or is not compiled, a bracket is downgraded to a
                ' plain submit-order condition. A stop-satisfied condition becomes cUnknown
                ' instead.
                oTradeCondition.Stop = Nothing
                If oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cSubmitBracket Then
                    oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cSubmitOrder
                Else
                    oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cUnknown
                End If
                ' The stored parameters, close-price flag and unit are still read and discarded,
                ' so the stream stays aligned. Without this, CurrentLevel and every later field
                ' would be misread.
                For nParameter = 0 To nParameters - 1
                    nChars = oReader.ReadByte
                    oReader.ReadChars(nChars)
                    oReader.ReadSingle()
                Next
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If
        End If
        ' This tail is read for every condition type: the level as a double, two OA dates, two
        ' flags and the next-step index.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32

    End Sub

    ''' <summary>
    ''' Reads the same layout as OrderDetailsFromBinary5D field for field, including the two
    ''' discarded doubles and the route renaming. TradeConditionFromBinary5K calls this variant.
    ''' </summary>
    Public Sub OrderDetailsFromBinary5K(ByVal oBin As System.IO.BinaryReader, _
                                        ByRef oTradePlanOrder As AlbeTix.ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = _
            CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    ''' <summary>
    ''' Restructures [TradePlans]. Every index is dropped and the StartDate and Active columns are
    ''' added. Each plan is then rewritten and given values for those columns, a composite primary
    ''' key that now includes StartDate is created, and the version is recorded.
    ''' </summary>
    Private Sub UpdateTo2007PR2C(ByVal oDatabase As dao.Database, _
                                 ByVal oOTUtility As AlbeTix.IOTUtility, _
                                 ByRef sVersion As String)

        'Update the active trade plans

        sVersion = "2007 PR2C"

        Dim oIndex As dao.Index
        Dim oTableDef As dao.TableDef = oDatabase.TableDefs("TradePlans")

        'Drop the trade plan indexes
        For Each oIndex In oTableDef.Indexes
            ' Indexes are removed by name through DDL; the table's key is rebuilt after the data
            ' pass.
            oDatabase.Execute("Drop Index [" & oIndex.Name & "] On [TradePlans]")
        Next

        'Add new columns to the trade plans table
        oDatabase.Execute("Alter Table [TradePlans] Add " & _
                          "[StartDate] DATE NOT NULL,     " & _
                          "[Active] BIT NOT NULL")

        'Update the active trade plans
        UpdateActivePlans2007PR2C( _
            oDatabase, oOTUtility)

        'Restore the trade plan indexes
        oDatabase.Execute("Alter Table [TradePlans] Add Primary Key " & _
                          "([Brokerage], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [AccountName], [StartDate]) PrimaryKey")

        ' As in the other update steps, every [Version] row receives the new number.
        oDatabase.Execute("Update [Version] Set " & _
                          "[Number] = '" & SQLFixup(sVersion) & "'")
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Follows the same row walk as UpdateActivePlans5K, but reads all columns and decodes and
    ''' re-encodes with the 2007 PR2C plan routines. Only rows whose blob yields a reader are
    ''' rewritten and given StartDate and Active values.
    ''' </summary>
    Private Sub UpdateActivePlans2007PR2C(ByVal oDatabase As dao.Database, _
                                          ByVal oOTUtility As AlbeTix.IOTUtility)

        Dim oTradePlans As New SortedList
        Dim sSQL As String
        Dim sAccount, sSymbol, sCountry, sExchange As String
        Dim nSymbolType As AlbeTix.enuSymbolType
        Dim nPeriodicity As AlbeTix.enuPeriodicity
        Dim nCompression As Short
        Dim oReader As System.IO.BinaryReader
        Dim oRS As dao.Recordset
        Dim oTradePlan As AlbeTix.ITradePlan

        sSQL = "Select * From [TradePlans]"
        oRS = oDatabase.OpenRecordset(sSQL, _
                                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRS.EOF

            sAccount = oRS.Fields("AccountName").Value
            sSymbol = oRS.Fields("Symbol").Value
            sCountry = oRS.Fields("Country").Value
            sExchange = oRS.Fields("Exchange").Value
            nSymbolType = oRS.Fields("SymbolType").Value
            nPeriodicity = oRS.Fields("Periodicity").Value
            nCompression = oRS.Fields("Compression").Value
            oReader = CDBUtils.ReadBinaryData( _
                oRS.Fields("TradePlanData"))

            If oReader IsNot Nothing Then

                oTradePlan = New OTTradePlanEngine2008.CTradePlan
                TradePlanFromBinary2007PR2C(sAccount, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()

                oRS.Edit()
                TradePlanToBinary2007PR2C( _
                    oTradePlan, oRS.Fields("TradePlanData"))
                ' StartDate is one of the primary-key columns added after this pass, so it must be
                ' filled here before that key is created. It is set to the current time through
                ' DateFormatToUS.
                oRS.Fields("StartDate").Value = OTUtility2008.modDBUtils.DateFormatToUS(Now)
                oRS.Fields("Active").Value = True
                oRS.Update()

            End If

            oRS.MoveNext()

        Loop
        oRS.Close()

    End Sub

#End Region

End Module
