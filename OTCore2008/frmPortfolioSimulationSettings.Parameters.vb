Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The portfolio-simulation settings form's code: frmPortfolioSimulation.DisplayEditSettings hands in the parameters
''' and the lists to choose from (Initialize), the form shows them (Load), keeps each text box enabled with its check
''' box or option, checks the entries on OK, and hands the parameters back (GetParameters).
''' </summary>
Partial Friend Class frmPortfolioSimulationSettings

    ''' <summary>
    ''' Only cmdOK_Click writes to these parameters, and only after every entry has passed its
    ''' check. GetParameters returns them.
    ''' </summary>
    Private moParameters As CEquityParameters
    ''' <summary>
    ''' This is the tab to open on. Load selects it only when it is a valid tab index.
    ''' </summary>
    Private mnTab As Integer
    ''' <summary>
    ''' These are the choices for the symbol, account, strategy and list drop-downs. Load skips any
    ''' of them that are Nothing.
    ''' </summary>
    Private matSymbols() As tSymbol
    Private masAccounts() As String
    Private masStrategies() As String
    Private masLists() As String
    Private maoPeriods() As CPeriod

    ''' <summary>
    ''' Initialize only stores its arguments, and Load fills the controls from them. It must
    ''' therefore be called before the form is shown.
    ''' </summary>
    Public Sub Initialize(ByVal oParameters As CEquityParameters, ByVal nTab As Integer, ByRef atSymbols() As tSymbol, ByRef asAccounts() As String,
                          ByRef asStrategies() As String, ByRef asLists() As String, ByRef aoPeriods() As CPeriod)
        moParameters = oParameters
        mnTab = nTab
        matSymbols = atSymbols
        masAccounts = asAccounts
        masStrategies = asStrategies
        masLists = asLists
        maoPeriods = aoPeriods
    End Sub

    ''' <summary>The parameters as the form holds them (after OK) and the tab shown last.</summary>
    Public Sub GetParameters(ByRef oParameters As CEquityParameters, ByRef nTab As Integer)
        oParameters = moParameters
        ' The tab returned is the one selected now, so passing it back to Initialize reopens the
        ' form on the same tab.
        nTab = tabsMain.SelectedIndex
    End Sub

    Private Sub frmPortfolioSimulationSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' FilterNativeException fills this text, and it is added to the error log.
        Dim sStack As String = String.Empty
        Try
            ' the period list stands where its placeholder label is
            ctlCmbPC1.Location = lblctlCmbPC1.Location
            ' ctlCmbPC1 takes the placeholder label's position and size, then goes into the
            ' trade-source tab.
            ctlCmbPC1.Size = lblctlCmbPC1.Size
            tabTradeSource.Controls.Add(ctlCmbPC1)
            ' Each period is listed by its description, and the current timeframe is selected by
            ' matching description text. On OK, GetTimeframe turns the chosen description back
            ' into a timeframe.
            Call FillList(ctlCmbPC1.cmbPC, Array.ConvertAll(maoPeriods, Function(oPeriod As CPeriod) CPeriod.GetDescription(oPeriod.Periodicity, oPeriod.Compression)), CPeriod.GetDescription(moParameters.nPeriodicity, moParameters.nCompression))

            Call FillList(cmbAccount, masAccounts, moParameters.sAccount)
            Call FillList(cmbStrategy, masStrategies, moParameters.sStrategy)
            Call FillList(cmbList, masLists, moParameters.sList)
            ' The symbol list is emptied first, so loading the form again does not repeat the
            ' symbols.
            cmbSymbol.Items.Clear()
            If Not matSymbols Is Nothing Then
                For Each tSym As tSymbol In matSymbols
                    cmbSymbol.Items.Add(tSym.sSymbol)
                Next tSym
            End If
            cmbSymbol.Text = moParameters.sSymbol

            With moParameters
                ' test period
                optBackTest.Checked = (.nTestPeriod = enuSimulationPeriod.enuBackTest)
                optForwardTest.Checked = (.nTestPeriod = enuSimulationPeriod.enuForwardTest)
                optBTFT.Checked = (.nTestPeriod = enuSimulationPeriod.enuBoth)
                optDateRange.Checked = (.nTestPeriod = enuSimulationPeriod.enuDateRange)
                ' Date.MinValue stands for no date and shows as an empty box.
                txtStartDate.Text = DateText(.dStartDate)
                txtEndDate.Text = DateText(.dEndDate)

                ' trade source
                optPortfolio.Checked = (.nTradeSource = enuSymbolSource.enuPortfolio)
                optFocusList.Checked = (.nTradeSource = enuSymbolSource.enuSymbolList)
                optSymbol.Checked = (.nTradeSource = enuSymbolSource.enuSymbol)

                ' account and allocation
                txtStartingBalance.Text = CStr(.dblStartingBalance)
                txtLeverage.Text = CStr(.nLeverage)
                ' If neither option is checked, OK saves per-trade allocation.
                optAllocationPerTrade.Checked = (.nAllocationMode = enuAllocationMode.ePerTradeAllocation)
                optAllocationTotal.Checked = (.nAllocationMode = enuAllocationMode.eTotalAllocation)
                ' Each value is shown even when its check box is off. EnableControls then greys
                ' out the text box.
                chkMaxAmount.Checked = .bMaxAmount : txtMaxAmount.Text = CStr(.dblMaxAmount)
                chkMinAmount.Checked = .bMinAmount : txtMinAmount.Text = CStr(.dblMinAmount)
                chkMaxShares.Checked = .bMaxShares : txtMaxShares.Text = CStr(.nMaxShares)
                chkMinShares.Checked = .bMinShares : txtMinShares.Text = CStr(.nMinShares)
                chkMaxPercent.Checked = .bMaxPercent : txtMaxPercent.Text = CStr(.fMaxPercent)
                chkMinPercent.Checked = .bMinPercent : txtMinPercent.Text = CStr(.fMinPercent)
                chkTradeinIncrementsOf.Checked = .bTradeinIncrementsOf : txtTradeinIncrementsOf.Text = CStr(.nTradeinIncrementsOf)

                ' constraints
                chkWorstTrade.Checked = .bWorstTrade : txtWorstTrade.Text = CStr(.fWorstTrade)
                chkWorstDrawdown.Checked = .bWorstDrawdown : txtWorstDrawdown.Text = CStr(.fWorstDrawdown)
                chkProfitFactor.Checked = .bProfitFactor : txtProfitFactor.Text = CStr(.fProfitFactor)
                chkReturnDrawdownRatio.Checked = .bReturnDrawdownRatio : txtReturnDrawDownRatio.Text = CStr(.fReturnDrawdownRatio)
                chkAdvisorFilter.Checked = .bAdvisorFilter : txtAdvisorFilter.Text = CStr(.fAdvisorFilter)

                ' commissions
                With .tCommissions
                    txtStocks.Text = CStr(.dCommissionStocks)
                    ' Each pair is set as exact opposites, so one of the two is always checked.
                    ' Any method other than by percent shows as dollar, and OK saves it as
                    ' eCalculationByAmount.
                    optStocksPercent.Checked = (.nCommissionTypeStocks = enuCalculationMethod.eCalculationByPercent)
                    optStocksDollar.Checked = Not optStocksPercent.Checked
                    ' The same rule applies here: any reference other than by trade shows as per
                    ' share and is saved as per share.
                    optStocksTrade.Checked = (.nCommissionReferenceStocks = IAccount.enuCommissionReference.eReferenceByTrade)
                    optStocksShare.Checked = Not optStocksTrade.Checked
                    chkIncremental.Checked = .bIncrementalCommissionEnabled
                    txtIncremental.Text = CStr(.dIncrementalCommission)
                    txtIncrementalLimit.Text = CStr(.nIncrementalCommissionLimit)
                    optIncrementalPercent.Checked = (.nIncrementalCommissionType = enuCalculationMethod.eCalculationByPercent)
                    optIncrementalDollar.Checked = Not optIncrementalPercent.Checked
                    chkMaxPerTrade.Checked = .bMaxCommissionEnabled
                    txtMaxPerTrade.Text = CStr(.dMaxCommission)
                    optMaxPercent.Checked = (.nMaxCommissionType = enuCalculationMethod.eCalculationByPercent)
                    optMaxDollar.Checked = Not optMaxPercent.Checked
                    chkMinPerTrade.Checked = .bMinCommissionEnabled
                    txtMinPerTrade.Text = CStr(.dMinCommission)
                    txtFunds.Text = CStr(.dCommissionFunds)
                    optFundsPercent.Checked = (.nCommissionTypeFunds = enuCalculationMethod.eCalculationByPercent)
                    optFundsDollar.Checked = Not optFundsPercent.Checked
                    txtOptions.Text = CStr(.dCommissionOptions)
                    optOptionsPercent.Checked = (.nCommissionTypeOptions = enuCalculationMethod.eCalculationByPercent)
                    optOptionsDollar.Checked = Not optOptionsPercent.Checked
                    txtFutures.Text = CStr(.dCommissionFutures)
                    optFuturesPercent.Checked = (.nCommissionTypeFutures = enuCalculationMethod.eCalculationByPercent)
                    optFuturesDollar.Checked = Not optFuturesPercent.Checked
                    optFuturesTrade.Checked = (.nCommissionReferenceFutures = IAccount.enuCommissionReference.eReferenceByTrade)
                    optFuturesContract.Checked = Not optFuturesTrade.Checked
                End With
            End With

            ' trade ranking: no field is ranked until the user picks one
            FillSortOrderUI(cmbRank0, cmbDirection0, enuPortSimCompareField.eNone, False)
            FillSortOrderUI(cmbRank1, cmbDirection1, enuPortSimCompareField.eNone, False)
            FillSortOrderUI(cmbRank2, cmbDirection2, enuPortSimCompareField.eNone, False)
            FillSortOrderUI(cmbRank3, cmbDirection3, enuPortSimCompareField.eNone, False)
            FillSortOrderUI(cmbRank4, cmbDirection4, enuPortSimCompareField.eNone, False)

            ' An out-of-range mnTab, such as -1, leaves the designer's default tab selected.
            If mnTab >= 0 AndAlso mnTab < tabsMain.TabPages.Count Then tabsMain.SelectedIndex = mnTab
            ' CheckedChanged fires only when a check actually changes. Boxes loaded in their
            ' default state raise no event, so this final call sets every text box's enabled
            ' state.
            Call EnableControls()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The list is cleared before it is filled. Setting Text selects the item with matching text.
    ''' </summary>
    Private Shared Sub FillList(ByVal oCmb As System.Windows.Forms.ComboBox, ByVal asItems() As String, ByVal sSelected As String)
        oCmb.Items.Clear()
        If Not asItems Is Nothing Then oCmb.Items.AddRange(asItems)
        oCmb.Text = sSelected
    End Sub

    ''' <summary>
    ''' IIf evaluates both branches. Calling ToShortDateString on Date.MinValue is still valid, and
    ''' its result is simply discarded.
    ''' </summary>
    Private Shared Function DateText(ByVal dDate As Date) As String
        Return IIf(dDate = Date.MinValue, "", dDate.ToShortDateString())
    End Function

    ''' <summary>Each value can be typed only while its check box or option is on.</summary>
    Private Sub EnableControls()
        ' The dates can be typed only for a date range, and each source's list only when that
        ' source is chosen.
        txtStartDate.Enabled = optDateRange.Checked
        txtEndDate.Enabled = optDateRange.Checked
        cmbAccount.Enabled = optPortfolio.Checked
        cmbList.Enabled = optFocusList.Checked
        cmbSymbol.Enabled = optSymbol.Checked
        txtMaxAmount.Enabled = chkMaxAmount.Checked
        txtMinAmount.Enabled = chkMinAmount.Checked
        txtMaxShares.Enabled = chkMaxShares.Checked
        txtMinShares.Enabled = chkMinShares.Checked
        txtMaxPercent.Enabled = chkMaxPercent.Checked
        txtMinPercent.Enabled = chkMinPercent.Checked
        txtTradeinIncrementsOf.Enabled = chkTradeinIncrementsOf.Checked
        txtWorstTrade.Enabled = chkWorstTrade.Checked
        txtWorstDrawdown.Enabled = chkWorstDrawdown.Checked
        txtProfitFactor.Enabled = chkProfitFactor.Checked
        txtReturnDrawDownRatio.Enabled = chkReturnDrawdownRatio.Checked
        txtAdvisorFilter.Enabled = chkAdvisorFilter.Checked
        txtIncremental.Enabled = chkIncremental.Checked
        txtIncrementalLimit.Enabled = chkIncremental.Checked
        ' Disabling the panel disables its percent and dollar options together with the text
        ' boxes.
        panIncrementalUnit.Enabled = chkIncremental.Checked
        txtMaxPerTrade.Enabled = chkMaxPerTrade.Checked
        panMaxUnit.Enabled = chkMaxPerTrade.Checked
        txtMinPerTrade.Enabled = chkMinPerTrade.Checked
    End Sub

    ''' <summary>
    ''' One handler serves every check box and four of the options. Option buttons in a group raise
    ''' CheckedChanged on both the one turned off and the one turned on, so leaving optDateRange is
    ''' caught too.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
            chkAdvisorFilter.CheckedChanged, chkIncremental.CheckedChanged, chkMaxAmount.CheckedChanged, chkMaxPerTrade.CheckedChanged,
            chkMaxPercent.CheckedChanged, chkMaxShares.CheckedChanged, chkMinAmount.CheckedChanged, chkMinPerTrade.CheckedChanged,
            chkMinPercent.CheckedChanged, chkMinShares.CheckedChanged, chkProfitFactor.CheckedChanged, chkReturnDrawdownRatio.CheckedChanged,
            chkTradeinIncrementsOf.CheckedChanged, chkWorstDrawdown.CheckedChanged, chkWorstTrade.CheckedChanged,
            optDateRange.CheckedChanged, optFocusList.CheckedChanged, optPortfolio.CheckedChanged, optSymbol.CheckedChanged
        Call EnableControls()
    End Sub

    ''' <summary>True when the enabled text box holds a number (within fMin..fMax); else the user is told and the box selected.</summary>
    Private Function ValidNumber(ByVal oText As System.Windows.Forms.TextBox, ByVal sName As String, ByVal fMin As Double, ByVal fMax As Double) As Boolean
        ' A disabled box passes without being read, so leftover text behind an unchecked check box
        ' never blocks OK.
        If Not oText.Enabled Then Return True
        ' IsNumeric is checked first, so CDbl never sees text that is not a number. Both bounds
        ' are inclusive: a leverage of "0" fails 1..100, and "100" passes.
        If IsNumeric(oText.Text) AndAlso CDbl(oText.Text) >= fMin AndAlso CDbl(oText.Text) <= fMax Then Return True
        MsgBox(TL("%1 must be a number from %2 to %3.", sName, fMin, fMax), MsgBoxStyle.Information, TL("Invalid Value"))
        ' Focus goes back to the wrong box, so the user can correct it straight away.
        oText.Focus()
        Return False
    End Function

    ''' <summary>
    ''' Disabled date boxes pass in the same way, so the dates are checked only when a date range is
    ''' chosen.
    ''' </summary>
    Private Function ValidDate(ByVal oText As System.Windows.Forms.TextBox, ByVal sName As String) As Boolean
        If Not oText.Enabled OrElse IsDate(oText.Text) Then Return True
        MsgBox(TL("%1 must be a date.", sName), MsgBoxStyle.Information, TL("Invalid Date"))
        oText.Focus()
        Return False
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sStack As String = String.Empty
        Try
            ' The checks run in order and stop at the first failure, so only one message appears
            ' at a time. Nothing is written to moParameters until every check has passed.
            If Not ValidDate(txtStartDate, TL("The start date")) OrElse Not ValidDate(txtEndDate, TL("The end date")) Then Exit Sub
            If Not ValidNumber(txtStartingBalance, TL("The starting balance"), 0, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtLeverage, TL("The leverage"), 1, 100) Then Exit Sub
            If Not ValidNumber(txtMaxAmount, TL("The maximum amount"), 0, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtMinAmount, TL("The minimum amount"), 0, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtMaxShares, TL("The maximum shares"), 0, Integer.MaxValue) Then Exit Sub
            If Not ValidNumber(txtMinShares, TL("The minimum shares"), 0, Integer.MaxValue) Then Exit Sub
            If Not ValidNumber(txtMaxPercent, TL("The maximum percent"), 0, 100) Then Exit Sub
            If Not ValidNumber(txtMinPercent, TL("The minimum percent"), 0, 100) Then Exit Sub
            If Not ValidNumber(txtTradeinIncrementsOf, TL("The trade increment"), 1, Integer.MaxValue) Then Exit Sub
            ' With bounds of -Double.MaxValue to Double.MaxValue, any number passes, and only text
            ' that is not a number fails.
            If Not ValidNumber(txtWorstTrade, TL("The worst trade"), -Double.MaxValue, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtWorstDrawdown, TL("The worst drawdown"), -Double.MaxValue, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtProfitFactor, TL("The profit factor"), 0, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtReturnDrawDownRatio, TL("The return/drawdown ratio"), -Double.MaxValue, Double.MaxValue) Then Exit Sub
            If Not ValidNumber(txtAdvisorFilter, TL("The advisor filter"), -Double.MaxValue, Double.MaxValue) Then Exit Sub
            ' The commission boxes are checked by ValidateCommissions, still before anything is
            ' written.
            If Not ValidateCommissions() Then Exit Sub

            With moParameters
                ' The nested IIf tries forward, then both, then date range, and falls back to back
                ' test. Option Strict Off converts its Object result to the enum.
                .nTestPeriod = IIf(optForwardTest.Checked, enuSimulationPeriod.enuForwardTest, IIf(optBTFT.Checked, enuSimulationPeriod.enuBoth, IIf(optDateRange.Checked, enuSimulationPeriod.enuDateRange, enuSimulationPeriod.enuBackTest)))
                ' The dates are read only for a date range. Otherwise the stored dates are kept.
                If optDateRange.Checked Then
                    .dStartDate = CDate(txtStartDate.Text)
                    .dEndDate = CDate(txtEndDate.Text)
                End If
                ' The choice is focus list, then single symbol, with portfolio as the fallback.
                .nTradeSource = IIf(optFocusList.Checked, enuSymbolSource.enuSymbolList, IIf(optSymbol.Checked, enuSymbolSource.enuSymbol, enuSymbolSource.enuPortfolio))
                ' The account, list and symbol are all saved whichever source is chosen, so
                ' switching the source back later finds the earlier choice still there.
                .sAccount = cmbAccount.Text
                .sList = cmbList.Text
                .sSymbol = cmbSymbol.Text
                .sStrategy = cmbStrategy.Text
                ' The timeframe is updated only when a period is selected. Otherwise nPeriodicity
                ' and nCompression keep their values.
                If ctlCmbPC1.cmbPC.SelectedIndex >= 0 Then CPeriod.GetTimeframe(ctlCmbPC1.cmbPC.Text, CPeriod.enuCPeriodDescription.cpdDefault, .nPeriodicity, .nCompression)
                .dblStartingBalance = CDbl(txtStartingBalance.Text)
                ' CInt rounds halves to even, so a leverage of "2.5" is saved as 2 and "3.5" as 4.
                .nLeverage = CInt(txtLeverage.Text)
                .nAllocationMode = IIf(optAllocationTotal.Checked, enuAllocationMode.eTotalAllocation, enuAllocationMode.ePerTradeAllocation)
                ' Each flag is always saved, but its value only while the flag is on. Turning a
                ' check box off therefore keeps the last value for the next time it is turned on.
                .bMaxAmount = chkMaxAmount.Checked : If .bMaxAmount Then .dblMaxAmount = CDbl(txtMaxAmount.Text)
                .bMinAmount = chkMinAmount.Checked : If .bMinAmount Then .dblMinAmount = CDbl(txtMinAmount.Text)
                ' Share counts are rounded the same way: "10.5" becomes 10.
                .bMaxShares = chkMaxShares.Checked : If .bMaxShares Then .nMaxShares = CInt(txtMaxShares.Text)
                .bMinShares = chkMinShares.Checked : If .bMinShares Then .nMinShares = CInt(txtMinShares.Text)
                .bMaxPercent = chkMaxPercent.Checked : If .bMaxPercent Then .fMaxPercent = CSng(txtMaxPercent.Text)
                .bMinPercent = chkMinPercent.Checked : If .bMinPercent Then .fMinPercent = CSng(txtMinPercent.Text)
                .bTradeinIncrementsOf = chkTradeinIncrementsOf.Checked : If .bTradeinIncrementsOf Then .nTradeinIncrementsOf = CInt(txtTradeinIncrementsOf.Text)
                .bWorstTrade = chkWorstTrade.Checked : If .bWorstTrade Then .fWorstTrade = CSng(txtWorstTrade.Text)
                .bWorstDrawdown = chkWorstDrawdown.Checked : If .bWorstDrawdown Then .fWorstDrawdown = CSng(txtWorstDrawdown.Text)
                .bProfitFactor = chkProfitFactor.Checked : If .bProfitFactor Then .fProfitFactor = CSng(txtProfitFactor.Text)
                .bReturnDrawdownRatio = chkReturnDrawdownRatio.Checked : If .bReturnDrawdownRatio Then .fReturnDrawdownRatio = CSng(txtReturnDrawDownRatio.Text)
                .bAdvisorFilter = chkAdvisorFilter.Checked : If .bAdvisorFilter Then .fAdvisorFilter = CSng(txtAdvisorFilter.Text)
                With .tCommissions
                    ' Unlike the limits above, every commission value is written whether or not
                    ' its check box is on.
                    .dCommissionStocks = CDbl(txtStocks.Text)
                    .nCommissionTypeStocks = IIf(optStocksPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .nCommissionReferenceStocks = IIf(optStocksTrade.Checked, IAccount.enuCommissionReference.eReferenceByTrade, IAccount.enuCommissionReference.eReferenceByShare)
                    .bIncrementalCommissionEnabled = chkIncremental.Checked
                    .dIncrementalCommission = CDbl(txtIncremental.Text)
                    .nIncrementalCommissionLimit = CInt(txtIncrementalLimit.Text)
                    .nIncrementalCommissionType = IIf(optIncrementalPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .bMaxCommissionEnabled = chkMaxPerTrade.Checked
                    .dMaxCommission = CDbl(txtMaxPerTrade.Text)
                    .nMaxCommissionType = IIf(optMaxPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .bMinCommissionEnabled = chkMinPerTrade.Checked
                    .dMinCommission = CDbl(txtMinPerTrade.Text)
                    .dCommissionFunds = CDbl(txtFunds.Text)
                    .nCommissionTypeFunds = IIf(optFundsPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .dCommissionOptions = CDbl(txtOptions.Text)
                    .nCommissionTypeOptions = IIf(optOptionsPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .dCommissionFutures = CDbl(txtFutures.Text)
                    .nCommissionTypeFutures = IIf(optFuturesPercent.Checked, enuCalculationMethod.eCalculationByPercent, enuCalculationMethod.eCalculationByAmount)
                    .nCommissionReferenceFutures = IIf(optFuturesTrade.Checked, IAccount.enuCommissionReference.eReferenceByTrade, IAccount.enuCommissionReference.eReferenceByShare)
                End With
            End With
            ' DialogResult OK is set before Close, so the caller can tell an accepted form from a
            ' cancelled one.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

End Class
