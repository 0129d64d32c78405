' Implements an add/edit account dialog covering the account details, tax type, margin and
' per-asset commission settings. The caller first calls Initialize with the existing account
' names, an account to edit (or Nothing to add one) and a virtual-broker flag. It then shows the
' form, and OK or Enter closes it only after ValidateInput passes. Afterwards GetValues copies the
' controls into an IAccount. The mbEditing flag, set by Initialize, decides whether ValidateInput
' checks the name for uniqueness and the reserved text, and whether GetValues seeds cash, equity
' and buying power. Each handler catches an exception only when modOTError.FilterNativeException
' returns True, and hands it to LogError; otherwise the exception propagates.
Imports AlbeTix

Public Class frmAccountSetup
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Accepts the dialog only when every field validates. On failure ValidateInput has already
    ''' shown a message, and DialogResult stays unchanged, so the modal form remains open for
    ''' correction.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        Dim strStackTraceAdditional As String = String.Empty

        Try

            If ValidateInput() Then
                Me.DialogResult = DialogResult.OK
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, True)

        End Try

    End Sub

    ''' <summary>
    ''' Setting DialogResult before Close lets a caller using ShowDialog see Cancel and skip
    ''' GetValues.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim strStackTraceAdditional As String = String.Empty

        Try

            Me.DialogResult = DialogResult.Cancel

            Me.Close()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, True)

        End Try

    End Sub

    ''' <summary>
    ''' Makes Enter behave like the OK button: it runs the same validation and sets DialogResult
    ''' only when validation succeeds.
    ''' </summary>
    Private Sub frmAccountSetup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim strStackTraceAdditional As String = String.Empty

        Try
            If (e.KeyCode = Keys.Enter) AndAlso ValidateInput() Then _
                Me.DialogResult = DialogResult.OK

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, True)

        End Try

    End Sub

    ''' <summary>
    ''' True once Initialize has loaded an existing account. It is never reset, so an instance
    ''' serves one add or one edit.
    ''' </summary>
    Private mbEditing As Boolean
    ''' <summary>
    ''' Names of existing accounts, used by ValidateInput to reject a duplicate name when adding. It
    ''' may be Nothing, and then the duplicate check is skipped.
    ''' </summary>
    Private masAccountNames() As String
    Private masAccountNums() As String

    ''' <summary>
    ''' The incremental commission applies only to per-share stock commissions. Switching to
    ''' per-trade disables the checkbox and clears it, so GetValues then stores
    ''' bIncrementalCommissionEnabled as False.
    ''' </summary>
    Private Sub optStocksShare_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optStocksShare.CheckedChanged

        Dim strStackTraceAdditional As String = String.Empty

        Try

            chkIncremental.Enabled = optStocksShare.Checked
            If Not optStocksShare.Checked Then chkIncremental.Checked = False

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, True)

        End Try

    End Sub

