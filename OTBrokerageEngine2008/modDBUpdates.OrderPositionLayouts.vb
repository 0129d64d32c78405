' Converts binary blobs stored in a DAO database to newer layouts in two upgrade steps, and each
' step ends by writing its version string into the [Version] table. The PR5B step walks the open
' and historical order and position tables for three paper brokerage names. It parses each blob
' with the 5B readers, which read an embedded account followed by the order or position fields,
' copies the entry/order and exit/execution dates into the bar date fields, and writes the object
' back into the same row. The PR5D step rewrites every TradePlans blob: the plan's identity comes
' from the row's columns, its flags, steps and conditions come from the blob, and the plan is
' written back with a leading "Default" string. Every reader consumes its stream strictly in field
' order, so each read sequence has to match the layout of the stored bytes exactly.
Option Strict Off
Option Explicit On

Imports System.IO
Imports dao
Imports AlbeTix
Imports OTBrokerageUtility2008.CBinaryUtils
Imports OTBrokerageUtility2008.CDBUtils
Imports OTMBTrading2008
Imports OTTradePlanEngine2008
Imports OTBrokerageUtility2008
Imports OTUtility2008.modDBUtils


Partial Module modDBUpdates

#Region "Version 2006 (5.2) PR5B"

    ''' <summary>
    ''' Parses an account record from a BinaryReader and reads the same field sequence as
    ''' AccountFromBinary5B. The stream has no field markers, so one skipped, added or reordered
    ''' read shifts every later value, including the fields the caller reads after the account.
    ''' </summary>
    Private Function AccountFromBinary5A(ByVal oReader As BinaryReader) As IAccount
        Dim nTransactions As Integer
        Dim nTransLoop As Integer
        Dim udtCommission As IAccount.TypeAccountCommission
        Dim oAccount As IAccount

        oAccount = New CAccount

        oAccount.AccountName = StringFromBinary(oReader)
        oAccount.AccountNumber = StringFromBinary(oReader)
        oAccount.Bank = StringFromBinary(oReader)
        oAccount.Branch = StringFromBinary(oReader)
        oAccount.CustomerInfo = StringFromBinary(oReader)
        oAccount.AccountType = oReader.ReadInt16()
        oAccount.DefaultAccount = oReader.ReadBoolean

        ' The commission block is 19 values in a fixed order of doubles, Int16 codes, booleans and
        ' one Int32 limit. They are collected in a local structure and handed over with a single
        ' SetCommissions call.
        with udtCommission
            .dCommissionStocks = oReader.ReadDouble()
            .nCommissionTypeStocks = oReader.ReadInt16()
            .nCommissionReferenceStocks = oReader.ReadInt16()
            .bIncrementalCommissionEnabled = oReader.ReadBoolean
            .dIncrementalCommission = oReader.ReadDouble()
            .nIncrementalCommissionType = oReader.ReadInt16()
            .nIncrementalCommissionLimit = oReader.ReadInt32()
            .bMaxCommissionEnabled = oReader.ReadBoolean
            .dMaxCommission = oReader.ReadDouble()
            .nMaxCommissionType = oReader.ReadInt16()
            .bMinCommissionEnabled = oReader.ReadBoolean
            .dMinCommission = oReader.ReadDouble()
            .dCommissionFunds = oReader.ReadDouble()
            .nCommissionTypeFunds = oReader.ReadInt16()
            .dCommissionOptions = oReader.ReadDouble()
            .nCommissionTypeOptions = oReader.ReadInt16()
            .dCommissionFutures = oReader.ReadDouble()
            .nCommissionTypeFutures = oReader.ReadInt16()
            .nCommissionReferenceFutures = oReader.ReadInt16()
        End with
        oAccount.SetCommissions(udtCommission)
        oAccount.Credit = oReader.ReadDouble()
        oAccount.CurrentCash = oReader.ReadDouble()
        oAccount.CurrentBP = oReader.ReadDouble()
        oAccount.CurrentEquity = oReader.ReadDouble()
        oAccount.LongPositionsValue = oReader.ReadDouble()
        oAccount.ShortPositionsValue = oReader.ReadDouble()
        oAccount.CurrentExcess = oReader.ReadDouble()
        oAccount.RealizedPL = oReader.ReadDouble()
        oAccount.Margin = oReader.ReadDouble()
        oAccount.MorningBP = oReader.ReadDouble()
        oAccount.MorningCash = oReader.ReadDouble()
        oAccount.MorningEquity = oReader.ReadDouble()
        oAccount.MorningExcess = oReader.ReadDouble()
        oAccount.MorningOvernightBP = oReader.ReadDouble()
        oAccount.OpeningBalance = oReader.ReadDouble()
        ' QuantityToday is stored as a 4-byte Single, unlike the 8-byte doubles around it, so it
        ' has to be read with ReadSingle to stay aligned.
        oAccount.QuantityToday = oReader.ReadSingle()
        oAccount.TaxType = oReader.ReadInt16()
        oAccount.TradesToday = oReader.ReadInt32()
        oAccount.RequireNotificationConfirmation = oReader.ReadBoolean

        'Read in each of the transactions
        nTransactions = oReader.ReadInt32()
        ' A stored count of zero or less skips the loop, leaving the account with no transactions.
        For nTransLoop = 0 To nTransactions - 1
            ' Visual Basic evaluates arguments left to right, so the date (an OLE Automation
            ' double), the Int16 code, the double amount and the string are consumed in stream
            ' order. Reordering these arguments would reorder the reads as well.
            oAccount.AddTransaction(Date.FromOADate(oReader.ReadDouble()), oReader.ReadInt16, oReader.ReadDouble(), StringFromBinary(oReader))
        Next nTransLoop

        Return oAccount
    End Function

    ''' <summary>
    ''' Converts the orders for all six brokerage and open/historical combinations, then the
    ''' positions, and only after that records the new version. sVersion is ByRef so the caller sees
    ''' the version that was applied.
    ''' </summary>
    Private Sub UpdateTo2006PR5B(ByVal oDatabase As Database, ByRef sVersion As String)

        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")

        sVersion = "2006 PR5B"

        UpdateOrders5B(oDatabase, "Paper", False)
        UpdateOrders5B(oDatabase, "Paper", True)
        UpdateOrders5B(oDatabase, "Paper-LabMode", False)
        UpdateOrders5B(oDatabase, "Paper-LabMode", True)
        UpdateOrders5B(oDatabase, "Paper-GameMode", False)
        UpdateOrders5B(oDatabase, "Paper-GameMode", True)

        UpdatePositions5B(oDatabase, "Paper", False)
        UpdatePositions5B(oDatabase, "Paper", True)
        UpdatePositions5B(oDatabase, "Paper-LabMode", False)
        UpdatePositions5B(oDatabase, "Paper-LabMode", True)
        UpdatePositions5B(oDatabase, "Paper-GameMode", False)
        UpdatePositions5B(oDatabase, "Paper-GameMode", True)

        ' The version row changes only after every table above has been rewritten without an
        ' exception escaping.
        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'", Type.Missing)
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites every order blob for one brokerage in either OpenOrders or HistoricalOrders. Each
    ''' blob is parsed, its bar dates are set from the order and execution dates, and the row's
    ''' field is replaced with the re-serialized order.
    ''' </summary>
    Private Sub UpdateOrders5B(ByVal oDatabase As Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim rsTable As Recordset
        Dim oBinaryReader As BinaryReader
        Dim oAccount As IAccount
        Dim oOrder As IOrder
        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter
        Dim sTable As String

        if bHistorical Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        'Loop through each order
        sSQL = "Select [OrderData] From [" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        ' A dynaset is opened because the loop edits and updates the rows it reads.
        rsTable = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, Type.Missing, Type.Missing)

        Do While Not rsTable.EOF

            'Read in the existing data
            oBinaryReader = ReadBinaryData(rsTable.Fields("OrderData"))
            ' The account embedded at the head of the blob comes back through the ByRef oAccount.
            ' It is kept for the writer, because the order itself only carries the account name.
            oOrder = OrderFromBinary5B(oBinaryReader, oAccount)
            oBinaryReader.Close()
            oBinaryReader = Nothing

            ' These copies are the only change made to each order; every other field is carried
            ' over exactly as it was read.
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate

            'Then write it back out
            oMemoryStream = New MemoryStream
            oBinaryWriter = New BinaryWriter(oMemoryStream)
            OrderToBinary5B(oOrder, oAccount, oBinaryWriter)

            ' The new bytes go into the same row's OrderData field. Update(1, False) is a regular
            ' DAO update that does not force over changes made by others.
            rsTable.Edit()
            AppendBinaryData(oMemoryStream, rsTable.Fields("OrderData"))
            rsTable.Update(1, False)

            'Clean up
            oBinaryWriter.Close()
            oMemoryStream = Nothing
            oBinaryWriter = Nothing

            rsTable.MoveNext()

        Loop

        rsTable.Close()
        rsTable = Nothing

    End Sub

    ''' <summary>
    ''' Does for positions what UpdateOrders5B does for orders. It works against OpenPositions or
    ''' HistoricalPositions, copies EntryDate and ExitDate into the bar date fields, and writes each
    ''' blob back into the same row.
    ''' </summary>
    Private Sub UpdatePositions5B(ByVal oDatabase As Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim rsTable As Recordset
        Dim oBinaryReader As BinaryReader
        Dim oAccount As IAccount
        Dim oPosition As IPosition
        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter
        Dim sTable As String

        if bHistorical Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        'Loop through each position
        sSQL = "Select [PositionData] From [" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        rsTable = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, Type.Missing, Type.Missing)

        Do While Not rsTable.EOF

            'Read in the existing data
            oBinaryReader = ReadBinaryData(rsTable.Fields("PositionData"))
            ' As with orders, the embedded account is returned through oAccount so
            ' PositionToBinary5B can write it back alongside the position.
            oPosition = PositionFromBinary5B(oBinaryReader, oAccount)
            oBinaryReader.Close()
            oBinaryReader = Nothing

            'Populate the new fields
            oPosition.BarEntryDate = oPosition.EntryDate
            oPosition.BarExitDate = oPosition.ExitDate

            'Then write it back out
            oMemoryStream = New MemoryStream
            oBinaryWriter = New BinaryWriter(oMemoryStream)
            PositionToBinary5B(oPosition, oAccount, oBinaryWriter)

            ' The row is edited in place, so each blob is replaced by its rewritten form as the
            ' loop goes.
            rsTable.Edit()
            AppendBinaryData(oMemoryStream, rsTable.Fields("PositionData"))
            rsTable.Update(1, False)

            'Clean up
            oBinaryWriter.Close()
            oMemoryStream = Nothing
            oBinaryWriter = Nothing

            rsTable.MoveNext()

        Loop

        rsTable.Close()
        rsTable = Nothing

    End Sub

    ''' <summary>
    ''' Reads the account block that opens every 5B order and position blob. The caller's next read
    ''' starts right after the last transaction, so this field sequence must end exactly where the
    ''' stored account ends.
    ''' </summary>
    Private Function AccountFromBinary5B(ByVal oReader As BinaryReader) As IAccount
        Dim nTransactions As Integer
        Dim nTransLoop As Integer
        Dim udtCommission As IAccount.TypeAccountCommission
        Dim oAccount As IAccount

        oAccount = New CAccount

        oAccount.AccountName = StringFromBinary(oReader)
        oAccount.AccountNumber = StringFromBinary(oReader)
        oAccount.Bank = StringFromBinary(oReader)
        oAccount.Branch = StringFromBinary(oReader)
        oAccount.CustomerInfo = StringFromBinary(oReader)
        oAccount.AccountType = oReader.ReadInt16()
        oAccount.DefaultAccount = oReader.ReadBoolean

        with udtCommission
            .dCommissionStocks = oReader.ReadDouble()
            .nCommissionTypeStocks = oReader.ReadInt16()
            .nCommissionReferenceStocks = oReader.ReadInt16()
            .bIncrementalCommissionEnabled = oReader.ReadBoolean
            .dIncrementalCommission = oReader.ReadDouble()
            .nIncrementalCommissionType = oReader.ReadInt16()
            .nIncrementalCommissionLimit = oReader.ReadInt32()
            .bMaxCommissionEnabled = oReader.ReadBoolean
            .dMaxCommission = oReader.ReadDouble()
            .nMaxCommissionType = oReader.ReadInt16()
            .bMinCommissionEnabled = oReader.ReadBoolean
            .dMinCommission = oReader.ReadDouble()
            .dCommissionFunds = oReader.ReadDouble()
            .nCommissionTypeFunds = oReader.ReadInt16()
            .dCommissionOptions = oReader.ReadDouble()
            .nCommissionTypeOptions = oReader.ReadInt16()
            .dCommissionFutures = oReader.ReadDouble()
            .nCommissionTypeFutures = oReader.ReadInt16()
            .nCommissionReferenceFutures = oReader.ReadInt16()
        End with
        oAccount.SetCommissions(udtCommission)
        oAccount.Credit = oReader.ReadDouble()
        oAccount.CurrentCash = oReader.ReadDouble()
        oAccount.CurrentBP = oReader.ReadDouble()
        oAccount.CurrentEquity = oReader.ReadDouble()
        oAccount.LongPositionsValue = oReader.ReadDouble()
        oAccount.ShortPositionsValue = oReader.ReadDouble()
        oAccount.CurrentExcess = oReader.ReadDouble()
        oAccount.RealizedPL = oReader.ReadDouble()
        oAccount.Margin = oReader.ReadDouble()
        oAccount.MorningBP = oReader.ReadDouble()
        oAccount.MorningCash = oReader.ReadDouble()
        oAccount.MorningEquity = oReader.ReadDouble()
        oAccount.MorningExcess = oReader.ReadDouble()
        oAccount.MorningOvernightBP = oReader.ReadDouble()
        oAccount.OpeningBalance = oReader.ReadDouble()
        ' QuantityToday is a Single, and TradesToday is an Int32, unlike the Int16 codes before
        ' them.
        oAccount.QuantityToday = oReader.ReadSingle()
        oAccount.TaxType = oReader.ReadInt16()
        oAccount.TradesToday = oReader.ReadInt32()
        oAccount.RequireNotificationConfirmation = oReader.ReadBoolean

        'Read in each of the transactions
        nTransactions = oReader.ReadInt32()
        ' Each transaction is four values: an OLE Automation date, an Int16, a double and a
        ' string. These are consumed left to right as the arguments are evaluated.
        For nTransLoop = 0 To nTransactions - 1
            oAccount.AddTransaction(Date.FromOADate(oReader.ReadDouble()), oReader.ReadInt16, oReader.ReadDouble(), StringFromBinary(oReader))
        Next nTransLoop

        Return oAccount
    End Function

    ''' <summary>
    ''' Builds an order from a 5B blob. The account comes first in the stream and is passed back to
    ''' the caller through oAccount, and only its name is copied onto the order.
    ''' </summary>
    Private Function OrderFromBinary5B(ByVal oReader As BinaryReader, ByRef oAccount As IAccount) As IOrder
        Dim oOrder As IOrder
        oOrder = New COrder

        oAccount = AccountFromBinary5B(oReader)
        oOrder.AccountName = oAccount.AccountName

        ' Symbol identity follows the account: three strings, then the symbol type, periodicity
        ' and compression as Int16 values.
        oOrder.Symbol = StringFromBinary(oReader)
        oOrder.Country = StringFromBinary(oReader)
        oOrder.Exchange = StringFromBinary(oReader)
        oOrder.SymbolType = oReader.ReadInt16()
        oOrder.Periodicity = oReader.ReadInt16()
        oOrder.Compression = oReader.ReadInt16()
        oOrder.OrderNumber = StringFromBinary(oReader)
        oOrder.Token = StringFromBinary(oReader)
        oOrder.Message = StringFromBinary(oReader)
        oOrder.RemoteID = StringFromBinary(oReader)
        oOrder.TraderID = StringFromBinary(oReader)
        oOrder.OrigTraderID = StringFromBinary(oReader)
        oOrder.Route = StringFromBinary(oReader)

        oOrder.OrderAction = oReader.ReadInt16()
        oOrder.OrderType = oReader.ReadInt16()
        oOrder.OrderEvent = oReader.ReadInt16()
        oOrder.TimeInForce = oReader.ReadInt16()
        oOrder.VolumeType = oReader.ReadInt16()
        oOrder.TimeLimit = oReader.ReadInt32()
        oOrder.Acknowledged = oReader.ReadBoolean()
        ' All three dates are stored as OLE Automation doubles and converted back with
        ' Date.FromOADate.
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble())
        oOrder.PriceFactor = oReader.ReadDouble()
        oOrder.Margin = oReader.ReadDouble()
        oOrder.LastPrice = oReader.ReadDouble()
        oOrder.LimitPrice = oReader.ReadDouble()
        oOrder.StopPrice = oReader.ReadDouble()
        ' Quantity and QuantityFilled are 4-byte Singles, while the prices around them are
        ' doubles.
        oOrder.Quantity = oReader.ReadSingle()
        oOrder.QuantityFilled = oReader.ReadSingle()
        oOrder.Commission = oReader.ReadDouble()
        oOrder.Submitted = oReader.ReadBoolean()
        Return oOrder
    End Function

    ''' <summary>
    ''' Builds a position from a 5B blob, using the same account-first layout as orders. The account
    ''' is returned through oAccount for the rewrite.
    ''' </summary>
    Private Function PositionFromBinary5B(ByVal oReader As BinaryReader, ByRef oAccount As IAccount) As IPosition
        Dim i As Integer
        Dim nTransactions As Integer
        Dim udtTransaction As IPosition.TypePositionTransaction
        Dim oPosition As IPosition
        oPosition = New CPosition

        oAccount = AccountFromBinary5B(oReader)
        oPosition.Symbol = StringFromBinary(oReader)
        oPosition.Country = StringFromBinary(oReader)
        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = oReader.ReadInt16()
        oPosition.Periodicity = oReader.ReadInt16()
        oPosition.Compression = oReader.ReadInt16()

        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble())
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble())
        ' The three quantity fields are Singles; the price and P/L fields that follow are doubles.
        oPosition.CloseableQuantity = oReader.ReadSingle()
        oPosition.PendingBuyQuantity = oReader.ReadSingle()
        oPosition.PendingSellQuantity = oReader.ReadSingle()
        oPosition.PriceFactor = oReader.ReadDouble()
        oPosition.Margin = oReader.ReadDouble()
        oPosition.EntryPrice = oReader.ReadDouble()
        oPosition.ExitPrice = oReader.ReadDouble()
        oPosition.OrderPrice = oReader.ReadDouble()
        oPosition.CurrentPL = oReader.ReadDouble()
        oPosition.RealizedPL = oReader.ReadDouble()
        oPosition.CurrentCommission = oReader.ReadDouble()
        oPosition.LastPrice = oReader.ReadDouble()
        oPosition.Memo = StringFromBinary(oReader)

        'Transactions (these are added through a different method rather than assigning an array)
        nTransactions = oReader.ReadInt32()
        ' Each transaction takes 34 bytes: an 8-byte date, two Int16 codes, a Single quantity and
        ' three doubles. A count of zero or less adds no transactions.
        For i = 0 To nTransactions - 1
            udtTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble())
            udtTransaction.nOrderAction = oReader.ReadInt16()
            udtTransaction.nOrderType = oReader.ReadInt16()
            udtTransaction.fQuantity = oReader.ReadSingle()
            udtTransaction.dPrice = oReader.ReadDouble()
            udtTransaction.dCommission = oReader.ReadDouble()
            udtTransaction.dAmount = oReader.ReadDouble()
            oPosition.AddTransaction(udtTransaction.dTransDate, udtTransaction.nOrderAction, udtTransaction.nOrderType, udtTransaction.fQuantity, udtTransaction.dPrice, udtTransaction.dCommission, udtTransaction.dAmount)
        Next

        Return oPosition
    End Function

#End Region

#Region "Version 2006 (5.2) PR5D"

    ''' <summary>
    ''' Applies the PR5D trade plan conversion and then records "2006 PR5D" in the Version table.
    ''' sVersion is passed back to the caller.
    ''' </summary>
    Private Sub UpdateTo2006PR5D(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        sVersion = "2006 PR5D"

        UpdateActivePlans5D(oDatabase, oOTUtility)

        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'", Type.Missing)

        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Rewrites the TradePlanData blob of every TradePlans row. The identity columns are read from
    ''' the row and combined with the parsed blob to rebuild the plan.
    ''' </summary>
    Private Sub UpdateActivePlans5D(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)

        Dim oBinaryReader As BinaryReader
        Dim oRS As Recordset 'The Trade Plans recordset
        Dim sAccount As String
        Dim sCountry As String
        Dim sExchange As String
        Dim oTradePlan As ITradePlan
        Dim sSymbol As String
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim nCompression As Short
        Dim sSQL As String

        sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType], " _
            & "       [Periodicity], [Compression], [TradePlanData] From [TradePlans]"
        'Open active trade plans recordset
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, Type.Missing, Type.Missing)

        'Loop through each record in the TP recordset
        Do While Not oRS.EOF

            sAccount = Cstr(oRS.Fields("AccountName").Value)
            sSymbol = Cstr(oRS.Fields("Symbol").Value)
            sCountry = CStr(oRS.Fields("Country").Value)
            sExchange = CStr(oRS.Fields("Exchange").Value)
            ' SymbolType and Periodicity are converted to Integer and assigned into enum
            ' variables, which Option Strict Off allows.
            nSymbolType = CInt(oRS.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRS.Fields("Periodicity").Value)
            nCompression = CShort(oRS.Fields("Compression").Value)

            oBinaryReader = ReadBinaryData(oRS.Fields("TradePlanData"))
            ' Rows for which ReadBinaryData returns Nothing are passed over without an Edit, so
            ' their stored data stays as it was.
            If oBinaryReader IsNot Nothing Then

                oTradePlan = New CTradePlan
                TradePlanFromBinary5D(sAccount, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBinaryReader, oTradePlan)

                oBinaryReader.Close()

                'Save the Trade Plan to the database
                oRS.Edit()
                ' The rewritten blob goes back into the same row's field between Edit and Update,
                ' which makes the conversion in place.
                TradePlanToBinary5D(oTradePlan, oRS.Fields("TradePlanData"))
                oRS.Update(1, False)

            End If
            oRS.MoveNext()
        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' Fills oTradePlan from the row's column values plus the blob. The blob opens directly with
    ''' the Active flag and holds no identity fields.
    ''' </summary>
    Private Sub TradePlanFromBinary5D(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
            ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
            ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)

        Dim nCount As Integer
        Dim nLoop As Integer
        Dim oTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.Active = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        ' InitialQuantity is a Single; CurrentStep and PreviousStep are Int32 values.
        oTradePlan.InitialQuantity = oReader.ReadSingle

        'Read in each of the steps
        nCount = oReader.ReadInt32()
        ' Each step is parsed in full, including its conditions, before the next step's bytes are
        ' read, because steps are stored back to back.
        For nLoop = 0 To nCount - 1
            oTradeStep = New CTradeStep
            TradeStepFromBinary5D(oReader, oOTUtility, oTradeStep)

            oTradePlan.AddTradeStep(oTradeStep)
        Next

    End Sub

    ''' <summary>
    ''' Serializes a trade plan into oField. The layout matches what TradePlanFromBinary5D reads,
    ''' except that it begins with the string "Default".
    ''' </summary>
    Private Sub TradePlanToBinary5D(ByRef oTradePlan As ITradePlan, ByVal oField As Field)
        Dim oTradeStep As ITradeStep
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)
        ' BinaryWriter.Write(String) stores a length prefix followed by the characters. This
        ' leading string is the one layout difference from the data read in TradePlanFromBinary5D.
        oWriter.Write("Default")

        oWriter.Write(oTradePlan.Active)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)

        'Write each of the trade steps
        oWriter.Write(oTradePlan.NumSteps)
        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary5D(oTradeStep, oWriter)
        Next

        ' The stream is handed over while still open and the writer is closed afterwards. The
        ' caller supplies the Edit and Update around this call.
        AppendBinaryData(oStream, oField)
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Reads one step: a Single percentage, three booleans, two OLE Automation dates, then a
    ''' count-prefixed list of conditions.
    ''' </summary>
    Private Sub TradeStepFromBinary5D(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim nCount As Integer
        Dim nLoop As Integer
        Dim oTradeCondition As ITradeCondition

        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        'Read in each of the conditions
        nCount = oReader.ReadInt32()
        For nLoop = 0 To nCount - 1
            oTradeCondition = New CTradeCondition
            TradeConditionFromBinary5D(oReader, oOTUtility, oTradeCondition)
            oTradeStep.AddCondition(oTradeCondition)
        Next

    End Sub

    ''' <summary>
    ''' Writes one step in the same field order that TradeStepFromBinary5D reads.
    ''' </summary>
    Friend Sub TradeStepToBinary5D(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        Dim oTradeCondition As ITradeCondition

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        'Write each of the trade conditions
        oWriter.Write(WrittenConditionCount(oTradeStep))
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.NotSet Then
                TradeConditionToBinary5D(oTradeCondition, oWriter)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads one condition. Order details are present only for SingleOrder and OCOOrder, a stop
    ''' block only for VirtualStop or OCOOrder with VirtualType Stop, and six trailing fields are
    ''' always present. For example, an OCOOrder with a Stop virtual type reads order details, then
    ''' the stop block, then the trailing fields.
    ''' </summary>
    Private Sub TradeConditionFromBinary5D(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim nStrLen As Integer
        Dim nNumParams As Integer
        Dim nPRMLoop As Integer
        Dim sStopKey As String
        Dim sParamName As String
        Dim sParamValue As Single
        ' The stop SDK collection maps a stop key to the value passed to CreateStop. A key that is
        ' not in it leaves Stop unset, which sends the read into the discard branch.
        Dim aryStops As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopSDK)

        oTradeCondition.ConditionType = oReader.ReadInt16
        oTradeCondition.VirtualType = oReader.ReadInt16

        'Order Details
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.SingleOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.OCOOrder Then
            OrderDetailsFromBinary5D(oReader, oTradeCondition)
        End If

        'Stop Details
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.VirtualStop Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.OCOOrder) _
                AndAlso oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.Stop Then

            'Get the stop
            nStrLen = CInt(oReader.ReadByte())
            sStopKey = New String(oReader.ReadChars(nStrLen))
            nNumParams = oReader.ReadInt32()

            If aryStops.ContainsKey(sStopKey) Then oTradeCondition.Stop = oOTUtility.CreateStop(CStr(aryStops.Item(sStopKey)))

            'Make sure it was loaded
            If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then

                'Get the stops parameters back
                For nPRMLoop = 0 To nNumParams - 1
                    nStrLen = CInt(oReader.ReadByte())
                    sParamName = New String(oReader.ReadChars(nStrLen))
                    sParamValue = oReader.ReadSingle
                    ' A stored value is applied only when its name matches the stop's parameter at
                    ' the same index, ignoring case. With stored names "Length" and "Mult" and
                    ' stop parameters "length" and "Factor", only the first value is applied; the
                    ' second is read and dropped.
                    If StrComp(sParamName, oTradeCondition.Stop.ParameterName(nPRMLoop), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nPRMLoop) = sParamValue
                    End If
                Next nPRMLoop
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16(), enuPriceUnit)
            Else
                ' Without a usable stop, an OCOOrder keeps its already-read order details as a
                ' SingleOrder, while a VirtualStop becomes NotSet, which TradeStepToBinary5D then
                ' leaves out of its output.
                oTradeCondition.Stop = Nothing
                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.OCOOrder Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.SingleOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.NotSet
                End If

                'If the stop is not loaded then throw away the stop info
                For nPRMLoop = 0 To nNumParams - 1
                    nStrLen = CInt(oReader.ReadByte())
                    oReader.ReadChars(nStrLen)
                    oReader.ReadSingle()
                Next nPRMLoop
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If
        End If

        ' These six fields follow every condition, whatever its type, and are read last.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32

    End Sub

#End Region

End Module
