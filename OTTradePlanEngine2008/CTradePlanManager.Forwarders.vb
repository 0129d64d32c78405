Option Explicit On

Imports AlbeTix

Partial Public Class CTradePlanManager

    ' The class's own code calls these interface members by their short names; they are
    ' implemented as ITradePlanManager_<name>.

    Private Function ActiveTradeplanSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, _
                                            ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer
        Return ITradePlanManager_ActiveTradeplanSymbols(sAccountName, asSymbols, asCountries, asExchanges, anSymbolTypes)
    End Function

    Private Function ActiveTradeplan(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                                     ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan
        Return ITradePlanManager_ActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    Private Function CloseTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                    ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
        Return ITradePlanManager_CloseTradePlan(sSymbol, sCountry, sExchange, nSymbolType, sError)
    End Function

    Private Function ReplaceOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, _
                                  ByVal dLevel As Double, ByVal bStopPrice As Boolean, ByRef sError As String) As Boolean
        Return ITradePlanManager_ReplaceOrder(oDP, nStep, nCondition, dLevel, bStopPrice, sError)
    End Function

    ''' <summary>The plan of the data's symbol, when only the editing flag is wanted.</summary>
    Private Function GetActiveTradePlan(ByVal oDP As CNSDPBase, ByRef bEditing As Boolean) As ITradePlan
        Dim nCurrentStep As Integer = -1
        Dim nCurrentCondition As Integer = -1
        Return GetActiveTradePlan(oDP, bEditing, nCurrentStep, nCurrentCondition)
    End Function

End Class

Partial Public Class CTradePlanManager

    ''' <summary>
    ''' Whether the condition's live order must be replaced at the broker: True when its stop or
    ''' limit price (rounded to the tick) differs from the levels just worked out in
    ''' tOrderDetails. The replacement keeps the live order's remaining quantity. False when the
    ''' broker no longer holds the order.
    ''' </summary>
    Private Function ReplaceOrder(ByVal oCondition As ITradePlanOrder, ByRef tOrderDetails As IBrokerClient.TypePlaceOrderDetails, _
                                  ByVal dTickSize As Double, ByVal dCurrentClose As Double) As Boolean
        If Not moClient.OpenOrderCollection.ContainsOrder(oCondition.OrderNumber) Then Return False
        Dim oOrder As IOrder = moClient.OpenOrderCollection.Order(oCondition.OrderNumber)
        tOrderDetails.fQuantity = oOrder.QuantityRemaining
        Dim bStopChanged As Boolean = COrderUtils.IsStopOrder(tOrderDetails.nOrderType) AndAlso _
            COrderUtils.RoundPrice(tOrderDetails.dStopPrice, dTickSize) <> COrderUtils.RoundPrice(oOrder.StopPrice, dTickSize)
        Dim bLimitChanged As Boolean = COrderUtils.IsLimitOrder(tOrderDetails.nOrderType) AndAlso _
            COrderUtils.RoundPrice(tOrderDetails.dLimitPrice, dTickSize) <> COrderUtils.RoundPrice(oOrder.LimitPrice, dTickSize)
        Return bStopChanged OrElse bLimitChanged
    End Function

End Class
