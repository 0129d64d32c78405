Option Strict Off
Option Explicit On

''' <summary>
''' The broker's manager window: the accounts (ctlAccounts) with their cash transactions, the open
''' orders (ctlOpenOrders) and the open positions (ctlOpenPositions) of the account chosen. The
''' window does no brokerage itself: each request of the user is raised as an event for the broker
''' (MelneRex CPaperClient), which changes the orders, positions and accounts and tells the window through
''' the Add/Update/Remove members.
''' </summary>
Public Class frmBrokerManager
    Inherits frmBase

    ''' <summary>
    ''' The window does not act on these requests itself. For the transaction events,
    ''' nTransactionNumber is the index into the selected account's Transactions array, taken from
    ''' the list row's Tag set in ShowTransactions.
    ''' </summary>
    Public Event OnTransactionAdd(ByVal sAccountName As String)
    Public Event OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)
    Public Event OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)
    Public Event OnPlaceOrder(ByVal sAccountName As String)
    Public Event OnEditOrder(ByVal sOrderNumber As String)
    Public Event OnCancelOrder(ByVal sOrderNumber As String)
    Public Event OnDeleteOrder(ByVal sOrderNumber As String)
    Public Event OnCancelAllOrdersByAcct(ByVal sAccountName As String)
    ''' <summary>
    ''' bHistorical and bConfirm come from ctlOpenPositions and are passed on unchanged.
    ''' </summary>
    Public Event OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean)
    Public Event OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    Public Event OnClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Public Event OnCloseAllPositions()
    Public Event OnCloseAllPositionsByAcct(ByVal sAccountName As String)
    Public Event OnHistoricalPositionAdded(ByVal oPosition As IPosition)
    Public Event OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean)
    Public Event OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    Public Event OnAccountAdd()
    Public Event OnAccountEdit(ByVal sAccountName As String)
    Public Event OnAccountRemove(ByVal sAccountName As String)
    Public Event OnAccountImport(ByVal sAccountName As String)

    Friend WithEvents cmbAccount As New ComboBox
    Friend WithEvents tabMain As New TabControl
    Friend WithEvents ctlAccountInfo As New ctlAccounts
    Friend WithEvents ctlOrders As New ctlOpenOrders
    Friend WithEvents ctlPositions As New ctlOpenPositions
    Friend WithEvents lvwTransactions As New ListView
    Friend WithEvents cmdAddTransaction As New Button
    Friend WithEvents cmdEditTransaction As New Button
    Friend WithEvents cmdDeleteTransaction As New Button

    ''' <summary>
    ''' Accounts are kept by name with case ignored, so "Cash" and "CASH" are one entry. A later add
    ''' or update with the same name replaces the stored account. The combo's selected name is
    ''' looked up here.
    ''' </summary>
    Private ReadOnly moAccounts As New Dictionary(Of String, IAccount)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The whole layout is built in code. The tab pages are Account, Cash Transactions, Open Orders
    ''' and Open Positions, in that order.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Dim oPage As TabPage
        Dim pnlTransactions As New Panel

        Text = TL("Broker Manager")
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(760, 520)
        Dim lblAccount As New Label With {.Text = TL("Account:")}
        lblAccount.SetBounds(12, 12, 70, 20)
        cmbAccount.SetBounds(84, 9, 240, 22)
        cmbAccount.DropDownStyle = ComboBoxStyle.DropDownList
        tabMain.SetBounds(12, 40, 736, 468)
        tabMain.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        oPage = New TabPage(TL("Account"))
        ctlAccountInfo.Dock = DockStyle.Fill
        oPage.Controls.Add(ctlAccountInfo)
        tabMain.TabPages.Add(oPage)

        oPage = New TabPage(TL("Cash Transactions"))
        lvwTransactions.Dock = DockStyle.Fill
        lvwTransactions.View = View.Details
        lvwTransactions.FullRowSelect = True
        lvwTransactions.HideSelection = False
        lvwTransactions.Columns.Add(TL("Date"), 130)
        lvwTransactions.Columns.Add(TL("Type"), 100)
        lvwTransactions.Columns.Add(TL("Amount"), 100)
        lvwTransactions.Columns.Add(TL("Memo"), 300)
        pnlTransactions.Dock = DockStyle.Bottom
        pnlTransactions.Height = 36
        cmdAddTransaction.Text = TL("Add") : cmdAddTransaction.SetBounds(4, 5, 80, 26)
        cmdEditTransaction.Text = TL("Edit") : cmdEditTransaction.SetBounds(90, 5, 80, 26)
        cmdDeleteTransaction.Text = TL("Delete") : cmdDeleteTransaction.SetBounds(176, 5, 80, 26)
        pnlTransactions.Controls.AddRange(New Control() {cmdAddTransaction, cmdEditTransaction, cmdDeleteTransaction})
        ' Docking is laid out from the last-added control back. The 36-pixel button panel, added
        ' second, therefore takes the bottom first, and the list fills what remains above it.
        oPage.Controls.Add(lvwTransactions)
        oPage.Controls.Add(pnlTransactions)
        tabMain.TabPages.Add(oPage)

        oPage = New TabPage(TL("Open Orders"))
        ctlOrders.Dock = DockStyle.Fill
        oPage.Controls.Add(ctlOrders)
        tabMain.TabPages.Add(oPage)

        oPage = New TabPage(TL("Open Positions"))
        ctlPositions.Dock = DockStyle.Fill
        oPage.Controls.Add(ctlPositions)
        tabMain.TabPages.Add(oPage)

        Controls.AddRange(New Control() {lblAccount, cmbAccount, tabMain})
    End Sub

#Region " Filled by the broker "

    ''' <summary>Prepares the controls; oINI keeps their column and sort settings.</summary>
    Public Sub Initialize(ByVal sBrokerName As String, ByVal oINI As CIni, ByVal bLiveBroker As Boolean)
        ' The broker name is added to the caption so each broker's manager window can be told
        ' apart.
        Text = TL("Broker Manager") & " - " & sBrokerName
        ctlAccountInfo.Initialize(bLiveBroker)
        ctlOrders.Initialize(oINI, bLiveBroker)
        ' The positions control receives the opposite of the flag that the account and orders
        ' controls receive.
        ctlPositions.Initialize(oINI, Not bLiveBroker)
    End Sub

    ''' <summary>Saves the controls' settings.</summary>
    Public Sub Terminate(ByVal oINI As CIni)
        ctlOrders.Terminate(oINI)
        ctlPositions.Terminate(oINI)
    End Sub

    ''' <summary>
    ''' Stores or replaces the account and lists its name once. If nothing is selected yet, the name
    ''' becomes the selection. That selection fires cmbAccount_SelectedIndexChanged, which loads the
    ''' account into all three controls and the transaction list.
    ''' </summary>
    Public Sub AddAccount(ByVal oAccount As IAccount)
        moAccounts(oAccount.AccountName) = oAccount
        If Not cmbAccount.Items.Contains(oAccount.AccountName) Then cmbAccount.Items.Add(oAccount.AccountName)
        If cmbAccount.SelectedIndex < 0 Then cmbAccount.SelectedItem = oAccount.AccountName
        ' Delete is enabled only while two or more names are listed, so the only listed account
        ' cannot be deleted from the Account tab.
        ctlAccountInfo.EnableDelete(cmbAccount.Items.Count > 1)
    End Sub

    ''' <summary>
    ''' Replaces the stored account. The visible controls are refreshed only when this account is
    ''' the selected one, compared as text with case ignored, the same way as moAccounts. Any other
    ''' account is shown from moAccounts the next time it is selected.
    ''' </summary>
    Public Sub UpdateAccount(ByVal oAccount As IAccount)
        moAccounts(oAccount.AccountName) = oAccount
        If StrComp(CStr(cmbAccount.SelectedItem), oAccount.AccountName, CompareMethod.Text) = 0 Then
            ctlAccountInfo.UpdateAccount(oAccount)
            ShowTransactions(oAccount)
        End If
    End Sub

    ''' <summary>
    ''' An unknown name leaves moAccounts and the combo list unchanged. Open orders and positions of
    ''' that account are then dropped from their controls.
    ''' </summary>
    Public Sub RemoveAccount(ByVal sAccountName As String)
        moAccounts.Remove(sAccountName)
        cmbAccount.Items.Remove(sAccountName)
        ctlOrders.RemoveByAccount(sAccountName)
        ctlPositions.RemoveByAccount(sAccountName)
        ' Removing the selected name leaves no selection. The first remaining account is then
        ' selected, which reloads every control through the selection handler. With no names left,
        ' nothing is selected.
        If cmbAccount.SelectedIndex < 0 AndAlso cmbAccount.Items.Count > 0 Then cmbAccount.SelectedIndex = 0
        ctlAccountInfo.EnableDelete(cmbAccount.Items.Count > 1)
    End Sub

    ''' <summary>
    ''' These Add/Update/Remove members only hand the broker's orders and positions to the matching
    ''' control, which keeps its own rows.
    ''' </summary>
    Public Sub AddOpenOrders(ByVal colOrders As IOrderCollection)
        ctlOrders.AddOpenOrders(colOrders)
    End Sub

    Public Sub AddOpenOrder(ByVal oOrder As IOrder)
        ctlOrders.AddOpenOrder(oOrder)
    End Sub

    Public Sub UpdateOpenOrder(ByVal oOrder As IOrder)
        ctlOrders.UpdateOpenOrder(oOrder)
    End Sub

    Public Sub RemoveOpenOrder(ByVal oOrder As IOrder)
        ctlOrders.RemoveOpenOrder(oOrder)
    End Sub

    Public Sub AddOpenPositions(ByVal colPositions As IPositionCollection)
        ctlPositions.AddOpenPositions(colPositions)
    End Sub

    Public Sub AddOpenPosition(ByVal oPosition As IPosition)
        ctlPositions.AddOpenPosition(oPosition)
    End Sub

    Public Sub UpdateOpenPosition(ByVal oPosition As IPosition)
        ctlPositions.UpdateOpenPosition(oPosition)
    End Sub

    Public Sub RemoveOpenPosition(ByVal oPosition As IPosition)
        ctlPositions.RemoveOpenPosition(oPosition)
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the list from scratch so no rows of another account remain. A Nothing array leaves
    ''' the list empty.
    ''' </summary>
    Private Sub ShowTransactions(ByVal oAccount As IAccount)
        Dim atTrans() As IAccount.TypeAccountTransaction = oAccount.Transactions
        lvwTransactions.Items.Clear()
        If atTrans Is Nothing Then Exit Sub
        For i As Integer = 0 To atTrans.Length - 1
            ' The date is shown through CStr in the current culture. The amount has thousands
            ' separators and two decimals, so 1234.5 becomes "1,234.50" with a comma and point
            ' culture. Concatenating "" makes a Nothing memo an empty cell.
            Dim oItem As New ListViewItem(New String() {CStr(atTrans(i).dTransDate), atTrans(i).nTransType.ToString, Format(atTrans(i).dAmount, "#,##0.00"), atTrans(i).sMemo & ""})
            ' The Tag keeps the row's position in the Transactions array. This lets edit and
            ' delete pass the array index to the host.
            oItem.Tag = i
            lvwTransactions.Items.Add(oItem)
        Next
    End Sub

    Private ReadOnly Property CurrentAccount() As String
        Get
            ' Concatenating "" turns a missing selection into an empty string instead of Nothing,
            ' so callers can test Length and look it up safely.
            Return CStr(cmbAccount.SelectedItem & "")
        End Get
    End Property

    ''' <summary>
    ''' Exits when the selected name is not in moAccounts, for example the empty name when nothing
    ''' is selected. Otherwise the account is pushed to all three controls and the transaction list.
    ''' </summary>
    Private Sub cmbAccount_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbAccount.SelectedIndexChanged
        Dim oAccount As IAccount = Nothing
        If Not moAccounts.TryGetValue(CurrentAccount, oAccount) Then Exit Sub
        ctlAccountInfo.ChangeAccount(oAccount)
        ctlOrders.ChangeAccount(oAccount)
        ctlPositions.ChangeAccount(oAccount)
        ShowTransactions(oAccount)
    End Sub

    ''' <summary>
    ''' Returns -1 after telling the user when no row is selected, and callers raise nothing for
    ''' negative values. With several rows selected, only the first one counts.
    ''' </summary>
    Private Function SelectedTransaction() As Integer
        If lvwTransactions.SelectedItems.Count = 0 Then
            MsgBox(TL("Select a transaction."), MsgBoxStyle.Information, Text)
            Return -1
        End If
        Return CInt(lvwTransactions.SelectedItems(0).Tag)
    End Function

    Private Sub cmdAddTransaction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddTransaction.Click
        ' Without a selected account the button does nothing and shows no message.
        If CurrentAccount.Length > 0 Then RaiseEvent OnTransactionAdd(CurrentAccount)
    End Sub

    ''' <summary>
    ''' Double-clicking a row in the list does the same as the Edit button.
    ''' </summary>
    Private Sub cmdEditTransaction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditTransaction.Click, lvwTransactions.DoubleClick
        Dim nTransaction As Integer = SelectedTransaction()
        If nTransaction >= 0 Then RaiseEvent OnTransactionEdit(CurrentAccount, nTransaction)
    End Sub

    Private Sub cmdDeleteTransaction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDeleteTransaction.Click
        Dim nTransaction As Integer = SelectedTransaction()
        If nTransaction >= 0 Then RaiseEvent OnTransactionDelete(CurrentAccount, nTransaction)
    End Sub

