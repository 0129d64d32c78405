Imports System.Runtime.Remoting.Messaging
Imports Xunit
Imports AlbeTix
Imports OTBrokerageUtility2008

''' <summary>A stand-in for an interface: each call goes to the handler (method name, arguments; ByRef arguments may be set).</summary>
Public Class CFake
    Inherits System.Runtime.Remoting.Proxies.RealProxy
    Implements System.Runtime.Remoting.IRemotingTypeInfo
    ''' <summary>
    ''' The handler gets the called member's name (property getters come through as "get_Name") and
    ''' the call's argument array. Invoke returns that same array as the out arguments, so a value
    ''' the handler stores in it reaches the caller's ByRef parameter.
    ''' </summary>
    Private ReadOnly mfnHandler As Func(Of String, Object(), Object)

    ''' <summary>The stand-in may be cast to any other interface too (its calls reach the same handler).</summary>
    Public Function CanCastTo(ByVal oType As Type, ByVal oObject As Object) As Boolean Implements System.Runtime.Remoting.IRemotingTypeInfo.CanCastTo
        ' Returning True for any interface lets a cast of the proxy to an interface other than the
        ' one it was made for succeed. Calls made through that interface reach the same handler. A
        ' cast to a class type is refused.
        Return oType.IsInterface
    End Function
    ''' <summary>
    ''' This is required by IRemotingTypeInfo. Nothing here sets it, so it stays Nothing.
    ''' </summary>
    Public Property TypeName As String Implements System.Runtime.Remoting.IRemotingTypeInfo.TypeName

    ''' <summary>
    ''' The constructor is private, so instances only come from Make. MyBase.New ties the proxy to
    ''' the interface type given.
    ''' </summary>
    Private Sub New(ByVal oType As Type, ByVal fnHandler As Func(Of String, Object(), Object))
        MyBase.New(oType)
        mfnHandler = fnHandler
    End Sub

    ''' <summary>
    ''' Each call builds a new proxy, so two calls with the same handler still give two distinct
    ''' objects. Every member of T called on the returned object is routed through Invoke to the
    ''' handler.
    ''' </summary>
    Public Shared Function Make(Of T)(ByVal fnHandler As Func(Of String, Object(), Object)) As T
        Return DirectCast(New CFake(GetType(T), fnHandler).GetTransparentProxy(), T)
    End Function

    ''' <summary>
    ''' Invoke runs for every member called on the transparent proxy. It passes the name and
    ''' arguments to the handler, then packs the handler's result and the possibly changed arguments
    ''' into the reply.
    ''' </summary>
    Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
        Dim oCall As IMethodCallMessage = DirectCast(oMessage, IMethodCallMessage)
        ' The same array goes to the handler and back as the out arguments. For example,
        ' GetLastBarInfo writes its answers into slots 1 to 3 of this array.
        Dim aoArgs() As Object = oCall.Args
        Dim oResult As Object = mfnHandler(oCall.MethodName, aoArgs)
        Dim oReturnType As Type = DirectCast(oCall.MethodBase, Reflection.MethodInfo).ReturnType
        ' A member with a value-type result that the handler leaves unhandled gets that type's
        ' default value (0, False or an empty structure) instead of Nothing. Void is excluded
        ' because Sub calls report Void as their return type, and Void is a value type that cannot
        ' be created.
        If oResult Is Nothing AndAlso oReturnType.IsValueType AndAlso oReturnType IsNot GetType(Void) Then oResult = Activator.CreateInstance(oReturnType)
        ' All of aoArgs is returned as out arguments, so ByRef parameters take whatever the
        ' handler left in them.
        Return New ReturnMessage(oResult, aoArgs, aoArgs.Length, oCall.LogicalCallContext, oCall)
    End Function
End Class

