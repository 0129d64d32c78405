' Runs a game-mode session for one account on a paper broker client. StartGameSession resets that
' account's stored orders, positions, cash, commissions and transactions while the client is
' disconnected, then reconnects and clears fulcrums and the account's trade plans. While
' connected, GetAccountValues totals open positions and ShowEndResults closes the played symbol
' and shows a results form. EndGameSession removes the account's orders, positions and plans again
' and disconnects, and Dispose calls it. StartGameSession must run before ShowEndResults, because
' the starting balance it saves is the baseline for the final profit figure.
Imports System.Windows.Forms
Imports dao
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008.modMathUtils

Friend Class CGameControl
    Implements IGameControl

#Region " Class Variables "

    Private moPaperClient As IBrokerClient
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private moNotifyManager As CNotificationManager
    Private moBrokerageDB As Database
    ''' <summary>
    ''' Starting capital saved by StartGameSession; ShowEndResults subtracts it from the final cash
    ''' to get the profit or loss.
    ''' </summary>
    Private mdStartBalance As Double
    Private mdBorrowed As Double
    ''' <summary>
    ''' Set by StartGameSession and also writable through the DefaultQuantity property.
    ''' </summary>
    Private mfDefaultQuantity As Single
    Private mbAutoTPExecution As Boolean
    ''' <summary>
    ''' The results form is kept so that a later ShowEndResults or Dispose can close the one already
    ''' open.
    ''' </summary>
    Private moGameResults As frmGameEnd
#End Region

#Region " Construction Code "

    ''' <summary>
    ''' Only stores the references; no connection or database work happens until a session is
    ''' started.
    ''' </summary>
    Friend Sub New(ByVal oDataManager As IDataManager, _
               ByVal oAnalyzeManager As IAnalyzeManager, _
               ByVal oPaperClient As IBrokerClient, _
               ByVal oOTUtility As IOTUtility, _
               ByVal oNotifyManager As CNotificationManager, _
               ByVal oBrokerageDB As Database)

        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moPaperClient = oPaperClient
        moOTUtility = oOTUtility
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB

    End Sub

    ''' <summary>
    ''' EndGameSession runs before the client reference is cleared, because it exits at once when
    ''' the client is Nothing and the game rows would then be left in place.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose

        EndGameSession()

        If moGameResults Is Nothing = False Then
            moGameResults.Close()
            moGameResults = Nothing
        End If
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moPaperClient = Nothing
        moBrokerageDB = Nothing

        System.GC.SuppressFinalize(Me)

    End Sub
#End Region

#Region "IGameControl Properties"

    Private Property AutoTPExecution() As Boolean Implements IGameControl.AutoTPExecution

        Get
            AutoTPExecution = mbAutoTPExecution
        End Get

        Set(ByVal Value As Boolean)
            mbAutoTPExecution = Value
        End Set

    End Property

    Private Property DefaultQuantity() As Single Implements IGameControl.DefaultQuantity

        Get
            DefaultQuantity = mfDefaultQuantity
        End Get

        Set(ByVal Value As Single)
            mfDefaultQuantity = Value
        End Set

    End Property

    Private ReadOnly Property GameModeAccountName() As String Implements IGameControl.GameModeAccountName

        Get
            ' All game methods look up the account by this shared name, so it is the single key
            ' tying orders, positions, plans and the account together.
            GameModeAccountName = CAccountData.GameModeAccountName
        End Get

    End Property

    Private ReadOnly Property Client() As IBrokerClient Implements IGameControl.Client

        Get
            Client = moPaperClient
        End Get

    End Property

#End Region

