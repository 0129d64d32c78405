''' <summary>
''' Shows one account's settings, commission schedule and current balances, and turns its buttons
''' into events for a host form to handle. The host calls Initialize to pick the live-broker or
''' simulated layout, then ChangeAccount to select an account. ChangeAccount stores the account's
''' name and fills every value label, while UpdateAccount refreshes the labels and keeps the stored
''' name. Edit, Delete and Import raise their events with that stored name and stay silent until a
''' non-empty name exists; Add needs none. Each click handler logs exceptions that pass
''' AlbeTix.FilterNativeException.
''' </summary>
Friend Class ctlAccounts
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Carries no name because adding does not need a selected account.
    ''' </summary>
    Friend Event OnAccountAdd()
    Friend Event OnAccountEdit(sAccountName As String)
    Friend Event OnAccountRemove(sAccountName As String)
    Friend Event OnAccountImport(sAccountName As String)

    ''' <summary>
    ''' Set only by ChangeAccount; while it is Nothing or empty, the Edit, Delete and Import buttons
    ''' raise nothing.
    ''' </summary>
    Private msAccountName As String

    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Only captions pass through AlbeTix.TL; value labels are filled later by
    ''' InitializeAccountInfo.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.fraAccountInfo.Text = AlbeTix.TL("General Information")
        Me.fraDefaultTradingInfo.Text = AlbeTix.TL("Default Trading Commissions")
        Me.fraAccountSummary.Text = AlbeTix.TL("Account Summary")
        Me.lblOpenBalance.Text = AlbeTix.TL("Opening Balance:")
        Me.lblMaxMargin.Text = AlbeTix.TL("Max Margin:")
        Me.lblType.Text = AlbeTix.TL("Type:")
        Me.lblStocks.Text = AlbeTix.TL("Stocks:")
        Me.lblFunds.Text = AlbeTix.TL("Funds:")
        Me.lblOptions.Text = AlbeTix.TL("Options:")
        Me.lblFutures.Text = AlbeTix.TL("Futures:")
        Me.lblAccountEquity.Text = AlbeTix.TL("Account Equity")
        Me.lblValueLongs.Text = AlbeTix.TL("Value of Longs")
        Me.lblValueShorts.Text = AlbeTix.TL("Value of Shorts")
        Me.lblAvailableCash.Text = AlbeTix.TL("Available Cash")
        Me.lblBuyingPower.Text = AlbeTix.TL("Buying Power")
        Me.cmdAddAccount.Text = AlbeTix.TL("&Add Account")
        Me.cmdEditAccount.Text = AlbeTix.TL("&Edit Account")
        Me.cmdDeleteAccount.Text = AlbeTix.TL("&Delete Account")

    End Sub

    ''' <summary>
    ''' Host handlers run inside this Try, so an exception thrown in a subscriber is caught here.
    ''' </summary>
    Private Sub cmdAddAccount_Click(sender As System.Object, e As System.EventArgs) Handles cmdAddAccount.Click

        Dim sNativeStack As String = String.Empty

        Try
            RaiseEvent OnAccountAdd()
        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sNativeStack)
            ' Reached only when FilterNativeException returns True; any other exception propagates
            ' out of the handler. The logged text is the managed stack trace, a blank line, a
            ' header and then sNativeStack.
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdEditAccount_Click(sender As System.Object, e As System.EventArgs) Handles cmdEditAccount.Click

        Dim sNativeStack As String = String.Empty

        Try
            ' No selected account means the click is ignored without any message.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountEdit(msAccountName)
        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdDeleteAccount_Click(sender As System.Object, e As System.EventArgs) Handles cmdDeleteAccount.Click

        Dim sNativeStack As String = String.Empty

        Try
            ' Same rule as Edit: deletion needs a selected account name.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountRemove(msAccountName)
        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdImport_Click(sender As System.Object, e As System.EventArgs) Handles cmdImport.Click

        Dim sNativeStack As String = String.Empty

        Try
            ' Import also requires a selected account.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountImport(msAccountName)
        Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' With bLiveBroker True, the editing buttons, the default commission frame, the opening
    ''' balance and the confirmation label are hidden; with False they are shown.
    ''' </summary>
    Friend Sub Initialize(bLiveBroker As Boolean)

        Me.cmdAddAccount.Visible = Not bLiveBroker
        Me.cmdEditAccount.Visible = Not bLiveBroker
        Me.cmdDeleteAccount.Visible = Not bLiveBroker
        Me.cmdImport.Visible = Not bLiveBroker
        Me.fraDefaultTradingInfo.Visible = Not bLiveBroker
        Me.lblOpenBalance.Visible = Not bLiveBroker
        Me.lblOpenBalanceValue.Visible = Not bLiveBroker
        Me.lblConfirmation.Visible = Not bLiveBroker
        ' The width is changed only for live brokers, so a later call with False leaves
        ' fraAccountInfo at the wider size.
        If bLiveBroker Then Me.fraAccountInfo.Width = Me.fraAccountSummary.Width

    End Sub

    ''' <summary>
    ''' Independent of Initialize: a button hidden there stays hidden whatever this sets.
    ''' </summary>
    Friend Sub EnableDelete(bEnable As Boolean)
        Me.cmdDeleteAccount.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' oAccount must not be Nothing, since every member is read through it.
    ''' </summary>
    Private Sub InitializeAccountInfo(oAccount As AlbeTix.IAccount)

        Dim oCultureInfo As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        ' The leading space keeps the symbol apart from the number, e.g. 4.95 becomes "4.95 $" in
        ' a culture whose symbol is "$".
        Dim sCurrency = " " + oCultureInfo.NumberFormat.CurrencySymbol

        With oAccount

            Me.lblOpenBalanceValue.Text = FormatCurrency(.OpeningBalance)
            ' Margin is held as a fraction: 0.5 is shown as "50 %".
            Me.lblMaxMarginValue.Text = CStr(.Margin * 100) & " %"

            ' A TaxType outside these three cases leaves the label's previous text.
            Select Case .TaxType
                Case AlbeTix.IAccount.enuTaxType.Taxable
                    Me.lblTypeValue.Text = AlbeTix.TL("Taxable")
                Case AlbeTix.IAccount.enuTaxType.TaxDeferred
                    Me.lblTypeValue.Text = AlbeTix.TL("Tax-Deferred")
                Case AlbeTix.IAccount.enuTaxType.Paper
                    Me.lblTypeValue.Text = AlbeTix.TL("Paper")
            End Select

            ' Builds either "Notification Confirmation Required" or "Notification Confirmation Not
            ' Required".
            Me.lblConfirmation.Text = "Notification Confirmation"
            If Not .RequireNotificationConfirmation Then Me.lblConfirmation.Text = Me.lblConfirmation.Text + " Not"
            Me.lblConfirmation.Text = Me.lblConfirmation.Text + " Required"

            ' For example, 0.012345678 with a non-Amount type and a reference other than Share
            ' gives "0.01235 % per Trade". Any reference other than Share is shown as per Trade.
            Me.lblStocksValue.Text = CStr(Math.Round(.Commissions.dCommissionStocks, 5)) & IIf(.Commissions.nCommissionTypeStocks = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & IIf(.Commissions.nCommissionReferenceStocks = AlbeTix.IAccount.enuCommissionReference.Share, " per Share", " per Trade")
            Me.lblIncrementalStocksValue.Text = "No incremental commission"
            ' For example, an Amount of 0.01 with a limit of 500 gives "0.01 $ per Share over 500
            ' Shares" when the symbol is "$".
            If .Commissions.bIncrementalCommissionEnabled Then Me.lblIncrementalStocksValue.Text = CStr(Math.Round(.Commissions.dIncrementalCommission, 5)) & IIf(.Commissions.nIncrementalCommissionType = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & " per Share over " & CStr(.Commissions.nIncrementalCommissionLimit) & " Shares"
            Me.lblMaxStocksValue.Text = "No maximum commission"
            If .Commissions.bMaxCommissionEnabled Then Me.lblMaxStocksValue.Text = CStr(Math.Round(.Commissions.dMaxCommission, 5)) & IIf(.Commissions.nMaxCommissionType = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & " per Trade Max"
            Me.lblMinStocksValue.Text = "No minimum commission"
            ' The minimum is always shown with the currency symbol, whatever calculation type
            ' applies.
            If .Commissions.bMinCommissionEnabled Then Me.lblMinStocksValue.Text = CStr(Math.Round(.Commissions.dMinCommission, 5)) & sCurrency & " per Trade Min"
            Me.lblFundsValue.Text = CStr(Math.Round(.Commissions.dCommissionFunds, 5)) & IIf(.Commissions.nCommissionTypeFunds = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & " per Trade"
            Me.lblOptionsValue.Text = CStr(Math.Round(.Commissions.dCommissionOptions, 5)) & IIf(.Commissions.nCommissionTypeOptions = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & " per Contract"
            ' Futures mirror stocks, but the unit depends on the Contract reference instead of
            ' Share.
            Me.lblFuturesValue.Text = CStr(Math.Round(.Commissions.dCommissionFutures, 5)) & IIf(.Commissions.nCommissionTypeFutures = AlbeTix.enuCalculationMethod.Amount, sCurrency, " %") & IIf(.Commissions.nCommissionReferenceFutures = AlbeTix.IAccount.enuCommissionReference.Contract, " per Contract", " per Trade")

            Me.lblAccountEquityValue.Text = FormatCurrency(.CurrentEquity)
            ' Math.Abs drops the sign, so a value of -2500 is shown as a positive currency amount.
            Me.lblValueLongsValue.Text = FormatCurrency(Math.Abs(.LongPositionsValue))
            Me.lblValueShortsValue.Text = FormatCurrency(Math.Abs(.ShortPositionsValue))
            Me.lblAvailableCashValue.Text = FormatCurrency(.CurrentCash)
            Me.lblBuyingPowerValue.Text = FormatCurrency(.CurrentBP)

        End With

        oCultureInfo = Nothing

    End Sub

    ''' <summary>
    ''' Leaves msAccountName unchanged, so button events keep using the name from the last
    ''' ChangeAccount.
    ''' </summary>
    Friend Sub UpdateAccount(oAccount As AlbeTix.IAccount)

        InitializeAccountInfo(oAccount)

    End Sub

    Friend Sub ChangeAccount(oAccount As AlbeTix.IAccount)

        ' The name is stored before the labels are filled, so the buttons use this account even if
        ' filling the labels throws.
        msAccountName = oAccount.AccountName
        InitializeAccountInfo(oAccount)

    End Sub

    ''' <summary>
    ''' Returns Nothing until ChangeAccount has been called.
    ''' </summary>
    Friend ReadOnly Property AccountName As String
        Get
            Return msAccountName
        End Get
    End Property

End Class
