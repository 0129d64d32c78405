Option Strict Off
Option Explicit On
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008

Partial Module modDBUpdates

#Region "2006 PR4A Upgrade"

    ''' <summary>
    ''' The record holds two skipped strings, then fixed fields, then a count and that many
    ''' transactions. The caller supplies the symbol fields from table columns.
    ''' </summary>
    Private Function PositionFromBinary3G(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                          ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                          ByVal oAccount As IAccount, ByVal oReader As IO.BinaryReader) As IPosition

        Dim nCount As Integer
        Dim nTransactionCtr As Integer
        Dim oPosition As IPosition
        Dim oTransaction As IPosition.TypePositionTransaction
        Dim sDummy1 As String
        Dim sDummy2 As String

        ' Read in the variable part of the record
        sDummy1 = CBinaryUtils.StringFromBinary(oReader)
        sDummy2 = CBinaryUtils.StringFromBinary(oReader)

        oPosition = New CPosition

        oPosition.Symbol = sSymbol
        oPosition.Country = sCountry
        oPosition.Exchange = sExchange
        oPosition.SymbolType = nSymbolType
        oPosition.Periodicity = nPeriodicity
        oPosition.Compression = nCompression
        ' These reads must stay in stored order. BinaryReader is sequential, so moving one read
        ' shifts every value after it.
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle
        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble

        ' Note that each transaction is stored as 5 different values.
        nCount = oReader.ReadInt32

        ' Read in Transactions
        For nTransactionCtr = 0 To nCount - 1

            oTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble)
            oTransaction.nOrderAction = oReader.ReadInt16
            oTransaction.nOrderType = oReader.ReadInt16
            oTransaction.fQuantity = oReader.ReadSingle
            oTransaction.dPrice = 0.0R
            ' Commission is always zero for converted transactions.
            oTransaction.dCommission = 0.0R
            oTransaction.dAmount = oReader.ReadDouble

            ' This is a bad assumption, that the first transaction is the
            ' entry price and the last is the exit price, but will have to
            ' do for now.
            If (nTransactionCtr = 0) Then
                oTransaction.dPrice = oPosition.EntryPrice
            ElseIf (nTransactionCtr = (nCount - 1)) Then
                oTransaction.dPrice = oPosition.ExitPrice
            End If

            ' Add the transaction to the position
            oPosition.AddTransaction(oTransaction.dTransDate, _
                                     oTransaction.nOrderAction, _
                                     oTransaction.nOrderType, _
                                     oTransaction.fQuantity, _
                                     oTransaction.dPrice, _
                                     oTransaction.dCommission, _
                                     oTransaction.dAmount)
        Next nTransactionCtr

        Return oPosition

    End Function

    ''' <summary>
    ''' This converts the accounts, then the orders, then the positions of the three paper
    ''' brokerages, and records the version last.
    ''' </summary>
    Private Sub UpdateTo2006PR4A(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Accounts Structure.")
        ' sVersion is ByRef, so the caller sees "2006 PR4A" from here on, even before the version
        ' row is written.
        sVersion = "2006 PR4A"
        ' Accounts are converted first. This pass reads them in the old layout (bAssembly True),
        ' but the order and position passes below reload them with bAssembly False, so they expect
        ' account data already rewritten by this step.
        Call UpdateAccounts4A(oDatabase, "Paper")
        Call UpdateAccounts4A(oDatabase, "Paper-LabMode")
        Call UpdateAccounts4A(oDatabase, "Paper-GameMode")


        goProcess.ProcessMajor = TL("Updating Orders Structure.")
        ' Open and historical orders are separate tables, so each brokerage is converted twice.
        Call UpdateOrders4A(oDatabase, "Paper", False)
        Call UpdateOrders4A(oDatabase, "Paper", True)
        Call UpdateOrders4A(oDatabase, "Paper-LabMode", False)
        Call UpdateOrders4A(oDatabase, "Paper-LabMode", True)
        Call UpdateOrders4A(oDatabase, "Paper-GameMode", False)
        Call UpdateOrders4A(oDatabase, "Paper-GameMode", True)

        goProcess.ProcessMajor = TL("Updating Positions Structure.")
        ' Positions run after orders, and each pass reloads accounts, so it sees the accounts as
        ' rewritten above.
        Call UpdatePositions4A(oDatabase, "Paper", False)
        Call UpdatePositions4A(oDatabase, "Paper", True)
        Call UpdatePositions4A(oDatabase, "Paper-LabMode", False)
        Call UpdatePositions4A(oDatabase, "Paper-LabMode", True)
        Call UpdatePositions4A(oDatabase, "Paper-GameMode", False)
        Call UpdatePositions4A(oDatabase, "Paper-GameMode", True)

        ' And update the version info
        sSQL = "Update [Version] Set " & _
               "[Number] = '" & SQLFixup(sVersion) & "'"
        ' This statement has no Where clause, so every row of [Version] gets the new number. It
        ' runs only after every conversion above has returned, so an exception in an earlier step
        ' leaves the old number in place.
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' This reads all accounts of one brokerage in the old layout, then writes each back in the new
    ''' layout to the row with the same brokerage and number.
    ''' </summary>
    Private Sub UpdateAccounts4A(ByVal oDatabase As DAO.Database, ByVal sBroker As String)

        Dim colAccounts As IAccountCollection
        Dim oAccount As IAccount
        Dim oReader As IO.BinaryReader
        Dim oRS As DAO.Recordset
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter
        Dim sSQL As String
        Dim sAccountNumber As String

        sSQL = "Select [AccountNumber], [AccountData] From Accounts Where [Brokerage] = '" & _
               SQLFixup(sBroker) & "'"

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)


        ' First, read every account in its old format
        colAccounts = New CAccountCollection

        Do While oRS.EOF = False

            sAccountNumber = CStr(oRS("AccountNumber").Value)
            oReader = CDBUtils.ReadBinaryData(oRS("AccountData"))
            ' True selects the old layout, where the account number comes from the column rather
            ' than the blob.
            oAccount = AccountFromBinary4A(sAccountNumber, oReader, True)
            ' This collection is keyed by AccountName, while LoadAccountData4A keys by
            ' AccountNumber. Each loop below only iterates, so the key choice does not matter
            ' here.
            colAccounts.AddAccount(oAccount.AccountName, oAccount)

            oReader.Close()
            oRS.MoveNext()
        Loop

        ' The forward-only recordset is closed before any row is edited. DAO forward-only
        ' recordsets cannot be edited, so each account is reopened as a dynaset below.
        oRS.Close()
        oRS = Nothing

        For Each oAccount In colAccounts.Accounts

            sSQL = "Select * From Accounts " & _
                   "Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
                   "[AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & "'"

            oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

            ' An account whose row is no longer found is skipped without error.
            If (oRS.EOF = False) Then

                oStream = New IO.MemoryStream
                oWriter = New IO.BinaryWriter(oStream)

                AccountToBinary4A(oAccount, oWriter)

                oRS.Edit()
                oRS("AccountNumber").Value = oAccount.AccountNumber
                CDBUtils.AppendBinaryData(oStream, oRS("AccountData"))
                oRS.Update(DAO.RecordsetUpdateEnum.dbUpdateRegular, False)

                ' Closing the BinaryWriter also closes the MemoryStream it wraps, so the stream is
                ' not closed separately.
                oStream = Nothing
                oWriter.Close()
                oWriter = Nothing
            End If

            oRS.Close()
            oRS = Nothing

        Next oAccount

    End Sub

    ''' <summary>
    ''' This reads one account blob and builds the account, applying default commissions because the
    ''' old layout held only buy, sell and default values.
    ''' </summary>
    Private Function AccountFromBinary4A(ByVal sAccountNumber As String, ByVal oReader As IO.BinaryReader, _
                                         ByVal bAssembly As Boolean) As IAccount

        Dim dBuyComm As Double
        Dim dSellComm As Double
        Dim dDefComm As Double
        Dim nCount As Integer
        Dim nCtr As Integer
        Dim nDefCommType As enuCalculationMethod
        Dim oAccount As IAccount
        Dim sDummy1 As String
        Dim sDummy2 As String

        ' With bAssembly True, the blob starts with two strings that are skipped, and the account
        ' number comes from the column instead of the blob. With False, neither string is present
        ' and the number is read from the blob right after the name. Choosing the wrong mode
        ' shifts every later field.
        If (bAssembly = True) Then
            ' Read in the variable part of the record. These strings are
            ' both dialect specific.
            sDummy1 = CBinaryUtils.StringFromBinary(oReader)
            sDummy2 = CBinaryUtils.StringFromBinary(oReader)
        End If

        oAccount = New CAccount

        oAccount.AccountName = CBinaryUtils.StringFromBinary(oReader)
        If (bAssembly = True) Then
            oAccount.AccountNumber = sAccountNumber
        Else
            oAccount.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
        End If
        oAccount.Bank = CBinaryUtils.StringFromBinary(oReader)
        oAccount.Branch = CBinaryUtils.StringFromBinary(oReader)
        oAccount.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountType = CType(oReader.ReadInt16, IAccount.enuAccountType)
        nDefCommType = CType(oReader.ReadInt16, enuCalculationMethod)
        oAccount.DefaultAccount = oReader.ReadBoolean
        ' Each of these three reads advances the stream. Removing one misaligns every field read
        ' after it, even where the value is not used.
        dBuyComm = oReader.ReadDouble
        dSellComm = oReader.ReadDouble
        dDefComm = oReader.ReadDouble


        ' Hack: The only source of commission information is the default account, and it only
        ' had one commission value. Here we hack it into the slot for "trades" commission.
        Dim typeAccountCommission As IAccount.TypeAccountCommission
        typeAccountCommission.nCommissionTypeStocks = nDefCommType
        ' The old single commission becomes the average of buy and sell. For example, buy 10 and
        ' sell 6 give 8 per trade.
        typeAccountCommission.dCommissionStocks = (dBuyComm + dSellComm) / 2.0R
        typeAccountCommission.nCommissionReferenceStocks = IAccount.enuCommissionReference.CommPerTrade
        typeAccountCommission.bIncrementalCommissionEnabled = False
        ' The remaining commission settings are fixed defaults, not read from the blob, so every
        ' converted account gets the same values here.
        typeAccountCommission.dIncrementalCommission = 0.005
        typeAccountCommission.nIncrementalCommissionLimit = 500
        typeAccountCommission.nIncrementalCommissionType = enuCalculationMethod.PERCENT
        typeAccountCommission.bMaxCommissionEnabled = False
        typeAccountCommission.dMaxCommission = 10.0R
        typeAccountCommission.nMaxCommissionType = enuCalculationMethod.PERCENT
        typeAccountCommission.bMinCommissionEnabled = False
        typeAccountCommission.dMinCommission = 1.0R
        typeAccountCommission.dCommissionFunds = 0
        typeAccountCommission.nCommissionTypeFunds = enuCalculationMethod.PERCENT
        typeAccountCommission.dCommissionOptions = 0.05
        typeAccountCommission.nCommissionTypeOptions = enuCalculationMethod.PERCENT
        typeAccountCommission.dCommissionFutures = 2
        typeAccountCommission.nCommissionTypeFutures = enuCalculationMethod.PERCENT
        typeAccountCommission.nCommissionReferenceFutures = IAccount.enuCommissionReference.CommPerTrade
        oAccount.SetCommissions(typeAccountCommission)

        oAccount.TaxType = IAccount.enuTaxType.MARGIN

        oAccount.Credit = oReader.ReadDouble
        oAccount.CurrentCash = oReader.ReadDouble
        oAccount.CurrentBP = oReader.ReadDouble
        oAccount.CurrentEquity = oReader.ReadDouble
        oAccount.CurrentExcess = oReader.ReadDouble
        oAccount.RealizedPL = oReader.ReadDouble
        oAccount.Margin = oReader.ReadDouble
        oAccount.MorningBP = oReader.ReadDouble
        oAccount.MorningCash = oReader.ReadDouble
        oAccount.MorningEquity = oReader.ReadDouble
        oAccount.MorningExcess = oReader.ReadDouble
        oAccount.MorningOvernightBP = oReader.ReadDouble

        oAccount.QuantityToday = oReader.ReadSingle
        oAccount.TradesToday = oReader.ReadInt32

        nCount = oReader.ReadInt32

        For nCtr = 0 To nCount - 1
            ' VB evaluates arguments left to right, so the date, the Int16 and the Double are read
            ' from the stream in that order. Splitting this call into separate statements must
            ' keep that order.
            oAccount.AddTransaction _
                  (Date.FromOADate(oReader.ReadDouble), _
                   oReader.ReadInt16, oReader.ReadDouble, "")
        Next nCtr

        ' Return the account to the caller
        Return oAccount

    End Function

    ''' <summary>
    ''' This rebuilds every order of one brokerage from its blob and writes it back. bHistorical
    ''' picks the HistoricalOrders or OpenOrders table and the collection used.
    ''' </summary>
    Private Sub UpdateOrders4A(ByVal oDatabase As DAO.Database, ByVal sBroker As String, _
                               ByVal bHistorical As Boolean)

        Dim colAccounts As IAccountCollection
        Dim colOpenOrders As IOrderCollection
        Dim collHistoricalOrders As IOrderHistoryList
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oAccount As IAccount
        Dim oAccountData As New CAccountData(sBroker, oDatabase)
        Dim oOrder As IOrder
        Dim oOrderData As New COrderData(sBroker, oDatabase)
        Dim oReader As IO.BinaryReader
        Dim oRS As DAO.Recordset
        Dim sCountry As String
        Dim sExchange As String
        Dim sOrderKey As String
        Dim sSQL As String
        Dim sSymbol As String
        Dim sTable As String

        If (bHistorical = True) Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        ' Critical when updating accounts to reload account data to update balances.
        colAccounts = New CAccountCollection
        colOpenOrders = New COrderCollection
        collHistoricalOrders = New COrderHistoryList
        Call LoadAccountData4A(colAccounts, oDatabase, sBroker, False) 'Whether they are Game or Lab, they should've been built with the same dialects.

        ' No point if there aren't any accounts
        If (colAccounts.NumAccounts > 0) Then

            ' Retrieve all the orders for this Brokerage. Currently, Orders is implemented as 
            ' tail-follow rather than keyed, so opening for write will not be present.
            sSQL = "Select * From [" & sTable & "] " & _
                   "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"

            oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)

            Do While (oRS.EOF = False)

                ' The lookup is by the AccountNumber column, which matches LoadAccountData4A
                ' keying the collection by account number.
                oAccount = colAccounts.Account(CStr(oRS("AccountNumber").Value))
                sOrderKey = CStr(oRS("OrderNumber").Value)

                ' Retrieve the order fields needed for the creation routine
                sSymbol = CStr(oRS("Symbol").Value)
                sCountry = CStr(oRS("Country").Value)
                sExchange = CStr(oRS("Exchange").Value)
                nSymbolType = CType(oRS("SymbolType").Value, enuSymbolType)
                nPeriodicity = CType(oRS("Periodicity").Value, enuPeriodicity)
                nCompression = oRS("Compression").Value

                oReader = CDBUtils.ReadBinaryData(oRS("OrderData"))

                ' Create an order using the bits we just read. Orders are identified
                ' by their OrderNumber, not their date of execution or transaction type.
                If (bHistorical = True) Then
                    ' The account number is passed as the order's AccountName. The save loops
                    ' below rely on this when they look the account up by oOrder.AccountName.
                    Call collHistoricalOrders.AddOrder(OrderFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, _
                                                                         sOrderKey, oAccount.AccountNumber, oReader))
                Else
                    Call colOpenOrders.AddOrder(sOrderKey, OrderFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, _
                                                                             sOrderKey, oAccount.AccountNumber, oReader))
                End If

                oReader.Close()

                oRS.MoveNext
            Loop

            oRS.Close()
            oRS = Nothing

            ' Now save all the changes.
            If (bHistorical = True) Then
                For Each oOrder In collHistoricalOrders.Orders
                    oAccount = colAccounts.Account(oOrder.AccountName)
                    Call UpdateHistoricalOrder4A(oOrder, oAccount, sTable, sBroker, oDatabase)
                Next oOrder
            Else
                For Each oOrder In colOpenOrders.Orders
                    oAccount = colAccounts.Account(oOrder.AccountName)
                    Call UpdateOpenOrder4A(oOrder, oAccount, sTable, sBroker, oDatabase)
                Next oOrder
            End If

        End If

        ' Crash: Garbage collection should clean up dependent objects automatically.
        ' Force all "other" references to be cleared out here.
        oAccountData.Dispose()
        oOrderData.Dispose()

    End Sub

    ''' <summary>
    ''' This rewrites the OrderData blob of the open-order row for this brokerage and order number.
    ''' </summary>
    Private Sub UpdateOpenOrder4A(ByVal oOrder As IOrder, ByVal oAccount As IAccount, ByVal sTable As String, _
                                  ByVal sBroker As String, ByVal oDatabase As DAO.Database)

        Dim oRS As DAO.Recordset
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter
        Dim sSQL As String

        ' Locate the entry in the database so we can update it. Because this version is open for
        ' write, we know that no one else may be changing it while we're in this segment.
        sSQL = "Select * From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
               "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "'"

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Just in case...
        If (oRS.EOF = False) Then

            ' Flatten the current order into a stream so we can make a pointer assignment 
            oStream = New IO.MemoryStream
            oWriter = New IO.BinaryWriter(oStream)

            OrderToBinary4A(oOrder, oAccount, oWriter)

            ' Now save the changes. 
            oRS.Edit()
            CDBUtils.AppendBinaryData(oStream, oRS("OrderData"))
            oRS.Update(DAO.RecordsetUpdateEnum.dbUpdateRegular, False)

            oWriter.Close()
        End If

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' This rewrites the OrderData blob of the one historical row matching all of the order's key
    ''' fields.
    ''' </summary>
    Private Sub UpdateHistoricalOrder4A(ByVal oOrder As IOrder, ByVal oAccount As IAccount, ByVal sTable As String, _
                                        ByVal sBroker As String, ByVal oDatabase As DAO.Database)

        Dim oRS As DAO.Recordset
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter
        Dim sSQL As String

        ' Locate the entry in the database so we can update it. Because this version is open for
        ' write, we know that no one else may be changing it while we're in this segment.
        sSQL = "Select [OrderData] From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
               "      [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & "' AND " & _
               "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "' AND " & _
               "      [Symbol] = '" & SQLFixup(oOrder.Symbol) & "' AND " & _
               "      [Country] = '" & SQLFixup(oOrder.Country) & "' AND " & _
               "      [Exchange] = '" & SQLFixup(oOrder.Exchange) & "' AND " & _
               "      [SymbolType] = " & CStr(oOrder.SymbolType) & " AND " & _
               "      [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "# AND " & _
               "      [Event] = " & CStr(oOrder.OrderEvent)

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Just in case...
        If (oRS.EOF = False) Then

            ' Flatten the current order into a stream so we can make a pointer assignment 
            oStream = New IO.MemoryStream
            oWriter = New IO.BinaryWriter(oStream)

            OrderToBinary4A(oOrder, oAccount, oWriter)

            ' Now save the changes. 
            oRS.Edit()
            CDBUtils.AppendBinaryData(oStream, oRS("OrderData"))
            oRS.Update(DAO.RecordsetUpdateEnum.dbUpdateRegular, False)

            oWriter.Close()
        End If

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' This clears colAccounts and fills it with this brokerage's accounts, keyed by account
    ''' number. If either argument is Nothing, it returns without changes.
    ''' </summary>
    Private Sub LoadAccountData4A(ByVal colAccounts As IAccountCollection, ByVal oDatabase As DAO.Database, _
                                  ByVal sBroker As String, ByVal bAssembly As Boolean)

        Dim oAccount As IAccount
        Dim oReader As IO.BinaryReader
        Dim oRS As DAO.Recordset
        Dim sAccountNumber As String
        Dim sSQL As String

        ' The collection is cleared only after both checks pass, so it keeps its contents when
        ' either argument is Nothing.
        If (oDatabase Is Nothing) Then Exit Sub
        If (colAccounts Is Nothing) Then Exit Sub

        ' Reset the account collection.
        colAccounts.ClearAccounts()

        ' Retrieve all the accounts for this Brokerage. Currently, account retreival does not open
        ' for write, as we don't really have a way to update only deltas to accounts yet; accounts
        ' are hard-written after the order streams are read in.
        sSQL = "Select [AccountNumber], [AccountData] From Accounts " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)

        Do While (oRS.EOF = False)

            sAccountNumber = CStr(oRS("AccountNumber").Value)
            oReader = CDBUtils.ReadBinaryData(oRS("AccountData"))
            oAccount = AccountFromBinary4A(sAccountNumber, oReader, bAssembly)
            colAccounts.AddAccount(oAccount.AccountNumber, oAccount)

            oReader.Close()

            oRS.MoveNext
        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' The two leading strings are read only to move past them. All later reads must follow the
    ''' stored field order exactly.
    ''' </summary>
    Private Function OrderFromBinary4A(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                       ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                       ByVal sOrderNumber As String, ByVal sAccountName As String, ByVal oReader As IO.BinaryReader) As IOrder

        Dim sDummy1 As String
        Dim sDummy2 As String
        Dim oOrder As IOrder

        ' Read in the variable part of the record
        sDummy1 = CBinaryUtils.StringFromBinary(oReader)
        sDummy2 = CBinaryUtils.StringFromBinary(oReader)

        oOrder = New OTBrokerageUtility2008.COrder

        ' Fully key the order so we can look it up
        oOrder.AccountName = sAccountName

        ' Symbolic information
        oOrder.Symbol = sSymbol
        oOrder.Country = sCountry
        oOrder.Exchange = sExchange
        oOrder.SymbolType = nSymbolType
        oOrder.Periodicity = nPeriodicity
        oOrder.Compression = nCompression

        oOrder.OrderNumber = sOrderNumber
        oOrder.Token = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Message = CBinaryUtils.StringFromBinary(oReader)
        oOrder.RemoteID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.TraderID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrigTraderID = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Route = CBinaryUtils.StringFromBinary(oReader)

        ' Read in the balance of the order
        oOrder.OrderAction = oReader.ReadInt16
        oOrder.OrderType = oReader.ReadInt16
        oOrder.OrderEvent = oReader.ReadInt16
        oOrder.TimeInForce = oReader.ReadInt16
        oOrder.VolumeType = oReader.ReadInt16
        oOrder.Acknowledged = oReader.ReadBoolean

        ' The last few reads have to happen in a particular order.
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)
        oOrder.PriceFactor = oReader.ReadDouble
        oOrder.Margin = oReader.ReadDouble
        oOrder.LastPrice = oReader.ReadDouble
        oOrder.LimitPrice = oReader.ReadDouble
        oOrder.StopPrice = oReader.ReadDouble
        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityFilled = oReader.ReadSingle

        ' Work-around. Before the 4B update only Nirvana was able to route orders.
        ' Upon update all orders that were from Nirvana shall now point to its default route.
        If (StrComp(oOrder.Route, "Nirvana", CompareMethod.Text) = 0) Then
            oOrder.Route = "Default"
        End If

        Return oOrder

    End Function

    ''' <summary>
    ''' This rebuilds every position of one brokerage from its blob and writes it back to the
    ''' matching row of each account.
    ''' </summary>
    Private Sub UpdatePositions4A(ByVal oDatabase As DAO.Database, ByVal sBroker As String, _
                                  ByVal bHistorical As Boolean)

        Dim colAccounts As IAccountCollection
        Dim colPositions As IPositionCollection
        Dim collHistoricalPositions As IPositionHistoryList
        Dim dEntryCommission As Double
        Dim dExitCommission As Double
        Dim dSlippage As Double
        Dim nCommissionType As enuCalculationMethod
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oAccount As IAccount
        Dim oPosition As IPosition
        Dim oReader As IO.BinaryReader
        Dim oRS As DAO.Recordset
        Dim sCountry As String
        Dim sExchange As String
        Dim sSQL As String
        Dim sSymbol As String
        Dim sTable As String

        If (bHistorical = True) Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        ' Load all the accounts currently present in this database
        colAccounts = New CAccountCollection
        colPositions = New CPositionCollection
        collHistoricalPositions = New CPositionHistoryList
        Call LoadAccountData4A(colAccounts, oDatabase, sBroker, False) 'Whether it's Game or Lab, its position should hold the same dialects.

        ' No point if there aren't any accounts
        If (colAccounts.NumAccounts <= 0) Then
            Exit Sub
        End If

        ' Retrieve all the positions for this Brokerage. We don't need to retrieve
        ' the account number here; there will only be one account with multiple
        ' positions nested beneath, and we're just going to have to re-walk the tree
        ' in any case from the account node on down.
        sSQL = "Select * From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)


        ' Now rebuild any position data that was stored in binary format. In these beta-grade builds,
        ' we used data dumps to take a snapshot of a position (and a journaling kernel to keep the 
        ' data updated). In this pass on positions no journaling exists yet.
        Do While (oRS.EOF = False)

            ' Retrieve the position fields needed for the creation routine
            sSymbol = CStr(oRS("Symbol").Value)
            sCountry = CStr(oRS("Country").Value)
            sExchange = CStr(oRS("Exchange").Value)
            nSymbolType = CType(oRS("SymbolType").Value, enuSymbolType)
            nPeriodicity = CType(oRS("Periodicity").Value, enuPeriodicity)
            nCompression = oRS("Compression").Value
            oReader = CDBUtils.ReadBinaryData(oRS("PositionData"))

            ' Create a position using the bits we just read. Keep in mind that this 
            ' position collection does NOT allow duplicates; when we upgrade to handle
            ' Average-Down, this construct is going to have to change.
            If (bHistorical = True) Then
                Call collHistoricalPositions.AddPosition(PositionFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, _
                                                                              nPeriodicity, nCompression, oReader))
            Else
                Call colPositions.AddPosition(PositionFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, _
                                                                   nPeriodicity, nCompression, oReader))
            End If

            oReader.Close()
            oRS.MoveNext()
        Loop

        oRS.Close()
        oRS = Nothing

        If (bHistorical = True) Then
            ' If we've got accounts with positions, let's process them.
            For Each oPosition In collHistoricalPositions.Positions
                ' Every position is tried against every account. The lookup also filters on
                ' AccountNumber, so only the account that owns the row finds it; for the others
                ' the recordset is empty and nothing is written.
                For Each oAccount In colAccounts.Accounts

                    ' Now save those changes. It's harmless to write a whole list of commissions
                    ' into every position at every account; they'll be filtered during retrieval.
                    Call UpdateHistoricalPosition4A(oPosition, oAccount, sTable, sBroker, oDatabase, nCommissionType, dEntryCommission, _
                                                  dExitCommission, dSlippage)
                Next oAccount
            Next oPosition
        Else
            ' If we've got accounts with positions, let's process them.
            For Each oPosition In colPositions.Positions
                For Each oAccount In colAccounts.Accounts

                    ' Now save those changes. It's harmless to write a whole list of commissions
                    ' into every position at every account; they'll be filtered during retrieval.
                    Call UpdateOpenPosition4A(oPosition, oAccount, sTable, sBroker, oDatabase, nCommissionType, dEntryCommission, _
                                              dExitCommission, dSlippage)
                Next oAccount
            Next oPosition
        End If

    End Sub

    ''' <summary>
    ''' This rewrites the PositionData blob, periodicity and compression of the open-position row
    ''' for this account and symbol.
    ''' </summary>
    Private Sub UpdateOpenPosition4A(ByVal oPosition As IPosition, ByVal oAccount As IAccount, ByVal sTable As String, _
                                     ByVal sBroker As String, ByVal oDatabase As DAO.Database, _
                                     ByVal nCommissionType As enuCalculationMethod, ByVal dEntryCommission As Double, _
                                     ByVal dExitCommission As Double, ByVal dSlippage As Double)

        Dim oRS As DAO.Recordset
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter
        Dim sSQL As String

        ' Locate the entry in the database so we can update it. Because this version is open for
        ' write, we know that no one else may be changing it while we're in this segment.
        sSQL = "Select [Periodicity], [Compression], [PositionData] From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
               "      [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & "' AND " & _
               "      [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND " & _
               "      [Country] = '" & SQLFixup(oPosition.Country) & "' AND " & _
               "      [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND " & _
               "      [SymbolType] = " & CStr(oPosition.SymbolType)

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Just in case...
        If (oRS.EOF = False) Then

            ' Flatten the current position into a stream so we can make a pointer assignment 
            oStream = New IO.MemoryStream
            oWriter = New IO.BinaryWriter(oStream)

            PositionToBinary4A(oPosition, oAccount, oWriter)

            ' Now save the changes. 
            oRS.Edit()
            ' Periodicity and Compression are written back from the position along with the
            ' rebuilt blob.
            oRS("Periodicity").Value = oPosition.Periodicity
            oRS("Compression").Value = oPosition.Compression
            CDBUtils.AppendBinaryData(oStream, oRS("PositionData"))
            oRS.Update(DAO.RecordsetUpdateEnum.dbUpdateRegular, False)

            oWriter.Close()
        End If

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' This rewrites the PositionData blob of the historical row for this account, symbol and entry
    ''' date.
    ''' </summary>
    Private Sub UpdateHistoricalPosition4A(ByVal oPosition As IPosition, ByVal oAccount As IAccount, ByVal sTable As String, _
                                           ByVal sBroker As String, ByVal oDatabase As DAO.Database, _
                                           ByVal nCommissionType As enuCalculationMethod, ByVal dEntryCommission As Double, _
                                           ByVal dExitCommission As Double, ByVal dSlippage As Double)

        Dim oRS As DAO.Recordset
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter
        Dim sSQL As String

        ' Locate the entry in the database so we can update it. Because this version is open for
        ' write, we know that no one else may be changing it while we're in this segment.
        sSQL = "Select [PositionData] From [" & sTable & "] " & _
               "Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
               "      [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & "' AND " & _
               "      [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND " & _
               "      [Country] = '" & SQLFixup(oPosition.Country) & "' AND " & _
               "      [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND " & _
               "      [SymbolType] = " & CStr(oPosition.SymbolType) & " AND " & _
               "      [EntryDate] = #" & DateFormatToUS(oPosition.EntryDate) & "#"

        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Just in case...
        If (oRS.EOF = False) Then

            ' Flatten the current position into a stream so we can make a pointer assignment 
            oStream = New IO.MemoryStream
            oWriter = New IO.BinaryWriter(oStream)

            PositionToBinary4A(oPosition, oAccount, oWriter)

            ' Now save the changes. 
            oRS.Edit()
            CDBUtils.AppendBinaryData(oStream, oRS("PositionData"))
            oRS.Update(DAO.RecordsetUpdateEnum.dbUpdateRegular, False)

            oWriter.Close()
        End If

        oRS.Close()
        oRS = Nothing

    End Sub

#End Region

End Module
