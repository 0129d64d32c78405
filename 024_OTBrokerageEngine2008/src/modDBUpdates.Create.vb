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
        ' The layout TradeConditionFromBinary3G (the next step that reads the plans) reads.
        ConditionToBinary(oTradeCondition, oWriter, False, enuOrderLayout.NoTimeLimit, False, enuConditionTail.NextStep, False)
    End Sub

    Private Sub TradeConditionToBinary3G(ByVal oWriter As IO.BinaryWriter, ByVal oTradeCondition As AlbeTix.ITradeCondition)
        ' The layout TradeConditionFromBinary5D (the next step that reads the plans) reads.
        ConditionToBinary(oTradeCondition, oWriter, False, enuOrderLayout.WithTimeLimit, False, enuConditionTail.NextStep, False)
    End Sub

    Private Sub TradeConditionToBinary5D(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary5K (the next step) reads.
        ConditionToBinary(oTradeCondition, oWriter, False, enuOrderLayout.WithTimeLimit, False, enuConditionTail.NextStep, False)
    End Sub

    Private Sub TradeConditionToBinary5K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR2C (the next step) reads.
        ConditionToBinary(oTradeCondition, oWriter, False, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True)
    End Sub

    Private Sub TradeConditionToBinary2007PR2C(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3A (the next step) reads.
        ConditionToBinary(oTradeCondition, oWriter, False, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True)
    End Sub

    Private Sub TradeConditionToBinary2007PR3A(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3E (the next step) reads.
        ConditionToBinary(oTradeCondition, oWriter, True, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True)
    End Sub

    Private Sub TradeConditionToBinary2007PR3E(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3I (the next step that reads the plans) reads.
        ConditionToBinary(oTradeCondition, oWriter, True, enuOrderLayout.WithATRAndOffsets, False, enuConditionTail.StopAlwaysActive, True)
    End Sub

    Private Sub TradeConditionToBinary2007PR3I(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' The layout TradeConditionFromBinary2007PR3K (the next step) reads.
        ConditionToBinary(oTradeCondition, oWriter, True, enuOrderLayout.WithATRAndOffsets, True, enuConditionTail.StopAlwaysActive, False)
    End Sub

    Private Sub TradeConditionToBinary2007PR3K(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter)
        ' From 2007 PR3K on no step rewrites the plans: the condition goes in the layout the engine reads.
        oTradeCondition.ToBinary(oWriter)
    End Sub
    ''' <summary>How an order's details were laid out: before 2006 PR5D without the time limit; from 2007 PR3I with the ATR periods and the limit and discretionary offsets' direction and unit.</summary>
    Private Enum enuOrderLayout
        NoTimeLimit
        WithTimeLimit
        WithATRAndOffsets
    End Enum

    ''' <summary>Where a condition's record ended: at its next step; from 2007 PR2C with its rule; from 2007 PR3I with the stop-always-active flag.</summary>
    Private Enum enuConditionTail
        NextStep
        VBARule
        StopAlwaysActive
    End Enum

    ''' <summary>
    ''' A condition in an earlier layout, as the reader of the step that consumes it reads it: the condition and virtual type,
    ''' (bInitialOrderLevel) the initial-order-level flag, the order's details when the type has an order, the stop when the
    ''' type has one, then the common tail. Readers up to 2006 PR5K and from 2007 PR3K take a stop with a stop virtual type;
    ''' those between (bStopWithoutVirtual) take it from a stop condition, or from an order-and-stop one without a virtual type.
    ''' </summary>
    Private Sub ConditionToBinary(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter, ByVal bInitialOrderLevel As Boolean, _
                                  ByVal nOrderLayout As enuOrderLayout, ByVal bEntryCalcOption As Boolean, ByVal nTail As enuConditionTail, ByVal bStopWithoutVirtual As Boolean)
        Dim nType As AlbeTix.ITradeCondition.enuConditionType = oTradeCondition.ConditionType
        Dim bHasStop As Boolean
        oWriter.Write(CShort(nType))
        oWriter.Write(CShort(oTradeCondition.VirtualType))
        If bInitialOrderLevel Then oWriter.Write(oTradeCondition.UseInitialOrderLevel)
        If nType = ITradeCondition.enuConditionType.enuOrder Or nType = ITradeCondition.enuConditionType.enuBoth Then
            OrderDetailsToBinary(CType(oTradeCondition, ITradePlanOrder), oWriter, nOrderLayout)
        End If
        If bStopWithoutVirtual Then
            bHasStop = nType = ITradeCondition.enuConditionType.enuVirtual Or _
                (nType = ITradeCondition.enuConditionType.enuBoth And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuNone)
        Else
            bHasStop = (nType = ITradeCondition.enuConditionType.enuVirtual Or nType = ITradeCondition.enuConditionType.enuBoth) AndAlso _
                oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop
        End If
        If bHasStop Then StopToBinary(oTradeCondition.Stop, oWriter, bEntryCalcOption)
        oWriter.Write(oTradeCondition.CurrentLevel)
        oWriter.Write(oTradeCondition.DateSatisfied.ToOADate)
        oWriter.Write(oTradeCondition.DateModified.ToOADate)
        oWriter.Write(oTradeCondition.ConditionMet)
        oWriter.Write(oTradeCondition.Satisfied)
        oWriter.Write(oTradeCondition.NextStep)
        If nTail >= enuConditionTail.VBARule Then oWriter.Write(If(oTradeCondition.VBARule, ""))
        If nTail >= enuConditionTail.StopAlwaysActive Then oWriter.Write(oTradeCondition.StopAlwaysActive)
    End Sub

    ''' <summary>A condition's stop: its name and parameters (a length byte and the characters, the value), (bEntryCalcOption) its entry calculation, its close price and unit.</summary>
    Private Sub StopToBinary(ByVal oStop As AlbeTix.CStopBase, ByVal oWriter As IO.BinaryWriter, ByVal bEntryCalcOption As Boolean)
        Dim nParams As Integer = If(oStop Is Nothing, 0, oStop.NumParameters)
        NameToBinary(If(oStop Is Nothing, "", oStop.Name), oWriter)
        oWriter.Write(nParams)
        For nIndex As Integer = 0 To nParams - 1
            NameToBinary(oStop.ParameterName(nIndex), oWriter)
            oWriter.Write(CSng(oStop.ParameterValue(nIndex)))
        Next
        If bEntryCalcOption Then oWriter.Write(If(oStop Is Nothing, 0I, CInt(oStop.EntryCalcOption)))
        oWriter.Write(oStop IsNot Nothing AndAlso oStop.UseClosePrice)
        oWriter.Write(If(oStop Is Nothing, 0S, CShort(oStop.Unit)))
    End Sub

    Private Sub NameToBinary(ByVal sName As String, ByVal oWriter As IO.BinaryWriter)
        If sName Is Nothing Then sName = ""
        If sName.Length > 255 Then sName = sName.Substring(0, 255)
        oWriter.Write(CByte(sName.Length))
        oWriter.Write(sName.ToCharArray)
    End Sub

    ''' <summary>An order's details in the given layout (the two unused doubles, and from 2007 PR3I the four unused shorts, as zero).</summary>
    Private Sub OrderDetailsToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter, ByVal nLayout As enuOrderLayout)
        OrderStateToBinary(oOrder, oWriter)
        oWriter.Write(CShort(oOrder.OrderEvent))
        oWriter.Write(CShort(oOrder.OrderAction))
        oWriter.Write(CShort(oOrder.OrderType))
        oWriter.Write(CShort(oOrder.OrderTIF))
        If nLayout = enuOrderLayout.WithATRAndOffsets Then oWriter.Write(oOrder.ATRPeriods)
        If nLayout <> enuOrderLayout.NoTimeLimit Then oWriter.Write(oOrder.TimeLimit)
        oWriter.Write(oOrder.Quantity)
        oWriter.Write(oOrder.QuantityPercent)
        oWriter.Write(oOrder.ShowQuantity)
        oWriter.Write(oOrder.LimitOffset)
        oWriter.Write(oOrder.DiscOffset)
        oWriter.Write(oOrder.StopOffset)
        oWriter.Write(oOrder.TrailOffset)
        oWriter.Write(0.0R)
        oWriter.Write(0.0R)
        oWriter.Write(CShort(oOrder.StopOffsetDirection))
        oWriter.Write(CShort(oOrder.StopOffsetUnit))
        If nLayout = enuOrderLayout.WithATRAndOffsets Then
            oWriter.Write(CShort(oOrder.LimitOffsetDirection))
            oWriter.Write(CShort(oOrder.LimitOffsetUnit))
            For nUnused As Integer = 1 To 4
                oWriter.Write(0S)
            Next
            oWriter.Write(CShort(oOrder.DiscOffsetDirection))
            oWriter.Write(CShort(oOrder.DiscOffsetUnit))
        End If
        OrderFillToBinary(oOrder, oWriter)
    End Sub

    ''' <summary>An order's submitted, filled and error flags, then its route, token and number.</summary>
    Private Sub OrderStateToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter)
        oWriter.Write(oOrder.OrderSubmitted)
        oWriter.Write(oOrder.OrderFilled)
        oWriter.Write(oOrder.OrderError)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderRoute, oWriter)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderToken, oWriter)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderNumber, oWriter)
    End Sub

    ''' <summary>An order's submission and execution dates and prices.</summary>
    Private Sub OrderFillToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter)
        oWriter.Write(oOrder.DateSubmitted.ToOADate)
        oWriter.Write(oOrder.DateExecuted.ToOADate)
        oWriter.Write(oOrder.SubmittedPrice)
        oWriter.Write(oOrder.ExecutedPrice)
    End Sub
#End Region

End Module
