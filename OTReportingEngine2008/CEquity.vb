Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' The portfolio simulation: replays the strategy's back-test orders (COrders) against a starting
''' balance once per position-sizing method (SimulationMethods), and gives each method's equity
''' curve, statistics and trade list. The parameters and each method's settings live in the
''' profile INI; the run's results in the results database.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CEquityClassId)> _
Public Class CEquity

    ''' <summary>
    ''' Holds one row per method, keyed by the method's name; SaveEquityResults empties it before
    ''' writing, so it only ever holds the last run.
    ''' </summary>
    Private Const RESULTS_TABLE As String = "_EquityResults"
    ''' <summary>
    ''' A method's still-open trades go into a second table named "&lt;method&gt;_OpenPositions";
    ''' GetSymbolReport scans these tables as well.
    ''' </summary>
    Private Const OPEN_POSITIONS_SUFFIX As String = "_OpenPositions"

    ''' <summary>
    ''' The constructor fixes the order of this list, and the same index addresses a method in
    ''' vCalcs, aoStats and maoRunDetails.
    ''' </summary>
    Private moSimulationMethods As New List(Of CSimulationMethodBase)
    Private moParameters As CEquityParameters
    ''' <summary>
    ''' Rebuilt by each CalculateEquityCurve with two tables per method; it stays Nothing until a
    ''' run and again after Dispose, and ViewTradeReport and GetSymbolReport read it.
    ''' </summary>
    Private moEquityData As DataSet
    ''' <summary>
    ''' The statistics and run details of the last calculated or loaded run, at the same indexes as
    ''' moSimulationMethods.
    ''' </summary>
    Private maoStats() As CEquityStatistics
    Private maoRunDetails() As CEquityRunDetails

    ''' <summary>One replayed trade of a method.</summary>
    Private Class CTrade
        ''' <summary>
        ''' oExit stays Nothing while the trade is open; dQuantity is a whole number of units, and
        ''' dInvested is the quantity × entry price × price factor, fixed at entry.
        ''' </summary>
        Public oEntry As CEquityOrder
        Public oExit As CEquityOrder
        Public dQuantity As Double
        Public dInvested As Double
    End Class

    ''' <summary>
    ''' Each method's name also serves as its INI key prefix, its row key in _EquityResults and its
    ''' trade table name, so renaming a method orphans its stored settings and results.
    ''' </summary>
    Public Sub New()
        ' Each names array must line up with its defaults array: NumParameters comes from the
        ' defaults, and LoadEquityParameters reads the name at every parameter index.
        AddMethod(New CSimulationFixedDollarAmount, "Fixed Dollar Amount", New String() {"Dollar Amount"}, New Single() {10000})
        AddMethod(New CSimulationFixedTradeSize, "Fixed Trade Size", New String() {"Trade Size"}, New Single() {100})
        AddMethod(New CSimulationPercentOfEquity, "Percent of Equity", New String() {"Percent of Equity"}, New Single() {10})
        AddMethod(New CSimulationDollarToEquity, "Dollar to Equity", New String() {"Base Dollar Amount", "Equity Increment", "Dollar Increment"}, New Single() {10000, 10000, 1000})
        AddMethod(New CSimulationSizeToEquity, "Size to Equity", New String() {"Base Trade Size", "Equity Increment", "Size Increment"}, New Single() {100, 10000, 10})
        AddMethod(New CSimulationKelly, "Kelly", New String() {"Initial Amount", "Minimum Trades", "Kelly Fraction"}, New Single() {10000, 10, 0.5})
        AddMethod(New CSimulationOptimalF, "Optimal F", New String() {"Fraction of Optimal F"}, New Single() {0.5})
        AddMethod(New CSimulationNNPercentOfEquity, "NN Percent of Equity", New String() {"Lowest Score", "Percent at Lowest Score", "Highest Score", "Percent at Highest Score"}, New Single() {0, 1, 100, 10})
        AddMethod(New CSimulationNNTradeSize, "NN Trade Size", New String() {"Lowest Score", "Size at Lowest Score", "Highest Score", "Size at Highest Score"}, New Single() {0, 10, 100, 100})
    End Sub

    ''' <summary>
    ''' Declared below the constructor, but VB runs instance field initializers before the
    ''' constructor body, so the dictionary already exists when AddMethod fills it.
    ''' </summary>
    Private ReadOnly masParameterNames As New Dictionary(Of CSimulationMethodBase, String())

    Private Sub AddMethod(ByVal oMethod As CSimulationMethodBase, ByVal sName As String, ByVal asParameterNames() As String, ByVal afDefaults() As Single)
        oMethod.Name = sName
        ' Set before the values are assigned; indexes 0 to Length - 1 of the defaults become the
        ' method's starting parameter values.
        oMethod.NumParameters = afDefaults.Length
        For i As Integer = 0 To afDefaults.Length - 1
            oMethod.ParameterValue(i) = afDefaults(i)
        Next
        masParameterNames(oMethod) = asParameterNames
        moSimulationMethods.Add(oMethod)
    End Sub

    ''' <summary>The nine position-sizing methods, in tab order.</summary>
    Public ReadOnly Property SimulationMethods() As List(Of CSimulationMethodBase)
        Get
            ' The live list, not a copy: enabling a method or changing its parameters through it
            ' changes the next run.
            Return moSimulationMethods
        End Get
    End Property

    ''' <summary>The parameters last loaded or saved.</summary>
    Public ReadOnly Property EquityParameters() As CEquityParameters
        Get
            Return moParameters
        End Get
    End Property

    ''' <summary>
    ''' After this, ViewTradeReport finds no trade tables and GetSymbolReport returns a report with
    ''' an empty table.
    ''' </summary>
    Public Sub Dispose()
        moEquityData = Nothing
        maoStats = Nothing
        maoRunDetails = Nothing
    End Sub

