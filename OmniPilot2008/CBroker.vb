Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>
''' The pilot language's broker (OTOmniPilotLanguage2008.Broker) over the main program's brokerage
''' (INSBrokerage): the current broker and an account of it. Broker calls these on the IDE's thread.
''' </summary>
Friend Class CBroker

    Private moSignalWatch As IOTSignalWatch
    Private moWalkForward As IOTWalkForward
    ''' <summary>
    ''' Every callback registered in SetOTObjects reads this, and they are handed to Broker only in
    ''' the branch where it is not Nothing.
    ''' </summary>
    Private moBrokerage As INSBrokerage
    ''' <summary>
    ''' Cached account name; empty means AccountName resolves it from the current broker's default
    ''' account on its next call.
    ''' </summary>
    Private msAccount As String = ""

    ''' <summary>
    ''' Each call clears the cached account, so the first call after re-binding looks up the default
    ''' account again; passing Nothing for the brokerage tears the Broker link down instead of
    ''' registering callbacks.
    ''' </summary>
    Friend Sub SetOTObjects(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage)
        moSignalWatch = oSignalWatch
        moWalkForward = oWalkForward
        moBrokerage = oBrokerage
        msAccount = ""
        If oBrokerage Is Nothing Then
            Broker._TerminateBrokerage()
        Else
            Broker._InitializeBrokerage(AddressOf BrokerName, AddressOf AccountName, AddressOf SetBroker, AddressOf ResetAccount, _
                AddressOf DisplayBroker, AddressOf Accounts, AddressOf AddAccount, AddressOf DeleteAccount, AddressOf ExecuteTradePlan, _
                AddressOf TradeplanState, AddressOf OpenPositions, AddressOf Orders, AddressOf ActiveTradeplans, AddressOf Margin, _
                AddressOf TheoreticalBuyingPower, AddressOf BuyingPower, AddressOf Equity, AddressOf Cash, AddressOf CloseTradeplan)
        End If
    End Sub

    ''' <summary>
    ''' Logs only when the brokerage filled sError, so callers can call this after every brokerage
    ''' call, for example "SetBroker: &lt;error text&gt;" at critical importance.
    ''' </summary>
    Private Sub LogError(ByVal sAction As String, ByVal sError As String)
        If Len(sError) > 0 Then CUtil.LogActionOP(sAction & ": " & sError, _CMisc.enuLogImportance.enuCritical)
    End Sub

    Private Function BrokerName() As String
        Return moBrokerage.CurrentBroker
    End Function

    Private Function AccountName() As String
        ' Filled lazily and kept until SetBroker succeeds, DeleteAccount removes the cached
        ' account, or SetOTObjects runs; if the default comes back empty it is looked up again on
        ' the next call.
        If Len(msAccount) = 0 Then msAccount = moBrokerage.DefaultAccount(BrokerName())
        Return msAccount
    End Function

    Private Function SetBroker(ByVal sBroker As String, ByVal sAccount As String) As Boolean
        Dim sError As String = ""
        ' An empty account means the new broker's default account.
        If Len(sAccount) = 0 Then sAccount = moBrokerage.DefaultAccount(sBroker)
        Dim bOK As Boolean = moBrokerage.SetDefaultBroker(sBroker, sAccount, sError)
        LogError("SetBroker", sError)
        ' The cache changes only on success, so a failed switch leaves the previous account in
        ' place.
        If bOK Then msAccount = sAccount
        Return bOK
    End Function

    Private Function ResetAccount(ByVal sAccount As String) As Boolean
        Dim sError As String = ""
        ' Acts on the named account, not the cached one, and leaves the cache unchanged.
        Dim bOK As Boolean = moBrokerage.ResetAccount(BrokerName(), sAccount, sError)
        LogError("ResetAccount", sError)
        Return bOK
    End Function

    Private Sub DisplayBroker()
        moBrokerage.ShowPositions(BrokerName())
    End Sub

    Private Function Accounts() As String()
        Dim asNames() As String = Nothing
        ' Returns an empty array rather than Nothing when the count is zero or negative or no
        ' names come back.
        If moBrokerage.AccountNames(BrokerName(), asNames) <= 0 OrElse asNames Is Nothing Then Return New String() {}
        Return asNames
    End Function

    Private Function AddAccount(ByVal sAccount As String, ByVal dCash As Double, ByVal tCommissions As IAccount.TypeAccountCommission, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean) As Boolean
        Dim sError As String = ""
        Dim bOK As Boolean = moBrokerage.AddAccount(BrokerName(), sAccount, sAccount, dCash, tCommissions, dMargin, bDefaultAccount, sError)
        LogError("AddAccount", sError)
        Return bOK
    End Function

    Private Function DeleteAccount(ByVal sAccount As String) As Boolean
        Dim sError As String = ""
        Dim bOK As Boolean = moBrokerage.DeleteAccount(BrokerName(), sAccount, sError)
        LogError("DeleteAccount", sError)
        ' Case-insensitive match: deleting the cached account empties the cache, so AccountName
        ' falls back to the default account next time.
        If bOK AndAlso StrComp(sAccount, msAccount, CompareMethod.Text) = 0 Then msAccount = ""
        Return bOK
    End Function

    ''' <summary>Buys or sells through the trade plan sTradePlan; with bTradeplanSpecifiesQuantity the plan sizes the order.</summary>
    Private Function ExecuteTradePlan(ByVal sTradePlan As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal sSymbol As String, ByVal sCountry As String, ByVal bTradeplanSpecifiesQuantity As Boolean, ByVal fQuantity As Single) As Boolean
        Dim sError As String = ""
        Dim bOK As Boolean
        ' When the plan sizes the order, fQuantity is not passed on.
        If bTradeplanSpecifiesQuantity Then
            bOK = moBrokerage.CreateTradePlanEx(BrokerName(), sTradePlan, AccountName(), sSymbol, sCountry, nOrderAction, sError)
        Else
            bOK = moBrokerage.CreateTradePlan(BrokerName(), sTradePlan, AccountName(), sSymbol, sCountry, nOrderAction, fQuantity, sError)
        End If
        ' The action text is the plan and symbol, e.g. "Plan1 MSFT: <error>".
        LogError(sTradePlan & " " & sSymbol, sError)
        Return bOK
    End Function

    Private Function TradeplanState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlan.TypeTradePlanState
        Return moBrokerage.TradeplanState(BrokerName(), AccountName(), sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
    End Function

    Private Function OpenPositions() As IPosition()
        Dim asSymbols() As String = Nothing, asCountries() As String = Nothing, asExchanges() As String = Nothing, anTypes() As enuSymbolType = Nothing
        ' The four arrays are parallel: index i of each describes the same open position.
        Dim nCount As Integer = moBrokerage.OpenPositionSymbols(BrokerName(), AccountName(), asSymbols, asCountries, asExchanges, anTypes)
        ' Math.Max keeps the upper bound at -1 for a count of zero or less, giving an empty array;
        ' a count of 3 gives slots 0 to 2, and the loop then does not run for counts below 1.
        Dim aoPositions(Math.Max(nCount, 0) - 1) As IPosition
        For i As Integer = 0 To nCount - 1
            aoPositions(i) = moBrokerage.OpenPosition(BrokerName(), AccountName(), asSymbols(i), asCountries(i), asExchanges(i), anTypes(i))
        Next
        Return aoPositions
    End Function

    Private Function Orders() As IOrder()
        Dim asSymbols() As String = Nothing, asCountries() As String = Nothing, asExchanges() As String = Nothing, anTypes() As enuSymbolType = Nothing
        ' Each symbol can carry several orders, so they are collected in a list rather than a
        ' fixed array.
        Dim nCount As Integer = moBrokerage.OpenOrderSymbols(BrokerName(), AccountName(), asSymbols, asCountries, asExchanges, anTypes)
        Dim colOrders As New List(Of IOrder)
        For i As Integer = 0 To nCount - 1
            Dim aoOrders() As IOrder = Nothing
            ' Only symbols whose order count is positive are added; the result is a flat array
            ' across all symbols and is empty, not Nothing, when none match.
            If moBrokerage.OpenOrders(BrokerName(), AccountName(), asSymbols(i), asCountries(i), asExchanges(i), anTypes(i), aoOrders) > 0 Then colOrders.AddRange(aoOrders)
        Next
        Return colOrders.ToArray()
    End Function

    Private Function ActiveTradeplans() As ITradePlan()
        Dim asSymbols() As String = Nothing, asCountries() As String = Nothing, asExchanges() As String = Nothing, anTypes() As enuSymbolType = Nothing
        Dim nCount As Integer = moBrokerage.ActiveTradeplanSymbols(BrokerName(), AccountName(), asSymbols, asCountries, asExchanges, anTypes)
        ' Same bound handling as in OpenPositions: a count of zero or less yields an empty array.
        Dim aoPlans(Math.Max(nCount, 0) - 1) As ITradePlan
        For i As Integer = 0 To nCount - 1
            aoPlans(i) = moBrokerage.ActiveTradeplan(BrokerName(), AccountName(), asSymbols(i), asCountries(i), asExchanges(i), anTypes(i))
        Next
        Return aoPlans
    End Function

    ''' <summary>
    ''' The account is looked up on every call, so each of Margin, TheoreticalBuyingPower,
    ''' BuyingPower, Equity and Cash reads fresh values.
    ''' </summary>
    Private Function CurrentAccount() As IAccount
        Return moBrokerage.Account(BrokerName(), AccountName())
    End Function

    Private Function Margin() As Double
        Return CurrentAccount().Margin
    End Function

    ''' <summary>The buying power the account started the day with.</summary>
    Private Function TheoreticalBuyingPower() As Double
        Return CurrentAccount().MorningBP
    End Function

    Private Function BuyingPower() As Double
        Return CurrentAccount().CurrentBP
    End Function

    Private Function Equity() As Double
        Return CurrentAccount().CurrentEquity
    End Function

    Private Function Cash() As Double
        Return CurrentAccount().CurrentCash
    End Function

    ''' <summary>Closes the active trade plan of sSymbol; Nothing closes every trade plan of the account.</summary>
    Private Function CloseTradeplan(ByVal sSymbol As String) As Boolean
        Dim sError As String = ""
        Dim bOK As Boolean
        ' Only Nothing selects the whole account; an empty string goes through the symbol search
        ' like any other symbol.
        If sSymbol Is Nothing Then
            ' This call takes the account name but no broker name.
            bOK = moBrokerage.CloseAllTradePlansInAccount(AccountName(), sError)
        Else
            Dim asSymbols() As String = Nothing, asCountries() As String = Nothing, asExchanges() As String = Nothing, anTypes() As enuSymbolType = Nothing
            ' The symbol's country, exchange and type come from the active trade plan list, so the
            ' caller supplies only the symbol.
            Dim nCount As Integer = moBrokerage.ActiveTradeplanSymbols(BrokerName(), AccountName(), asSymbols, asCountries, asExchanges, anTypes)
            For i As Integer = 0 To nCount - 1
                ' Case-insensitive and only the first match is closed; with no match bOK stays
                ' False and sError stays empty, so nothing is logged.
                If StrComp(asSymbols(i), sSymbol, CompareMethod.Text) = 0 Then
                    bOK = moBrokerage.CloseTradePlan(asSymbols(i), asCountries(i), asExchanges(i), anTypes(i), sError)
                    Exit For
                End If
            Next
        End If
        LogError("CloseTradeplan", sError)
        Return bOK
    End Function

End Class
