' Runs a game trading session. StartGameSession opens one with a date, starting capital, default
' quantity and auto-execution flag, and EndGameSession closes it. The other members make deposits,
' read cash, longs, shorts, margin and equity through ByRef arguments, show account, position,
' order and result views, and expose the session's account name and broker client.
Imports Livecharts.Interface

<System.Runtime.InteropServices.Guid("2DB1CE5D-AE94-4F64-B2D5-10AD1E64BD7F")> _
Public Interface IGameControl
    Inherits IDisposable
    Sub StartGameSession(ByVal dGameDate As Date, ByVal dStartingCapital As Double, _
    ByVal fQuantity As Single, ByVal bAutoTPExecution As Boolean)
    Sub EndGameSession()
    Sub MakeDeposit(ByVal dDeposit As Double)
    Sub GetAccountValues(ByRef dCash As Double, ByRef dLongs As Double, ByRef dShorts As Double, _
    ByRef dMargin As Double, ByRef dEquity As Double)
    Sub ShowEndResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Sub ShowNotifications()
    Property AutoTPExecution() As Boolean
    Property DefaultQuantity() As Single
    ReadOnly Property GameModeAccountName() As String
    ReadOnly Property Client() As IBrokerClient
End Interface
