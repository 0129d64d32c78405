Imports System.Runtime.InteropServices

<Guid("EA4B9B78-DAFA-486D-B8A5-7751129D8B4A")>
Public Enum enuAccountValues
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
    ''' None is -1, so real fields start at 0 and can index arrays. Open through Type take the
    ''' values 0 to 23.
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
    ''' LastField aliases Type, 23, so a loop from Open to LastField covers 24 fields. Repoint it if
    ''' a field is appended.
    ''' </summary>
    enuChartFieldLastField = enuChartFieldType
    ' Further names that callers use (added for the callers; see albetix notes).
    CF_52WKHI = 24
    CF_52WKLO = 25
    CF_ASK = 26
    CF_ASKEX = 27
    CF_ASKSIZE = 28
    CF_BID = 29
    CF_BIDEX = 30
    CF_BIDIND = 31
    CF_BIDSIZE = 32
    CF_CLOSE = 33
    CF_COUNTRY = 34
    CF_EXCHANGE = 35
    CF_HIGH = 36
    CF_LOW = 37
    CF_NET = 38
    CF_NETPCT = 39
    CF_OI = 40
    CF_OPEN = 41
    CF_PREVCLOSE = 42
    CF_SYMBOL = 43
    CF_SYMTYPE = 44
    CF_TRADESIZE = 45
    CF_TRADETIME = 46
    CF_VOL = 47
    eAskMarketMaker = 48
    eAskPrice = 49
    eAskSize = enuChartFieldAskSize
    eBidIndicator = enuChartFieldBidIndicator
    eBidMarketMaker = 50
    eBidPrice = 51
    eBidSize = enuChartFieldBidSize
    eClose = 52
    eClose52 = 53
    eCountry = enuChartFieldCountry
    eHigh = enuChartFieldHigh
    eHigh52 = 54
    eLastTradeSize = 55
    eLastTradeTime = 56
    eLow = enuChartFieldLow
    eLow52 = 57
    eMarketCenter = 58
    eNetChange = 59
    eNetPctChg = 60
    eNone = enuChartFieldNone
    eOpen = enuChartFieldOpen
    eOpenInterest = 61
    eSecurityType = 62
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
    CacheAllSignals = 8
    FocusListSignalOnly = enuFocusListSignalOnly
    SaveAnalysis = 16
    VoteLineOnly = enuVoteLineOnly
    enuAllInFocus = 24
    enuFullChartCreation = 32
    enuNormal = 40
    enuSimpleCharting = 48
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
    ''' This aliases BlackWhite, 6. Repoint it if a scheme is added after it.
    ''' </summary>
    enuChartColorLast = enuChartColorSchemeBlackWhite
    ' Further names that callers use (added for the callers; see albetix notes).
    BlackAndWhite = 7
    BlackWhite = enuChartColorSchemeBlackWhite
    ClassicOT = 8
    Custom = enuChartColorSchemeCustom
    Gray = 9
    Grey = enuChartColorSchemeGrey
    Normal = enuChartColorSchemeNormal
    Reversed = enuChartColorSchemeReversed
    enuTraditional = 10
End Enum

<Guid("63B2503D-C827-4464-8D93-78D1FD875C5F")>
Public Enum enuBrokerService
    enuBrokerServiceOrder = 0
    enuBrokerServicePrices = 1
    enuBrokerServiceAll = 2
End Enum

''' <summary>
''' Value 2 is unused, since enuTickT1 is 3.
''' </summary>
Public Enum enuTradeTickStyle
    enuTickOff = 0
    enuTickOpaque = 1
    enuTickT1 = 3
End Enum