#Region " IGameControl Function "
    ''' <summary>
    ''' Every database edit sits between Disconnect and Connect, and goes straight to the database
    ''' through the data classes rather than through the client.
    ''' </summary>
    Private Sub StartGameSession(ByVal dGameDate As Date, _
                                 ByVal dStartingCapital As Double, _
                                 ByVal fQuantity As Single, _
                                 ByVal bAutoTPExecution As Boolean) _
                                  Implements IGameControl.StartGameSession

        Dim oOrderData As COrderData
        Dim oPositionData As CPositionData
        Dim oAccountData As CAccountData
        Dim oAccounts As IAccountCollection
        Dim oAccount As IAccount
        Dim tAccountComm As IAccount.TypeAccountCommission

        mdStartBalance = dStartingCapital
        mfDefaultQuantity = fQuantity
        mbAutoTPExecution = bAutoTPExecution

        moPaperClient.Disconnect()

        ' Each data object is bound to the client's name and the shared database and is disposed
        ' once the account is written back.
        oOrderData = New COrderData(moPaperClient.Name, moBrokerageDB)
        oPositionData = New CPositionData(moPaperClient.Name, moBrokerageDB)
        oAccountData = New CAccountData(moPaperClient.Name, moBrokerageDB)

        oAccounts = New CAccountCollection

        ' Only rows of the game account are removed; rows of other accounts stay.
        oOrderData.RemoveAllByAccount(CAccountData.GameModeAccountName)
        oPositionData.RemoveAllByAccount(CAccountData.GameModeAccountName)

        ' Load fills the collection with the stored accounts, and the game account is then looked
        ' up by name and given its own name as number and name.
        oAccountData.Load(oAccounts)
        oAccount = oAccounts.Account(CAccountData.GameModeAccountName)
        oAccount.AccountNumber = CAccountData.GameModeAccountName
        oAccount.AccountName = CAccountData.GameModeAccountName

        ' Cash, buying power and equity all start equal to the capital; for example 10000 starting
        ' capital gives 10000 in each.
        oAccount.CurrentCash = mdStartBalance
        oAccount.CurrentBP = oAccount.CurrentCash
        oAccount.CurrentEquity = oAccount.CurrentCash
        oAccount.Margin = 0.01

        ' Every commission rate is zero, so game trades carry no commission; fields not set here
        ' keep their default values.
        With tAccountComm
            .dCommissionStocks = 0
            .nCommissionTypeStocks = enuCalculationMethod.PerShare
            .nCommissionReferenceStocks = IAccount.enuCommissionReference.MarketValue
            .dCommissionFunds = 0
            .nCommissionTypeFunds = enuCalculationMethod.PerShare
            .dCommissionFutures = 0
            .nCommissionTypeFutures = enuCalculationMethod.PerShare
            .nCommissionReferenceFutures = IAccount.enuCommissionReference.MarketValue
            .dCommissionOptions = 0
            .nCommissionTypeOptions = enuCalculationMethod.PerShare
        End With

        oAccount.SetCommissions(tAccountComm)

        ' The old history is cleared and replaced by one deposit of the starting capital dated on
        ' the game date.
        oAccount.ClearTransactions()
        oAccount.AddTransaction(dGameDate, _
                                IAccount.enuTransactionType.Deposit, _
                                dStartingCapital, _
                                "")

        ' The account is written back before the data objects are disposed.
        oAccountData.Update(oAccount)

        Call oOrderData.Dispose()
        Call oPositionData.Dispose()
        Call oAccountData.Dispose()

        moPaperClient.Connect("", "", "", "", 0, 0, 0, 0.0F, "", "", "")

        ' Fulcrums and the game account's trade plans are cleared through the client's trade plan
        ' manager once it is connected again.
        moPaperClient.TradePlanManager.FulcrumManager.ClearFulcrums()
        moPaperClient.TradePlanManager.RemovePlansByAccount(CAccountData.GameModeAccountName)

    End Sub

    Private Sub EndGameSession() Implements IGameControl.EndGameSession

        ' Does nothing when there is no client or it is not connected, so a second call, such as
        ' from Dispose after an explicit end, exits early because the first one disconnected.
        If moPaperClient Is Nothing = False Then
            If moPaperClient.Connected = False Then Exit Sub

            Dim oOrderData As COrderData
            Dim oPositionData As CPositionData

            oOrderData = New COrderData(moPaperClient.Name, moBrokerageDB)
            oPositionData = New CPositionData(moPaperClient.Name, moBrokerageDB)

            ' Unlike StartGameSession, the account's cash and transactions are not reset here.
            oOrderData.RemoveAllByAccount(CAccountData.GameModeAccountName)
            oPositionData.RemoveAllByAccount(CAccountData.GameModeAccountName)
            moPaperClient.TradePlanManager.RemovePlansByAccount(CAccountData.GameModeAccountName)

            Call oOrderData.Dispose()
            Call oPositionData.Dispose()

            moPaperClient.Disconnect()

        End If

    End Sub

    ''' <summary>
    ''' Adds to the cash of the in-memory account held by the client; buying power, equity and the
    ''' transaction list are not changed and nothing is written to the database here.
    ''' </summary>
    Private Sub MakeDeposit(ByVal dDeposit As Double) Implements IGameControl.MakeDeposit

        Dim oAccount As IAccount

        oAccount = moPaperClient.AccountCollection.Account(CAccountData.GameModeAccountName)
        oAccount.CurrentCash += dDeposit

    End Sub

    ''' <summary>
    ''' When the client is missing or disconnected the ByRef outputs keep whatever the caller passed
    ''' in; otherwise long, short and margin totals restart at zero.
    ''' </summary>
    Private Sub GetAccountValues(ByRef dCash As Double, _
                                 ByRef dLongs As Double, _
                                 ByRef dShorts As Double, _
                                 ByRef dMargin As Double, _
                                 ByRef dEquity As Double) Implements IGameControl.GetAccountValues

        Dim oPosition As IPosition
        Dim oAccount As IAccount

        If moPaperClient Is Nothing = False Then
            If moPaperClient.Connected = False Then Exit Sub

            oAccount = moPaperClient.AccountCollection.Account(CAccountData.GameModeAccountName)

            dCash = oAccount.CurrentCash
            dEquity = oAccount.CurrentEquity
            dLongs = 0
            dShorts = 0
            dMargin = 0

            For Each oPosition In moPaperClient.OpenPositionCollection.Positions
                ' A positive closeable quantity counts as long, a negative one as short, and zero
                ' counts as neither; futures add only their realized P/L.
                If oPosition.CloseableQuantity > 0 Then
                    If oPosition.SymbolType = enuSymbolType.Futures Then
                        dLongs += oPosition.RealizedPL
                    Else
                        ' For example a long of 100 at 20 with realized P/L 50 adds 2000 + 50 =
                        ' 2050.
                        dLongs += (oPosition.EntryPrice * oPosition.CloseableQuantity) + oPosition.RealizedPL
                    End If
                End If

                If oPosition.CloseableQuantity < 0 Then
                    If oPosition.SymbolType = enuSymbolType.Futures Then
                        dShorts += oPosition.RealizedPL
                    Else
                        ' The quantity is negative here, so the total goes negative: a short of
                        ' 100 at 20 with realized P/L 50 adds -2000 - 50 = -2050.
                        dShorts += (oPosition.EntryPrice * oPosition.CloseableQuantity) - oPosition.RealizedPL
                    End If
                End If

                ' Margin is summed only over futures positions.
                If oPosition.SymbolType = enuSymbolType.Futures Then dMargin += oPosition.Margin

                ' The chart of every open position is refreshed as a side effect of reading the
                ' values.
                moOTUtility.RefreshChart(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)
            Next
        End If

    End Sub

    Private Sub ShowEndResults(ByVal sSymbol As String, _
                               ByVal sCountry As String, _
                               ByVal sExchange As String, _
                               ByVal nSymbolType As enuSymbolType) _
                               Implements IGameControl.ShowEndResults

        Dim dEndBalance As Double
        Dim dPL As Double
        Dim nTotalTrades As Integer
        Dim nWinners As Integer
        Dim fWinningPercent As Single
        Dim oPosition As IPosition
        Dim oAccount As IAccount
        Dim oSymbol As INSSymbol

        If moPaperClient Is Nothing = False Then
            If moPaperClient.Connected = False Then Exit Sub

            moOTUtility.GetSymbolInfo(sSymbol, "", oSymbol)
            ' The given symbol is closed for the game account before history is counted.
            moPaperClient.ClosePosition(CAccountData.GameModeAccountName, sSymbol, sCountry, sExchange, nSymbolType, False, "")

            For Each oPosition In moPaperClient.HistPositionCollection.Positions
                nTotalTrades += 1
                ' A trade counts as a winner when CompareDoubles, at tolerance 0.00001, returns 0
                ' or more against zero, so break-even trades count as winners.
                If CompareDoubles(oPosition.RealizedPL, 0.0, 0.00001) >= 0 Then nWinners += 1
            Next oPosition

            ' Guards the division; with no history the percentage stays 0. Three winners out of
            ' four give 75.
            If nTotalTrades > 0 Then
                fWinningPercent = CSng((nWinners / nTotalTrades) * 100)
            End If

            oAccount = moPaperClient.AccountCollection.Account(CAccountData.GameModeAccountName)
            dEndBalance = oAccount.CurrentCash

            ' Profit uses cash only, so any positions still open elsewhere are not valued; start
            ' 10000 and end cash 11250 give 1250.
            dPL = dEndBalance - mdStartBalance

            ' Any earlier results form is closed first so only one stays open.
            If moGameResults Is Nothing = False Then
                moGameResults.Close()
                moGameResults = Nothing
            End If

            moGameResults = New frmGameEnd
            moGameResults.ShowResults(sSymbol, mdStartBalance, dEndBalance, dPL, fWinningPercent)

        End If
    End Sub

    ''' <summary>
    ''' This and the three methods after it pass the request to the client only when it exists and
    ''' is connected, and otherwise do nothing.
    ''' </summary>
    Private Sub ShowAccountInfo() Implements IGameControl.ShowAccountInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowAccountInfo()
        End If

    End Sub

    Private Sub ShowPositionInfo() Implements IGameControl.ShowPositionInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowPositionInfo()
        End If

    End Sub

    Private Sub ShowOrderInfo() Implements IGameControl.ShowOrderInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowOrderInfo()
        End If

    End Sub

    Private Sub ShowNotifications() Implements IGameControl.ShowNotifications

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowNotifications()
        End If

    End Sub

#End Region
End Class
