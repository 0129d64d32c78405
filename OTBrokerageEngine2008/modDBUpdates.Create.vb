Option Strict Off
Option Explicit On

Imports dao

' The piece of modDBUpdates that creates Brokerage\Brokerage.otd when it is absent, at the latest schema
' ("2008 PR3M"), so that no upgrade step runs on it; and the steps and converters of older databases: each writer
' writes the layout that the next step's reader (or, at the end, the engine) reads.
Partial Module modDBUpdates

    ''' <summary>
    ''' Written into Version by CreateBrokerageDB. It must be changed together with the schema built
    ''' there, or a new database would carry a version that does not match its tables.
    ''' </summary>
    Friend Const LATEST_DB_VERSION As String = "2008 PR3M"

    ''' <summary>Creates the brokerage database with every table of the latest schema, stamped LATEST_DB_VERSION.</summary>
    Friend Sub CreateBrokerageDB(ByVal sPath As String)
        Dim oDB As dao.Database
        ' The eight key columns shared by the order, confirmation, position, plan and notification
        ' tables. The string ends in ", " so each CREATE appends its own columns after it.
        ' UpdateTo2006PR4B builds the identical string, so tables made on either path match.
        Dim sKeys As String = " [Brokerage] TEXT(255) NOT NULL, [AccountName] TEXT(255) NOT NULL, [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50) NOT NULL, [Exchange] TEXT(50) NOT NULL, [SymbolType] Int NOT NULL, [Periodicity] Int NOT NULL, [Compression] Int NOT NULL, "

        ' Backslashes become the platform separator before the folder is taken from the path.
        ' CreateDirectory also makes missing parent folders and does nothing when the folder
        ' already exists.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)))
        ' DAO's CreateDatabase does not overwrite, so this only works when the file is absent. The
        ' locale argument fixes the collation used for text comparison and sorting.
        oDB = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")

        oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)")
        oDB.Execute("CREATE TABLE [INI] ([Section] TEXT(255), [Item] TEXT(255), [Type] Int, [Description] TEXT(255), [DataBoolean] BIT, [DataDate] Date, [DataLong] Long, [DataString] MEMO, [DataSingle] SINGLE, [DataDouble] DOUBLE, [DataCurrency] CURRENCY, [DataBlob] LONGBINARY)")
        ' Same fields as the settings form's grid. The primary key on Name makes the database
        ' reject duplicate names too. Timeout takes 60 when an insert leaves it out.
        oDB.Execute("CREATE TABLE [Brokers] ([Name] TEXT(255) NOT NULL, [Broker] TEXT(255) NOT NULL, [UserID] TEXT(255) NOT NULL, [Password] TEXT(255) NOT NULL, [Default] BIT NOT NULL, [Host] TEXT(255), [Port] Long, [ClientID] Long, [Timeout] Long DEFAULT 60, [MaxLeverage] SINGLE, [ForexSpotCode] TEXT(255), [ForexContributor] TEXT(255), Primary Key ([Name]))")
        oDB.Execute("CREATE TABLE [Accounts] ([Brokerage] TEXT(255) NOT NULL, [AccountNumber] TEXT(255) NOT NULL, [AccountData] LONGBINARY)")
        ' These three tables share one layout: the keys, then the order number, date and
        ' serialized order.
        For Each sTable As String In New String() {"OpenOrders", "OpenConfirmations", "HistoricalConfirmations"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sKeys & "[OrderNumber] TEXT(50) NOT NULL, [Date] Date, [OrderData] LONGBINARY)")
        Next
        ' Like the order tables above, plus an Event column.
        oDB.Execute("CREATE TABLE [HistoricalOrders] (" & sKeys & "[OrderNumber] TEXT(50) NOT NULL, [Date] Date, [Event] Int, [OrderData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [OpenPositions] (" & sKeys & "[PositionData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [HistoricalPositions] (" & sKeys & "[EntryDate] Date, [PositionData] LONGBINARY)")
        ' The key spans all eight shared columns, so only one plan can exist per brokerage,
        ' account, symbol, country, exchange, symbol type, periodicity and compression.
        oDB.Execute("CREATE TABLE [TradePlans] (" & sKeys & "[Active] BIT NOT NULL, [TradePlanData] LONGBINARY, Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]))")
        oDB.Execute("CREATE TABLE [TemplateData] ([TradePlanData] LONGBINARY)")
        ' One row, seeded with 0 here and in UpdateTo2006PR4B.
        oDB.Execute("CREATE TABLE [LastNums] ([OrderNumber] Long)")
        oDB.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (0)")
        For Each sTable As String In New String() {"OpenNotifications", "HistoricalNotifications"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sKeys & "[Date] Date, [ProfitStopLevel] SINGLE, [LossStopLevel] SINGLE, [Acknowledged] BIT)")
        Next
        ' COUNTER makes FulcrumID an autonumber, and every other column is NOT NULL, so an insert
        ' must supply all of them. The key fields use Broker, not Brokerage, and a different
        ' order, so sKeys is not reused here.
        oDB.Execute("CREATE TABLE [Fulcrums] " & _
            "([FulcrumID] COUNTER, [State] Int NOT NULL, [ArmedCondition] Int NOT NULL, [ATRPeriods] Int NOT NULL, [Broker] TEXT(255) NOT NULL, " & _
            " [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50) NOT NULL, [Exchange] TEXT(50) NOT NULL, [SymbolType] Int NOT NULL, [Periodicity] Int NOT NULL, " & _
            " [Compression] Int NOT NULL, [AccountName] TEXT(255) NOT NULL, [AlwaysActive] BIT NOT NULL, [Date1] Date NOT NULL, [Date2] Date NOT NULL, " & _
            " [DateActivated] Date NOT NULL, [DateExpired] Date NOT NULL, [FulcrumCushionActive] BIT NOT NULL, [FulcrumCushion] SINGLE NOT NULL, " & _
            " [FulcrumCushionUnit] Int NOT NULL, [FulcrumUpperCushionLevel] SINGLE NOT NULL, [FulcrumLowerCushionLevel] SINGLE NOT NULL, " & _
            " [FulcrumLevel] SINGLE NOT NULL, [PeriodsActive] Int NOT NULL, [PeriodsRemaining] Int NOT NULL, [Price1] SINGLE NOT NULL, " & _
            " [Price2] SINGLE NOT NULL, [InitialQuantity] SINGLE NOT NULL, [TradeCondition] Int NOT NULL, [TradePlan] TEXT(255) NOT NULL, " & _
            " [TradeRule] Int NOT NULL, [TradingCushionActive] BIT NOT NULL, [TradingCushion] SINGLE NOT NULL, [TradingCushionUnit] Int NOT NULL, " & _
            " [TradingUpperCushionLevel] SINGLE NOT NULL, [TradingLowerCushionLevel] SINGLE NOT NULL, [ReActivateCount] Int NOT NULL, " & _
            " [ArmedRule] Int NOT NULL, [ArmWithinZone] BIT NOT NULL, Primary Key ([FulcrumID]))")

        ' INSERT rather than SetVersion's UPDATE: an UPDATE on the still-empty Version table would
        ' change no row. The parameter carries the text without quoting it into the SQL.
        Dim qd As dao.QueryDef = oDB.CreateQueryDef("", "PARAMETERS pVersion TEXT; INSERT INTO [Version] ([Number]) VALUES (pVersion)")
        qd.Parameters("pVersion").Value = LATEST_DB_VERSION
        qd.Execute()
        oDB.Close()
    End Sub

#Region " Steps and converters of older databases "
    ''' <summary>
    ''' Each table is created only if absent, and the counter is seeded only when its table is new.
    ''' The version is written last, so if the step fails partway the old version remains and a
    ''' rerun is harmless.
    ''' </summary>
    Private Sub UpdateTo2006PR4B(ByVal oDatabase As dao.Database, ByRef sVersion As String)
                ' The order counter and the confirmations that the paper broker keeps from here on, which no other step makes.
        sVersion = "2006 PR4B"
        Dim sKeys As String = " [Brokerage] TEXT(255) NOT NULL, [AccountName] TEXT(255) NOT NULL, [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50) NOT NULL, [Exchange] TEXT(50) NOT NULL, [SymbolType] Int NOT NULL, [Periodicity] Int NOT NULL, [Compression] Int NOT NULL, "
        If Not TableExists(oDatabase, "LastNums") Then
            oDatabase.Execute("CREATE TABLE [LastNums] ([OrderNumber] Long)")
            oDatabase.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (0)")
        End If
        For Each sTable As String In New String() {"OpenConfirmations", "HistoricalConfirmations"}
            If Not TableExists(oDatabase, sTable) Then oDatabase.Execute("CREATE TABLE [" & sTable & "] (" & sKeys & "[OrderNumber] TEXT(50) NOT NULL, [Date] Date, [OrderData] LONGBINARY)")
        Next
        SetVersion(oDatabase, sVersion)
    End Sub

    ''' <summary>
    ''' Only advances the version string; no table or data changes.
    ''' </summary>
    Private Sub UpdateTo2006PR4C(ByVal oDatabase As dao.Database, ByRef sVersion As String)
                sVersion = "2006 PR4C"
        SetVersion(oDatabase, sVersion)
    End Sub

    ''' <summary>
    ''' Only advances the version string.
    ''' </summary>
    Private Sub UpdateTo2006PR4G(ByVal oDatabase As dao.Database, ByRef sVersion As String)
                sVersion = "2006 PR4G"
        SetVersion(oDatabase, sVersion)
    End Sub

    Private Sub UpdateTo2006PR5A(ByVal oDatabase As dao.Database, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef sVersion As String)
                ' The accounts go from the 2006 PR4A layout to the one every later step reads (CBinaryUtils.AccountToBinary).
        goProcess.ProcessMajor = TL("Updating Accounts Structure.")
        sVersion = "2006 PR5A"
        ' A dynaset recordset is needed for Edit and Update.
        Dim oRS As dao.Recordset = oDatabase.OpenRecordset("Select [AccountNumber], [AccountData] From [Accounts]", dao.RecordsetTypeEnum.dbOpenDynaset)
        Do Until oRS.EOF
            Dim oReader As IO.BinaryReader = OTBrokerageUtility2008.CDBUtils.ReadBinaryData(oRS.Fields("AccountData"))
            ' A row whose data cannot be read (Nothing) is left as it is.
            If oReader IsNot Nothing Then
                Dim oAccount As AlbeTix.IAccount = AccountFromBinary4A(CStr(oRS.Fields("AccountNumber").Value), oReader, False)
                ' The old reader is closed before the new layout is written. Closing the writer
                ' also closes its MemoryStream, so it must wait until the stream has been stored
                ' and Update has run.
                oReader.Close()
                Dim oStream As New IO.MemoryStream
                Dim oWriter As New IO.BinaryWriter(oStream)
                OTBrokerageUtility2008.CBinaryUtils.AccountToBinary(oAccount, oWriter)
                ' Edit, then the field write, then Update: without Edit the recordset rejects the
                ' change.
                oRS.Edit()
                OTBrokerageUtility2008.CDBUtils.AppendBinaryData(oStream, oRS.Fields("AccountData"))
                oRS.Update()
                oWriter.Close()
            End If
            ' MoveNext sits outside the If, so unreadable rows are skipped rather than revisited.
            oRS.MoveNext()
        Loop
        oRS.Close()
        ' The version is written only after every row has been converted.
        SetVersion(oDatabase, sVersion)
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub AccountToBinary4A(ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
                ' The layout AccountFromBinary4A reads without the old leading strings: one stocks commission for buy, sell and default.
        Dim tCommissions As AlbeTix.IAccount.TypeAccountCommission = oAccount.Commissions
        ' The write order must match AccountFromBinary4A field for field. Any change shifts every
        ' later field.
        For Each sText As String In New String() {oAccount.AccountName, oAccount.AccountNumber, oAccount.Bank, oAccount.Branch, oAccount.CustomerInfo}
            OTBrokerageUtility2008.CBinaryUtils.StringToBinary(sText, oWriter)
        Next
        ' CShort narrows enum values to two bytes and throws on values outside the Short range.
        oWriter.Write(CShort(oAccount.AccountType))
        oWriter.Write(CShort(tCommissions.nCommissionTypeStocks))
        oWriter.Write(CBool(oAccount.DefaultAccount))
        For nCommission As Integer = 1 To 3
            oWriter.Write(tCommissions.dCommissionStocks)
        Next
        ' Twelve doubles, 96 bytes, in exactly this order.
        For Each dValue As Double In New Double() {oAccount.Credit, oAccount.CurrentCash, oAccount.CurrentBP, oAccount.CurrentEquity, oAccount.CurrentExcess, oAccount.RealizedPL, _
                                                   oAccount.Margin, oAccount.MorningBP, oAccount.MorningCash, oAccount.MorningEquity, oAccount.MorningExcess, oAccount.MorningOvernightBP}
            oWriter.Write(dValue)
        Next
        ' Single then two Int32 values. The count also bounds the loop, and a count of 0 writes
        ' nothing after it.
        oWriter.Write(CSng(oAccount.QuantityToday))
        oWriter.Write(CInt(oAccount.TradesToday))
        oWriter.Write(CInt(oAccount.NumTransactions))
        For nIndex As Integer = 0 To oAccount.NumTransactions - 1
            Dim tTransaction As AlbeTix.IAccount.TypeAccountTransaction = oAccount.Transaction(nIndex)
            ' Each transaction takes 18 bytes: an OLE Automation date (8), the type (2) and the
            ' amount (8). Two transactions add 36 bytes.
            oWriter.Write(tTransaction.dTransDate.ToOADate)
            oWriter.Write(CShort(tTransaction.nTransType))
            oWriter.Write(tTransaction.dAmount)
        Next
    End Sub

    ''' <summary>
    ''' Same as OrderToBinary5B except that there are no bar dates and no execution price.
    ''' </summary>
    Private Sub OrderToBinary4A(ByVal oOrder As AlbeTix.IOrder, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
                ' The layout OrderFromBinary5B (the next step that reads orders) reads.
        OrderWithAccountToBinary(oOrder, oAccount, oWriter, False)
    End Sub

    ''' <summary>
    ''' Same as PositionToBinary5B except that there are no bar entry and exit dates.
    ''' </summary>
    Private Sub PositionToBinary4A(ByVal oPosition As AlbeTix.IPosition, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
                ' The layout PositionFromBinary5B (the next step that reads positions) reads.
        PositionWithAccountToBinary(oPosition, oAccount, oWriter, False)
    End Sub

    Private Function PositionFromBinary4A(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oReader As IO.BinaryReader) As AlbeTix.IPosition
                ' Reads what PositionToBinary3G wrote; the symbol comes from the row.
        Dim oPosition As AlbeTix.IPosition = New OTBrokerageUtility2008.CPosition
        oPosition.Symbol = sSymbol
        oPosition.Country = sCountry
        oPosition.Exchange = sExchange
        oPosition.SymbolType = nSymbolType
        oPosition.Periodicity = nPeriodicity
        oPosition.Compression = nCompression
        ' The fixed part is 72 bytes: two dates (16), three singles (12), five doubles (40) and
        ' the Int32 count (4). Fields absent from the stream keep CPosition's initial values.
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
        Dim nCount As Integer = oReader.ReadInt32
        For nIndex As Integer = 0 To nCount - 1
            ' Arguments are evaluated left to right, so the seven reads take the fields in the
            ' order PositionTransactionsToBinary writes them: date, action, type, quantity, then
            ' three doubles. That is 40 bytes each, so three transactions follow the 72 fixed
            ' bytes as 120 more.
            oPosition.AddTransaction(Date.FromOADate(oReader.ReadDouble), CType(oReader.ReadInt16, AlbeTix.IOrder.enuOrderAction), CType(oReader.ReadInt16, AlbeTix.IOrder.enuOrderType), _
                                     oReader.ReadSingle, oReader.ReadDouble, oReader.ReadDouble, oReader.ReadDouble)
        Next
        Return oPosition
    End Function

    ''' <summary>
    ''' Passes bBarDates True, adding the bar dates and execution price.
    ''' </summary>
    Private Sub OrderToBinary5B(ByVal oOrder As AlbeTix.IOrder, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
                ' The layout OrderFromBinary5H (the next step that reads orders) reads.
        OrderWithAccountToBinary(oOrder, oAccount, oWriter, True)
    End Sub

    Private Sub PositionToBinary5B(ByVal oPosition As AlbeTix.IPosition, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
                ' The layout PositionFromBinary5H (the next step that reads positions) reads.
        PositionWithAccountToBinary(oPosition, oAccount, oWriter, True)
    End Sub

    ''' <summary>
    ''' Writes the same sequence PositionFromBinary4A reads. The account and symbol strings are left
    ''' out because the reader takes the symbol from the row.
    ''' </summary>
    Private Sub PositionToBinary3G(ByVal oPosition As AlbeTix.IPosition, ByVal oWriter As IO.BinaryWriter)
                ' The fields PositionFromBinary3G reads (without its two leading strings), each transaction now with its price and commission.
        oWriter.Write(oPosition.EntryDate.ToOADate)
        oWriter.Write(oPosition.ExitDate.ToOADate)
        oWriter.Write(oPosition.CloseableQuantity)
        oWriter.Write(oPosition.PendingBuyQuantity)
        oWriter.Write(oPosition.PendingSellQuantity)
        For Each dValue As Double In New Double() {oPosition.PriceFactor, oPosition.Margin, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.RealizedPL}
            oWriter.Write(dValue)
        Next
        PositionTransactionsToBinary(oPosition, oWriter)
    End Sub

    ''' <summary>
    ''' Each TradeConditionToBinary method below differs from the others only in the arguments it
    ''' passes to ConditionToBinary.
    ''' </summary>
    Private Sub TradeConditionToBinary2A(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary3G (the next step that reads the plans) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, False, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.NoTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.NextStep, False)
    End Sub

    ''' <summary>
    ''' Takes the writer first, unlike its neighbours. Compared with 2A, only the order layout
    ''' changes, to WithTimeLimit. 5D passes the very same arguments.
    ''' </summary>
    Private Sub TradeConditionToBinary3G(ByVal oWriter As IO.BinaryWriter, ByVal oTradeCondition As AlbeTix.ITradeCondition)
        ' The layout TradeConditionFromBinary5D (the next step that reads the plans) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, False, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.NextStep, False)
    End Sub

    Private Sub TradeConditionToBinary5D(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary5K (the next step) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, False, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.NextStep, False)
    End Sub

    ''' <summary>
    ''' Compared with 5D, the tail becomes VBARule and the last flag True. 2007PR2C passes the same
    ''' arguments.
    ''' </summary>
    Private Sub TradeConditionToBinary5K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR2C (the next step) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, False, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.VBARule, True)
    End Sub

    Private Sub TradeConditionToBinary2007PR2C(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3A (the next step) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, False, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.VBARule, True)
    End Sub

    ''' <summary>
    ''' Compared with 2007PR2C, only the first flag becomes True.
    ''' </summary>
    Private Sub TradeConditionToBinary2007PR3A(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3E (the next step) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, True, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithTimeLimit, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.VBARule, True)
    End Sub

    ''' <summary>
    ''' Compared with 2007PR3A, the order layout becomes WithATRAndOffsets and the tail
    ''' StopAlwaysActive.
    ''' </summary>
    Private Sub TradeConditionToBinary2007PR3E(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3I (the next step that reads the plans) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, True, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithATRAndOffsets, False, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.StopAlwaysActive, True)
    End Sub

    ''' <summary>
    ''' Compared with 2007PR3E, the fifth argument becomes True and the last False.
    ''' </summary>
    Private Sub TradeConditionToBinary2007PR3I(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3K (the next step) reads.
        OTTradePlanEngine2008.modConditionLayouts.ConditionToBinary(oTradeCondition, oWriter, True, OTTradePlanEngine2008.modConditionLayouts.enuOrderLayout.WithATRAndOffsets, True, OTTradePlanEngine2008.modConditionLayouts.enuConditionTail.StopAlwaysActive, False)
    End Sub

    Private Sub TradeConditionToBinary2007PR3K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' From 2007 PR3K on no step rewrites the plans: the condition goes in the layout the engine reads.
        oTradeCondition.ToBinary(oWriter)
    End Sub
    ''' <summary>
    ''' The UPDATE has no WHERE, so it sets every row of Version. On an empty table it changes
    ''' nothing.
    ''' </summary>
    Private Sub SetVersion(ByVal oDatabase As dao.Database, ByVal sVersion As String)
        Dim qd As dao.QueryDef = oDatabase.CreateQueryDef("", "PARAMETERS pVersion TEXT; UPDATE [Version] SET [Number] = pVersion")
        qd.Parameters("pVersion").Value = sVersion
        qd.Execute()
    End Sub

    ''' <summary>An order with its account at the head (as CBinaryUtils.AccountToBinary writes it); bBarDates: the bar dates and the execution price that 2006 PR5H's reader takes.</summary>
    Private Sub OrderWithAccountToBinary(ByVal oOrder As AlbeTix.IOrder, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter, ByVal bBarDates As Boolean)
        ' The write order below is what the readers expect. bBarDates True adds 24 bytes: two
        ' dates after Acknowledged and the execution price before PriceFactor. It therefore shifts
        ' every later field by 16 bytes, and then by 24 from PriceFactor on.
        OTBrokerageUtility2008.CBinaryUtils.AccountToBinary(oAccount, oWriter)
        For Each sText As String In New String() {oOrder.Symbol, oOrder.Country, oOrder.Exchange}
            OTBrokerageUtility2008.CBinaryUtils.StringToBinary(sText, oWriter)
        Next
        oWriter.Write(CShort(oOrder.SymbolType))
        oWriter.Write(CShort(oOrder.Periodicity))
        oWriter.Write(CShort(oOrder.Compression))
        For Each sText As String In New String() {oOrder.OrderNumber, oOrder.Token, oOrder.Message, oOrder.RemoteID, oOrder.TraderID, oOrder.OrigTraderID, oOrder.Route}
            OTBrokerageUtility2008.CBinaryUtils.StringToBinary(sText, oWriter)
        Next
        ' Five enums, each narrowed to two bytes.
        For Each nValue As Integer In New Integer() {oOrder.OrderAction, oOrder.OrderType, oOrder.OrderEvent, oOrder.TimeInForce, oOrder.VolumeType}
            oWriter.Write(CShort(nValue))
        Next
        oWriter.Write(oOrder.TimeLimit)
        oWriter.Write(oOrder.Acknowledged)
        If bBarDates Then
            oWriter.Write(oOrder.BarExecutedDate.ToOADate)
            oWriter.Write(oOrder.BarSubmittedDate.ToOADate)
        End If
        oWriter.Write(oOrder.OrderDate.ToOADate)
        oWriter.Write(oOrder.ExecutionDate.ToOADate)
        oWriter.Write(oOrder.OrderAtTime.ToOADate)
        If bBarDates Then oWriter.Write(oOrder.ExecutionPrice)
        For Each dValue As Double In New Double() {oOrder.PriceFactor, oOrder.Margin, oOrder.LastPrice, oOrder.LimitPrice, oOrder.StopPrice}
            oWriter.Write(dValue)
        Next
        oWriter.Write(oOrder.Quantity)
        oWriter.Write(oOrder.QuantityFilled)
        oWriter.Write(oOrder.Commission)
        oWriter.Write(oOrder.Submitted)
    End Sub

    ''' <summary>A position with its account at the head; bBarDates: the bar entry and exit dates that 2006 PR5H's reader takes.</summary>
    Private Sub PositionWithAccountToBinary(ByVal oPosition As AlbeTix.IPosition, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter, ByVal bBarDates As Boolean)
        ' bBarDates True adds 16 bytes before EntryDate. This writes nine doubles and the Memo,
        ' where PositionToBinary3G writes five doubles and no Memo.
        OTBrokerageUtility2008.CBinaryUtils.AccountToBinary(oAccount, oWriter)
        For Each sText As String In New String() {oPosition.Symbol, oPosition.Country, oPosition.Exchange}
            OTBrokerageUtility2008.CBinaryUtils.StringToBinary(sText, oWriter)
        Next
        oWriter.Write(CShort(oPosition.SymbolType))
        oWriter.Write(CShort(oPosition.Periodicity))
        oWriter.Write(CShort(oPosition.Compression))
        If bBarDates Then
            oWriter.Write(oPosition.BarEntryDate.ToOADate)
            oWriter.Write(oPosition.BarExitDate.ToOADate)
        End If
        oWriter.Write(oPosition.EntryDate.ToOADate)
        oWriter.Write(oPosition.ExitDate.ToOADate)
        oWriter.Write(oPosition.CloseableQuantity)
        oWriter.Write(oPosition.PendingBuyQuantity)
        oWriter.Write(oPosition.PendingSellQuantity)
        For Each dValue As Double In New Double() {oPosition.PriceFactor, oPosition.Margin, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.OrderPrice, _
                                                   oPosition.CurrentPL, oPosition.RealizedPL, oPosition.CurrentCommission, oPosition.LastPrice}
            oWriter.Write(dValue)
        Next
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oPosition.Memo, oWriter)
        PositionTransactionsToBinary(oPosition, oWriter)
    End Sub

    ''' <summary>The position's transactions: their count, then date, action, type, quantity, price, commission and amount each.</summary>
    Private Sub PositionTransactionsToBinary(ByVal oPosition As AlbeTix.IPosition, ByVal oWriter As IO.BinaryWriter)
        ' The loop runs from 0 to NumTransactions - 1, so a count of zero writes the count alone.
        oWriter.Write(oPosition.NumTransactions)
        For nIndex As Integer = 0 To oPosition.NumTransactions - 1
            Dim tTransaction As AlbeTix.IPosition.TypePositionTransaction = oPosition.Transaction(nIndex)
            oWriter.Write(tTransaction.dTransDate.ToOADate)
            ' Action and type are narrowed to Short, matching the ReadInt16 calls in
            ' PositionFromBinary4A.
            oWriter.Write(CShort(tTransaction.nOrderAction))
            oWriter.Write(CShort(tTransaction.nOrderType))
            oWriter.Write(tTransaction.fQuantity)
            oWriter.Write(tTransaction.dPrice)
            oWriter.Write(tTransaction.dCommission)
            oWriter.Write(tTransaction.dAmount)
        Next
    End Sub
#End Region

End Module