#Region " Parameters "

    ''' <summary>
    ''' Reads the run parameters from section sSection of the INI, and each method's Enabled flag
    ''' and parameter values from the items "&lt;method&gt;.Enabled" and "&lt;method&gt;.P&lt;n&gt;". dtParameters (made when
    ''' Nothing) receives one row per method parameter: Name, Parameter, ParameterName, Value,
    ''' Optimize, Min, Max, Increment.
    ''' </summary>
    Public Function LoadEquityParameters(ByVal oIni As CIni, ByVal sSection As String, ByRef dtParameters As DataTable) As CEquityParameters
        ' A fresh object each call; only moParameters keeps the last one.
        Dim oParams As New CEquityParameters

        With oParams
            .bAdvisorFilter = oIni.LoadData(sSection, "AdvisorFilter", False)
            ' The suffix of each default literal gives it the type of its field: ! is Single and #
            ' is Double.
            .fAdvisorFilter = oIni.LoadData(sSection, "AdvisorFilterLevel", 0.0!)
            .bMaxAmount = oIni.LoadData(sSection, "UseMaxAmount", False)
            .dblMaxAmount = oIni.LoadData(sSection, "MaxAmount", 0.0#)
            .bMinAmount = oIni.LoadData(sSection, "UseMinAmount", False)
            .dblMinAmount = oIni.LoadData(sSection, "MinAmount", 0.0#)
            .bMaxPercent = oIni.LoadData(sSection, "UseMaxPercent", False)
            .fMaxPercent = oIni.LoadData(sSection, "MaxPercent", 100.0!)
            .bMinPercent = oIni.LoadData(sSection, "UseMinPercent", False)
            .fMinPercent = oIni.LoadData(sSection, "MinPercent", 0.0!)
            .bMaxShares = oIni.LoadData(sSection, "UseMaxShares", False)
            .nMaxShares = oIni.LoadData(sSection, "MaxShares", 0)
            .bMinShares = oIni.LoadData(sSection, "UseMinShares", False)
            .nMinShares = oIni.LoadData(sSection, "MinShares", 0)
            .bProfitFactor = oIni.LoadData(sSection, "UseProfitFactor", False)
            .fProfitFactor = oIni.LoadData(sSection, "ProfitFactor", 0.0!)
            .bReturnDrawdownRatio = oIni.LoadData(sSection, "UseReturnDrawdownRatio", False)
            .fReturnDrawdownRatio = oIni.LoadData(sSection, "ReturnDrawdownRatio", 0.0!)
            .bTradeinIncrementsOf = oIni.LoadData(sSection, "UseTradeInIncrementsOf", False)
            .nTradeinIncrementsOf = oIni.LoadData(sSection, "TradeInIncrementsOf", 1)
            .bWorstDrawdown = oIni.LoadData(sSection, "UseWorstDrawdown", False)
            .fWorstDrawdown = oIni.LoadData(sSection, "WorstDrawdown", 0.0!)
            .bWorstTrade = oIni.LoadData(sSection, "UseWorstTrade", False)
            .fWorstTrade = oIni.LoadData(sSection, "WorstTrade", 0.0!)
            ' Absent dates default to the widest range, MinValue to MaxValue, so the test period
            ' is then unbounded.
            .dBTStartDate = oIni.LoadData(sSection, "BTStartDate", Date.MinValue)
            .dBTEndDate = oIni.LoadData(sSection, "BTEndDate", Date.MaxValue)
            .dFTEndDate = oIni.LoadData(sSection, "FTEndDate", Date.MaxValue)
            .dblStartingBalance = oIni.LoadData(sSection, "StartingBalance", 100000.0#)
            .nAllocationMode = oIni.LoadData(sSection, "AllocationMode", 0)
            .nLeverage = oIni.LoadData(sSection, "Leverage", 1)
            ' Enums are stored as Integers; Periodicity and CommissionMethod are cast back with
            ' CType.
            .nTestPeriod = oIni.LoadData(sSection, "TestPeriod", CInt(enuSimulationPeriod.enuBackTest))
            .nTradeSource = oIni.LoadData(sSection, "TradeSource", 0)
            .sAccount = oIni.LoadData(sSection, "Account", String.Empty)
            .sList = oIni.LoadData(sSection, "List", String.Empty)
            .sSymbol = oIni.LoadData(sSection, "Symbol", String.Empty)
            .sProfile = oIni.LoadData(sSection, "Profile", String.Empty)
            .sStrategy = oIni.LoadData(sSection, "Strategy", String.Empty)
            .nPeriodicity = CType(oIni.LoadData(sSection, "Periodicity", CInt(enuPeriodicity.ePeriodDaily)), enuPeriodicity)
            .nCompression = oIni.LoadData(sSection, "Compression", CShort(1))
            .tCommissions.nCalculationMethod = CType(oIni.LoadData(sSection, "CommissionMethod", 0), enuCalculationMethod)
            .tCommissions.fEntryCommission = oIni.LoadData(sSection, "EntryCommission", 0.0!)
            .tCommissions.fExitCommission = oIni.LoadData(sSection, "ExitCommission", 0.0!)
            .tCommissions.fSlippage = oIni.LoadData(sSection, "Slippage", 0.0!)
        End With

        ' Columns are added only to a table that has none, so a caller's table that already has
        ' columns must use these exact names. Its rows are cleared and rebuilt on every load.
        If dtParameters Is Nothing Then dtParameters = New DataTable("SimulationParameters")
        If dtParameters.Columns.Count = 0 Then
            dtParameters.Columns.Add("Name", GetType(String))
            dtParameters.Columns.Add("Parameter", GetType(Integer))
            dtParameters.Columns.Add("ParameterName", GetType(String))
            dtParameters.Columns.Add("Value", GetType(Single))
            dtParameters.Columns.Add("Optimize", GetType(Boolean))
            dtParameters.Columns.Add("Min", GetType(Single))
            dtParameters.Columns.Add("Max", GetType(Single))
            dtParameters.Columns.Add("Increment", GetType(Single))
        End If
        dtParameters.Rows.Clear()

        For Each oMethod As CSimulationMethodBase In moSimulationMethods
            ' The method's current state is the fallback, so a missing key keeps the constructor
            ' default or the value from an earlier load.
            oMethod.Enabled = oIni.LoadData(sSection, oMethod.Name & ".Enabled", oMethod.Enabled)
            For i As Integer = 0 To oMethod.NumParameters - 1
                ' For example, the key "Kelly.P2" holds the Kelly Fraction, which defaults to 0.5.
                oMethod.ParameterValue(i) = oIni.LoadData(sSection, oMethod.Name & ".P" & i, oMethod.ParameterValue(i))
                ' One row per method parameter, in method order and then parameter order. Min and
                ' Max default to the current value and Increment to 1, and none of them feeds the
                ' simulation itself.
                dtParameters.Rows.Add(oMethod.Name, i, masParameterNames(oMethod)(i), oMethod.ParameterValue(i), _
                    oIni.LoadData(sSection, oMethod.Name & ".Optimize" & i, False), _
                    oIni.LoadData(sSection, oMethod.Name & ".Min" & i, oMethod.ParameterValue(i)), _
                    oIni.LoadData(sSection, oMethod.Name & ".Max" & i, oMethod.ParameterValue(i)), _
                    oIni.LoadData(sSection, oMethod.Name & ".Increment" & i, 1.0!))
            Next
        Next
        ' Marks every row Unchanged, so edits made later in a grid show up as Modified.
        dtParameters.AcceptChanges()

        moParameters = oParams
        Return oParams
    End Function

    ''' <summary>
    ''' Writes what LoadEquityParameters reads; the method parameter values come from dtParameters
    ''' where it holds them (the grid's edits), else from the methods.
    ''' </summary>
    Public Sub SaveEquityParameters(ByVal oIni As CIni, ByVal sSection As String, ByVal oParams As CEquityParameters, ByVal dtParameters As DataTable)
        ' Each key written here must match the key LoadEquityParameters reads; renaming one side
        ' loses the saved value.
        With oParams
            oIni.SaveData(sSection, "AdvisorFilter", .bAdvisorFilter)
            oIni.SaveData(sSection, "AdvisorFilterLevel", .fAdvisorFilter)
            oIni.SaveData(sSection, "UseMaxAmount", .bMaxAmount)
            oIni.SaveData(sSection, "MaxAmount", .dblMaxAmount)
            oIni.SaveData(sSection, "UseMinAmount", .bMinAmount)
            oIni.SaveData(sSection, "MinAmount", .dblMinAmount)
            oIni.SaveData(sSection, "UseMaxPercent", .bMaxPercent)
            oIni.SaveData(sSection, "MaxPercent", .fMaxPercent)
            oIni.SaveData(sSection, "UseMinPercent", .bMinPercent)
            oIni.SaveData(sSection, "MinPercent", .fMinPercent)
            oIni.SaveData(sSection, "UseMaxShares", .bMaxShares)
            oIni.SaveData(sSection, "MaxShares", .nMaxShares)
            oIni.SaveData(sSection, "UseMinShares", .bMinShares)
            oIni.SaveData(sSection, "MinShares", .nMinShares)
            oIni.SaveData(sSection, "UseProfitFactor", .bProfitFactor)
            oIni.SaveData(sSection, "ProfitFactor", .fProfitFactor)
            oIni.SaveData(sSection, "UseReturnDrawdownRatio", .bReturnDrawdownRatio)
            oIni.SaveData(sSection, "ReturnDrawdownRatio", .fReturnDrawdownRatio)
            oIni.SaveData(sSection, "UseTradeInIncrementsOf", .bTradeinIncrementsOf)
            oIni.SaveData(sSection, "TradeInIncrementsOf", .nTradeinIncrementsOf)
            oIni.SaveData(sSection, "UseWorstDrawdown", .bWorstDrawdown)
            oIni.SaveData(sSection, "WorstDrawdown", .fWorstDrawdown)
            oIni.SaveData(sSection, "UseWorstTrade", .bWorstTrade)
            oIni.SaveData(sSection, "WorstTrade", .fWorstTrade)
            oIni.SaveData(sSection, "BTStartDate", .dBTStartDate)
            oIni.SaveData(sSection, "BTEndDate", .dBTEndDate)
            oIni.SaveData(sSection, "FTEndDate", .dFTEndDate)
            oIni.SaveData(sSection, "StartingBalance", .dblStartingBalance)
            oIni.SaveData(sSection, "AllocationMode", .nAllocationMode)
            oIni.SaveData(sSection, "Leverage", .nLeverage)
            oIni.SaveData(sSection, "TestPeriod", .nTestPeriod)
            oIni.SaveData(sSection, "TradeSource", .nTradeSource)
            oIni.SaveData(sSection, "Account", .sAccount)
            oIni.SaveData(sSection, "List", .sList)
            oIni.SaveData(sSection, "Symbol", .sSymbol)
            ' Appending "" turns a Nothing string into an empty one before it is written.
            oIni.SaveData(sSection, "Profile", .sProfile & "")
            oIni.SaveData(sSection, "Strategy", .sStrategy & "")
            ' Written as an Integer, matching the CInt default that LoadEquityParameters reads it
            ' back with.
            oIni.SaveData(sSection, "Periodicity", CInt(.nPeriodicity))
            oIni.SaveData(sSection, "Compression", .nCompression)
            oIni.SaveData(sSection, "CommissionMethod", CInt(.tCommissions.nCalculationMethod))
            oIni.SaveData(sSection, "EntryCommission", .tCommissions.fEntryCommission)
            oIni.SaveData(sSection, "ExitCommission", .tCommissions.fExitCommission)
            oIni.SaveData(sSection, "Slippage", .tCommissions.fSlippage)
        End With

        For Each oMethod As CSimulationMethodBase In moSimulationMethods
            oIni.SaveData(sSection, oMethod.Name & ".Enabled", oMethod.Enabled)
            ' The grid rows are applied only when the table has a Value column; without one, the
            ' methods' current values are saved as they stand.
            If Not dtParameters Is Nothing AndAlso dtParameters.Columns.Contains("Value") Then
                ' Rows are matched to the method by the Name column. For example, the "Kelly" rows
                ' with Parameter 0 to 2 set that method's three values.
                For Each oRow As DataRow In dtParameters.Select("Name='" & SQLFixup(oMethod.Name) & "'")
                    Dim i As Integer = CInt(oRow("Parameter"))
                    ' A row whose Parameter index is beyond the method's count leaves the method
                    ' unchanged, but its Optimize, Min, Max and Increment keys are still written.
                    ' A DBNull Optimize is saved as False.
                    If i < oMethod.NumParameters Then oMethod.ParameterValue(i) = CSng(oRow("Value"))
                    oIni.SaveData(sSection, oMethod.Name & ".Optimize" & i, CBool(IIf(IsDBNull(oRow("Optimize")), False, oRow("Optimize"))))
                    oIni.SaveData(sSection, oMethod.Name & ".Min" & i, CSng(oRow("Min")))
                    oIni.SaveData(sSection, oMethod.Name & ".Max" & i, CSng(oRow("Max")))
                    oIni.SaveData(sSection, oMethod.Name & ".Increment" & i, CSng(oRow("Increment")))
                Next
            End If
            ' Runs after the grid rows are applied, so the ".P" keys receive the edited values.
            For i As Integer = 0 To oMethod.NumParameters - 1
                oIni.SaveData(sSection, oMethod.Name & ".P" & i, oMethod.ParameterValue(i))
            Next
        Next

        moParameters = oParams
    End Sub

#End Region

#Region " Simulation "

    ''' <summary>
    ''' The amount oMethod gives for oEquityOrder: dollars or contracts as the method's
    ''' PositionUnit says. The entry record is the order's date in oDP (-1 without one).
    ''' </summary>
    Public Function PerformInvestmentMethod(ByVal oMethod As CSimulationMethodBase, ByVal oDP As CNSDPBase, ByVal oParams As CEquityParameters, ByVal oRunDetails As CEquityRunDetails, ByVal oEquityOrder As CEquityOrder, ByVal aoEquityOrder() As CEquityOrder) As Double
        ' -1 means no entry record; RunMethod always passes Nothing for oDP, so during a replay
        ' the method always sees -1.
        Dim nEntryRec As Integer = -1

        If Not oDP Is Nothing AndAlso Not oEquityOrder Is Nothing Then nEntryRec = oDP.FindRecordByDate(oEquityOrder.dDate)
        ' The method also gets the whole order array, so it can size the position from the other
        ' orders, not only from this one.
        Return oMethod.CalculateInvestment(oDP, nEntryRec, oParams, oRunDetails, oEquityOrder, aoEquityOrder)
    End Function

    ''' <summary>
    ''' Runs every enabled method over the orders of the trade source (or over aoOrders
    ''' when given, pairs of entry and exit orders), fills each method's calculation (dates in array
    ''' 0, equity in array 1, amount invested in array 2; BooleanValue(1) = the run met the
    ''' parameters' limits) and statistics, keeps the trade lists for the reports and stores the
    ''' results in the results database. False when there is no order to replay.
    ''' </summary>
    Public Function CalculateEquityCurve(ByVal oParams As CEquityParameters, ByVal oDPManager As IOTDPMgr, ByVal oTradePeriod As Object, ByVal oSignalWatch As IOTSignalWatch, ByRef vCalcs() As CCalculationsBase, ByVal aoOrders() As CEquityOrder, ByRef aoStats() As CEquityStatistics, ByVal bDebug As Boolean) As Boolean
        Dim nMethod As Integer

        ' The run's parameters become the ones EquityParameters returns.
        moParameters = oParams
        ' Caller-supplied orders skip the trade source entirely; the trade source gives an empty
        ' array, not Nothing, when it has nothing.
        If aoOrders Is Nothing Then aoOrders = GetTradeSourceOrders(oParams, oSignalWatch)

        ' Both arrays are resized to the method count, replacing whatever the caller passed in
        ' aoStats.
        ReDim aoStats(moSimulationMethods.Count - 1)
        ReDim maoRunDetails(moSimulationMethods.Count - 1)
        ' A new data set each run, so the previous run's trade lists are dropped before the
        ' methods are replayed.
        moEquityData = New DataSet("EquityData")

        For nMethod = 0 To moSimulationMethods.Count - 1
            Dim oMethod As CSimulationMethodBase = moSimulationMethods(nMethod)
            Dim adDates() As Date = Nothing
            Dim afEquity() As Single = Nothing
            Dim afInvested() As Single = Nothing
            Dim oRunDetails As New CEquityRunDetails
            Dim oStats As CEquityStatistics

            ' Disabled methods are run too: they replay no trades but still get a flat curve at
            ' the starting balance and zero-trade statistics.
            oStats = RunMethod(oMethod, oParams, aoOrders, oRunDetails, adDates, afEquity, afInvested)
            aoStats(nMethod) = oStats
            maoRunDetails(nMethod) = oRunDetails

            ' vCalcs is optional and may be short or have Nothing entries; those methods' curves
            ' are simply not handed out.
            If Not vCalcs Is Nothing AndAlso nMethod < vCalcs.Length AndAlso Not vCalcs(nMethod) Is Nothing Then
                vCalcs(nMethod).SetArrayDateData(0, adDates)
                vCalcs(nMethod).SetArraySingleData(1, afEquity)
                vCalcs(nMethod).SetArraySingleData(2, afInvested)
                vCalcs(nMethod).BooleanValue(1) = oRunDetails.bConstraintsMet
            End If
        Next
        maoStats = aoStats

        ' Results are stored even when there were no orders, so the table then holds zero-trade
        ' rows.
        SaveEquityResults(aoStats, maoRunDetails)
        ' Tests the orders actually replayed, including a caller-supplied array.
        Return aoOrders.Length > 0
    End Function

    ''' <summary>
    ''' Replays the orders for one method: entries (bNewPosition) take the method's amount of the
    ''' current equity, exits (bExit) close the symbol's open trade and book its profit less
    ''' commissions. Gives the equity after each order and the run's statistics.
    ''' </summary>
    Private Function RunMethod(ByVal oMethod As CSimulationMethodBase, ByVal oParams As CEquityParameters, ByVal aoOrders() As CEquityOrder, ByVal oRun As CEquityRunDetails, _
                               ByRef adDates() As Date, ByRef afEquity() As Single, ByRef afInvested() As Single) As CEquityStatistics
        Dim oStats As New CEquityStatistics
        ' Open trades are keyed by symbol, ignoring case, so a symbol has at most one open trade
        ' and a second entry for it is skipped until it exits.
        Dim oOpen As New Dictionary(Of String, CTrade)(StringComparer.OrdinalIgnoreCase)
        Dim oClosed As New List(Of CTrade)
        ' Parallel lists: index k of each holds the date, the equity and the amount invested after
        ' the last order on that date.
        Dim oDates As New List(Of Date), oEquity As New List(Of Single), oInvested As New List(Of Single)
        Dim oProfits As New List(Of Double)
        ' dSumLoss accumulates losing trades as a negative sum; dMaxDD is a fraction of the peak,
        ' not a percent.
        Dim dSumProfit, dSumLoss, dPeak, dMaxDD As Double
        Dim dRealized As Double
        ' Both tables are added to moEquityData at the end, so RunMethod needs
        ' CalculateEquityCurve to have created it first; their names must be unique within that
        ' data set.
        Dim oTrades As DataTable = NewTradeTable(oMethod.Name)
        Dim oOpenTable As DataTable = NewTradeTable(oMethod.Name & OPEN_POSITIONS_SUFFIX)

        ' Equity and buying power both start at the starting balance, and the run counts as
        ' meeting the limits until a check fails.
        oRun.dCurrentEquity = oParams.dblStartingBalance
        oRun.dCurrentBP = oParams.dblStartingBalance
        oRun.bConstraintsMet = True
        ' dRealized only seeds the drawdown peak at the starting balance.
        dRealized = oParams.dblStartingBalance
        dPeak = dRealized
        ' Until the method has closed trades of its own, optimal f is that of the orders' trades of one unit each.
        oRun.dOptimalF = OptimalF(UnitProfits(aoOrders))

        ' Exits sort ahead of entries on the same date, so a symbol closed and reopened on one day
        ' is freed before its new entry.
        For Each oOrder As CEquityOrder In SortOrders(aoOrders)
            If oMethod.Enabled Then
                ' An entry for a symbol that is already open falls through both branches and is
                ' ignored.
                If oOrder.bNewPosition AndAlso Not oOpen.ContainsKey(oOrder.sSymbol) Then
                    Dim oTrade As New CTrade
                    Dim dAmount As Double = PerformInvestmentMethod(oMethod, Nothing, oParams, oRun, oOrder, aoOrders)
                    oTrade.oEntry = oOrder
                    If oMethod.PositionUnit = enuPositionUnit.UNIT_DOLLARS Then
                        ' Dollar methods divide the amount by the cost of one unit and truncate:
                        ' 10,000 at a price of 37.5 with factor 1 gives 266.67, so 266. A price of
                        ' 0 or less leaves the quantity at 0, and a factor below 1 counts as 1.
                        If oOrder.fCurrentPrice > 0 Then oTrade.dQuantity = Fix(dAmount / (oOrder.fCurrentPrice * Math.Max(oOrder.dPriceFactor, 1)))
                    Else
                        ' Unit methods give the quantity directly, truncated toward zero.
                        oTrade.dQuantity = Fix(dAmount)
                    End If
                    If oParams.bTradeinIncrementsOf AndAlso oParams.nTradeinIncrementsOf > 1 Then
                        ' Rounds down to a multiple of the increment: 266 in increments of 100
                        ' becomes 200; an increment of 1 or less is ignored.
                        oTrade.dQuantity = Fix(oTrade.dQuantity / oParams.nTradeinIncrementsOf) * oParams.nTradeinIncrementsOf
                    End If
                    ' A zero quantity opens no trade, so the symbol stays free and its later exit
                    ' matches nothing.
                    If oTrade.dQuantity > 0 Then
                        oTrade.dInvested = oTrade.dQuantity * oOrder.fCurrentPrice * Math.Max(oOrder.dPriceFactor, 1)
                        oRun.dABSInvested += oTrade.dInvested
                        ' Entries reduce buying power but leave equity alone; equity only changes
                        ' when a trade closes, so open trades never move the curve.
                        oRun.dCurrentBP -= oTrade.dInvested
                        oRun.dEquityAtLastOrder = oRun.dCurrentEquity
                        oOpen(oOrder.sSymbol) = oTrade
                    End If
                ElseIf oOrder.bExit AndAlso oOpen.ContainsKey(oOrder.sSymbol) Then
                    Dim oTrade As CTrade = oOpen(oOrder.sSymbol)
                    Dim dProfit As Double
                    oOpen.Remove(oOrder.sSymbol)
                    oTrade.oExit = oOrder
                    ' Price move × quantity × factor, with the sign flipped for shorts. For
                    ' example, long 200 units from 37.5 to 40 with factor 1 gives 500; commissions
                    ' of 0.01 per unit on entry then take 2, leaving 498.
                    dProfit = (oOrder.fCurrentPrice - oTrade.oEntry.fCurrentPrice) * oTrade.dQuantity * Math.Max(oTrade.oEntry.dPriceFactor, 1)
                    If Not oTrade.oEntry.bLong Then dProfit = -dProfit
                    dProfit -= (oTrade.oEntry.fCommissions + oOrder.fCommissions) * oTrade.dQuantity
                    oRun.dABSInvested -= oTrade.dInvested
                    ' The invested amount comes back together with the profit, so buying power
                    ' reflects the closed trade's full result.
                    oRun.dCurrentBP += oTrade.dInvested + dProfit
                    oRun.dCurrentEquity += dProfit
                    oRun.nNumPositionsClosed += 1
                    ' A zero profit counts as a loss.
                    If dProfit > 0 Then
                        oRun.nNumWinners += 1
                        dSumProfit += dProfit
                        ' Running averages are recomputed on every close from the sums and counts
                        ' above.
                        oRun.dAvgProfit = dSumProfit / oRun.nNumWinners
                    Else
                        oRun.nNumLosers += 1
                        dSumLoss += dProfit
                        oRun.dAvgLoss = dSumLoss / oRun.nNumLosers
                        ' dMaximumLoss keeps the most negative profit that falls below the run
                        ' details' starting value.
                        If dProfit < oRun.dMaximumLoss Then oRun.dMaximumLoss = dProfit
                    End If
                    oProfits.Add(dProfit)
                    ' Once this method has a losing trade, optimal f comes from its own sized
                    ' profits, replacing the one-unit seed; before that, OptimalF gives 0 and the
                    ' seed stays.
                    If OptimalF(oProfits) > 0 Then oRun.dOptimalF = OptimalF(oProfits)
                    oClosed.Add(oTrade)
                    ' Rows go into oTrades in the same order as oClosed, which the gain
                    ' calculation below relies on.
                    oTrades.Rows.Add(oOrder.sSymbol, oTrade.oEntry.dDate, oOrder.dDate, oTrade.oEntry.fCurrentPrice, oOrder.fCurrentPrice, oTrade.dQuantity, oTrade.oEntry.bLong, dProfit)
                    ' The loss is measured as a percent of the invested amount, and the sign of
                    ' fWorstTrade is ignored. For example, with a limit of 20, a loss of 1,600 on
                    ' 7,500 invested is -21.3%, which fails the run.
                    If oParams.bWorstTrade AndAlso oTrade.dInvested > 0 AndAlso (dProfit / oTrade.dInvested * 100) < -Math.Abs(oParams.fWorstTrade) Then oRun.bConstraintsMet = False
                End If
            End If

            ' Several orders on one date update the same point, so each date holds the equity
            ' after its last order. Disabled methods still add points.
            If oDates.Count > 0 AndAlso oDates(oDates.Count - 1) = oOrder.dDate Then
                oEquity(oEquity.Count - 1) = CSng(oRun.dCurrentEquity)
                oInvested(oInvested.Count - 1) = CSng(oRun.dABSInvested)
            Else
                oDates.Add(oOrder.dDate)
                oEquity.Add(CSng(oRun.dCurrentEquity))
                oInvested.Add(CSng(oRun.dABSInvested))
            End If
            If oRun.dCurrentEquity > dPeak Then dPeak = oRun.dCurrentEquity
            ' For example, a peak of 120,000 and equity of 102,000 give a drawdown of 0.15; a peak
            ' of 0 or less is skipped to avoid dividing by it.
            If dPeak > 0 AndAlso (dPeak - oRun.dCurrentEquity) / dPeak > dMaxDD Then dMaxDD = (dPeak - oRun.dCurrentEquity) / dPeak
        Next

        ' Trades still open at the end are listed with DBNull exit date, exit price and profit,
        ' and they do not affect equity or statistics.
        For Each oTrade As CTrade In oOpen.Values
            oOpenTable.Rows.Add(oTrade.oEntry.sSymbol, oTrade.oEntry.dDate, DBNull.Value, oTrade.oEntry.fCurrentPrice, DBNull.Value, oTrade.dQuantity, oTrade.oEntry.bLong, DBNull.Value)
        Next
        moEquityData.Tables.Add(oTrades)
        moEquityData.Tables.Add(oOpenTable)

        With oStats
            .sMethodName = oMethod.Name
            .dblStartingEquity = oParams.dblStartingBalance
            .dblEndingEquity = oRun.dCurrentEquity
            .nNumberOfTrades = oRun.nNumPositionsClosed
            .dblAvgWinDollar = oRun.dAvgProfit
            .dblAveLossDollar = oRun.dAvgLoss
            ' Rates are fractions (0.55 is 55%), as the strategy finder and the experiment read them.
            If oRun.nNumPositionsClosed > 0 Then .dblHR = oRun.nNumWinners / oRun.nNumPositionsClosed
            ' A zero starting balance leaves ROI at the statistics' default.
            If oParams.dblStartingBalance <> 0 Then .fROI = CSng((oRun.dCurrentEquity - oParams.dblStartingBalance) / oParams.dblStartingBalance)
            .fMaxDrawDownPercent = CSng(dMaxDD)
            ' Computed only when there was a drawdown; otherwise the ratio stays at its default.
            If dMaxDD > 0 Then .fReturnDrawDownRatio = .fROI / .fMaxDrawDownPercent
            If oClosed.Count > 0 Then
                Dim dSum, dSumSq As Double
                For Each oTrade As CTrade In oClosed
                    Dim dGain As Double = 0
                    ' IndexOf gives the trade's position in oClosed, which equals its row in
                    ' oTrades, so the gain is the stored profit divided by the amount invested; a
                    ' trade with nothing invested counts as 0.
                    If oTrade.dInvested > 0 Then dGain = CDbl(oTrades.Rows(oClosed.IndexOf(oTrade))("Profit")) / oTrade.dInvested
                    dSum += dGain
                    dSumSq += dGain * dGain
                Next
                .fAvgGainPercent = CSng(dSum / oClosed.Count)
                ' Population standard deviation, sqrt(mean of squares - square of mean); Max(0,
                ' ...) keeps a tiny negative caused by rounding out of Sqrt.
                .fGainStandardDeviation = CSng(Math.Sqrt(Math.Max(0, dSumSq / oClosed.Count - (dSum / oClosed.Count) ^ 2)))
            End If
        End With

        ' fWorstDrawdown is a percent, unlike dMaxDD: a drawdown of 0.15 becomes 15, which fails a
        ' limit of 12.
        If oParams.bWorstDrawdown AndAlso oStats.fMaxDrawDownPercent * 100 > Math.Abs(oParams.fWorstDrawdown) Then oRun.bConstraintsMet = False
        If oParams.bReturnDrawdownRatio AndAlso oStats.fReturnDrawDownRatio < oParams.fReturnDrawdownRatio Then oRun.bConstraintsMet = False
        ' The profit factor is total profit over the absolute total loss; it is not checked when
        ' there were no losses.
        If oParams.bProfitFactor AndAlso dSumLoss <> 0 AndAlso dSumProfit / Math.Abs(dSumLoss) < oParams.fProfitFactor Then oRun.bConstraintsMet = False

        adDates = oDates.ToArray()
        afEquity = oEquity.ToArray()
        afInvested = oInvested.ToArray()
        Return oStats
    End Function

    ''' <summary>
    ''' Vince's optimal f of the closed trades: the fraction (0.01 to 1) that maximises the
    ''' terminal wealth relative to the largest loss; 0 without a loss.
    ''' </summary>
    Private Shared Function OptimalF(ByVal oProfits As List(Of Double)) As Double
        Dim dWorst As Double = 0, dBestTWR As Double = 0, dBestF As Double = 0
        For Each dProfit As Double In oProfits
            If dProfit < dWorst Then dWorst = dProfit
        Next
        ' Without a loss there is no scale to measure against, so the result is 0.
        If dWorst = 0 Then Return 0
        ' Tries f from 0.01 to 1 in steps of 0.01, with TWR the product of 1 + f × profit /
        ' |worst|. For profits 100 and -50, TWR is (1 + 2f)(1 - f), which peaks at f = 0.25 with
        ' 1.125.
        For nStep As Integer = 1 To 100
            Dim dF As Double = nStep / 100.0#, dTWR As Double = 1
            For Each dProfit As Double In oProfits
                dTWR *= 1 + dF * (dProfit / -dWorst)
                ' Once TWR reaches 0 or below, that f cannot beat the best, which starts at 0 and
                ' must be exceeded, so the remaining trades are skipped.
                If dTWR <= 0 Then Exit For
            Next
            ' The strict comparison keeps the smallest f when two give the same TWR.
            If dTWR > dBestTWR Then dBestTWR = dTWR : dBestF = dF
        Next
        Return dBestF
    End Function

    ''' <summary>The profit of each entry and its symbol's next exit, one unit traded.</summary>
    Private Shared Function UnitProfits(ByVal aoOrders() As CEquityOrder) As List(Of Double)
        ' Pairs orders the same way RunMethod does, one open entry per symbol ignoring case, but
        ' leaves out quantity, price factor and commissions.
        Dim oOpen As New Dictionary(Of String, CEquityOrder)(StringComparer.OrdinalIgnoreCase)
        Dim oProfits As New List(Of Double)
        For Each oOrder As CEquityOrder In SortOrders(aoOrders)
            If oOrder.bNewPosition AndAlso Not oOpen.ContainsKey(oOrder.sSymbol) Then
                oOpen(oOrder.sSymbol) = oOrder
            ElseIf oOrder.bExit AndAlso oOpen.ContainsKey(oOrder.sSymbol) Then
                ' Shorts gain when the price falls, so their move is negated.
                oProfits.Add((oOrder.fCurrentPrice - oOpen(oOrder.sSymbol).fCurrentPrice) * If(oOpen(oOrder.sSymbol).bLong, 1, -1))
                oOpen.Remove(oOrder.sSymbol)
            End If
        Next
        Return oProfits
    End Function

    ''' <summary>Orders by date; on one date exits come before entries.</summary>
    Private Shared Function SortOrders(ByVal aoOrders() As CEquityOrder) As List(Of CEquityOrder)
        ' Each order's position in the input is recorded to break ties, because List.Sort does not
        ' keep equal elements in order.
        Dim oList As New List(Of CEquityOrder)(aoOrders)
        Dim oIndex As New Dictionary(Of CEquityOrder, Integer)
        For i As Integer = 0 To oList.Count - 1
            oIndex(oList(i)) = i
        Next
        oList.Sort(Function(a, b)
                       Dim n As Integer = a.dDate.CompareTo(b.dDate)
                       ' Boolean.CompareTo puts False before True; negating it puts exits first on
                       ' a shared date.
                       If n = 0 Then n = -a.bExit.CompareTo(b.bExit)
                       If n = 0 Then n = oIndex(a).CompareTo(oIndex(b))
                       Return n
                   End Function)
        Return oList
    End Function

    ''' <summary>
    ''' The column order must match the positional Rows.Add calls in RunMethod; GetSymbolReport
    ''' copies the columns by name.
    ''' </summary>
    Private Shared Function NewTradeTable(ByVal sName As String) As DataTable
        Dim oTable As New DataTable(sName)
        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("EntryDate", GetType(Date))
        oTable.Columns.Add("ExitDate", GetType(Date))
        oTable.Columns.Add("EntryPrice", GetType(Single))
        oTable.Columns.Add("ExitPrice", GetType(Single))
        oTable.Columns.Add("Quantity", GetType(Double))
        oTable.Columns.Add("Long", GetType(Boolean))
        oTable.Columns.Add("Profit", GetType(Double))
        Return oTable
    End Function

    ''' <summary>
    ''' The orders of the run's trade source: a portfolio account's positions and cash (through the signal watch), or the
    ''' strategy's orders, of one symbol or of all.
    ''' </summary>
    Private Function GetTradeSourceOrders(ByVal oParams As CEquityParameters, ByVal oSignalWatch As IOTSignalWatch) As CEquityOrder()
        Dim aoOrders() As CEquityOrder = Nothing
        Select Case oParams.nTradeSource
            Case enuSymbolSource.eAccount
                ' An account source needs both a signal watch and an account name; without either,
                ' or when the call reports 0 orders, the result is an empty array.
                If oSignalWatch Is Nothing OrElse Len(oParams.sAccount) = 0 OrElse oSignalWatch.GetSimulationOrdersFromPortfolio(oParams.sAccount, aoOrders) = 0 Then Return New CEquityOrder() {}
                Return aoOrders
            Case enuSymbolSource.eSingleStock
                ' Keeps only the strategy orders whose symbol equals sSymbol, ignoring case.
                Return Array.FindAll(GetStrategyOrders(oParams), Function(oOrder As CEquityOrder) StrComp(oOrder.sSymbol, oParams.sSymbol, CompareMethod.Text) = 0)
            Case Else
                Return GetStrategyOrders(oParams)
        End Select
    End Function

    ''' <summary>
    ''' The strategy's stored orders (COrders) of the test period, as entry and exit pairs.
    ''' </summary>
    Private Function GetStrategyOrders(ByVal oParams As CEquityParameters) As CEquityOrder()
        Dim oOrders As New COrders
        Dim oList As New List(Of CEquityOrder)
        Dim dMin, dMax As Date
        Dim aoData() As COrders.COrderData

        ' A forward test runs from the back-test end to the forward-test end, both together from
        ' the back-test start to the forward-test end, and anything else is the back-test range.
        Select Case oParams.nTestPeriod
            Case enuSimulationPeriod.enuForwardTest
                dMin = oParams.dBTEndDate : dMax = oParams.dFTEndDate
            Case enuSimulationPeriod.enuBoth
                dMin = oParams.dBTStartDate : dMax = oParams.dFTEndDate
            Case Else
                dMin = oParams.dBTStartDate : dMax = oParams.dBTEndDate
        End Select

        oOrders.Initialize(oParams.sStrategy, Nothing)
        oOrders.LoadOrders(oParams.nPeriodicity, oParams.nCompression)
        ' Both trade types are requested; the date bounds come from the test period above.
        aoData = oOrders.FilterOrderData(dMin, dMax, enuTradeTypes.enuBoth)
        If Not aoData Is Nothing Then
            For Each oData As COrders.COrderData In aoData
                If oData.aoOrders Is Nothing Then Continue For
                For Each oRecord As COrders.COrderRecord In oData.aoOrders
                    ' Records whose nADV is below the advisor filter level are dropped only when
                    ' the filter is on.
                    If oParams.bAdvisorFilter AndAlso oRecord.nADV < oParams.fAdvisorFilter Then Continue For
                    ' Every record becomes two orders, so the result always holds entries and
                    ' exits in pairs.
                    oList.AddRange(ToEquityOrders(oData, oRecord))
                Next
            Next
        End If
        ' The orders object is disposed before the array is returned.
        oOrders.Dispose()
        Return oList.ToArray()
    End Function

    ''' <summary>One back-test order as its entry and exit (per unit: commissions per unit).</summary>
    Private Shared Function ToEquityOrders(ByVal oData As COrders.COrderData, ByVal oRecord As COrders.COrderRecord) As CEquityOrder()
        Dim oEntry As New CEquityOrder, oExit As New CEquityOrder
        Dim bLong As Boolean = True

        ' The sign of the first trade-plan leg's quantity sets the direction (0 or more is long);
        ' a record without a plan counts as long.
        If Not oRecord.aoOrderTradePlan Is Nothing AndAlso oRecord.aoOrderTradePlan.Length > 0 Then bLong = oRecord.aoOrderTradePlan(0).fQuantity >= 0
        ' Both orders get the same symbol, market, price factor, margin, direction and nADV, which
        ' lets RunMethod match an exit to its entry by symbol.
        For Each oOrder As CEquityOrder In New CEquityOrder() {oEntry, oExit}
            oOrder.sSymbol = oData.sSymbol
            oOrder.sCountry = oData.sCountry
            oOrder.sExchange = oData.sExchange
            oOrder.nSymbolType = oData.nSymbolType
            oOrder.dPriceFactor = oData.dPriceFactor
            oOrder.dMargin = oRecord.dMargin
            oOrder.bLong = bLong
            oOrder.nADV = oRecord.nADV
        Next
        oEntry.bNewPosition = True
        oEntry.dDate = oRecord.dEntryDate
        oEntry.fCurrentPrice = oRecord.EntryPrice
        ' Only the entry receives the record's commissions here; RunMethod multiplies the sum of
        ' the entry's and exit's per-unit commissions by the quantity.
        oEntry.fCommissions = oRecord.Comissions()
        oExit.bExit = True
        oExit.dDate = oRecord.dExitDate
        ' The exit keeps the entry price as its previous price.
        oExit.fPreviousPrice = oRecord.EntryPrice
        oExit.fCurrentPrice = oRecord.ExitPrice
        Return New CEquityOrder() {oEntry, oExit}
    End Function

#End Region

#Region " Results "

    ''' <summary>
    ''' Stores each method's statistics and run details of the last run in the results database
    ''' (table _EquityResults, one row per method).
    ''' </summary>
    Private Sub SaveEquityResults(ByVal aoStats() As CEquityStatistics, ByVal aoRun() As CEquityRunDetails)
        Dim oDB As dao.Database = goDBResults()
        Dim oRS As dao.Recordset

        ' Without a results database nothing is stored, and the run's results exist only in
        ' memory.
        If oDB Is Nothing Then Exit Sub
        ' Method is the primary key, so method names must be unique for the inserts below to
        ' succeed.
        If Not DAOTableExists(oDB, RESULTS_TABLE) Then
            oDB.Execute("CREATE TABLE [" & RESULTS_TABLE & "] ([Method] TEXT(50) NOT NULL, [StartingEquity] DOUBLE, [EndingEquity] DOUBLE, [AvgLossDollar] DOUBLE, [AvgWinDollar] DOUBLE, " & _
                        "[HitRate] DOUBLE, [AvgGainPercent] SINGLE, [GainStdDev] SINGLE, [MaxDrawDownPercent] SINGLE, [ROI] SINGLE, [ReturnDrawDownRatio] SINGLE, [NumTrades] INT, " & _
                        "[ConstraintsMet] BIT, [ABSInvested] DOUBLE, [AvgLoss] DOUBLE, [AvgProfit] DOUBLE, [CurrentBP] DOUBLE, [CurrentEquity] DOUBLE, [EquityAtLastOrder] DOUBLE, " & _
                        "[MaximumLoss] DOUBLE, [OptimalF] DOUBLE, [NumLosers] INT, [NumPositionsClosed] INT, [NumWinners] INT, Primary Key ([Method]))")
        End If
        ' Every earlier row is deleted first, so the table only ever describes the latest run.
        oDB.Execute("DELETE FROM [" & RESULTS_TABLE & "]")
        oRS = oDB.OpenRecordset(RESULTS_TABLE, dao.RecordsetTypeEnum.dbOpenDynaset)
        ' aoStats and aoRun are indexed alike; CalculateEquityCurve sizes both to the method
        ' count.
        For i As Integer = 0 To aoStats.Length - 1
            oRS.AddNew()
            With aoStats(i)
                oRS.Fields("Method").Value = .sMethodName
                oRS.Fields("StartingEquity").Value = .dblStartingEquity
                oRS.Fields("EndingEquity").Value = .dblEndingEquity
                oRS.Fields("AvgLossDollar").Value = .dblAveLossDollar
                oRS.Fields("AvgWinDollar").Value = .dblAvgWinDollar
                oRS.Fields("HitRate").Value = .dblHR
                oRS.Fields("AvgGainPercent").Value = .fAvgGainPercent
                oRS.Fields("GainStdDev").Value = .fGainStandardDeviation
                oRS.Fields("MaxDrawDownPercent").Value = .fMaxDrawDownPercent
                oRS.Fields("ROI").Value = .fROI
                oRS.Fields("ReturnDrawDownRatio").Value = .fReturnDrawDownRatio
                oRS.Fields("NumTrades").Value = .nNumberOfTrades
            End With
            With aoRun(i)
                oRS.Fields("ConstraintsMet").Value = .bConstraintsMet
                oRS.Fields("ABSInvested").Value = .dABSInvested
                oRS.Fields("AvgLoss").Value = .dAvgLoss
                oRS.Fields("AvgProfit").Value = .dAvgProfit
                oRS.Fields("CurrentBP").Value = .dCurrentBP
                oRS.Fields("CurrentEquity").Value = .dCurrentEquity
                oRS.Fields("EquityAtLastOrder").Value = .dEquityAtLastOrder
                oRS.Fields("MaximumLoss").Value = .dMaximumLoss
                oRS.Fields("OptimalF").Value = .dOptimalF
                oRS.Fields("NumLosers").Value = .nNumLosers
                oRS.Fields("NumPositionsClosed").Value = .nNumPositionsClosed
                oRS.Fields("NumWinners").Value = .nNumWinners
            End With
            oRS.Update()
        Next
        oRS.Close()
    End Sub

    ''' <summary>
    ''' Reads the last run's results (SaveEquityResults) for the given methods from vResults (the
    ''' results database, or a profile name whose results database is opened). Methods without a
    ''' stored row get empty entries. Returns the number of methods found.
    ''' </summary>
    Public Function LoadEquityResults(ByVal vResults As Object, ByVal oMethods As List(Of CSimulationMethodBase), ByRef aoRunDetails() As CEquityRunDetails, ByRef aoStats() As CEquityStatistics) As Integer
        ' vResults is either an open database or a profile name; TryCast gives Nothing for the
        ' name case.
        Dim oDB As dao.Database = TryCast(vResults, dao.Database)
        Dim bClose As Boolean
        Dim oRS As dao.Recordset
        Dim nFound As Integer

        ' Every method gets a blank entry named after it before reading, so methods without a
        ' stored row still come back named, with zero values.
        ReDim aoRunDetails(oMethods.Count - 1)
        ReDim aoStats(oMethods.Count - 1)
        For i As Integer = 0 To oMethods.Count - 1
            aoRunDetails(i) = New CEquityRunDetails
            aoStats(i) = New CEquityStatistics
            aoStats(i).sMethodName = oMethods(i).Name
        Next

        If oDB Is Nothing AndAlso TypeOf vResults Is String Then
            ' The profile's results file is "<AppPath>\Results\<name>.otr"; a missing file returns
            ' 0 with the blank arrays.
            Dim sPath As String = AppPath & "\Results\" & CStr(vResults) & ".otr"
            If Not FileExists(sPath) Then Return 0
            oDB = goDBEngine.OpenDatabase(sPath)
            ' Only a database opened here is closed at the end; one passed in by the caller stays
            ' open.
            bClose = True
        End If
        If oDB Is Nothing Then Return 0

        If DAOTableExists(oDB, RESULTS_TABLE) Then
            oRS = oDB.OpenRecordset(RESULTS_TABLE, dao.RecordsetTypeEnum.dbOpenSnapshot)
            While Not oRS.EOF
                For i As Integer = 0 To oMethods.Count - 1
                    ' Each stored row is matched to methods by name, ignoring case, and nFound
                    ' counts the matches.
                    If StrComp(oMethods(i).Name, CStr(oRS.Fields("Method").Value), CompareMethod.Text) = 0 Then
                        With aoStats(i)
                            ' Appending "" turns a DBNull field into an empty string, which Val
                            ' reads as 0.
                            .dblStartingEquity = Val(oRS.Fields("StartingEquity").Value & "")
                            .dblEndingEquity = Val(oRS.Fields("EndingEquity").Value & "")
                            .dblAveLossDollar = Val(oRS.Fields("AvgLossDollar").Value & "")
                            .dblAvgWinDollar = Val(oRS.Fields("AvgWinDollar").Value & "")
                            .dblHR = Val(oRS.Fields("HitRate").Value & "")
                            .fAvgGainPercent = CSng(Val(oRS.Fields("AvgGainPercent").Value & ""))
                            .fGainStandardDeviation = CSng(Val(oRS.Fields("GainStdDev").Value & ""))
                            .fMaxDrawDownPercent = CSng(Val(oRS.Fields("MaxDrawDownPercent").Value & ""))
                            .fROI = CSng(Val(oRS.Fields("ROI").Value & ""))
                            .fReturnDrawDownRatio = CSng(Val(oRS.Fields("ReturnDrawDownRatio").Value & ""))
                            .nNumberOfTrades = CInt(Val(oRS.Fields("NumTrades").Value & ""))
                        End With
                        With aoRunDetails(i)
                            ' A DBNull flag reads as not met.
                            .bConstraintsMet = CBool(IIf(IsDBNull(oRS.Fields("ConstraintsMet").Value), False, oRS.Fields("ConstraintsMet").Value))
                            .dABSInvested = Val(oRS.Fields("ABSInvested").Value & "")
                            .dAvgLoss = Val(oRS.Fields("AvgLoss").Value & "")
                            .dAvgProfit = Val(oRS.Fields("AvgProfit").Value & "")
                            .dCurrentBP = Val(oRS.Fields("CurrentBP").Value & "")
                            .dCurrentEquity = Val(oRS.Fields("CurrentEquity").Value & "")
                            .dEquityAtLastOrder = Val(oRS.Fields("EquityAtLastOrder").Value & "")
                            .dMaximumLoss = Val(oRS.Fields("MaximumLoss").Value & "")
                            .dOptimalF = Val(oRS.Fields("OptimalF").Value & "")
                            .nNumLosers = CInt(Val(oRS.Fields("NumLosers").Value & ""))
                            .nNumPositionsClosed = CInt(Val(oRS.Fields("NumPositionsClosed").Value & ""))
                            .nNumWinners = CInt(Val(oRS.Fields("NumWinners").Value & ""))
                        End With
                        nFound += 1
                    End If
                Next
                oRS.MoveNext()
            End While
            oRS.Close()
        End If
        If bClose Then oDB.Close()
        Return nFound
    End Function

    ''' <summary>
    ''' Shows the last stored run (its statistics; the curves are not stored) without calculating.
    ''' False when no run is stored.
    ''' </summary>
    Public Function LoadPriorEquityCurve(ByRef vCalcs() As CCalculationsBase, ByRef aoStats() As CEquityStatistics) As Boolean
        Dim aoRun() As CEquityRunDetails = Nothing
        ' When nothing is found, it returns False and leaves the stored run and the calculations
        ' as they were.
        If LoadEquityResults(goDBResults(), moSimulationMethods, aoRun, aoStats) = 0 Then Return False
        maoRunDetails = aoRun
        maoStats = aoStats
        If Not vCalcs Is Nothing Then
            ' Only indexes present in both arrays are updated, so a short vCalcs is allowed.
            For i As Integer = 0 To Math.Min(vCalcs.Length, aoRun.Length) - 1
                If Not vCalcs(i) Is Nothing Then
                    vCalcs(i).BooleanValue(1) = aoRun(i).bConstraintsMet
                    ' No curve: its dates, equity and amount invested are empty.
                    vCalcs(i).SetArrayDateData(0, New Date() {})
                    vCalcs(i).SetArraySingleData(1, New Single() {})
                    vCalcs(i).SetArraySingleData(2, New Single() {})
                End If
            Next
        End If
        Return True
    End Function

#End Region

#Region " Reports "

    ''' <summary>Shows (or prints) the statistics of every method of the run.</summary>
    Public Sub GenerateStatsReport(ByVal aoStats() As CEquityStatistics, ByVal bPrint As Boolean, ByVal bTesting As Boolean, ByVal oParams As CEquityParameters)
        ' The table is built here from the statistics, not read from moEquityData.
        Dim oTable As New DataTable("Statistics")
        Dim oReport As New ReportDocument

        oTable.Columns.Add("Method", GetType(String))
        oTable.Columns.Add("StartingEquity", GetType(Double))
        oTable.Columns.Add("EndingEquity", GetType(Double))
        oTable.Columns.Add("ROI", GetType(Single))
        oTable.Columns.Add("MaxDrawDownPercent", GetType(Single))
        oTable.Columns.Add("ReturnDrawDownRatio", GetType(Single))
        oTable.Columns.Add("Trades", GetType(Integer))
        oTable.Columns.Add("HitRate", GetType(Double))
        oTable.Columns.Add("AvgWin", GetType(Double))
        oTable.Columns.Add("AvgLoss", GetType(Double))
        If Not aoStats Is Nothing Then
            For Each oStats As CEquityStatistics In aoStats
                If oStats Is Nothing Then Continue For
                With oStats
                    ' Fractions become percents for display: an ROI of 0.2 shows as 20, and hit
                    ' rate and drawdown are scaled the same way. Nothing entries are skipped.
                    oTable.Rows.Add(.sMethodName, .dblStartingEquity, .dblEndingEquity, .fROI * 100, .fMaxDrawDownPercent * 100, .fReturnDrawDownRatio, .nNumberOfTrades, .dblHR * 100, .dblAvgWinDollar, .dblAveLossDollar)
                End With
            Next
        End If
        oReport.SetDataSource(oTable)
        ' With bTesting the report is built and bound but neither shown nor printed.
        If bTesting Then Exit Sub
        ' No owner and bModal True: it prints, or it blocks in a viewer window until that window
        ' closes.
        CCrystalUtils.ShowReport(oReport, enuReportTypes.eEquityPerformance, TL("Portfolio Simulation Statistics") & " - " & oParams.sStrategy, Nothing, bPrint, True)
    End Sub

    ''' <summary>
    ''' Shows the trades of method nMethod of the last run; oEquityData receives the run's trade
    ''' lists (one table per method and one of its open positions).
    ''' </summary>
    Public Sub ViewTradeReport(ByVal nMethod As Integer, ByVal oParams As CEquityParameters, ByVal bTesting As Boolean, ByRef oEquityData As DataSet)
        Dim oReport As New ReportDocument
        ' nMethod must be a valid index into SimulationMethods, or the list indexer throws.
        Dim sName As String = moSimulationMethods(nMethod).Name

        ' The caller receives the whole data set, even when the method's table is missing, and
        ' Nothing before any run.
        oEquityData = moEquityData
        If moEquityData Is Nothing OrElse Not moEquityData.Tables.Contains(sName) Then Exit Sub
        ' Only the method's closed-trade table is bound; its open positions are left out.
        oReport.SetDataSource(moEquityData.Tables(sName))
        If bTesting Then Exit Sub
        ' Always shown in a viewer window, never printed.
        CCrystalUtils.ShowReport(oReport, enuReportTypes.eEquityPerformance, TL("Portfolio Simulation Trades") & " - " & sName, Nothing, False, True)
    End Sub

    ''' <summary>The last run's trades of sSymbol, every method, as a report.</summary>
    Public Function GetSymbolReport(ByVal sSymbol As String) As Object
        Dim oReport As New ReportDocument
        ' The result table is named after the symbol and has the trade columns plus the method
        ' that made each trade.
        Dim oTable As DataTable = NewTradeTable(sSymbol)

        oTable.Columns.Add("Method", GetType(String))
        If Not moEquityData Is Nothing Then
            ' Every table is scanned, the open-position tables included, so still-open trades
            ' appear with an empty exit and a Method of "<method>_OpenPositions".
            For Each oSource As DataTable In moEquityData.Tables
                For Each oRow As DataRow In oSource.Select("Symbol='" & SQLFixup(sSymbol) & "'")
                    Dim oNew As DataRow = oTable.NewRow
                    For Each oColumn As DataColumn In oSource.Columns
                        ' Values are copied by column name; both kinds of source table share the
                        ' trade columns.
                        oNew(oColumn.ColumnName) = oRow(oColumn)
                    Next
                    oNew("Method") = oSource.TableName
                    oTable.Rows.Add(oNew)
                Next
            Next
        End If
        oReport.Title = TL("Symbol Equity Performance") & " - " & sSymbol
        oReport.SetDataSource(oTable)
        ' The report is only built and returned; showing or printing it is up to the caller.
        Return oReport
    End Function

#End Region

End Class
