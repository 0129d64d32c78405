Imports Xunit
Imports AlbeTix
Imports OTBrokerageUtility2008

''' <summary>
''' The order, position and account blobs that the brokerage tables store: what the writers put
''' down the readers must give back.
''' </summary>
Public Class BrokerageBlobTests

    <Fact>
    Public Sub OrderBlobRoundTrip()
        Dim oOrder As IOrder = New COrder()
        oOrder.AccountName = "Acct1" : oOrder.Symbol = "IBM" : oOrder.Country = "US" : oOrder.Exchange = "NYSE"
        ' The order number has the counter-date-route shape that CreateOrderNumber produces, with
        ' 7/3/2026 written as 732026.
        oOrder.OrderNumber = "7-732026-R" : oOrder.Route = "R" : oOrder.Message = ""
        oOrder.OrderAction = IOrder.enuOrderAction.enuSell
        oOrder.OrderType = IOrder.enuOrderType.enuLimit
        oOrder.TimeLimit = 90
        oOrder.OrderDate = #7/3/2026 10:15:00 AM#
        ' The quantity is a Single with a fraction, so the blob must keep 300.5 rather than a
        ' whole number.
        oOrder.LimitPrice = 101.25 : oOrder.Quantity = 300.5F : oOrder.Submitted = True

        Dim abData() As Byte = Nothing
        ' OrderToBinary fills abData through its argument; a result above zero is taken as
        ' success.
        Assert.True(CBinaryUtils.OrderToBinary(oOrder, abData) > 0)
        Dim oBack As IOrder = CBinaryUtils.OrderFromBinary(abData)

        Assert.Equal("IBM", oBack.Symbol)
        Assert.Equal("7-732026-R", oBack.OrderNumber)
        Assert.Equal(IOrder.enuOrderAction.enuSell, oBack.OrderAction)
        Assert.Equal(IOrder.enuOrderType.enuLimit, oBack.OrderType)
        Assert.Equal(90, oBack.TimeLimit)
        ' The time of day survives, not only the date.
        Assert.Equal(#7/3/2026 10:15:00 AM#, oBack.OrderDate)
        Assert.Equal(101.25, oBack.LimitPrice)
        Assert.Equal(300.5F, oBack.Quantity)
        Assert.True(oBack.Submitted)
    End Sub

    <Fact>
    Public Sub PositionBlobRoundTripKeepsTransactions()
        Dim oPosition As IPosition = New CPosition()
        oPosition.AccountName = "Acct1" : oPosition.Symbol = "MSFT" : oPosition.Country = "US" : oPosition.Exchange = "NASDAQ"
        ' The closeable 100 equals the 60 + 40 bought in the two transactions below.
        oPosition.CloseableQuantity = 100 : oPosition.EntryPrice = 20.5 : oPosition.Memo = "note"
        ' Transactions are added in date order, so index 1 is the second one, on 1/6/2026.
        oPosition.AddTransaction(#1/5/2026#, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuLimit, 60, 20, 1, 1201)
        oPosition.AddTransaction(#1/6/2026#, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuLimit, 40, 21.25, 1, 851)

        Dim abData() As Byte = Nothing
        CBinaryUtils.PositionToBinary(oPosition, abData)
        Dim oBack As IPosition = CBinaryUtils.PositionFromBinary(abData)

        Assert.Equal("MSFT", oBack.Symbol)
        Assert.Equal("note", oBack.Memo)
        ' The aggregate of 100 read back agrees with the 60 + 40 over the two transactions.
        Assert.Equal(100.0F, oBack.AggregateQuantity)
        Assert.Equal(2, oBack.NumTransactions)
        Assert.Equal(#1/6/2026#, oBack.Transaction(1).dTransDate)
        Assert.Equal(21.25, oBack.Transaction(1).dPrice)
    End Sub

    <Fact>
    Public Sub AccountBlobRoundTripKeepsCommissionsAndStatement()
        Dim oAccount As IAccount = New CAccount()
        ' TypeAccountCommission is a structure, so the fields not set here stay at zero or False.
        Dim tComm As IAccount.TypeAccountCommission
        oAccount.AccountName = "Acct1" : oAccount.AccountNumber = "N1" : oAccount.OpeningBalance = 10000
        tComm.dCommissionStocks = 9.95 : tComm.bMaxCommissionEnabled = True : tComm.nIncrementalCommissionLimit = 500
        oAccount.SetCommissions(tComm)
        ' One deposit of 2500 with a memo, so the blob must carry the account's statement as well
        ' as its settings.
        oAccount.AddTransaction(#2/1/2026#, IAccount.enuTransactionType.enuDeposit, 2500, "top up")

        Dim abData() As Byte = Nothing
        CBinaryUtils.AccountToBinary(oAccount, abData)
        Dim oBack As IAccount = CBinaryUtils.AccountFromBinary(abData)

        Assert.Equal("N1", oBack.AccountNumber)
        Assert.Equal(10000.0, oBack.OpeningBalance)
        Assert.Equal(9.95, oBack.Commissions.dCommissionStocks)
        Assert.True(oBack.Commissions.bMaxCommissionEnabled)
        Assert.Equal(500, oBack.Commissions.nIncrementalCommissionLimit)
        Assert.Equal(1, oBack.NumTransactions)
        ' Transactions are indexed from zero, so the single deposit is Transaction(0).
        Assert.Equal("top up", oBack.Transaction(0).sMemo)
    End Sub

    <Fact>
    Public Sub PositionBlobWithAMemoOverTheCharacterLimitKeepsTheFieldsAfterIt()
        Dim oPosition As IPosition = New CPosition()
        oPosition.AccountName = "Acct1" : oPosition.Symbol = "MSFT" : oPosition.Country = "US" : oPosition.Exchange = "NASDAQ"
        ' The 300-character memo is longer than the 255 the blob keeps, so the writer must cut it
        ' and still write every later field in place.
        oPosition.Memo = New String("m"c, 300)
        oPosition.AddTransaction(#1/5/2026#, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuLimit, 60, 20, 1, 1201)

        Dim abData() As Byte = Nothing
        CBinaryUtils.PositionToBinary(oPosition, abData)
        Dim oBack As IPosition = CBinaryUtils.PositionFromBinary(abData)

        ' Only the first 255 characters come back.
        Assert.Equal(New String("m"c, 255), oBack.Memo)
        Assert.Equal(1, oBack.NumTransactions)
        ' The transaction price after the memo reads back as 20, so the cut memo did not shift the
        ' fields that follow.
        Assert.Equal(20.0, oBack.Transaction(0).dPrice)
    End Sub

    <Fact>
    Public Sub CopiedOrderKeepsCommissionAndStopLossType()
        Dim oOrder As IOrder = New COrder()
        oOrder.AccountName = "Acct1" : oOrder.Symbol = "IBM" : oOrder.OrderNumber = "1-732026-R"
        ' Both values are set on the source so that both copy paths below must carry them.
        oOrder.Commission = 9.95 : oOrder.StopLossType = True

        Dim oCopy As IOrder = New COrder()
        oCopy.CopyProperties(oOrder)
        Assert.Equal(9.95, oCopy.Commission)
        Assert.True(oCopy.StopLossType)
        ' Clone is checked on the original order, separately from CopyProperties.
        Assert.True(oOrder.Clone().StopLossType)
    End Sub

    ''' <summary>
    ''' Under a day-first culture a historical row is stored under its entry date and found again
    ''' by it.
    ''' </summary>
    <Fact>
    Public Sub HistoricalPositionIsUpdatedUnderADayFirstCulture()
        ' A GUID in the name gives each run its own database file.
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "brk" & Guid.NewGuid().ToString("N") & ".otd")
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(sFile, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        Dim sKeys As String = "[Brokerage] TEXT(255) NOT NULL, [AccountName] TEXT(255) NOT NULL, [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50) NOT NULL, [Exchange] TEXT(50) NOT NULL, [SymbolType] Int NOT NULL, [Periodicity] Int NOT NULL, [Compression] Int NOT NULL, "
        ' The thread's culture is saved so the Finally block can put it back.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            oDB.Execute("CREATE TABLE [OpenPositions] (" & sKeys & "[PositionData] LONGBINARY)")
            oDB.Execute("CREATE TABLE [HistoricalPositions] (" & sKeys & "[EntryDate] Date, [PositionData] LONGBINARY)")
            ' Only this thread becomes day-first, and the data class is made and used entirely
            ' under it.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            Dim oData As New CPositionData("Paper", oDB)
            Dim oPosition As IPosition = New CPosition()
            oPosition.AccountName = "Acct1" : oPosition.Symbol = "MSFT" : oPosition.Country = "US" : oPosition.Exchange = "NASDAQ"
            ' VB date literals are month-first, so this is 5 March; en-GB prints it as 05/03/2026,
            ' which read month-first would be 3 May.
            oPosition.EntryDate = #3/5/2026 10:00:00 AM#
            oPosition.Memo = "first"
            oData.Insert(oPosition, True)
            oPosition.Memo = "second"
            ' Update has to find the historical row by the entry date that Insert stored.
            oData.Update(oPosition, True)

            Dim colBack As IPositionHistoryList = New CPositionHistoryList()
            oData.LoadHistPositions(colBack)
            ' A single row with the second memo shows the update replaced the inserted row,
            ' instead of missing it or adding another.
            Assert.Equal(1, colBack.NumPositions)
            Assert.Equal("second", colBack.Positions(0).Memo)
        Finally
            ' The culture is restored even when an assertion fails, so later tests on this thread
            ' do not run day-first.
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            oDB.Close()
            IO.File.Delete(sFile)
        End Try
    End Sub

End Class