''' <summary>Bars of one symbol (test stand-in for the data object's MustOverride members; only the bars are served).</summary>
Public Class CTestBars
    Inherits COTDPBase
    ''' <summary>
    ''' This override, and each one below that throws NotSupportedException, makes an unexpected
    ''' call from the code under test fail the test instead of quietly returning a default.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase)
        Throw New NotSupportedException()
    End Sub
    ''' <summary>
    ''' Only the getter throws. The setter ignores the value, so assigning the size does not fail.
    ''' </summary>
    Public Overrides Property InitialSize() As Integer
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Integer)
        End Set
    End Property
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Throw New NotSupportedException()
        End Get
    End Property
    Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub RemoveCalculations(ByVal bIncludeNative As Boolean)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function CalculationExist(ByVal sIdentifier As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub UpdateCalculations(ByVal lStartRec As Integer)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
        Throw New NotSupportedException()
    End Function
    Public Overrides Function Copy(ByVal nNumRec As Integer) As IOTDP
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function GetSymbolObject() As INSSymbol
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetDPMgr() As IOTDPMgr
        Throw New NotSupportedException()
    End Function
    Public Overrides Function COTCmdtyData() As CCOTCommodityDataBase
        Throw New NotSupportedException()
    End Function
    Public Overrides Function SeasonalityData() As CSeasonalityBase
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)
        Throw New NotSupportedException()
    End Sub
    ''' <summary>Daily periods numbered from 1/1/2020 (TBO 5 is the first bar).</summary>
    Public Overrides ReadOnly Property TradePeriod(nPeriodicity As enuPeriodicity, nCompression As Short) As INSTradePeriodPC
        Get
            ' Each read builds a new proxy. Its ConvertDateToTBO returns the whole days between
            ' the first argument and the fixed base date, so a date five days later gives 5. Every
            ' other member returns Nothing, or the default value through CFake.Invoke.
            Return CFake.Make(Of INSTradePeriodPC)(Function(s, a) If(s = "ConvertDateToTBO", CObj(CInt((CDate(a(0)) - #1/1/2020#).TotalDays)), Nothing))
        End Get
    End Property
    Public Overrides Function GetDP(nType As enuDPConfirmation, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetDPEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException()
    End Function

    ''' <summary>Daily bars from 1/6/2020: (open, high, low, close) each.</summary>
    Public Sub SetBars(ByVal afBars(,) As Single)
        ' Rows are bars and the four columns are open, high, low and close. Each call replaces all
        ' bars, so the tests simulate a new bar by passing the earlier rows plus one more.
        Dim nNum As Integer = afBars.GetLength(0)
        ' Volume is set to 1000 for every bar below. The open-interest array afI is never filled
        ' and stays all zero.
        Dim afO(nNum - 1), afH(nNum - 1), afL(nNum - 1), afC(nNum - 1), afV(nNum - 1), afI(nNum - 1) As Single
        Dim adD(nNum - 1) As Date
        For n As Integer = 0 To nNum - 1
            afO(n) = afBars(n, 0) : afH(n) = afBars(n, 1) : afL(n) = afBars(n, 2) : afC(n) = afBars(n, 3)
            ' Dates run on consecutive calendar days, weekends included, so bar n falls n days
            ' after the first.
            afV(n) = 1000 : adD(n) = #1/6/2020#.AddDays(n)
        Next
        ' The count and the six arrays are handed to the base class together.
        SetPriceArr(nNum, afO, afH, afL, afC, afV, adD, afI)
        ' The symbol "ABC" with empty country and exchange and type 0 matches what RTData reports
        ' and the key PaperClientTests.Position looks up.
        SetSymbol("ABC", "", "", CType(0, enuSymbolType))
        mnPeriodicity = enuPeriodicity.eDaily
        mnCompression = 1
        ' The TBOs are simply the bar indexes. Three bars give {0, 1, 2}.
        SetArrTBO(Enumerable.Range(0, nNum).ToArray())
    End Sub

    ''' <summary>The real-time data object of the symbol, serving these bars.</summary>
    Public Function RTData() As IOTRTData
        ' Only the symbol, country, exchange and DP getters are answered. DP returns this object,
        ' so the bars set by SetBars are the ones served.
        Return CFake.Make(Of IOTRTData)(
            Function(sName, aoArgs)
                Select Case sName
                    Case "get_Symbol" : Return "ABC"
                    Case "get_Country", "get_Exchange" : Return ""
                    Case "get_DP" : Return Me
                End Select
                Return Nothing
            End Function)
    End Function

    ''' <summary>A data manager that serves these bars for every symbol.</summary>
    Public Function DataManager() As IDataManager
        ' The answers ignore the arguments, so any symbol asked for gets this object's bars.
        ' ContainsDataObject always answers True, and GetDataObject builds a new RTData proxy on
        ' each call.
        Return CFake.Make(Of IDataManager)(
            Function(sName, aoArgs)
                Select Case sName
                    Case "GetDP" : Return Me
                    Case "ContainsDataObject" : Return True
                    Case "GetDataObject" : Return RTData()
                    Case "GetLastBarInfo"
                        ' The answers go back through the ByRef slots 1 to 3: the last bar's
                        ' index, its date and its close as a Double. Slot 0 is left untouched. For
                        ' the three bars set in the market-order test these are 2, the third bar's
                        ' date and 12.75.
                        aoArgs(1) = NumRec - 1 : aoArgs(2) = [Date](NumRec - 1) : aoArgs(3) = CDbl(Close(NumRec - 1))
                End Select
                Return Nothing
            End Function)
    End Function
End Class

''' <summary>
''' xUnit creates a new instance for each test and calls Dispose after it. Each test therefore gets
''' its own database file and its own bars.
''' </summary>
Public Class PaperClientTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID in "N" format (32 hex digits) keeps each instance's database file name unique in the
    ''' shared temp folder.
    ''' </summary>
    Private ReadOnly msFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "paper" & Guid.NewGuid().ToString("N") & ".otd")
    Private ReadOnly moDB As dao.Database
    Private ReadOnly moBars As New CTestBars

    Public Sub New()
        ' The error log is pointed at the temp folder before any client is built.
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "PaperClientTests.log")
        ' The connect string sets the new database's language, code page and country.
        moDB = New dao.DBEngine().CreateDatabase(msFile, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        ' The order-number table gets exactly one row, starting at 1.
        moDB.Execute("CREATE TABLE [LastNums] ([OrderNumber] LONG)")
        moDB.Execute("INSERT INTO [LastNums] ([OrderNumber]) VALUES (1)")
        moDB.Execute("CREATE TABLE [Accounts] ([Brokerage] TEXT(255), [AccountNumber] TEXT(255), [AccountData] LONGBINARY)")
        ' The four order and confirmation tables share one layout. Each row holds an order's key
        ' columns plus its data as a binary blob in OrderData.
        For Each sTable As String In {"OpenOrders", "HistoricalOrders", "OpenConfirmations", "HistoricalConfirmations"}
            moDB.Execute("CREATE TABLE [" & sTable & "] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [OrderNumber] TEXT(50), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, [Date] DATETIME, [Event] SHORT, [OrderData] LONGBINARY)")
        Next
        ' The open and historical position tables share one layout, keyed by EntryDate instead of
        ' Date and Event.
        For Each sTable As String In {"OpenPositions", "HistoricalPositions"}
            moDB.Execute("CREATE TABLE [" & sTable & "] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, [EntryDate] DATETIME, [PositionData] LONGBINARY)")
        Next
        ' These two bars are the history every test starts from. Later SetBars calls repeat them
        ' and append the bars after the order.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}})
    End Sub

    ''' <summary>
    ''' The database is closed before the delete, because the file cannot be removed while DAO still
    ''' holds it open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moDB.Close()
        IO.File.Delete(msFile)
    End Sub

    ''' <summary>
    ''' Each client works on the bars' data manager and this database under the brokerage name
    ''' "Paper", with one account "Acct" (number "A1", 10000 cash).
    ''' </summary>
    Private Function MakeClient(ByVal tCommissions As IAccount.TypeAccountCommission) As IBrokerClient
        Dim oClient As IBrokerClient = New MelneRex.CPaperClient(moBars.DataManager(), Nothing, Nothing, Nothing, moDB, "Paper", enuMode.LiveUpdateMode)
        Dim sError As String = ""
        ' sError is the assertion message, so a refused account shows the client's reason.
        Assert.True(oClient.AddAccount("Acct", "A1", 10000, tCommissions, 0.5, True, sError), sError)
        Return oClient
    End Function

    ''' <summary>
    ''' Every order is for "ABC" in "Acct" and good till cancelled. dStop only matters for stop
    ''' orders and is 0 otherwise.
    ''' </summary>
    Private Shared Function Order(ByVal nAction As IOrder.enuOrderAction, ByVal nType As IOrder.enuOrderType, ByVal fQty As Single, Optional ByVal dStop As Double = 0) As IBrokerClient.TypePlaceOrderDetails
        Return New IBrokerClient.TypePlaceOrderDetails With {.sSymbol = "ABC", .sAccountName = "Acct", .nOrderAction = nAction, .nOrderType = nType,
                                                              .nOrderTIF = IOrder.enuTimeInForce.enuGTC, .fQuantity = fQty, .dStopPrice = dStop}
    End Function

    ''' <summary>
    ''' The key matches the symbol set by SetBars. The result is Nothing while no position is open,
    ''' which the tests assert with Assert.Null.
    ''' </summary>
    Private Function Position(ByVal oClient As IBrokerClient) As IPosition
        Return oClient.OpenPositionCollection.Position("Acct", "ABC", "", "", CType(0, enuSymbolType))
    End Function

    <Fact>
    Public Sub MarketOrderFillsAtTheNextBarsOpenAndOpensAPosition()
        Dim oClient As IBrokerClient = MakeClient(Nothing)
        ' A placed market order waits in the open orders, and no position exists until a later bar
        ' is processed.
        Assert.True(oClient.PlaceOrder(Order(IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, 100), ""))
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)
        Assert.Null(Position(oClient))

        ' The appended third bar opens at 12.5 and closes at 12.75.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {12.5!, 13, 12, 12.75!}})
        oClient.ProcessSymbolPortfolio("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.Daily, 1)

        Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
        ' After the fill the order has left the open orders, and the 100 units form the position.
        Assert.Equal(100.0!, Position(oClient).AggregateQuantity)
        Assert.Equal(12.5, Position(oClient).EntryPrice)
        ' The open P/L is (12.75 close - 12.5 entry) × 100 = 25.
        Assert.Equal(25.0, Position(oClient).CurrentPL)
        ' Cash drops by the cost of the fill, 12.5 × 100 = 1250, leaving 8750. No commission
        ' applies here.
        Assert.Equal(10000 - 1250.0, oClient.DefaultAccount.CurrentCash)
    End Sub

    <Fact>
    Public Sub StopOrderWaitsForItsLevelAndFillsAtTheStopOrAGapOpen()
        Dim oClient As IBrokerClient = MakeClient(Nothing)
        ' This is a buy stop at 14 for 10 units.
        oClient.PlaceOrder(Order(IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuStopMarket, 10, 14), "")
        ' The third bar's high of 13.5 stays below 14, so the stop is not reached and no position
        ' opens.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {12, 13.5!, 11, 13}})
        oClient.ProcessSymbolPortfolio("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.Daily, 1)
        Assert.Null(Position(oClient))

        ' The fourth bar opens at 13, below the stop, and trades up to 15. The fill comes at the
        ' stop price of 14, not at the open or the high.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {12, 13.5!, 11, 13}, {13, 15, 13, 14.5!}})
        oClient.ProcessSymbolPortfolio("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.Daily, 1)
        Assert.Equal(14.0, Position(oClient).EntryPrice)

        ' A sell stop the market gaps through fills at the open.
        oClient.PlaceOrder(Order(IOrder.enuOrderAction.enuSell, IOrder.enuOrderType.enuStopMarket, 10, 13), "")
        ' The fifth bar opens at 12, already below the sell stop of 13, so the fill is at 12.
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {12, 13.5!, 11, 13}, {13, 15, 13, 14.5!}, {12, 12.5!, 11, 12}})
        oClient.ProcessSymbolPortfolio("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.Daily, 1)
        Assert.Null(Position(oClient))
        ' The realized P/L is (12 exit - 14 entry) × 10 = -20. No commission is taken because the
        ' client was made with Nothing.
        Assert.Equal((12 - 14) * 10.0, oClient.HistPositionCollection.Positions(0).RealizedPL)
    End Sub

    <Fact>
    Public Sub CommissionsFollowTheAccountsSettings()
        ' These settings charge 0.01 per share with a minimum of 5.
        Dim tPerShare As New IAccount.TypeAccountCommission With {.dCommissionStocks = 0.01, .nCommissionReferenceStocks = IAccount.enuCommissionReference.enuShareContract,
                                                                  .bMinCommissionEnabled = True, .dMinCommission = 5}
        ' Here 100 × 0.01 = 1 is below the minimum, so 5 is charged. Then 1000 × 0.01 = 10 is
        ' above it, so 10 stands.
        Assert.Equal(5.0, MelneRex.CPaperClient.CalculateCommission(tPerShare, enuSymbolType.enuSymbolTypeStock, 100, 10, 1))
        Assert.Equal(10.0, MelneRex.CPaperClient.CalculateCommission(tPerShare, enuSymbolType.enuSymbolTypeStock, 1000, 10, 1))
        ' With the percent method, 0.5 is read as 0.5% of the trade value. So 100 × 10 = 1000
        ' costs 5.
        Dim tPercent As New IAccount.TypeAccountCommission With {.dCommissionStocks = 0.5, .nCommissionTypeStocks = enuCalculationMethod.enuCalculationMethodPercent}
        Assert.Equal(5.0, MelneRex.CPaperClient.CalculateCommission(tPercent, enuSymbolType.enuSymbolTypeStock, 100, 10, 1))

        ' Only dCommissionStocks is set here, and the charge for 10 units comes out as 7.5, not 10
        ' × 7.5, so these settings charge a flat amount per trade.
        Dim oClient As IBrokerClient = MakeClient(New IAccount.TypeAccountCommission With {.dCommissionStocks = 7.5})
        oClient.PlaceOrder(Order(IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, 10), "")
        moBars.SetBars({{10, 11, 9, 10}, {10, 12, 10, 11}, {12, 13, 12, 12}})
        oClient.ProcessSymbolPortfolio("ABC", "", "", CType(0, enuSymbolType), enuPeriodicity.Daily, 1)
        ' The cash is 10000 - 10 × 12 (the third bar's open) - 7.5 = 9872.5.
        Assert.Equal(10000 - 120 - 7.5, oClient.DefaultAccount.CurrentCash)
        Assert.Equal(7.5, Position(oClient).CurrentCommission)
        ' Bought at the 12 open, marked at the 12 close: the open P/L is the commission paid.
        Assert.Equal(-7.5, Position(oClient).CurrentPL)
    End Sub

    <Fact>
    Public Sub AnImportLineSplitsIntoItsFieldsWithEmptyAndQuotedOnes()
        Dim oClient As IBrokerClient = MakeClient(Nothing)
        ' Both helpers are private instance members, so they are reached by reflection.
        Dim tFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim miPosition As Reflection.MethodInfo = GetType(MelneRex.CPaperClient).GetMethod("GetSeparatorPosition", tFlags)
        Dim miField As Reflection.MethodInfo = GetType(MelneRex.CPaperClient).GetMethod("GetNextField", tFlags)
        ' The line is A,,"B, Inc",5. It has an empty second field and a quoted field containing a
        ' comma.
        Dim sLine As String = "A,,""B, Inc"",5"
        Dim colFields As New List(Of String)
        Dim nDelimiter As Integer
        ' Each pass finds the next separator (-1 when none is left) and reads one field. The
        ' helper receives the line ByRef, and Invoke writes the shortened line back into
        ' aoArgs(0).
        Do
            nDelimiter = CInt(miPosition.Invoke(oClient, New Object() {sLine, ","}))
            Dim aoArgs() As Object = {sLine, nDelimiter, ","}
            colFields.Add(CStr(miField.Invoke(oClient, aoArgs)))
            sLine = CStr(aoArgs(0))
        Loop Until nDelimiter = -1 OrElse colFields.Count > 10
        Assert.Equal({"A", "", "B, Inc", "5"}, colFields.ToArray())
    End Sub

    <Fact>
    Public Sub AnAccountAddedInTheBrokerManagerKeepsTheBuyingPowerOfItsSetup()
        Dim oClient As IBrokerClient = MakeClient(Nothing)
        ' Each entry maps a dialog's form type to the answer given when that form appears. Here
        ' the account setup form gets a name and number typed in, and OK is pressed.
        Dim colAnswers As New Dictionary(Of Type, Action(Of Windows.Forms.Form))
        colAnswers.Add(GetType(OTBrokerageUI2008.frmAccountSetup), Sub(f)
                                                                       f.Controls.Find("txtAccountName", True)(0).Text = "Margin"
                                                                       f.Controls.Find("txtAccountNumber", True)(0).Text = "M1"
                                                                       DirectCast(f.Controls.Find("cmdOk", True)(0), Windows.Forms.Button).PerformClick()
                                                                   End Sub)
        ' AnswerDialogs returns a Windows Forms timer. It is stopped in Finally whether or not the
        ' invoked handler throws.
        Dim oTimer As Windows.Forms.Timer = PriceDataTests.AnswerDialogs(colAnswers)
        Try
            ' The Broker Manager's Add Account (a setup of 10000 at a 50% margin).
            oClient.GetType().GetMethod("moNSManager_OnAccountAdd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oClient, Nothing)
        Finally
            oTimer.Stop()
        End Try
        ' The account is found by the name typed into the form. Its buying power is 10000 / 0.5 =
        ' 20000.
        Assert.Equal(10000 / 0.5, oClient.AccountCollection.Account("Margin").CurrentBP)
    End Sub

End Class