#Region " Event Handlers "

    ''' <summary>
    ''' Filters typed characters for all numeric text boxes. Digits, control keys such as Backspace,
    ''' and punctuation such as the decimal point get through. Any other key is marked handled and
    ''' never reaches the box. The final numeric check is still made in ValidateInput.
    ''' </summary>
    Private Sub Numeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles txtStocks.KeyPress, _
    txtOptions.KeyPress, _
    txtIncremental.KeyPress, _
    txtMaxMargin.KeyPress, _
    txtFutures.KeyPress, _
    txtFunds.KeyPress, _
    txtOpeningBalance.KeyPress, _
    txtMaxPerTrade.KeyPress, _
    txtIncrementalLimit.KeyPress, _
    txtMinPerTrade.KeyPress

        Dim strStackTraceAdditional As String = String.Empty

        Try

            If Not (Char.IsDigit(e.KeyChar) Or _
                    Char.IsControl(e.KeyChar) Or _
                    Char.IsPunctuation(e.KeyChar)) Then e.Handled = True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, True)

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Must run before the form is shown. It stores the name list for validation and locks controls
    ''' for a virtual broker. For an existing account it loads every field into the controls and
    ''' sets the title. Passing Nothing for oAccount leaves the designer defaults and the "Add"
    ''' mode.
    ''' </summary>
    Public Sub Initialize(ByVal asAccountNames() As String, _
                          ByVal asAccountNums() As String, _
                          ByVal oAccount As AlbeTix.IAccount, _
                          ByVal bVirtualBroker As Boolean)

        Dim strStackTraceAdditional As String = String.Empty

        Try

            masAccountNames = asAccountNames
            masAccountNums = asAccountNums

            ' disable all options if a virtual broker
            optAccountTypeTaxable.Enabled = Not bVirtualBroker
            optAccountTypeTaxDef.Enabled = Not bVirtualBroker
            chkManualCheck.Enabled = Not bVirtualBroker

            txtFunds.Enabled = Not bVirtualBroker
            optFundsDollar.Enabled = Not bVirtualBroker
            optFundsPercent.Enabled = Not bVirtualBroker

            txtOptions.Enabled = Not bVirtualBroker
            optOptionsDollar.Enabled = Not bVirtualBroker
            optOptionsPercent.Enabled = Not bVirtualBroker

            txtFutures.Enabled = Not bVirtualBroker
            optFuturesDollar.Enabled = Not bVirtualBroker
            optFuturesPercent.Enabled = Not bVirtualBroker
            optFuturesContract.Enabled = Not bVirtualBroker
            optFuturesTrade.Enabled = Not bVirtualBroker

            ' When an account is passed, the form switches to edit mode and loads its values as
            ' shown. For example, a Margin of 0.5 is displayed as "50", because the text box works
            ' in percent.
            If (oAccount IsNot Nothing) Then

                mbEditing = True

                With oAccount

                    txtAccountName.Text = .AccountName
                    txtAccountNumber.Text = .AccountNumber
                    txtOpeningBalance.Text = CStr(.OpeningBalance)
                    txtMaxMargin.Text = CStr(.Margin * 100.0#)

                    ' A TaxType outside these three cases leaves all three type options as they
                    ' were.
                    Select Case .TaxType
                        Case IAccount.enuTaxType.Taxable : optAccountTypeTaxable.Checked = True
                        Case IAccount.enuTaxType.TaxDeferred : optAccountTypeTaxDef.Checked = True
                        Case IAccount.enuTaxType.Paper : optAccountTypePaper.Checked = True
                    End Select

                    chkManualCheck.Checked = .RequireNotificationConfirmation

                    ' Each Dollar/Percent pair is set from one enum value, so at most one option
                    ' of each pair is checked. If the stored value matches neither, both are
                    ' cleared.
                    With .Commissions
                        txtStocks.Text = CStr(.dCommissionStocks)
                        optStocksPercent.Checked = (.nCommissionTypeStocks = enuCalculationMethod.Percent)
                        optStocksDollar.Checked = (.nCommissionTypeStocks = enuCalculationMethod.Dollars)

                        ' Setting optStocksShare here fires its CheckedChanged handler, which
                        ' enables or clears chkIncremental. chkIncremental is loaded further down,
                        ' after that handler has run.
                        optStocksShare.Checked = (.nCommissionReferenceStocks = IAccount.enuCommissionReference.Share)
                        optStocksTrade.Checked = (.nCommissionReferenceStocks = IAccount.enuCommissionReference.Trade)

                        txtMaxPerTrade.Text = CStr(.dMaxCommission)
                        optMaxDollar.Checked = (.nMaxCommissionType = enuCalculationMethod.Dollars)
                        optMaxPercent.Checked = (.nMaxCommissionType = enuCalculationMethod.Percent)
                        chkMaxPerTrade.Checked = .bMaxCommissionEnabled

                        txtMinPerTrade.Text = CStr(.dMinCommission)
                        chkMinPerTrade.Checked = .bMinCommissionEnabled

                        txtIncremental.Text = CStr(.dIncrementalCommission)
                        optIncrementalDollar.Checked = (.nIncrementalCommissionType = enuCalculationMethod.Dollars)
                        optIncrementalPercent.Checked = (.nIncrementalCommissionType = enuCalculationMethod.Percent)

                        txtIncrementalLimit.Text = CStr(.nIncrementalCommissionLimit)
                        chkIncremental.Checked = .bIncrementalCommissionEnabled

                        txtFunds.Text = CStr(.dCommissionFunds)
                        optFundsPercent.Checked = (.nCommissionTypeFunds = enuCalculationMethod.Percent)
                        optFundsDollar.Checked = (.nCommissionTypeFunds = enuCalculationMethod.Dollars)

                        txtOptions.Text = CStr(.dCommissionOptions)
                        optOptionsPercent.Checked = (.nCommissionTypeOptions = enuCalculationMethod.Percent)
                        optOptionsDollar.Checked = (.nCommissionTypeOptions = enuCalculationMethod.Dollars)

                        txtFutures.Text = CStr(.dCommissionFutures)
                        optFuturesPercent.Checked = (.nCommissionTypeFutures = enuCalculationMethod.Percent)
                        optFuturesDollar.Checked = (.nCommissionTypeFutures = enuCalculationMethod.Dollars)

                        ' The futures "Contract" option is stored as enuCommissionReference.Share,
                        ' the same value GetValues writes back for it.
                        optFuturesContract.Checked = _
                                    (.nCommissionReferenceFutures = IAccount.enuCommissionReference.Share)
                        optFuturesTrade.Checked = _
                                    (.nCommissionReferenceFutures = IAccount.enuCommissionReference.Trade)

                    End With

                    ' Name and opening balance are read-only when editing. This is why
                    ' ValidateInput skips the uniqueness check in edit mode: the name cannot
                    ' change.
                    txtAccountName.Enabled = False
                    txtOpeningBalance.Enabled = False

                End With

            End If

            ' The title reads "Edit Account" or "Add Account", translated through TL as one
            ' string.
            Me.Text = TL(CStr(IIf(mbEditing, "Edit", "Add")) & " Account")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, False)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the form's values into oAccount and should be called only after ValidateInput
    ''' succeeded. The CDbl and CInt conversions assume the text boxes hold the numeric values that
    ''' validation checked or filled in. Commissions are built in a fresh local structure and
    ''' applied in one SetCommissions call.
    ''' </summary>
    Public Sub GetValues(ByVal oAccount As AlbeTix.IAccount)

        Dim strStackTraceAdditional As String = String.Empty
        Dim udtCommissions As IAccount.TypeAccountCommission

        Try

            With oAccount

                .AccountName = txtAccountName.Text
                .AccountNumber = txtAccountNumber.Text
                .OpeningBalance = CDbl(txtOpeningBalance.Text)
                ' These assignments set the enum only for the checked option. If no option is
                ' checked, the account keeps its previous TaxType.
                If (optAccountTypeTaxable.Checked) Then .TaxType = IAccount.enuTaxType.Taxable
                If (optAccountTypeTaxDef.Checked) Then .TaxType = IAccount.enuTaxType.TaxDeferred
                If (optAccountTypePaper.Checked) Then .TaxType = IAccount.enuTaxType.Paper

                .RequireNotificationConfirmation = chkManualCheck.Checked

                ' udtCommissions starts with default field values. A Dollar/Percent or Share/Trade
                ' pair with neither option checked therefore leaves that field at its default.
                With udtCommissions

                    .dCommissionStocks = CDbl(txtStocks.Text)
                    If (optStocksDollar.Checked) Then .nCommissionTypeStocks = enuCalculationMethod.Dollars
                    If (optStocksPercent.Checked) Then .nCommissionTypeStocks = enuCalculationMethod.Percent
                    If (optStocksShare.Checked) Then .nCommissionReferenceStocks = IAccount.enuCommissionReference.Share
                    If (optStocksTrade.Checked) Then .nCommissionReferenceStocks = IAccount.enuCommissionReference.Trade

                    .dMaxCommission = CDbl(txtMaxPerTrade.Text)
                    If (optMaxDollar.Checked) Then .nMaxCommissionType = enuCalculationMethod.Dollars
                    If (optMaxPercent.Checked) Then .nMaxCommissionType = enuCalculationMethod.Percent
                    .bMaxCommissionEnabled = chkMaxPerTrade.Checked

                    .dMinCommission = CDbl(txtMinPerTrade.Text)
                    .bMinCommissionEnabled = chkMinPerTrade.Checked

                    .dIncrementalCommission = CDbl(txtIncremental.Text)
                    If (optIncrementalDollar.Checked) Then .nIncrementalCommissionType = enuCalculationMethod.Dollars
                    If (optIncrementalPercent.Checked) Then .nIncrementalCommissionType = enuCalculationMethod.Percent

                    ' ValidateInput caps this value at Integer.MaxValue, so CInt does not
                    ' overflow. A fractional entry is rounded by CInt.
                    .nIncrementalCommissionLimit = CInt(txtIncrementalLimit.Text)
                    .bIncrementalCommissionEnabled = chkIncremental.Checked

                    .dCommissionFunds = CDbl(txtFunds.Text)
                    If (optFundsDollar.Checked) Then .nCommissionTypeFunds = enuCalculationMethod.Dollars
                    If (optFundsPercent.Checked) Then .nCommissionTypeFunds = enuCalculationMethod.Percent

                    .dCommissionOptions = CDbl(txtOptions.Text)
                    If (optOptionsDollar.Checked) Then .nCommissionTypeOptions = enuCalculationMethod.Dollars
                    If (optOptionsPercent.Checked) Then .nCommissionTypeOptions = enuCalculationMethod.Percent

                    .dCommissionFutures = CDbl(txtFutures.Text)
                    If (optFuturesDollar.Checked) Then .nCommissionTypeFutures = enuCalculationMethod.Dollars
                    If (optFuturesPercent.Checked) Then .nCommissionTypeFutures = enuCalculationMethod.Percent
                    If (optFuturesContract.Checked) Then _
                        .nCommissionReferenceFutures = IAccount.enuCommissionReference.Share
                    If (optFuturesTrade.Checked) Then _
                        .nCommissionReferenceFutures = IAccount.enuCommissionReference.Trade

                End With

                .SetCommissions(udtCommissions)

                ' The account type is always set to Simulated, whatever tax type or broker flag
                ' was chosen.
                .AccountType = IAccount.enuAccountType.Simulated

                ' The text box holds a percentage, so "50" becomes a Margin of 0.5. Validation
                ' limits the entry to 1–100, which keeps Margin between 0.01 and 1 and never zero.
                .Margin = CDbl(txtMaxMargin.Text) / 100.0#

                ' Only a new account gets starting figures. For example, an opening balance of
                ' 10000 with a margin of 50 gives cash and equity of 10000 and buying power of
                ' 10000 / 0.5 = 20000. When editing, the current figures are left untouched.
                If Not mbEditing Then
                    .CurrentCash = .OpeningBalance
                    .CurrentEquity = .CurrentCash
                    .CurrentBP = .CurrentEquity / .Margin
                End If

            End With

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, strStackTraceAdditional)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strStackTraceAdditional, False)

        End Try

    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order and stops at the first failure, showing a translated
    ''' message for it. Exiting early returns the Boolean default False, and only reaching the end
    ''' returns True. Some blank optional fields are filled with defaults here, so GetValues always
    ''' has a number to convert.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        ' Only the space character is trimmed, so a name made of tabs or other whitespace passes
        ' the blank check.
        Dim sBLANK As Char = " "c

        Dim strVal As String
        Dim nCount As Integer

        strVal = txtAccountName.Text

        If (strVal.Length = 0) Then
            MsgBox(TL("You must enter an account name to save a new account.  Please re-enter."), _
                   MsgBoxStyle.Information, TL("Invalid Account Name"))
            Exit Function
        End If

        If (strVal.Trim(sBLANK).Length = 0) Then
            MsgBox(TL("Your account name must not only contain empty spaces.  Please re-enter."), _
                         MsgBoxStyle.Information, TL("Invalid Account Name"))
            Exit Function

        End If


        ' Name rules for new accounts only; in edit mode the name box is disabled.
        If Not mbEditing Then
            'check if account name is matching an existing accounts
            If (masAccountNames IsNot Nothing) Then
                For nCount = 0 To masAccountNames.Length - 1
                    ' Uses a case-insensitive comparison, so "ira" is rejected when "IRA" already
                    ' exists.
                    If (StrComp(masAccountNames(nCount), strVal, vbTextCompare) = 0) Then
                        MsgBox(TL("Your account name is already in use, the name you enter must be unique.  Please re-enter."), _
                               MsgBoxStyle.Information, TL("Invalid Account Name"))
                        Exit Function
                    End If
                Next
            End If

            If (" (Lab Mode)".Length > 0) Then
                ' Rejects the reserved suffix anywhere in the name, regardless of case. For
                ' example, "Test (lab mode)" is refused.
                If (InStr(strVal, " (Lab Mode)", vbTextCompare) > 0) Then
                    MsgBox(TL("'%1' is a reserved string, you cannot use it as part of the account name.  Please re-enter.", " (Lab Mode)"), _
                           MsgBoxStyle.Information, TL("Invalid Account Name"))
                    Exit Function
                End If
            End If
        End If

        ' Zero passes this check even though the message asks for a positive value. Only negative
        ' or non-numeric input is rejected.
        If Not (IsNumeric(txtOpeningBalance.Text)) OrElse (CSng(txtOpeningBalance.Text) < 0) Then
            MsgBox(TL("The opening balance must be a positive numeric value."), _
                               MsgBoxStyle.Information, TL("Invalid Opening Balance"))
            Exit Function
        End If

        ' Limits the margin percentage to 1 through 100. This guarantees the division in GetValues
        ' never divides by zero.
        If Not (IsNumeric(txtMaxMargin.Text)) OrElse _
           (CSng(txtMaxMargin.Text) < 1) OrElse _
           (CSng(txtMaxMargin.Text) > 100) Then
            MsgBox(TL("The maximum margin value must be numeric value between 1 and 100."), _
                               MsgBoxStyle.Information, TL("Invalid Max Margin"))
            Exit Function
        End If

        If Not (IsNumeric(txtStocks.Text)) OrElse (CSng(txtStocks.Text) < 0) Then
            MsgBox(TL("The stocks commission value must be a non-negative numeric value."), _
                                          MsgBoxStyle.Information, TL("Invalid Stocks Commission"))
            Exit Function
        End If

        ' When incremental commission is off and the box is blank, the default 0.005 is filled in
        ' so the numeric check and the later CDbl succeed. With the checkbox on, a blank box fails
        ' the check below.
        If (Not chkIncremental.Checked) And (txtIncremental.Text.Trim(sBLANK).Length = 0) Then _
           txtIncremental.Text = "0.005"
        If Not (IsNumeric(txtIncremental.Text)) OrElse (CSng(txtIncremental.Text) < 0) Then
            MsgBox(TL("The incremental commission value must be a non-negative numeric value."), _
                                          MsgBoxStyle.Information, TL("Invalid Incremental Commission"))
            Exit Function
        End If

        ' The default share limit 500 is used on the same terms. The upper bound below matches the
        ' CInt conversion in GetValues.
        If (Not chkIncremental.Checked) And (txtIncrementalLimit.Text.Trim(sBLANK).Length = 0) Then _
           txtIncrementalLimit.Text = "500"
        If Not (IsNumeric(txtIncrementalLimit.Text)) OrElse (CSng(txtIncrementalLimit.Text) < 0) OrElse _
           (CDbl(txtIncrementalLimit.Text) > Integer.MaxValue) Then
            MsgBox(TL("The number of shares limit for the incremental commission must be a non-negative numeric value."), _
                                          MsgBoxStyle.Information, TL("Invalid Incremental Commission Limit"))
            Exit Function
        End If

        ' When the maximum per trade is disabled and blank, it defaults to 10. When enabled, it
        ' must be entered.
        If (Not chkMaxPerTrade.Checked) And (txtMaxPerTrade.Text.Trim(sBLANK).Length = 0) Then _
           txtMaxPerTrade.Text = "10"
        If Not (IsNumeric(txtMaxPerTrade.Text)) OrElse (CSng(txtMaxPerTrade.Text) < 0) Then
            MsgBox(TL("The maximum commission per trade value must be a non-negative numeric value."), _
                                         MsgBoxStyle.Information, TL("Invalid Max Commission"))
            Exit Function
        End If

        ' When the minimum per trade is disabled and blank, it defaults to 1. When enabled, it
        ' must be entered.
        If (Not chkMinPerTrade.Checked) And (txtMinPerTrade.Text.Trim(sBLANK).Length = 0) Then _
           txtMinPerTrade.Text = "1"
        If Not (IsNumeric(txtMinPerTrade.Text)) OrElse (CSng(txtMinPerTrade.Text) < 0) Then
            MsgBox(TL("The minimum commission per trade value must be a non-negative numeric value."), _
                                         MsgBoxStyle.Information, TL("Invalid Min Commission"))
            Exit Function
        End If

        ' Funds, options and futures commissions have no fallback: blank text is not numeric and
        ' is rejected.
        If Not (IsNumeric(txtFunds.Text)) OrElse (CSng(txtFunds.Text) < 0) Then
            MsgBox(TL("The funds commission value must be a non-negative numeric value."), _
                               MsgBoxStyle.Information, TL("Invalid Funds Commission"))
            Exit Function
        End If

        If Not (IsNumeric(txtOptions.Text)) OrElse (CSng(txtOptions.Text) < 0) Then
            MsgBox(TL("The options commission value must be a non-negative numeric value."), _
                               MsgBoxStyle.Information, TL("Invalid Options Commission"))
            Exit Function
        End If

        If Not (IsNumeric(txtFutures.Text)) OrElse (CSng(txtFutures.Text) < 0) Then
            MsgBox(TL("The futures commission value must be a non-negative numeric value."), _
                               MsgBoxStyle.Information, TL("Invalid Futures Commission"))
            Exit Function
        End If

        Return True

    End Function

    ''' <summary>
    ''' Sets every visible caption through TL, overriding the frmBase hook. Short fragments such as
    ''' "%   per" and "Share" read as one phrase alongside the controls next to them, so each
    ''' fragment is translated separately.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        fraAccountDetails.Text = TL("Account Details")
        fraType.Text = TL("Type")
        fraAccountInfo.Text = TL("Account Information")
        fraDefaultTradingInfo.Text = TL("Default Trading Commissions")

        lblAccountName.Text = TL("Account Name:")
        lblAccountNumber.Text = TL("Account Number:")

        optAccountTypeTaxable.Text = TL("Taxable")
        optAccountTypeTaxDef.Text = TL("Tax-Deferred")
        optAccountTypePaper.Text = TL("Paper")

        lblOpenBalance.Text = TL("Opening Balance:")
        lblMaxMargin.Text = TL("Max Margin:")
        lblMargin.Text = TL("%")
        chkManualCheck.Text = TL("Require Order Confirmation")

        lblStocks.Text = TL("Stocks:")
        optStocksDollar.Text = TL("$")
        optStocksPercent.Text = TL("%   per")
        optStocksTrade.Text = TL("Trade")
        optStocksShare.Text = TL("Share")

        optIncrementalDollar.Text = TL("$")
        optIncrementalPercent.Text = TL("%   per Share over")
        lblIncremental.Text = TL("Shares")

        optMaxDollar.Text = TL("$")
        optMaxPercent.Text = TL("%   per Trade Max")
        lblMinPerTrade.Text = TL(" $ per Trade Min")

        lblFunds.Text = TL("Funds:")
        optFundsDollar.Text = TL("$")
        optFundsPercent.Text = TL("%   per Trade")

        lblOptions.Text = TL("Options:")
        optOptionsDollar.Text = TL("$")
        optOptionsPercent.Text = TL("%   per Contract")

        lblFutures.Text = TL("Futures:")
        optFuturesDollar.Text = TL("$")
        optFuturesPercent.Text = TL("%   per")
        optFuturesContract.Text = TL("Contract")
        optFuturesTrade.Text = TL("Trade")

        ' The ampersand marks the access-key letter, so Alt+C and Alt+O trigger the buttons.
        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")

    End Sub
End Class
