Imports AlbeTix
Imports OTTradePlanEngine2008
Imports OTBrokerageUtility2008
Imports OTBrokerageUI2008
Imports OTUtility2008

Partial Public Class CPaperClient
    Implements IBrokerClient, IOTDataNotifyTicks, INSAnalyzeNotify

    ' Collections to manage as the running accounts, etc
    Private mcolAccounts As IAccountCollection
    ''' <summary>
    ''' Open orders can be cancelled or edited. Only orders in mcolHistOrders can be deleted.
    ''' </summary>
    Private mcolOpenOrders As IOrderCollection
    Private mcolHistOrders As IOrderHistoryList
    Private mcolOpenPositions As IPositionCollection
    Private mcolHistPositions As IPositionHistoryList
    ''' <summary>
    ''' Acknowledging a notification moves it from mcolOpenNotifications to
    ''' mcolHistNotifications.
    ''' </summary>
    Private mcolOpenNotifications As IOrderNotificationCollection
    Private mcolHistNotifications As IOrderNotificationCollection

    Private moOrderData As COrderData
    Private moNotificationData As COrderNotificationData
    Private moOTUtility As IOTUtility
    Private moDataManager As IDataManager

    Private WithEvents moNSManager As frmBrokerManager
    Private moNotifyManager As CNotificationManager

    ''' <summary>
    ''' Its acknowledgement event drives the move of a notification from open to history.
    ''' </summary>
    Private WithEvents moNotifyConfirm As frmNotifyConfirm

    ' The following section implements the Native Broker Manager Interface - this is for handling the client-side interface.
    Private Sub moNSManager_OnTransactionAdd(ByVal sAccountName As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnTransactionAdd"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim frmNewCash As New frmCash
            Dim nDialogResult As DialogResult
            Dim oAccount As IAccount
            Dim uTrans As IAccount.TypeAccountTransaction
            Dim uTransType As IAccount.TypeAccountTransaction

            ' For an unknown account nothing is shown. Transactions(0), the opening balance,
            ' supplies the date bound for the form.
            If mcolAccounts.ContainsAccount(sAccountName) = True Then

                oAccount = mcolAccounts.Account(sAccountName)

                ' This is a request to add a new cash transaction to the account.
                ' Display the cash form.
                frmNewCash.Initialize(uTransType, oAccount.CurrentCash, False, False, oAccount.Transactions(0).dTransDate)

                ' Display the form:
                nDialogResult = frmNewCash.ShowDialog(moNSManager)

                ' Check for OK click:
                If nDialogResult = Windows.Forms.DialogResult.OK Then

                    frmNewCash.GetValues(uTrans)

                    ' Check the transaction type.  We only update cash here as the other transaction types
                    ' merely modify the basis and Interest/withdrawal types act similar to a corresponding
                    ' deposit or withrawal.
                    With oAccount
                        ' Only these three types move CurrentCash, and interest is subtracted
                        ' just like a withdrawal. Example: cash 1000 plus a deposit of 250
                        ' gives 1250; a withdrawal or interest of 250 gives 750. Any other
                        ' type is only recorded.
                        Select Case uTrans.nTransType
                            Case IAccount.enuTransactionType.cashDeposit
                                .CurrentCash += uTrans.dAmount
                            Case IAccount.enuTransactionType.cashInterest, IAccount.enuTransactionType.cashWithdrawal
                                .CurrentCash -= uTrans.dAmount
                        End Select

                        ' Put the new transaction in the account.
                        .AddTransaction(uTrans.dTransDate, uTrans.nTransType, uTrans.dAmount, uTrans.sMemo)

                        ' This runs after both the cash change and AddTransaction, so the
                        ' saved account holds the new balance together with the new
                        ' transaction.
                        UpdateAccount(oAccount, False)

                    End With

                End If

            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            ' This is reached only when FilterNativeException returned True. The filter runs
            ' before the stack unwinds, which is why GetExceptionPointers and sNativeInfo can
            ' be read there. Any other exception propagates to the caller.
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)
        Const PROCEDURE_NAME As String = "moNSManager_OnTransactionDelete"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oAccount As IAccount

            ' An unknown account name is ignored.
            If mcolAccounts.ContainsAccount(sAccountName) = True Then

                oAccount = mcolAccounts.Account(sAccountName)

                ' Check the transaction type.  We only update cash here as the other transaction types
                ' merely modify the basis and Interest/withdrawal types act similar to a corresponding
                ' deposit or withrawal.
                With oAccount
                    ' The cash effect is reversed while the transaction is still at this
                    ' index. After DeleteTransaction the number no longer refers to it.
                    ' Example: cash 1000, deleting a deposit of 200 gives 800; deleting a
                    ' withdrawal or interest of 200 gives 1200.
                    Select Case .Transactions(nTransactionNumber).nTransType
                        Case IAccount.enuTransactionType.cashDeposit
                            ' Adding or removing normal cash.  Revised:
                            .CurrentCash = .CurrentCash - .Transactions(nTransactionNumber).dAmount
                        Case IAccount.enuTransactionType.cashInterest, IAccount.enuTransactionType.cashWithdrawal
                            ' Adding or removing normal cash.  Interest and withdrawal are actually
                            ' subtracted from the account balance.
                            .CurrentCash = .CurrentCash + .Transactions(nTransactionNumber).dAmount
                    End Select

                    ' Remove the transaction from the account.
                    .DeleteTransaction(nTransactionNumber)
                    ' 20060901
                    UpdateAccount(oAccount, False)
                End With

            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            ' This uses the same filtered logging as every handler in this class.
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)
        Const PROCEDURE_NAME As String = "moNSManager_OnTransactionEdit" '20060817

        Dim sNativeInfo As String = String.Empty

        Try

            Dim dNow As Date
            Dim bIsOpeningBalance As Boolean
            ' Display
            Dim frmEditCash As New frmCash
            Dim nDialogResult As DialogResult
            ' Transaction
            Dim oAccount As IAccount
            Dim uNewTrans As IAccount.TypeAccountTransaction

            ' An unknown account name is ignored.
            If mcolAccounts.ContainsAccount(sAccountName) = True Then

                oAccount = mcolAccounts.Account(sAccountName)

                ' If "transaction 0", the opening balance, gets messed with in some weird way, then
                ' the theory is that we should disable the transaction date in the control.  Just make it
                ' the current date.
                bIsOpeningBalance = (nTransactionNumber = 0)
                ' Transaction 0 is the opening balance. Its date bound is the date of
                ' transaction 1, or Now when it is the only transaction.
                If bIsOpeningBalance = True Then
                    ' If it the opening balance modifying transaction, set the transaction date to the EARLIEST
                    ' possible time a transaction could have happened.  This should be the second transaction
                    ' if it's available.
                    If oAccount.NumTransactions > 1 Then
                        ' NumTransactions > 1 guarantees that index 1 exists.
                        dNow = oAccount.Transactions(1).dTransDate
                    Else
                        ' No other transactions in the account
                        dNow = Now
                    End If
                Else
                    ' Not the opening balance transaction
                    dNow = oAccount.Transactions(0).dTransDate
                End If

                ' Initialize the cash form with the transaction being edited.
                frmEditCash.Initialize(oAccount.Transactions(nTransactionNumber), oAccount.CurrentCash, True, bIsOpeningBalance, dNow)

                ' Display the form:
                nDialogResult = frmEditCash.ShowDialog(moNSManager)

                ' Check for OK click:
                If nDialogResult = Windows.Forms.DialogResult.OK Then

                    ' Get the edited transaction values from the form.
                    frmEditCash.GetValues(uNewTrans)

                    ' If this is the opening balance editing row, then some special logic is required, because 
                    ' interest and withdrawals are implicitly NEGATIVE interest and withdrawals with this balance.
                    If nTransactionNumber = 0 Then
                        ' Assign it to the account's opening balance
                        oAccount.OpeningBalance = uNewTrans.dAmount
                    End If

                    ' Check the transaction type.  We only update cash here as the other transaction types
                    ' merely modify the basis and Interest/withdrawal types act similar to a corresponding
                    ' deposit or withrawal.
                    With oAccount
                        ' Adjust the account balance to the new transaction type
                        Select Case uNewTrans.nTransType
                            ' The new amount is applied here and the old one is reversed
                            ' below, reading the stored transaction before EditTransaction
                            ' overwrites it. Swapping EditTransaction above this block would
                            ' reverse the new values instead of the old ones. Example: cash
                            ' 1000, a deposit of 100 edited into a withdrawal of 30: 1000 - 30
                            ' - 100 = 870.
                            Case IAccount.enuTransactionType.cashDeposit
                                .CurrentCash = .CurrentCash + uNewTrans.dAmount
                            Case IAccount.enuTransactionType.cashInterest, IAccount.enuTransactionType.cashWithdrawal
                                .CurrentCash = .CurrentCash - uNewTrans.dAmount
                        End Select

                        ' Now remove the OLD transaction amount.
                        With .Transactions(nTransactionNumber)
                            ' Now remove the previous transaction that's being changed
                            Select Case .nTransType
                                ' This still reads the transaction as stored, because
                                ' EditTransaction has not run yet. A type that is not deposit,
                                ' interest or withdrawal leaves CurrentCash untouched on
                                ' either side.
                                Case IAccount.enuTransactionType.cashDeposit
                                    oAccount.CurrentCash = oAccount.CurrentCash - .dAmount
                                Case IAccount.enuTransactionType.cashInterest, IAccount.enuTransactionType.cashWithdrawal
                                    oAccount.CurrentCash = oAccount.CurrentCash + .dAmount
                            End Select
                        End With

                        ' Edit the transaction in the account.
                        .EditTransaction(nTransactionNumber, uNewTrans.dTransDate, uNewTrans.nTransType, uNewTrans.dAmount, uNewTrans.sMemo) ' 20060817

                        ' Update the account.
                        UpdateAccount(oAccount, False)

                    End With

                End If

            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnCancelAllOrdersByAcct(ByVal sAccountName As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnCancelAllOrdersByAcct"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oOrder As IOrder
            Dim aryOrders As IOrder()
            Dim sError As String

            ' Get all the orders for this account
            aryOrders = mcolOpenOrders.OrdersByAccount(sAccountName)
            ' For each order, cancel it.
            For Each oOrder In aryOrders
                ' OrderEvent is set to cancel on each order before CancelOrder, as the
                ' single-order cancel does.
                oOrder.OrderEvent = IOrder.enuOrderEvent.orderCancel
                CancelOrder(oOrder.OrderNumber, sError)
            Next

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnPlaceOrder(ByVal sAccountName As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnPlaceOrder"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim dNewOrder As New frmOrderSetup
            Dim oOrder As IOrder
            Dim nDialogResult As DialogResult
            Dim oDataPath As CNSDPBase
            Dim nBar As Integer
            Dim dEntryDate As Date
            Dim sngEntryPrice As Double

            oOrder = New COrder
            ' 20070503
            oOrder.AccountName = sAccountName
            dNewOrder.Initialize(oOrder, False, False, False)

            ' Display the form and let the user insert in an order to be filled
            nDialogResult = dNewOrder.ShowDialog(moNSManager)
            If nDialogResult = Windows.Forms.DialogResult.OK Then
                ' Get the order values from the form.
                dNewOrder.GetValues(oOrder)

                ' The sub is responsible for setting the OrderDate to the 
                ' current time if it's a market or close buy.
                If SetOrder(oOrder, oDataPath, nBar, True) = True Then

                    ' This procedure handles adding a new order to the collections, but still requires some other
                    ' work to be done to insert it into UI elements, etc.
                    AddOpenOrder(oOrder)

                    ' Evaluate if the order wants to be filled in the current bar.
                    ProcessOrder(oOrder, oDataPath, nBar, Now)

                    ' Update the open position with the current P/L right away.
                    moDataManager.GetLastBarInfo(oDataPath, nBar, dEntryDate, sngEntryPrice)
                    ' P/L is refreshed from the last bar's date and price for the order's
                    ' symbol key, after any fill from ProcessOrder.
                    UpdatePositionsPL(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, dEntryDate, sngEntryPrice)

                End If
            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnEditOrder(ByVal sOrderNumber As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnEditOrder"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim dNewOrder As New frmOrderSetup
            Dim oOrder As IOrder
            Dim nDialogResult As DialogResult
            Dim oDataPath As CNSDPBase
            Dim nBar As Integer
            Dim dEntryDate As Date
            Dim sngEntryPrice As Double

            ' An order number that is not in the open collection is ignored and no form is
            ' shown.
            If mcolOpenOrders.ContainsOrder(sOrderNumber) = True Then

                oOrder = mcolOpenOrders.Order(sOrderNumber)

                dNewOrder.Initialize(oOrder, True, False, False)

                ' Display the form and let the user insert in an order to be filled
                nDialogResult = dNewOrder.ShowDialog(moNSManager)
                If nDialogResult = Windows.Forms.DialogResult.OK Then
                    ' Get the order values from the form.
                    dNewOrder.GetValues(oOrder)

                    ' The sub is responsible for setting the OrderDate to the 
                    ' current time if it's a market or close buy.
                    If SetOrder(oOrder, oDataPath, nBar, False) = True Then

                        ' Update the edited order in the collections.
                        EditOrder(oOrder)

                        ' Evaluate if the order wants to be filled in the current bar.
                        ProcessOrder(oOrder, oDataPath, nBar, Now)

                        ' Update the open position with the current P/L right away.
                        moDataManager.GetLastBarInfo(oDataPath, nBar, dEntryDate, sngEntryPrice)
                        ' This is the same last-bar P/L refresh as for a new order.
                        UpdatePositionsPL(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, dEntryDate, sngEntryPrice)

                    End If
                End If

            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnCancelOrder(ByVal sOrderNumber As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnCancelOrder"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oOrder As IOrder
            Dim sError As String

            ' An order number that is not open is ignored.
            If mcolOpenOrders.ContainsOrder(sOrderNumber) = True Then
                oOrder = mcolOpenOrders.Order(sOrderNumber)

                ' Cancelling the order should be a matter of simply setting the order event to cancel - 
                ' the order will be removed on the next refresh.
                oOrder.OrderEvent = IOrder.enuOrderEvent.orderCancel

                ' Cancel
                CancelOrder(sOrderNumber, sError)
            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnDeleteOrder(ByVal sOrderNumber As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnDeleteOrder"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oOrder As IOrder

            ' Only allow a delete on a historical order:
            oOrder = mcolHistOrders.GetOrderByNumber(sOrderNumber)
            ' Only orders found in the history list can be deleted. For an open order
            ' GetOrderByNumber finds nothing here, so the request does nothing.
            If oOrder Is Nothing = False Then
                ' 20071025
                moOrderData.Remove(oOrder, True, False)
                mcolHistOrders.RemoveOrder(oOrder)
                ' Listeners are notified only after the order has left both the data store and
                ' the history list.
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.OrderDeleted, oOrder)
            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean)
        Const PROCEDURE_NAME As String = "moNSManager_OnOpenPosition"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim dNewPosition As New frmNewPosition
            Dim oPosition As IPosition
            Dim nDialogResult As DialogResult
            Dim oDataPath As CNSDPBase
            Dim nCurrPeriodicity As enuPeriodicity
            Dim nCurrCompression As Short
            Dim nBar As Integer
            Dim dEntryDate As Date
            Dim sngEntryPrice As Double

            oPosition = New CPosition
            ' For an unknown account the handler exits before the form is created or shown.
            If mcolAccounts.ContainsAccount(sAccountName) = True Then
                oPosition.AccountName = sAccountName
            Else
                Exit Sub
            End If

            ' If not historical, then this is a paper client (sim broker initiated)
            ' order event.  In this case, there should be no manual editing of the
            ' entry date.
            dNewPosition.PaperClient = True

            dNewPosition.Initialize(oPosition, moOTUtility, moDataManager, bHistorical, False)

            ' Display the form and let the user insert in an order to be filled
            nDialogResult = dNewPosition.ShowDialog(moNSManager)

            ' Check for OK click
            If nDialogResult = Windows.Forms.DialogResult.OK Then
                ' Initialize the oPosition structure with the values inserted from the 
                ' user form.  At this point there is no additional processing.  
                dNewPosition.GetValues(oPosition)

                ' Only non-historical positions take the current chart's periodicity and
                ' compression and are checked against the loaded data. Historical positions go
                ' straight to AddPosition.
                If bHistorical = False Then
                    ' Check the date range
                    moOTUtility.GetCurrentPC(nCurrPeriodicity, nCurrCompression)
                    oPosition.Periodicity = nCurrPeriodicity
                    oPosition.Compression = nCurrCompression

                    oDataPath = moDataManager.GetDP(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, oPosition.Periodicity, oPosition.Compression)
                    ' With no data path, or one with no records, the date check and last-price
                    ' fill are skipped and the position is still added.
                    If oDataPath Is Nothing = False Then
                        ' Only do these computations if the currently loaded data path is in fact this symbol.
                        If oDataPath.NumRec > 0 Then
                            ' Get the last bars date.  Make sure it's greater than the requested date here:
                            moDataManager.GetLastBarInfo(oDataPath, nBar, dEntryDate, sngEntryPrice)

                            ' Update the last price fields so things will display correctly.
                            oPosition.LastPrice = sngEntryPrice
                            ' OrderPrice mirrors EntryPrice, and ExitDate is set to the last
                            ' bar's date so that P/L can be displayed straight away.
                            oPosition.OrderPrice = oPosition.EntryPrice
                            oPosition.ExitDate = dEntryDate

                            ' An entry date after the last loaded bar rejects the position
                            ' with a message, and nothing is added.
                            If oPosition.EntryDate > dEntryDate Then
                                MsgBox(TL("The entry date you entered is past the end of the loaded data!"), MsgBoxStyle.OkOnly, TL("Open Position Failure"))
                                dNewPosition = Nothing
                                Return
                            End If
                        End If
                    End If
                End If

                ' Add the position - this version requires the caller to update the cash balance, which
                ' is why the account update is there
                AddPosition(oPosition, True, bHistorical)
            End If

            ' Clean Up
            dNewPosition = Nothing

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
        Const PROCEDURE_NAME As String = "moNSManager_OnEditPosition"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim dEditPosition As New frmNewPosition
            Dim oEditPos As IPosition
            Dim nDialogResult As DialogResult
            Dim nIndex As Integer
            Dim nCtr As Integer
            Dim oAccount As IAccount

            If bHistorical = True Then
                nIndex = mcolHistPositions.IndexOfPosition(oPosition)
            Else
                nIndex = mcolOpenPositions.IndexOfPosition(oPosition)
            End If

            ' A position found in neither collection ends the handler before any form is shown
            ' or any account is read.
            If nIndex < 0 Then Exit Sub

            ' Get the position
            If bHistorical = True Then
                oEditPos = mcolHistPositions.Position(nIndex)
            Else
                ' Open positions are fetched by account, symbol, country, exchange and symbol
                ' type rather than by nIndex. nIndex only confirmed that the position exists.
                oEditPos = mcolOpenPositions.Position(oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)
            End If

            ' Copy the properties from the oPosition to the oEditPos object. This will set, for example
            ' the new exit price.
            oPosition.CopyProperties(oEditPos)

            ' Get the account
            oAccount = mcolAccounts.Account(oEditPos.AccountName)

            ' Initialize the form.
            dEditPosition.Initialize(oEditPos, moOTUtility, moDataManager, bHistorical, True)

            ' Display the form and let the user insert in an order to be filled
            nDialogResult = dEditPosition.ShowDialog(moNSManager)

            ' Check for OK click
            If nDialogResult = Windows.Forms.DialogResult.OK Then
                ' Initialize the oPosition structure with the values inserted from the 
                ' user form.  At this point there is no additional processing.  
                dEditPosition.GetValues(oPosition)

                ' Historical positions adjust cash by realized P/L. Open positions instead
                ' have their value removed from the account before CopyProperties and added
                ' back after UpdateOpenPosition, so the account never counts the old and the
                ' new values together.
                If bHistorical = True Then
                    ' Handling for the historical positions

                    ' Remove the CurrentPL
                    oPosition.CurrentPL = 0

                    ' Apply back the old P/L to the account
                    oAccount.CurrentCash -= oEditPos.RealizedPL

                    ' Recalculate the realized P/L based on the new values from the dialog
                    oEditPos.CopyProperties(oPosition)
                    ' Realized P/L is rebuilt as the sum of the position's transaction
                    ' amounts, not taken from the dialog. Example: amounts -500 and 620 give
                    ' 120.
                    oEditPos.RealizedPL = 0
                    For nCtr = 0 To oEditPos.Transactions.Length - 1
                        oEditPos.RealizedPL += oEditPos.Transactions(nCtr).dAmount
                    Next
                    ' Update the row in the DB and on disk:
                    UpdateHistoricalPosition(oEditPos)
                    ' Update the account's CurrentCash with the P/L
                    oAccount.CurrentCash += oEditPos.RealizedPL
                    ' The old realized P/L was taken out of CurrentCash before the
                    ' recalculation, and the new one is added back afterwards. The account
                    ' moves only by the difference. Example: old 120, new 150, cash 1000
                    ' becomes 1030.
                    UpdateAccount(oAccount, True)

                Else
                    ' >>>>>>>>>>>>>>> This is for an OPEN position.
                    ' Remove the value of the current open position from the account.
                    RemovePositionValueFromAccount(oEditPos, oAccount)

                    ' Copy the properties of the edit holding back into the open position
                    oEditPos.CopyProperties(oPosition)

                    ' Update the open position values.- recalculate the currentPL. (EntryDate, ExitDate, LastPrice)
                    UpdatePositionsPL(oEditPos.Symbol, oEditPos.Country, oEditPos.Exchange, oEditPos.SymbolType, oEditPos.BarEntryDate, oPosition.LastPrice)

                    ' Put the open position back in the DB SQL and recalc P/L, etc.
                    UpdateOpenPosition(oEditPos)

                    ' Update the account with the new position's value
                    AddPositionValueToAccount(oEditPos, oAccount)

                    ' Update the account
                    UpdateAccount(oAccount, True)

                End If

            End If

            ' Clean Up
            dEditPosition = Nothing

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Const PROCEDURE_NAME As String = "moNSManager_OnClosePosition"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim sError As String

            ' Close the position.  This prepackaged function handles calls to the broker, notifying the 
            ' trade client in the event there is one, etc.
            ClosePosition(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, True, sError)

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnCloseAllPositions()
        Const PROCEDURE_NAME As String = "moNSManager_OnCloseAllPositions"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oPosition As IPosition
            Dim sError As String

            ' For each position, close it.
            For Each oPosition In mcolOpenPositions.Positions
                ' Close the position
                ClosePosition(oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, False, sError)
            Next

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnCloseAllPositionsByAcct(ByVal sAccountName As String)
        Const PROCEDURE_NAME As String = "moNSManager_OnCloseAllPositionsByAcct"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim sError As String

            ' Close all the positions in this account
            CloseAllPositionsInAccount(sAccountName, sError)

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnHistoricalPositionAdded(ByVal oPosition As IPosition)
        Const PROCEDURE_NAME As String = "moNSManager_OnHistoricalPositionAdded"

        Dim sNativeInfo As String = String.Empty

        Try

            ' Positions added from the manager as historical go through the same AddPosition
            ' call, with bHistorical True.
            AddPosition(oPosition, True, True)

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean)
        Const PROCEDURE_NAME As String = "moNSManager_OnPositionRemoved"

        Dim sNativeInfo As String = String.Empty

        Try

            ' With bConfirm False no prompt is shown, because OrElse skips the MsgBox. A No
            ' answer leaves the position in place.
            If bConfirm = False OrElse (MsgBox(TL("Are you sure you want to remove the selected position?"), MsgBoxStyle.YesNo, TL("Confirm Position Removal")) = MsgBoxResult.Yes) Then
                If bHistorical = True Then
                    RemoveHistPosition(oPosition, True)
                Else
                    RemoveOpenPosition(oPosition, True)
                End If
            End If

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNSManager_OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
        Const PROCEDURE_NAME As String = "moNSManager_OnPositionUpdated"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim nCurrCompression As Short
            Dim nCurrPeriodicity As enuPeriodicity

            ' If the position is currently open, then there is an old position out there which
            ' needs to be deleted on the server PRIOR to saving the new one, otherwise the server
            ' destroys the new position (since the UpdatePosition routine will DELETE the position in 
            ' the position cache which matches the ACCOUNT, SYMBOL, COUNTRY, EXCHANGE, SYMBOLTYPE,
            ' and PERIODICITY/COMPRESSION, which are indexes in the DB for that position.
            '
            ' In case of an "update", remove the previous position from the local collection and the database
            ' Non-update events are handled elsewhere, by the sender.
            If bHistorical = True Then
                ' The old row has to go before AddPosition. The removal matches on account,
                ' symbol, country, exchange, symbol type, periodicity and compression, so
                ' running it after the add would delete the new position.
                RemoveHistPosition(oPosition, True)
            Else
                RemoveOpenPosition(oPosition, True)
            End If

            ' 20070526
            ' Insure the proper periodicity and compression before adding
            moOTUtility.GetCurrentPC(nCurrPeriodicity, nCurrCompression)
            ' Periodicity and compression are overwritten with the current chart's values
            ' before the add, so the stored position is keyed to whatever chart is current.
            oPosition.Periodicity = nCurrPeriodicity
            oPosition.Compression = nCurrCompression

            ' Do the add.
            ' This implies that the UpdatePosition routine has already removed the current position
            ' and is now adding it back in.
            AddPosition(oPosition, True, bHistorical)

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moOrderNotifyMgr_OnReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Handles moOrderNotifyMgr.OnReplaceChart
        Const PROCEDURE_NAME As String = "moOrderNotifyMgr_OnReplaceChart"

        Dim sNativeInfo As String = String.Empty

        Try

            ' This forwards straight to IOTUtility with the same symbol key, periodicity and
            ' compression.
            moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moNotifyConfirm_OnNotificationAcknowledged(ByVal oNotification As IOrderNotification)
        Const PROCEDURE_NAME As String = "moNotifyConfirm_OnNotificationAcknowledged"

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oNotify As IOrderNotification

            ' Get the original notification from OpenNotify:
            With oNotification
                ' Notifications are keyed by account, symbol, country, exchange, symbol type
                ' and date. If no open notification matches, the acknowledgement is ignored.
                If mcolOpenNotifications.ContainsNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date) = True Then
                    oNotify = mcolOpenNotifications.Notification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                    ' Acknowledged is set before Insert, so the history row is written with
                    ' the flag.
                    oNotify.Acknowledged = True
                    ' Save to DB as acknowledged.
                    moNotificationData.Remove(oNotify, False)
                    mcolOpenNotifications.RemoveNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                    moNotifyConfirm.RemoveNotification(oNotify, True)
                    moNotificationData.Insert(oNotify, True)
                    mcolHistNotifications.AddNotification(oNotify)
                    moNotifyConfirm.AddNotification(oNotify, False)
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo) = True
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + (vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf) & sNativeInfo, True)
        End Try

    End Sub

End Class
