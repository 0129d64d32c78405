' Declares the brokerage facade. It covers choosing a default broker and account, checking a
' connection, managing accounts and trade plans, and querying open orders, positions and trade
' plans. Most members take a broker name, usually followed by an account name. Symbol, country,
' exchange and symbol type together identify one security. The calls that change accounts or trade
' plans return Boolean and pass message text back through a ByRef error string, while the list
' queries fill ByRef arrays and return an Integer.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("5EDE4277-AD2B-4D0C-922F-BD6017689B30")> _
Public Interface INSBrokerage

    ''' <summary>
    ''' Fills the ByRef array with broker names and returns an Integer; the same
    ''' fill-array-and-return-Integer shape recurs in AccountNames and the symbol lists below.
    ''' </summary>
    Function BrokerList(ByRef asBrokers As String()) As Integer
    ''' <summary>
    ''' Returns Boolean and passes failure text back through sError, the shape shared by the close,
    ''' create, add, delete and reset calls below.
    ''' </summary>
    Function SetDefaultBroker(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean

    Function BrokerageDBPath() As String

    Function Connected(ByVal sBroker As String) As Boolean

    ' Trade plans
    Function CloseTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
    ''' <summary>
    ''' Together with CloseTradePlan above, scope widens from one security to one account to all
    ''' trade plans; CloseTradePlan itself takes no broker or account name.
    ''' </summary>
    Function CloseAllTradePlansInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function CloseAllTradePlans(ByRef sError As String) As Boolean
    ''' <summary>
    ''' CreateTradePlan carries an explicit Single quantity, while CreateTradePlanEx has the same
    ''' parameters without fQuantity, so the quantity for the Ex form is left to the implementer.
    ''' </summary>
    Function CreateTradePlan(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean
    Function CreateTradePlanEx(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByRef sError As String) As Boolean

    ' Accounts
    Function Account(ByVal sBroker As String, ByVal sAccountName As String) As IAccount
    ''' <summary>
    ''' Commission settings go in ByRef as an IAccount.TypeAccountCommission structure, while cash
    ''' and margin are Doubles and bDefaultAccount is a plain flag.
    ''' </summary>
    Function AddAccount(ByVal sBroker As String, ByVal sAccountName As String, _
                        ByVal sAccountNumber As String, ByVal dCash As Double, _
                        ByRef tCommissions As IAccount.TypeAccountCommission, _
                        ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByRef sError As String) As Boolean
    ''' <summary>
    ''' Delete and reset identify the account by broker and account name only, not by account
    ''' number.
    ''' </summary>
    Function DeleteAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function ResetAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean

    ' Open orders, open positions
    Function OpenOrders(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                        ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef aoOpenOrders() As IOrder) As Integer
    ''' <summary>
    ''' OpenOrders above hands back any number of orders through a ByRef array plus a count, whereas
    ''' OpenPosition returns a single IPosition for the security.
    ''' </summary>
    Function OpenPosition(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                          ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPosition

    ' Trade plans
    Function ActiveTradeplan(ByVal sBroker As String, ByVal sAccountName As String, _
                             ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                             ByVal nSymbolType As enuSymbolType) As ITradePlan
    ''' <summary>
    ''' Fills four ByRef arrays with the symbol, country, exchange and symbol-type fields that
    ''' identify a security elsewhere in this interface, and returns an Integer; OpenPositionSymbols
    ''' and OpenOrderSymbols share this shape.
    ''' </summary>
    Function ActiveTradeplanSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                                    ByRef asSymbols As String(), ByRef asCountries As String(), ByRef asExchanges As String(), ByRef anSymbolTypes As enuSymbolType()) As Integer
    ' Accounts
    Function AccountNames(ByVal sBroker As String, ByRef asAccountNames As String()) As Integer
    ' open positions
    Function OpenPositionSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                                 ByRef asSymbols As String(), ByRef asCountries As String(), ByRef asExchanges As String(), ByRef anSymbolTypes As enuSymbolType()) As Integer
    Function OpenOrderSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                              ByRef asSymbols As String(), ByRef asCountries As String(), ByRef asExchanges As String(), ByRef anSymbolTypes As enuSymbolType()) As Integer

    ''' <summary>
    ''' Count-only counterparts of the list queries, each scoped by broker and account.
    ''' </summary>
    Function NumActiveTradeplans(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumOpenPositions(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumOpenOrders(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsLong(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsActive(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsPending(ByVal sBroker As String, ByVal sAccountName As String) As Integer

    ''' <summary>
    ''' Both take only a broker name, unlike the account-scoped queries around them.
    ''' </summary>
    Function DefaultAccount(ByVal sBroker As String) As String
    Function DefaultRoute(ByVal sBroker As String) As String

    Sub ShowPositions(ByVal sBroker As String)

    ''' <summary>
    ''' The only query here that also takes periodicity and compression, and it returns an
    ''' ITradePlan.TypeTradePlanState value rather than the ITradePlan object that ActiveTradeplan
    ''' gives.
    ''' </summary>
    Function TradeplanState(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlan.TypeTradePlanState

    ''' <summary>
    ''' Read-only here; among the declared members, SetDefaultBroker is the one that takes a broker
    ''' name to make default.
    ''' </summary>
    ReadOnly Property CurrentBroker() As String

End Interface
