' Declares further shared codes: which account value to read, the positions of quote fields, chart
' analysis speeds, colour schemes, the broker service and trade tick styles. All enums except
' enuTradeTickStyle carry a Guid attribute for COM. As with the other shared enums, many later
' names are aliases for existing values.
Imports System.Runtime.InteropServices

<Guid("EA4B9B78-DAFA-486D-B8A5-7751129D8B4A")>
Public Enum enuAccountValues
    ''' <summary>
    ''' Account value codes run 1 to 19 with no gaps.
    ''' </summary>
    enuAccountValuesCashBalance = 1
    enuAccountValuesAccountValue = 2
    enuAccountValuesStockValue = 3
    enuAccountValuesAvailableCash = 4
    enuAccountValuesAvailableCashwoOpenOrders = 5
    enuAccountValuesAvailableCashForWithDrawal = 6
    enuAccountValuesAvailableCashForWithDrawalwoOpenOrders = 7
    enuAccountValuesStockBuyingPower = 8
    enuAccountValuesStockBuyingPowerwoOpenOrders = 9
    enuAccountValuesStockDayTradingBuyingPower = 10
    enuAccountValuesOptionBuyingPower = 11
    enuAccountValuesOptionValue = 12
    enuAccountValuesMarginableEquity = 13
    enuAccountValuesEquityWithLoan = 14
    enuAccountValuesInitMarginReq = 15
    enuAccountValuesUnalteredInitMarginReq = 16
    enuAccountValuesMaintMarginReq = 17
    enuAccountValuesUnalteredMaintMarginReq = 18
    enuAccountValuesNetLiquidation = 19
End Enum

<Guid("56AC5789-3E27-430E-879E-DFBCD5D824F3")>
Public Enum enuChartField
    ''' <summary>
    ''' enuChartFieldNone is -1, and the rest count up from enuChartFieldOpen = 0 in declaration
    ''' order, ending at enuChartFieldType = 23. Unlike enuField, these are positions rather than
    ''' bit flags, so they cannot be combined with Or.
    ''' </summary>
    enuChartFieldNone = -1
    enuChartFieldOpen = 0
    enuChartFieldHigh
    enuChartFieldLow
    enuChartFieldLast
    enuChartFieldPrevClose
    enuChartFieldVolume
    enuChartFieldOpenInt
    enuChartFieldNet
    enuChartFieldNetPct
    enuChartField52WeekHigh
    enuChartField52WeekLow
    enuChartFieldTradeTime
    enuChartFieldTradeSize
    enuChartFieldBidIndicator
    enuChartFieldBid
    enuChartFieldAsk
    enuChartFieldBidSize
    enuChartFieldAskSize
    enuChartFieldBidExchange
    enuChartFieldAskExchange
    enuChartFieldSymbol
    enuChartFieldCountry
    enuChartFieldExchange
    enuChartFieldType
    ''' <summary>
    ''' enuChartFieldLastField follows enuChartFieldType (23), so a loop from enuChartFieldOpen to
    ''' it covers 24 fields. A member added after enuChartFieldType stays outside that range unless
    ''' this line follows it.
    ''' </summary>
    enuChartFieldLastField = enuChartFieldType
    ' Further names that callers use (added for the callers; see albetix notes).
    CF_52WKHI = enuChartField52WeekHigh
    CF_52WKLO = enuChartField52WeekLow
    CF_ASK = enuChartFieldAsk
    CF_ASKEX = enuChartFieldAskExchange
    CF_ASKSIZE = enuChartFieldAskSize
    CF_BID = enuChartFieldBid
    CF_BIDEX = enuChartFieldBidExchange
    CF_BIDIND = enuChartFieldBidIndicator
    CF_BIDSIZE = enuChartFieldBidSize
    ''' <summary>
    ''' CF_CLOSE and eClose map to Last (3), while eClose52 maps to the previous close (4).
    ''' </summary>
    CF_CLOSE = enuChartFieldLast
    CF_COUNTRY = enuChartFieldCountry
    CF_EXCHANGE = enuChartFieldExchange
    CF_HIGH = enuChartFieldHigh
    CF_LOW = enuChartFieldLow
    CF_NET = enuChartFieldNet
    CF_NETPCT = enuChartFieldNetPct
    CF_OI = enuChartFieldOpenInt
    CF_OPEN = enuChartFieldOpen
    CF_PREVCLOSE = enuChartFieldPrevClose
    CF_SYMBOL = enuChartFieldSymbol
    CF_SYMTYPE = enuChartFieldType
    CF_TRADESIZE = enuChartFieldTradeSize
    CF_TRADETIME = enuChartFieldTradeTime
    CF_VOL = enuChartFieldVolume
    eAskMarketMaker = enuChartFieldAskExchange
    eAskPrice = enuChartFieldAsk
    eAskSize = enuChartFieldAskSize
    eBidIndicator = enuChartFieldBidIndicator
    eBidMarketMaker = enuChartFieldBidExchange
    eBidPrice = enuChartFieldBid
    eBidSize = enuChartFieldBidSize
    eClose = enuChartFieldLast
    eClose52 = enuChartFieldPrevClose
    eCountry = enuChartFieldCountry
    eHigh = enuChartFieldHigh
    eHigh52 = enuChartField52WeekHigh
    eLastTradeSize = enuChartFieldTradeSize
    eLastTradeTime = enuChartFieldTradeTime
    eLow = enuChartFieldLow
    eLow52 = enuChartField52WeekLow
    eMarketCenter = enuChartFieldExchange
    eNetChange = enuChartFieldNet
    eNetPctChg = enuChartFieldNetPct
    eNone = enuChartFieldNone
    eOpen = enuChartFieldOpen
    eOpenInterest = enuChartFieldOpenInt
    eSecurityType = enuChartFieldType
    eSymbol = enuChartFieldSymbol
    eVolume = enuChartFieldVolume
