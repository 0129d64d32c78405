' Builds report data sets for a broker client's accounts, positions, orders and transactions, and
' flattens an account's position and cash history into one date-sorted order array for simulation.
' Each Generate method creates its own CBrokerage object and asks it for a table schema. It then
' fills one row per qualifying account, position, order or transaction from the client's
' collections, passes the data set on only when at least one row was added, and returns that fact.
' GetSimulationOrders calls AddTransactions three times, sharing a growing array, a count and a
' date range across the calls. The only state kept between calls is the client reference, held
' from construction until Dispose.
Option Strict Off
Option Explicit On

Imports OTBrokerageUtility2008.COrderUtils
Imports OTBrokerageUtility2008.CAccountUtils
Imports AlbeTix.modLocalize
''' <summary>
''' Every method reads the client's live collections at call time, so each report reflects the
''' client's contents at the moment it is requested.
''' </summary>
Friend Class CReporting
	Implements IDisposable
	
    ''' <summary>
    ''' Set by the constructor and cleared by Dispose; every report method dereferences it, so
    ''' calling one after Dispose fails.
    ''' </summary>
    Private moClient As AlbeTix.IBrokerClient
	
	Friend Sub New(ByVal oClient As AlbeTix.IBrokerClient)
		
		moClient = oClient
		
	End Sub
	
	''' <summary>
	''' Only the client reference is released, because each CBrokerage object is created and
	''' disposed inside a single report method.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		
		moClient = Nothing
		System.GC.SuppressFinalize(Me)
		
	End Sub
	
	
	''' <summary>
	''' Returns the number of orders written to aoOrders, sorted by date ascending, or 0 when no
	''' source reports data. Because nOrderCount starts at 0, entries are written from index 0 and
	''' the array ends sized to exactly the count.
	''' </summary>
	Friend Function GetSimulationOrders(ByVal sAccountName As String, ByRef aoOrders() As AlbeTix.CEquityOrder) As Integer
		
		Dim nOrderCount As Integer
		Dim i As Integer
		Dim dMaxDate As Date
		Dim dMinDate As Date
        Dim j As Integer
        Dim oTempOrder As AlbeTix.CEquityOrder

        ' The range starts inverted, with min at today and max at 1970, so the first date
        ' AddTransactions sees moves each bound.
        dMinDate = Today
		dMaxDate = #1/1/1970#
		
		' VB's Or does not short-circuit, so all three sources are always appended, in order: open
		' positions, closed positions, then cash transactions. The If only decides whether any of
		' them reported data, and using OrElse instead would stop after the first source that
		' returns True.
		If AddTransactions(sAccountName, False, False, nOrderCount, aoOrders, dMinDate, dMaxDate) Or AddTransactions(sAccountName, True, False, nOrderCount, aoOrders, dMinDate, dMaxDate) Or AddTransactions(sAccountName, True, True, nOrderCount, aoOrders, dMinDate, dMaxDate) Then
			
			' Exchange sort: for each slot i, any later slot j with an earlier date is swapped in,
			' so slot i ends holding the earliest remaining date. With dates 3,1,2, i=0 gives
			' 1,3,2 and i=1 gives 1,2,3. It is O(n²) and not stable, so orders sharing a date may
			' not keep their source order.
			For i = 0 To nOrderCount - 1
				For j = 0 To nOrderCount - 1
					If j > i Then
						If aoOrders(i).dDate > aoOrders(j).dDate Then
							oTempOrder = aoOrders(j)
							aoOrders(j) = aoOrders(i)
							aoOrders(i) = oTempOrder
						End If
					End If
				Next 
			Next 
			
			GetSimulationOrders = nOrderCount
			
		End If
		
	End Function
	
	
	''' <summary>
	''' Adds one row per account in the client with no filtering, so a summary is produced whenever
	''' the client has at least one account.
	''' </summary>
	Friend Function GenerateAccountReport(ByVal bPrint As Boolean) As Boolean
		
        Dim moReporting As OTReportingEngine2008.CBrokerage
		
		Dim oDS As System.Data.DataSet
		Dim oTable As System.Data.DataTable
		Dim oRow As System.Data.DataRow
		
		Dim oAccount As AlbeTix.IAccount
		
        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)
		
		oDS = New System.Data.DataSet
		moReporting.GetAccountDataSchema(oDS)
		oTable = oDS.Tables("Accounts")
		
		For Each oAccount In moClient.AccountCollection.Accounts
			
			oRow = oTable.NewRow
			
			oRow.Item("AccountName") = oAccount.AccountName
            oRow.Item("AccountNumber") = oAccount.AccountNumber
            ' Margin is scaled by 100 for the report, so a value of 0.5 appears as 50.
            oRow.Item("Margin") = oAccount.Margin * 100.0#
            oRow.Item("Cash") = oAccount.CurrentCash
			oRow.Item("Equity") = oAccount.CurrentEquity
			oRow.Item("BuyingPower") = oAccount.CurrentBP
			oRow.Item("RealizedPL") = oAccount.RealizedPL
			
			oTable.Rows.Add(oRow)
			
		Next 
		
		' The return value also gates the output, so False means nothing was generated or printed.
		GenerateAccountReport = oTable.Rows.Count > 0
		
		If GenerateAccountReport Then moReporting.GenerateAccountSummary(oDS, bPrint)
		
		' Disposed whether or not a summary was made, because each report method owns its own
		' CBrokerage instance.
		moReporting.Dispose()
		
	End Function
	
	
	
	''' <summary>
	''' Reports the account's open positions, skipping any whose entry price is zero or less.
	''' </summary>
	Friend Function GenerateOpenPositionsReport(ByVal sAccountName As String, ByVal bPrint As Boolean) As Boolean
		
		Dim ooOpenPositions() As AlbeTix.IPosition
        Dim moReporting As OTReportingEngine2008.CBrokerage
		
		Dim oDS As System.Data.DataSet
		Dim oTable As System.Data.DataTable
		Dim oRow As System.Data.DataRow
		
		Dim oPosition As AlbeTix.IPosition
		
        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)
		
		oDS = New System.Data.DataSet
		moReporting.GetPositionDataSchema(oDS)
		oTable = oDS.Tables("Positions")
		
		ooOpenPositions = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)
		
		For Each oPosition In ooOpenPositions
			
            If oPosition.EntryPrice > 0 Then

                oRow = oTable.NewRow

                oRow.Item("AccountName") = oPosition.AccountName
                oRow.Item("AccountNumber") = oPosition.AccountName
                oRow.Item("Symbol") = oPosition.Symbol
                oRow.Item("Country") = oPosition.Country
                oRow.Item("Exchange") = oPosition.Exchange
                oRow.Item("SymbolType") = oPosition.SymbolType
                oRow.Item("EntryDate") = oPosition.EntryDate
                oRow.Item("ExitDate") = oPosition.ExitDate
                oRow.Item("EntryPrice") = oPosition.EntryPrice
                ' The ExitPrice column takes the current last price here, whereas the
                ' closed-position report uses the position's ExitPrice.
                oRow.Item("ExitPrice") = oPosition.LastPrice
                oRow.Item("Quantity") = oPosition.CloseableQuantity
                ' PL adds the commission back onto CurrentPL. With CurrentPL 90 and commission 10,
                ' the row shows PL 100 and Net PL 90.
                oRow.Item("PL") = oPosition.CurrentPL + oPosition.CurrentCommission
                oRow.Item("Commission") = oPosition.CurrentCommission
                oRow.Item("Net PL") = oPosition.CurrentPL
                ' The sign of the closeable quantity picks the side, and a quantity of 0 falls to
                ' Sell.
                oRow.Item("Buy/Sell") = CStr(IIf(oPosition.CloseableQuantity > 0, "Buy", "Sell"))
                oRow.Item("Memo") = oPosition.Memo

                oTable.Rows.Add(oRow)


            End If
			
		Next 
		
		GenerateOpenPositionsReport = oTable.Rows.Count > 0
		
		If GenerateOpenPositionsReport Then moReporting.GenerateOpenPositionSummary(oDS, sAccountName, bPrint)
		
		moReporting.Dispose()
		
	End Function
	
	
	
	''' <summary>
	''' Uses the same row layout as the open-position report, drawn from the historical collection
	''' and limited to positions whose entry date lies in the inclusive range. The exit date is not
	''' tested, so a position entered in range and exited after dEndDate is still listed.
	''' </summary>
	Friend Function GenerateClosedPositionsReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean) As Boolean
		
		Dim ooClosedPositions() As AlbeTix.IPosition
        Dim moReporting As OTReportingEngine2008.CBrokerage
		
		Dim oDS As System.Data.DataSet
		Dim oTable As System.Data.DataTable
		Dim oRow As System.Data.DataRow
		
		Dim oPosition As AlbeTix.IPosition
		
        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)
		
		oDS = New System.Data.DataSet
		moReporting.GetPositionDataSchema(oDS)
		oTable = oDS.Tables("Positions")
		
		ooClosedPositions = moClient.HistPositionCollection.PositionsByAccount(sAccountName)
		
		For Each oPosition In ooClosedPositions
			
			' Both bounds compare full Date values, so a dEndDate at midnight excludes entries
			' made later that same day.
			If oPosition.EntryDate >= dBeginDate And oPosition.EntryDate <= dEndDate Then
				
				oRow = oTable.NewRow
				
				oRow.Item("AccountName") = oPosition.AccountName
                oRow.Item("AccountNumber") = oPosition.AccountName
                oRow.Item("Symbol") = oPosition.Symbol
				oRow.Item("Country") = oPosition.Country
				oRow.Item("Exchange") = oPosition.Exchange
				oRow.Item("SymbolType") = oPosition.SymbolType
				oRow.Item("EntryDate") = oPosition.EntryDate
				oRow.Item("ExitDate") = oPosition.ExitDate
				oRow.Item("EntryPrice") = oPosition.EntryPrice
				oRow.Item("ExitPrice") = oPosition.ExitPrice
				oRow.Item("Quantity") = oPosition.CloseableQuantity
                ' RealizedPL takes the place of CurrentPL here: PL again adds the commission back,
                ' and Net PL is the realized figure itself.
                oRow.Item("PL") = oPosition.RealizedPL + oPosition.CurrentCommission
                oRow.Item("Commission") = oPosition.CurrentCommission
                oRow.Item("Net PL") = oPosition.RealizedPL
                oRow.Item("Buy/Sell") = CStr(IIf(oPosition.CloseableQuantity > 0, "Buy", "Sell"))
                oRow.Item("Memo") = oPosition.Memo
				
				oTable.Rows.Add(oRow)
				
			End If
			
		Next 
		
		GenerateClosedPositionsReport = oTable.Rows.Count > 0
		
		If GenerateClosedPositionsReport Then moReporting.GenerateClosedPositionSummary(oDS, sAccountName, dBeginDate, dEndDate, bPrint)
		
		moReporting.Dispose()
		
	End Function
	
	
	''' <summary>
	''' Lists every open order for the account with no filtering, turning the action, type and event
	''' enum values into text through the imported helper functions.
	''' </summary>
	Friend Function GenerateOpenOrdersReport(ByVal sAccountName As String, ByVal bPrint As Boolean) As Boolean
		
		Dim ooOpenOrders() As AlbeTix.IOrder
        Dim moReporting As OTReportingEngine2008.CBrokerage
		
		Dim oDS As System.Data.DataSet
		Dim oTable As System.Data.DataTable
		Dim oRow As System.Data.DataRow
		
		Dim oOrder As AlbeTix.IOrder
		
        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)
		
		oDS = New System.Data.DataSet
		moReporting.GetOrderDataSchema(oDS)
		oTable = oDS.Tables("Orders")
		
		ooOpenOrders = moClient.OpenOrderCollection.OrdersByAccount(sAccountName)
		
		For Each oOrder In ooOpenOrders
			
			oRow = oTable.NewRow
			
			oRow.Item("AccountName") = oOrder.AccountName
            oRow.Item("AccountNumber") = oOrder.AccountName
            oRow.Item("OrderNumber") = oOrder.OrderNumber
            oRow.Item("Symbol") = oOrder.Symbol
			oRow.Item("Country") = oOrder.Country
			oRow.Item("Exchange") = oOrder.Exchange
			oRow.Item("SymbolType") = oOrder.SymbolType
			oRow.Item("Date") = oOrder.OrderDate
			oRow.Item("OrderAction") = OrderActionToString(oOrder.OrderAction)
			oRow.Item("OrderType") = OrderTypeToString(oOrder.OrderType)
			oRow.Item("Quantity") = oOrder.Quantity
			oRow.Item("Price") = oOrder.ExecutionPrice
			oRow.Item("StopPrice") = oOrder.StopPrice
			oRow.Item("OrderEvent") = OrderEventToString(oOrder.OrderEvent)
			
			oTable.Rows.Add(oRow)
			
		Next 
		
		GenerateOpenOrdersReport = oTable.Rows.Count > 0
		
		If GenerateOpenOrdersReport Then moReporting.GenerateOpenOrdersSummary(oDS, sAccountName, bPrint)
		
		moReporting.Dispose()
		
	End Function
	
	
	''' <summary>
	''' Reports only one holding-period side per call, chosen by bShortTerm, so short-term and
	''' long-term tables need two calls over the same entry-date range.
	''' </summary>
	Friend Function GenerateScheduleDReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean
		
		Dim ooClosedPositions() As AlbeTix.IPosition
        Dim moReporting As OTReportingEngine2008.CBrokerage
		
		Dim oDS As System.Data.DataSet
		Dim oTable As System.Data.DataTable
		Dim oRow As System.Data.DataRow
		
		Dim oPosition As AlbeTix.IPosition
		Dim sTermType As String
		
        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)

        oDS = New System.Data.DataSet
		moReporting.GetPositionDataSchema(oDS)
		oTable = oDS.Tables("Positions")
		
		ooClosedPositions = moClient.HistPositionCollection.PositionsByAccount(sAccountName)
		
		For Each oPosition In ooClosedPositions
			
			If oPosition.EntryDate >= dBeginDate And oPosition.EntryDate <= dEndDate Then
				
				' The holding period is the DateDiff day count from entry to exit: 365 days or
				' fewer is short term, more is long term. Entry on 1 March and exit on the next 1
				' March across a non-leap span is 365 days, so short term; one day later would be
				' long term.
				If (bShortTerm And (DateDiff(DateInterval.Day, oPosition.EntryDate, oPosition.ExitDate) <= 365)) Or ((Not bShortTerm) And (DateDiff(DateInterval.Day, oPosition.EntryDate, oPosition.ExitDate) > 365)) Then
					
					oRow = oTable.NewRow
					
					oRow.Item("AccountNumber") = oPosition.AccountName
					oRow.Item("AccountName") = oPosition.AccountName
					oRow.Item("Symbol") = oPosition.Symbol
					oRow.Item("Country") = oPosition.Country
					oRow.Item("Exchange") = oPosition.Exchange
					oRow.Item("SymbolType") = oPosition.SymbolType
					oRow.Item("EntryDate") = oPosition.EntryDate
					oRow.Item("ExitDate") = oPosition.ExitDate
					oRow.Item("EntryPrice") = oPosition.EntryPrice
					oRow.Item("ExitPrice") = oPosition.ExitPrice
					oRow.Item("Net PL") = oPosition.RealizedPL
					
					oTable.Rows.Add(oRow)
					
				End If
				
			End If
			
		Next 
		
		' The term label handed to GenerateScheduleD is fixed English text, chosen by bShortTerm.
		sTermType = CStr(IIf(bShortTerm, "Short Term Positions", "Long Term Positions"))
		
		GenerateScheduleDReport = oTable.Rows.Count > 0
		
		If GenerateScheduleDReport Then moReporting.GenerateScheduleD(oDS, sAccountName, dBeginDate, dEndDate, sTermType, bPrint)
		
		moReporting.Dispose()
		
	End Function
	
	
	
	''' <summary>
	''' Appends one CEquityOrder per source record to aoOrders at index nCount, growing the array by
	''' one each time, advancing nCount and widening dMinDate and dMaxDate. bCash selects the
	''' account's cash transactions and takes precedence over bHistorical; otherwise bHistorical
	''' picks closed rather than open positions. Returns True only when the chosen source had data;
	''' otherwise it returns False and leaves every ByRef argument unchanged.
	''' </summary>
	Private Function AddTransactions(ByVal sAccountName As String, ByVal bHistorical As Boolean, ByVal bCash As Boolean, ByRef nCount As Integer, ByRef aoOrders() As AlbeTix.CEquityOrder, ByRef dMinDate As Date, ByRef dMaxDate As Date) As Boolean
		
		Dim oAccount As AlbeTix.IAccount
		Dim ooPositions() As AlbeTix.IPosition
		Dim tTransactions() As AlbeTix.IAccount.TypeAccountTransaction
		
		Dim oPosition As AlbeTix.IPosition
		Dim tTransaction As AlbeTix.IAccount.TypeAccountTransaction
		Dim tPositionTransaction As AlbeTix.IPosition.TypePositionTransaction
		Dim i As Integer
		Dim j As Integer
		Dim fTotalQuanity As Single
		
		tTransactions = Nothing
		ooPositions = Nothing
		
		If bCash Then
			
			oAccount = moClient.AccountCollection.Account(sAccountName)
			tTransactions = oAccount.Transactions
			
		ElseIf bHistorical Then 
			
			ooPositions = moClient.HistPositionCollection.PositionsByAccount(sAccountName)
			
		Else
			
			ooPositions = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)
			
		End If
		
		
		If bCash Then
			
			' A cash list needs at least two entries because the first transaction (i = 0) is
			' never converted; with a single entry nothing is added and False is returned.
			If tTransactions.Length > 1 Then
				
				i = 0
				
				For	Each tTransaction In tTransactions
					
					If (i > 0) Then
						
                        ' ReDim Preserve keeps earlier entries, including those added by previous
                        ' calls, and copies the array once per added order.
                        ReDim Preserve aoOrders(nCount)
                        aoOrders(nCount) = New AlbeTix.CEquityOrder
                        aoOrders(nCount).sSymbol = ""
                        aoOrders(nCount).sCountry = ""
                        aoOrders(nCount).sExchange = ""
                        aoOrders(nCount).nSymbolType = -1
                        aoOrders(nCount).dPriceFactor = 0.0#
                        aoOrders(nCount).dMargin = 1.0#
                        aoOrders(nCount).bLong = True
                        ' Only i > 0 reaches this point, so this is False for every cash entry.
                        aoOrders(nCount).bNewPosition = (i = 0)
                        aoOrders(nCount).bCash = True
                        aoOrders(nCount).fCurrentPrice = 0.0#
                        aoOrders(nCount).fCommissions = 0.0#
                        aoOrders(nCount).dDate = tTransaction.dTransDate

                        ' Credits become a positive investment, while debits and interest paid
                        ' become negative; any other transaction type leaves fInvestment unset
                        ' here.
                        Select Case tTransaction.nTransType

                            Case AlbeTix.IAccount.enuTransactionType.Credit

                                aoOrders(nCount).fInvestment = tTransaction.dAmount

                            Case AlbeTix.IAccount.enuTransactionType.Debit, AlbeTix.IAccount.enuTransactionType.InterestPaid

                                aoOrders(nCount).fInvestment = -tTransaction.dAmount

                        End Select

                        If tTransaction.dTransDate < dMinDate Then dMinDate = tTransaction.dTransDate
                        If tTransaction.dTransDate > dMaxDate Then dMaxDate = tTransaction.dTransDate

                        nCount = nCount + 1
						
					End If

                    i = i + 1
				Next 
				
				AddTransactions = True
			End If
			
		ElseIf ooPositions.Length > 0 Then 
			
            For Each oPosition In ooPositions

                ' Each position's entry and exit dates widen the range even when the position has
                ' no transactions.
                If oPosition.EntryDate < dMinDate Then dMinDate = oPosition.EntryDate
                If oPosition.ExitDate > dMaxDate Then dMaxDate = oPosition.ExitDate

                ' i restarts for each position, so it runs alongside j: it marks the first
                ' transaction as opening and indexes the previous transaction for fPreviousPrice.
                i = 0

                For j = 0 To oPosition.NumTransactions - 1

                    tPositionTransaction = oPosition.Transactions(j)

                    ' The first transaction's absolute quantity becomes the base, and every
                    ' quantity in this position is expressed as a fraction of it.
                    If j = 0 Then fTotalQuanity = System.Math.Abs(tPositionTransaction.fQuantity)

                    ReDim Preserve aoOrders(nCount)
                    aoOrders(nCount) = New AlbeTix.CEquityOrder
                    aoOrders(nCount).sSymbol = oPosition.Symbol
                    aoOrders(nCount).sCountry = oPosition.Country
                    aoOrders(nCount).sExchange = oPosition.Exchange
                    aoOrders(nCount).nSymbolType = oPosition.SymbolType
                    aoOrders(nCount).dPriceFactor = oPosition.PriceFactor
                    aoOrders(nCount).dMargin = oPosition.Margin
                    ' Direction comes from each transaction's sign rather than from the position,
                    ' so a reducing sell on a long position is marked bLong False.
                    aoOrders(nCount).bLong = tPositionTransaction.fQuantity > 0
                    aoOrders(nCount).nADV = oPosition.Advisor
                    aoOrders(nCount).bNewPosition = (i = 0)

                    If bHistorical Then
                        ' Only closed positions mark their last transaction as the exit; for open
                        ' positions bExit is left unset.
                        aoOrders(nCount).bExit = i = oPosition.NumTransactions - 1
                    End If

                    ' Example: an opening quantity of -200 gives a base of 200, so that
                    ' transaction becomes -1 and a later +100 becomes 0.5. A zero opening quantity
                    ' makes the base 0, and the Single division then yields an infinite or NaN
                    ' value.
                    aoOrders(nCount).fQuantity = tPositionTransaction.fQuantity / fTotalQuanity

                    If i > 0 Then aoOrders(nCount).fPreviousPrice = oPosition.Transactions(i - 1).dPrice

                    aoOrders(nCount).fCurrentPrice = tPositionTransaction.dPrice
                    aoOrders(nCount).fCommissions = tPositionTransaction.dCommission
                    aoOrders(nCount).dDate = tPositionTransaction.dTransDate
                    aoOrders(nCount).fInvestment = tPositionTransaction.dAmount

                    If tPositionTransaction.dTransDate < dMinDate Then dMinDate = tPositionTransaction.dTransDate
                    If tPositionTransaction.dTransDate > dMaxDate Then dMaxDate = tPositionTransaction.dTransDate

                    nCount = nCount + 1
                    i = i + 1
                Next
            Next

            AddTransactions = True
			
		End If
		
	End Function

    ''' <summary>
    ''' Combines the account's cash transactions with every transaction of its open and closed
    ''' positions whose date lies in the inclusive range. Rows are appended cash first, then open
    ''' positions, then closed positions, and are not sorted here.
    ''' </summary>
    Friend Function GenerateTransactionReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean) As Boolean

        Dim ooOpenPositions() As AlbeTix.IPosition
        Dim ooClosedPositions() As AlbeTix.IPosition
        Dim moReporting As OTReportingEngine2008.CBrokerage

        Dim oDS As System.Data.DataSet
        Dim oTable As System.Data.DataTable
        Dim oAccount As AlbeTix.IAccount

        Dim oPosition As AlbeTix.IPosition
        Dim tTransaction As AlbeTix.IAccount.TypeAccountTransaction
        Dim tPositionTransaction As AlbeTix.IPosition.TypePositionTransaction

        moReporting = New OTReportingEngine2008.CBrokerage(moClient.Name)

        oDS = New System.Data.DataSet
        moReporting.GetTransactionDataSchema(oDS)
        oTable = oDS.Tables("Transactions")

        ' This report also reads the account object, and that account's name is the title handed
        ' to GenerateTransactionSummary.
        oAccount = moClient.AccountCollection.Account(sAccountName)

        For Each tTransaction In oAccount.Transactions

            If tTransaction.dTransDate >= dBeginDate And tTransaction.dTransDate <= dEndDate Then

                ' For cash rows the account number and name come from the account object, because
                ' the transaction itself carries neither.
                AddTransaction(oTable, oAccount.AccountNumber, oAccount.AccountName, tTransaction)

            End If

        Next

        ooOpenPositions = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)

        ooClosedPositions = moClient.HistPositionCollection.PositionsByAccount(sAccountName)

        For Each oPosition In ooOpenPositions

            For Each tPositionTransaction In oPosition.Transactions

                If tPositionTransaction.dTransDate >= dBeginDate And tPositionTransaction.dTransDate <= dEndDate Then

                    AddTransaction(oTable, oPosition, tPositionTransaction)

                End If

            Next

        Next

        For Each oPosition In ooClosedPositions

            For Each tPositionTransaction In oPosition.Transactions

                If tPositionTransaction.dTransDate >= dBeginDate And tPositionTransaction.dTransDate <= dEndDate Then

                    AddTransaction(oTable, oPosition, tPositionTransaction)

                End If

            Next

        Next

        GenerateTransactionReport = oTable.Rows.Count > 0

        If GenerateTransactionReport Then moReporting.GenerateTransactionSummary(oDS, oAccount.AccountName, dBeginDate, dEndDate, bPrint)

        moReporting.Dispose()

    End Function

    ''' <summary>
    ''' Cash rows have no symbol or order, so those columns get a dash and Quantity gets 0; Country,
    ''' Exchange and SymbolType are not set.
    ''' </summary>
    Private Sub AddTransaction(ByVal dtTransactions As System.Data.DataTable, ByVal sAccountNumber As String, ByVal sAccountName As String, ByVal tTransaction As AlbeTix.IAccount.TypeAccountTransaction)

        Dim oRow As System.Data.DataRow

        oRow = dtTransactions.NewRow

        oRow.Item("AccountNumber") = sAccountNumber
        oRow.Item("AccountName") = sAccountName
        oRow.Item("Symbol") = TL("-")
        oRow.Item("OrderAction") = TL("-")
        oRow.Item("OrderType") = TL("-")
        oRow.Item("Quantity") = 0
        oRow.Item("TransactionDate") = tTransaction.dTransDate
        oRow.Item("TransactionType") = TransactionTypeToString(tTransaction.nTransType)
        oRow.Item("TransactionAmount") = tTransaction.dAmount
        oRow.Item("Memo") = tTransaction.sMemo

        dtTransactions.Rows.Add(oRow)

    End Sub

    ''' <summary>
    ''' Position rows share one TransactionType label and take the order action, type and quantity
    ''' from each transaction. Memo comes from the position, so every transaction of one position
    ''' shows the same memo.
    ''' </summary>
    Private Sub AddTransaction(ByVal dtTransactions As System.Data.DataTable, ByVal oPosition As AlbeTix.IPosition, ByVal tTransaction As AlbeTix.IPosition.TypePositionTransaction)

        Dim oRow As System.Data.DataRow

        oRow = dtTransactions.NewRow

        oRow.Item("AccountName") = oPosition.AccountName
        oRow.Item("AccountNumber") = oPosition.AccountName
        oRow.Item("Symbol") = oPosition.Symbol
        oRow.Item("Country") = oPosition.Country
        oRow.Item("Exchange") = oPosition.Exchange
        oRow.Item("SymbolType") = oPosition.SymbolType
        oRow.Item("TransactionDate") = tTransaction.dTransDate
        oRow.Item("TransactionType") = TL("Position Action")
        oRow.Item("OrderAction") = OrderActionToString(tTransaction.nOrderAction)
        oRow.Item("OrderType") = OrderTypeToString(tTransaction.nOrderType)
        oRow.Item("Quantity") = tTransaction.fQuantity
        oRow.Item("TransactionAmount") = tTransaction.dAmount
        oRow.Item("Memo") = oPosition.Memo

        dtTransactions.Rows.Add(oRow)

    End Sub

End Class