#Region " The controls' requests, passed on "

    ''' <summary>
    ''' Each handler re-raises its control's event with the same arguments, so the host needs to
    ''' subscribe only to this window.
    ''' </summary>
    Private Sub ctlAccountInfo_OnAccountAdd() Handles ctlAccountInfo.OnAccountAdd
        RaiseEvent OnAccountAdd()
    End Sub
    Private Sub ctlAccountInfo_OnAccountEdit(ByVal sAccountName As String) Handles ctlAccountInfo.OnAccountEdit
        RaiseEvent OnAccountEdit(sAccountName)
    End Sub
    Private Sub ctlAccountInfo_OnAccountRemove(ByVal sAccountName As String) Handles ctlAccountInfo.OnAccountRemove
        RaiseEvent OnAccountRemove(sAccountName)
    End Sub
    Private Sub ctlAccountInfo_OnAccountImport(ByVal sAccountName As String) Handles ctlAccountInfo.OnAccountImport
        RaiseEvent OnAccountImport(sAccountName)
    End Sub
    Private Sub ctlOrders_OnPlaceOrder(ByVal sAccountName As String) Handles ctlOrders.OnPlaceOrder
        RaiseEvent OnPlaceOrder(sAccountName)
    End Sub
    Private Sub ctlOrders_OnEditOrder(ByVal sOrderNumber As String) Handles ctlOrders.OnEditOrder
        RaiseEvent OnEditOrder(sOrderNumber)
    End Sub
    Private Sub ctlOrders_OnCancelOrder(ByVal sOrderNumber As String) Handles ctlOrders.OnCancelOrder
        RaiseEvent OnCancelOrder(sOrderNumber)
    End Sub
    Private Sub ctlOrders_OnCancelAllOrdersByAcct(ByVal sAccountName As String) Handles ctlOrders.OnCancelAllOrdersByAcct
        RaiseEvent OnCancelAllOrdersByAcct(sAccountName)
    End Sub
    Private Sub ctlPositions_OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean) Handles ctlPositions.OnOpenPosition
        RaiseEvent OnOpenPosition(sAccountName, bHistorical)
    End Sub
    Private Sub ctlPositions_OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean) Handles ctlPositions.OnEditPosition
        RaiseEvent OnEditPosition(oPosition, bHistorical)
    End Sub
    Private Sub ctlPositions_OnClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Handles ctlPositions.OnClosePosition
        RaiseEvent OnClosePosition(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
    End Sub
    Private Sub ctlPositions_OnCloseAllPositions() Handles ctlPositions.OnCloseAllPositions
        RaiseEvent OnCloseAllPositions()
    End Sub
    Private Sub ctlPositions_OnCloseAllPositionsByAcct(ByVal sAccountName As String) Handles ctlPositions.OnCloseAllPositionsByAcct
        RaiseEvent OnCloseAllPositionsByAcct(sAccountName)
    End Sub
    Private Sub ctlPositions_OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean) Handles ctlPositions.OnPositionUpdated
        RaiseEvent OnPositionUpdated(oPosition, bHistorical)
    End Sub
    Private Sub ctlPositions_OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean) Handles ctlPositions.OnPositionRemoved
        RaiseEvent OnPositionRemoved(oPosition, bHistorical, bConfirm)
    End Sub

#End Region

End Class
