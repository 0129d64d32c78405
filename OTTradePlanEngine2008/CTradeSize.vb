' Works out how many units to trade for one symbol, either from an equity simulation method or
' from a manual size. The constructor copies the symbol and price into an equity order.
' UpdateAccount must then load the account's equity, starting balance and allocated amount,
' because every sizing method scales by these. Settings are read from and saved to an INI section.
' For leveraged instruments they are always forced to a plain manual size.
Imports AlbeTix
Friend Class CTradeSize

	Friend Structure TypeTradeSizeDetails
		Dim sName As String
		Dim bEnabled As Boolean
		Dim dEquity As Double
		Dim dTradeSize As Double
	End Structure

	''' <summary>
	''' dManualSize is a unit count, or a percent of equity when bManualPercent is set. nLeverage is
	''' used to derive the margin and the buying power.
	''' </summary>
	Friend Structure TypeTradeSizeParameters
		Dim dManualSize As Double
		Dim bManualPercent As Boolean
		Dim bRound As Boolean
		Dim sDefaultMethod As String
		Dim nLeverage As Integer
	End Structure

	Friend Const MANUAL_METHOD As String = "Manual"
	''' <summary>
	''' Multiplying by this, rounding to an integer and dividing by it again snaps a quantity to a
	''' multiple of 100.
	''' </summary>
	Const ROUND_LOT_DIVISOR As Double = 0.01

	Private moEquityOrder As New CEquityOrder
	Private moOrderSupport As AlbeTix.IOrderSupport
	Private mfStartAllocation As Single
	''' <summary>
	''' These account figures stay at zero until UpdateAccount fills them.
	''' </summary>
	Private mdEquity As Double
	Private mdAllocated As Double
	Private mdStartingBalance As Double
	Private mfAllocatedPercent As Single
	Private mfCurrentQuantity As Single
    Private msProfile As String

    Friend Sub New(ByVal oSymbol As AlbeTix.INSSymbol, _
    ByVal dCurrentDate As Date, _
    ByVal dCurrentPrice As Double, _
    ByVal nAdvisor As Integer, _
    ByVal oOrderSupport As AlbeTix.IOrderSupport, _
    ByVal sProfile As String)

        moEquityOrder.sSymbol = oSymbol.Symbol
        moEquityOrder.sCountry = oSymbol.Country
        moEquityOrder.sExchange = oSymbol.Exchange
        moEquityOrder.nSymbolType = oSymbol.SymbolType
        ' A margin that is not positive becomes 1, so the later division by dMargin for leveraged
        ' symbols has a positive divisor.
        If oSymbol.Margin > 0 Then
            moEquityOrder.dMargin = oSymbol.Margin
        Else
            moEquityOrder.dMargin = 1
        End If
        moEquityOrder.dPriceFactor = oSymbol.PriceFactor
        moEquityOrder.dDate = dCurrentDate
        moEquityOrder.fCurrentPrice = dCurrentPrice
        moEquityOrder.nADV = nAdvisor
        moOrderSupport = oOrderSupport
        msProfile = sProfile

    End Sub

    Friend Function LoadParameters(ByVal oINI As OTUtility2008.CIni, _
                                   ByVal sSection As String, _
                                   ByVal oDP As AlbeTix.CNSDPBase) As TypeTradeSizeParameters
        ' Missing keys take their defaults. StrComp returns non-zero when the texts differ,
        ' ignoring case. So for a leveraged instrument, a method other than Manual is replaced, a
        ' percent size is turned off, and each change is written back to the INI.
        With LoadParameters
            .dManualSize = oINI.LoadData(sSection, "dManualSize", 0.0@)
            .bManualPercent = CBool(oINI.LoadData(sSection, "bManualPercent", CBool(False)))
            .bRound = CBool(oINI.LoadData(sSection, "bRound", CBool(False)))
            .sDefaultMethod = CStr(oINI.LoadData(sSection, "sDefaultMethod", MANUAL_METHOD))
            .nLeverage = CInt(oINI.LoadData(sSection, "nLeverage", CInt(1)))

            If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                If StrComp(.sDefaultMethod, MANUAL_METHOD, CompareMethod.Text) Then
                    .sDefaultMethod = MANUAL_METHOD
                    oINI.SaveData(sSection, "sDefaultMethod", .sDefaultMethod)
                End If

                If .bManualPercent Then
                    .bManualPercent = False
                    oINI.SaveData(sSection, "bManualPercent", .bManualPercent)
                End If
            End If
        End With
    End Function

    Friend Sub SaveParameters(ByVal oINI As OTUtility2008.CIni, _
                              ByVal sSection As String, _
                              ByVal oDP As AlbeTix.CNSDPBase, _
                              ByVal tTradeSizeParams As TypeTradeSizeParameters)

        ' Applies the same leveraged-instrument rules to the local copy before anything is
        ' written.
        If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
            If StrComp(tTradeSizeParams.sDefaultMethod, MANUAL_METHOD, CompareMethod.Text) Then
                tTradeSizeParams.sDefaultMethod = MANUAL_METHOD
            End If
            If tTradeSizeParams.bManualPercent Then
                tTradeSizeParams.bManualPercent = False
            End If
        End If

        oINI.SaveData(sSection, "dManualSize", tTradeSizeParams.dManualSize)
        oINI.SaveData(sSection, "bManualPercent", tTradeSizeParams.bManualPercent)
        oINI.SaveData(sSection, "bRound", tTradeSizeParams.bRound)
        oINI.SaveData(sSection, "sDefaultMethod", tTradeSizeParams.sDefaultMethod)
        oINI.SaveData(sSection, "nLeverage", tTradeSizeParams.nLeverage)

    End Sub

    ''' <summary>
    ''' Resizes the array to one row per simulation method, fills each row, and returns the method
    ''' count.
    ''' </summary>
    Friend Function LoadTradeSizeDetails(ByVal oDP As AlbeTix.CNSDPBase, _
                                         ByVal tTradeSizeParams As TypeTradeSizeParameters, _
                                         ByRef atTradeSizeDetails() As TypeTradeSizeDetails) As Integer

        Dim oEquity As OTReportingEngine2008.CEquity
        Dim atEquityDetails() As AlbeTix.CEquityRunDetails
        Dim oSimulationMethod As AlbeTix.CSimulationMethodBase
        Dim oEquityParams As AlbeTix.CEquityParameters
        Dim dTradeSize As Double, dQuantity As Double
        Dim oINI As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.ProfileDBPath(msProfile), "INI")
        Dim nMethod As Integer
        Dim nPar As Integer

        oEquity = New OTReportingEngine2008.CEquity

        ReDim atTradeSizeDetails(oEquity.SimulationMethods.Count - 1)

        'Loads default equity simulation parameters and results.
        oEquityParams = oEquity.LoadEquityParameters(oINI, "EquityParameters", Nothing)
        oINI.Dispose()
        oEquity.LoadEquityResults(msProfile, oEquity.SimulationMethods, atEquityDetails, Nothing)

        For nMethod = 0 To oEquity.SimulationMethods.Count - 1
            oSimulationMethod = oEquity.SimulationMethods(nMethod)
            'Populate the trade size details.
            With atTradeSizeDetails(nMethod)
                .bEnabled = oSimulationMethod.Enabled
                .sName = oSimulationMethod.Name
            End With
            ' With no stored results every method is shown disabled and no quantity is computed.
            If atEquityDetails Is Nothing Then
                atTradeSizeDetails(nMethod).bEnabled = False
            Else
                If oSimulationMethod.Enabled Then
                    ' Optimized values replace the method's parameters only when the counts match
                    ' exactly.
                    If atEquityDetails(nMethod).tOptimizedParams.afValues Is Nothing = False Then
                        If oSimulationMethod.NumParameters = atEquityDetails(nMethod).tOptimizedParams.afValues.Length Then
                            For nPar = 0 To oSimulationMethod.NumParameters - 1
                                oSimulationMethod.ParameterValue(nPar) = atEquityDetails(nMethod).tOptimizedParams.afValues(nPar)
                            Next
                        End If
                    End If

                    ' The stored equity is kept for display before the run details are overwritten
                    ' with this account's figures.
                    atTradeSizeDetails(nMethod).dEquity = atEquityDetails(nMethod).dCurrentEquity

                    atEquityDetails(nMethod).dCurrentEquity = mdEquity
                    ' Margin is the reciprocal of leverage: nLeverage 2 gives 0.5, and 5 gives
                    ' 0.2.
                    atEquityDetails(nMethod).dMargin = 100 / tTradeSizeParams.nLeverage / 100 'We were setting to 100, 1, 20, and 5

                    If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                        atEquityDetails(nMethod).dCurrentBP = mdEquity
                    Else
                        ' For example, equity 10000 at leverage 2 gives buying power 20000.
                        atEquityDetails(nMethod).dCurrentBP = mdEquity * tTradeSizeParams.nLeverage
                    End If

                    atEquityDetails(nMethod).dABSInvested = mdAllocated

                    oEquityParams.dblStartingBalance = mdStartingBalance

                    dTradeSize = oEquity.PerformInvestmentMethod(oSimulationMethod, oDP, oEquityParams, atEquityDetails(nMethod), moEquityOrder, Nothing)

                    ' The method returns a money amount. It is divided by margin for leveraged
                    ' symbols and by price otherwise, so 5000 at price 40 gives 125 units. Fix
                    ' truncates toward zero.
                    If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                        dQuantity = dTradeSize / moEquityOrder.dMargin
                    Else
                        dQuantity = dTradeSize / moEquityOrder.fCurrentPrice
                    End If
                    dQuantity = Fix(dQuantity)
                    If dQuantity < 0 Then
                        dQuantity = 0
                    End If

                    atTradeSizeDetails(nMethod).dTradeSize = dQuantity
                    ' A row whose constraints were not met is disabled, but its quantity is still
                    ' filled in.
                    atTradeSizeDetails(nMethod).bEnabled = atEquityDetails(nMethod).bConstraintsMet
                End If
            End If
        Next

        LoadTradeSizeDetails = oEquity.SimulationMethods.Count

    End Function

    ''' <summary>
    ''' Falls back to the manual size when the default method is Manual, has no results, is not
    ''' found, is disabled, or sizes to zero or less.
    ''' </summary>
    Public Function GetDefaultMethodQuantity(ByVal oDP As AlbeTix.CNSDPBase, _
                                             ByVal tTradeSizeParams As TypeTradeSizeParameters) As Integer

        Dim oEquity As OTReportingEngine2008.CEquity
        Dim atEquityDetails() As AlbeTix.CEquityRunDetails
        Dim oSimulationMethod As AlbeTix.CSimulationMethodBase
        Dim dTradeSize As Double, dQuantity As Double
        Dim oINI As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.ProfileDBPath(msProfile), "INI")
        Dim nMethod As Integer
        Dim nPar As Integer

        oEquity = New OTReportingEngine2008.CEquity

        If StrComp(tTradeSizeParams.sDefaultMethod, MANUAL_METHOD, CompareMethod.Text) Then
            With oEquity.LoadEquityParameters(oINI, "EquityParameters", Nothing)

                oEquity.LoadEquityResults(msProfile, oEquity.SimulationMethods, atEquityDetails, Nothing)

                ' Skipping the loop leaves dQuantity at 0, which leads to the manual fallback.
                If atEquityDetails Is Nothing Then GoTo without_results_or_error

                For nMethod = 0 To oEquity.SimulationMethods.Count - 1
                    oSimulationMethod = oEquity.SimulationMethods(nMethod)
                    If StrComp(oSimulationMethod.Name, tTradeSizeParams.sDefaultMethod, CompareMethod.Text) = 0 Then
                        If oSimulationMethod.Enabled = False Then Exit For
                        If atEquityDetails(nMethod).tOptimizedParams.afValues Is Nothing = False Then
                            If oSimulationMethod.NumParameters = atEquityDetails(nMethod).tOptimizedParams.afValues.Length Then
                                For nPar = 0 To oSimulationMethod.NumParameters - 1
                                    oSimulationMethod.ParameterValue(nPar) = atEquityDetails(nMethod).tOptimizedParams.afValues(nPar)
                                Next
                            End If
                        End If

						atEquityDetails(nMethod).dCurrentEquity = mdEquity
						atEquityDetails(nMethod).dMargin = 100 / tTradeSizeParams.nLeverage / 100 'We were setting to 100, 1, 20, and 5
						If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
							atEquityDetails(nMethod).dCurrentBP = mdEquity
						Else
							atEquityDetails(nMethod).dCurrentBP = mdEquity * tTradeSizeParams.nLeverage
						End If
						atEquityDetails(nMethod).dABSInvested = mdAllocated

                        .dblStartingBalance = mdStartingBalance

						dTradeSize = oEquity.PerformInvestmentMethod(oSimulationMethod, oDP, oEquity.EquityParameters, atEquityDetails(nMethod), moEquityOrder, Nothing)

                        If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                            dQuantity = dTradeSize / moEquityOrder.dMargin
                        ElseIf moEquityOrder.fCurrentPrice > 0 Then
                            dQuantity = dTradeSize / moEquityOrder.fCurrentPrice
                        End If
                        dQuantity = Fix(dQuantity)
                        If dQuantity < 0 Then
                            dQuantity = 0
                        End If
                        Exit For
                    End If
                Next

            End With
        End If

without_results_or_error:

        oINI.Dispose()

        ' For a percent size, 10 percent of 50000 at leverage 1 and price 25 gives 200 units. A
        ' price that is not positive leaves 0.
        If dQuantity <= 0 Then
            If tTradeSizeParams.bManualPercent Then
                If moEquityOrder.fCurrentPrice > 0 Then
                    'Trade % of Equity, instead of $ Amount.
                    If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                        dQuantity = tTradeSizeParams.dManualSize / 100 * mdEquity / moEquityOrder.dMargin
                    Else
                        dQuantity = tTradeSizeParams.dManualSize / 100 * mdEquity * tTradeSizeParams.nLeverage / moEquityOrder.fCurrentPrice
                    End If
                End If
            Else
                dQuantity = tTradeSizeParams.dManualSize
            End If
        End If

        If dQuantity < 0 Then
            dQuantity = 0
        End If

        dQuantity = RoundQuantity(tTradeSizeParams, dQuantity)

        GetDefaultMethodQuantity = Fix(dQuantity)

    End Function

    Public Sub UpdateAccount(ByVal sAccountName As String)
        Dim dUnused As Double

        ' Only equity, starting balance and allocated amount are kept; the two other outputs are
        ' discarded.
        Call moOrderSupport.GetAccountSupport(sAccountName, dUnused, mdEquity, dUnused, mdStartingBalance, mdAllocated)

        ' For example, 2500 allocated of 10000 equity gives 25.
        mfAllocatedPercent = CSng(mdAllocated / mdEquity) * 100
        mfCurrentQuantity = 100
        mfStartAllocation = 50

    End Sub

    Friend Function CalculateManualQuantity(ByVal tTradeSizeParams As TypeTradeSizeParameters, _
                                            ByVal oDP As AlbeTix.CNSDPBase) As Double

        If tTradeSizeParams.bManualPercent Then
            If OTBrokerageUtility2008.CSymbolUtils.LeveragedInstrument(oDP.SymbolType) Then
                CalculateManualQuantity = Fix(tTradeSizeParams.dManualSize / 100 * mdEquity / moEquityOrder.dMargin)
            Else
                CalculateManualQuantity = Fix(tTradeSizeParams.dManualSize / 100 * mdEquity * tTradeSizeParams.nLeverage / moEquityOrder.fCurrentPrice)
            End If
        Else
            CalculateManualQuantity = tTradeSizeParams.dManualSize
        End If

        CalculateManualQuantity = RoundQuantity(tTradeSizeParams, CalculateManualQuantity)

    End Function

    Friend Function RoundQuantity(ByVal tTradeSizeParams As TypeTradeSizeParameters, _
                                  ByVal dTradeSize As Double) As Double

        ' CInt rounds to the nearest integer, with ties going to the even value. So 1351 becomes
        ' 13.51, then 14, then 1400, and 1349 becomes 1300.
        If tTradeSizeParams.bRound Then
            RoundQuantity = CInt(ROUND_LOT_DIVISOR * dTradeSize) / ROUND_LOT_DIVISOR
        Else
            RoundQuantity = dTradeSize
        End If

    End Function

    Friend Property CurrentTradeSize() As Single
        Get
            CurrentTradeSize = mfCurrentQuantity
        End Get
        Set(ByVal fQuantity As Single)
            mfCurrentQuantity = fQuantity
        End Set
    End Property

    Friend ReadOnly Property StartAllocation() As Single
        Get
            StartAllocation = mfStartAllocation
        End Get
    End Property

    Friend ReadOnly Property AllocatedPercent() As Single
        Get
            AllocatedPercent = mfAllocatedPercent
        End Get
    End Property

    Friend ReadOnly Property Equity() As Double
        Get
            Equity = mdEquity
        End Get
    End Property

    Friend ReadOnly Property EquityOrder() As CEquityOrder
        Get
            EquityOrder = moEquityOrder
        End Get
    End Property

End Class