End Enum

<Guid("B06001AC-8566-47cd-9ED2-A5774045C7DF")>
Public Enum enuChartSpeed
    enuAnalyzeEntireChart = 1
    enuVoteLineOnly = 2
    enuCacheSignals = 3
    enuFocusListSignalOnly = 4
    ' Further names that callers use (added for the callers; see albetix notes).
    AnalyzeEntireChart = enuAnalyzeEntireChart
    CacheAllSignals = enuCacheSignals
    FocusListSignalOnly = enuFocusListSignalOnly
    ''' <summary>
    ''' SaveAnalysis (16) and enuFullChartCreation (32) lie outside the 1 to 4 range of the base
    ''' speeds.
    ''' </summary>
    SaveAnalysis = 16
    VoteLineOnly = enuVoteLineOnly
    ' ctlChart's names for the speeds Tools > Options saves: enuNormal analyses each time, enuSimpleCharting loads the saved vote line,
    ' enuAllInFocus keeps the signals in memory; enuFullChartCreation (no systems area) is none of the options.
    enuAllInFocus = enuCacheSignals
    enuFullChartCreation = 32
    enuNormal = enuAnalyzeEntireChart
    enuSimpleCharting = enuVoteLineOnly
End Enum

<Guid("7293D329-0B7C-43E9-B321-09B4767190DE")>
Public Enum enuChartColorScheme
    enuChartColorSchemeCustom = 1
    enuChartColorSchemeNormal = 2
    enuChartColorSchemeGrey = 3
    enuChartColorSchemeReversed = 4
    enuChartColorSchemeClasssicOT = 5
    enuChartColorSchemeBlackWhite = 6
    ''' <summary>
    ''' enuChartColorLast ends the base schemes at 6. enuTraditional (10) lies beyond it, so a loop
    ''' from enuChartColorSchemeCustom to enuChartColorLast leaves it out.
    ''' </summary>
    enuChartColorLast = enuChartColorSchemeBlackWhite
    ' Further names that callers use (added for the callers; see albetix notes).
    BlackAndWhite = enuChartColorSchemeBlackWhite
    BlackWhite = enuChartColorSchemeBlackWhite
    ClassicOT = enuChartColorSchemeClasssicOT
    Custom = enuChartColorSchemeCustom
    Gray = enuChartColorSchemeGrey
    Grey = enuChartColorSchemeGrey
    Normal = enuChartColorSchemeNormal
    Reversed = enuChartColorSchemeReversed
    enuTraditional = 10
End Enum

<Guid("63B2503D-C827-4464-8D93-78D1FD875C5F")>
Public Enum enuBrokerService
    enuBrokerServiceOrder = 0
    enuBrokerServicePrices = 1
    ''' <summary>
    ''' enuBrokerServiceAll is its own value, 2, not orders (0) Or prices (1), which would give 1.
    ''' </summary>
    enuBrokerServiceAll = 2
End Enum

Public Enum enuTradeTickStyle
    enuTickOff = 0
    enuTickOpaque = 1
    ''' <summary>
    ''' No member has the value 2; enuTickT1 is 3.
    ''' </summary>
    enuTickT1 = 3
End Enum
