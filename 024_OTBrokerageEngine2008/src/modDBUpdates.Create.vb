Option Strict Off
Option Explicit On

Imports dao

' The piece of modDBUpdates that creates Brokerage\Brokerage.otd when it is absent, at the latest schema
' ("2008 PR3M"), so that no upgrade step runs on it; and the steps and converters that only older shipped
' databases (before "2006 PR5A") need, which are not written (see the notes).
Partial Module modDBUpdates

    Friend Const LATEST_DB_VERSION As String = "2008 PR3M"

    ''' <summary>Creates the brokerage database with every table of the latest schema, stamped LATEST_DB_VERSION.</summary>
    Friend Sub CreateBrokerageDB(ByVal sPath As String)
        Dim oDB As dao.Database
        Dim sKeys As String = " [Brokerage] TEXT(255) NOT NULL, [AccountName] TEXT(255) NOT NULL, [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50) NOT NULL, [Exchange] TEXT(50) NOT NULL, [SymbolType] Int NOT NULL, [Periodicity] Int NOT NULL, [Compression] Int NOT NULL, "

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)))
        oDB = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")

        oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)")
        oDB.Execute("CREATE TABLE [INI] ([Section] TEXT(255), [Item] TEXT(255), [Type] Int, [Description] TEXT(255), [DataBoolean] BIT, [DataDate] Date, [DataLong] Long, [DataString] MEMO, [DataSingle] SINGLE, [DataDouble] DOUBLE, [DataCurrency] CURRENCY, [DataBlob] LONGBINARY)")
        oDB.Execute("CREATE TABLE [Brokers] ([Name] TEXT(255) NOT NULL, [Broker] TEXT(255) NOT NULL, [UserID] TEXT(255) NOT NULL, [Password] TEXT(255) NOT NULL, [Default] BIT NOT NULL, [Host] TEXT(255), [Port] Long, [ClientID] Long, [Timeout] Long DEFAULT 60, [MaxLeverage] SINGLE, [ForexSpotCode] TEXT(255), [ForexContributor] TEXT(255), Primary Key ([Name]))")
        oDB.Execute("CREATE TABLE [Accounts] ([Brokerage] TEXT(255) NOT NULL, [AccountNumber] TEXT(255) NOT NULL, [AccountData] LONGBINARY)")
        For Each sTable As String In New String() {"OpenOrders", "OpenConfirmations", "HistoricalConfirmations"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sKeys & "[OrderNumber] TEXT(50) NOT NULL, [Date] Date, [OrderData] LONGBINARY)")
        Next
        oDB.Execute("CREATE TABLE [HistoricalOrders] (" & sKeys & "[OrderNumber] TEXT(50) NOT NULL, [Date] Date, [Event] Int, [OrderData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [OpenPositions] (" & sKeys & "[PositionData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [HistoricalPositions] (" & sKeys & "[EntryDate] Date, [PositionData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [TradePlans] (" & sKeys & "[Active] BIT NOT NULL, [TradePlanData] LONGBINARY, Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]))")
        oDB.Execute("CREATE TABLE [TemplateData] ([TradePlanData] LONGBINARY)")
        oDB.Execute("CREATE TABLE [LastNums] ([OrderNumber] Long)")
        oDB.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (0)")
        For Each sTable As String In New String() {"OpenNotifications", "HistoricalNotifications"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sKeys & "[Date] Date, [ProfitStopLevel] SINGLE, [LossStopLevel] SINGLE, [Acknowledged] BIT)")
        Next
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

        Dim qd As dao.QueryDef = oDB.CreateQueryDef("", "PARAMETERS pVersion TEXT; INSERT INTO [Version] ([Number]) VALUES (pVersion)")
        qd.Parameters("pVersion").Value = LATEST_DB_VERSION
        qd.Execute()
        oDB.Close()
    End Sub

#Region " Steps and converters of databases older than 2006 PR5A (not written) "
    Private Sub UpdateTo2006PR4B(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        Throw New NotImplementedException()
    End Sub

    Private Sub UpdateTo2006PR4C(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        Throw New NotImplementedException()
    End Sub

    Private Sub UpdateTo2006PR4G(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        Throw New NotImplementedException()
    End Sub

    Private Sub UpdateTo2006PR5A(ByVal oDatabase As dao.Database, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef sVersion As String)
        Throw New NotImplementedException()
    End Sub

    Private Sub AccountToBinary4A(ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub OrderToBinary4A(ByVal oOrder As AlbeTix.IOrder, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub PositionToBinary4A(ByVal oPosition As AlbeTix.IPosition, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Function PositionFromBinary4A(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oReader As IO.BinaryReader) As AlbeTix.IPosition
        Throw New NotImplementedException()
    End Function

    Private Sub OrderToBinary5B(ByVal oOrder As AlbeTix.IOrder, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub PositionToBinary5B(ByVal oPosition As AlbeTix.IPosition, ByVal oAccount As AlbeTix.IAccount, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub PositionToBinary3G(ByVal oPosition As AlbeTix.IPosition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2A(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary3G(ByVal oWriter As IO.BinaryWriter, ByVal oTradeCondition As AlbeTix.ITradeCondition)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary5D(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary5K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2007PR2C(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2007PR3A(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2007PR3E(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2007PR3I(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub

    Private Sub TradeConditionToBinary2007PR3K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        Throw New NotImplementedException()
    End Sub
#End Region

End Module
