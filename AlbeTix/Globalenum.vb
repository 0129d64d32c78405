' Defines the integer codes the program shares for shutdown paths, script compile targets, script
' kinds, symbol types, trade directions, terms, notification priorities, chart drawing and text
' layout. Under Option Strict On, converting between these enums and Integer needs an explicit
' CType or CInt. Many enums add alias members that reuse an existing value, so a comparison or
' Select Case cannot tell the aliases apart, and ToString or [Enum].GetName may return any of the
' names that share a value. A member without an initializer takes the previous member's value plus
' one, so inserting a member shifts every implicit value after it.
Option Strict On
Option Explicit On
<System.Runtime.InteropServices.Guid("0326E355-8417-4145-8933-9137E7BC388A")> _
Public Enum enumShutdownMethod
    enuFileExit
    enuExitOT
    enuUnload
    enuEnd
    enuExitProcess
    enuWMCLOSE
    ' Further names that callers use (added for the callers; see albetix notes).
    enuIDEClose = 6
    enuMainExitNow = 7
End Enum

<System.Runtime.InteropServices.Guid("83506A8C-CFA0-4F58-B912-C44D1A453E5F")> _
Public Enum enuVBACompileProject
    enuCompileInvalid
    enuCompileAll
    enuCompileAllUserDefined
    enuCompileAllUserDefinedGlobal
    enuCompileAllLists
    enuCompileAllStrategies
    enuCompileGlobal
    enuCompileUserDefined
    enuCompileLists
    enuCompileStrategies
    enuCompileOuterloop
    enuCompileColorCharts
    enuCompileTradePlans
    ' Further names that callers use (added for the callers; see albetix notes).
    [Global] = enuCompileGlobal
    ''' <summary>
    ''' This refers forward to enuRapidSettings, which is set further down, so Project equals 26 and
    ''' matches none of the enuCompile members.
    ''' </summary>
    Project = enuRapidSettings
    TradePlanProject = enuCompileTradePlans
    User = enuCompileUserDefined
    VBAProjectOTFormula = enuCompileLists
    eDrawToolCompile = 17
    eSupportModuleCompile = 18
    eSystemSDKDelegate = 19
    eTradePlansCompile = enuCompileTradePlans
    enuAll = enuCompileAll
    enuAllLists = enuCompileAllLists
    enuAllProjects = enuCompileAllUserDefined
    enuAllStrategies = enuCompileAllStrategies
    enuColorChart = enuCompileColorCharts
    ''' <summary>
    ''' enuDev, enuStrategy, enuSystemCode, vbProjectStrategy and vbcpStrategy all equal
    ''' enuCompileStrategies, which is 9.
    ''' </summary>
    enuDev = enuCompileStrategies
    enuEditorOnly = 23
    enuGlobal = enuCompileGlobal
    enuList = enuCompileLists
    enuOmniPilot = 24
    enuProject = enuCompileUserDefined
    enuRapidSettings = 26
    enuStrategy = enuCompileStrategies
    enuSystemCode = enuCompileStrategies
    enuTradePlan = enuCompileTradePlans
    enuVBACompileProject_ColorChart = enuCompileColorCharts
    vbProjectStrategy = enuCompileStrategies
    vbcpStrategy = enuCompileStrategies
End Enum

<System.Runtime.InteropServices.Guid("6989C58E-DAB7-4055-B363-78D6184787E3")> _
Public Enum enuUnitType
    enuUnitPrice = 1
    enuUnitReturn
    ' Further names that callers use (added for the callers; see albetix notes).
    UTPercent = 3
    ePercent = UTPercent
End Enum

<System.Runtime.InteropServices.Guid("B6044563-1737-4D66-981A-7A9D622E6512")> _
Public Enum enuVotingStrategy
    enuVotingStrategyClassicOT
    enuVotingStrategySystemsOnly
    enuVotingStrategyARM2R2
    enuVotingStrategyARM2R3
    enuVotingStrategyARM2R4
End Enum

<System.Runtime.InteropServices.Guid("41C89445-D60B-4A55-A5CA-F17556FBF39D")> _
Public Enum enumVBAScriptType
    enuInvalid
    enuIndicator

    ''' <summary>
    ''' enuStartEnum and enuEndEnum bound the built-in kinds. enuStartEnum is 1, so enuSystem after
    ''' it becomes 2, and enuEndEnum equals enuMeasurement, 12. A loop from enuStartEnum to
    ''' enuEndEnum therefore visits 12 kinds and skips enuInvalid, enuAny and every extra member
    ''' below.
    ''' </summary>
    enuStartEnum = enuIndicator
    enuSystem
    enuStop
    enuFloatFunc
    enuBoolFunc
    enuTechFormula
    enuColorChartsFunc
    enuNamedFormulas
    enuOmniPilot
    enuFilter
    enuTradePlans
    enuMeasurement
    enuEndEnum = enuMeasurement

    ''' <summary>
    ''' enuAny follows enuEndEnum (12), so its value is 13; enuAll below shares it.
    ''' </summary>
    enuAny
    ' Further names that callers use (added for the callers; see albetix notes).
    Alert = 14
    [Boolean] = 15
    BooleanTS = 16
    CIS_Script = 17
    Command = 26
    Condition = 25
    Dialogue = 20
    Display = 21
    Flag = 22
    FlagTS = 23
    Formula = 24
    Graph = enuSystem
    Indicator = enuIndicator
    Indicator_Script = enuIndicator
    List = 27
    MACrossover = 28
    Measurement = enuMeasurement
    Number = 29
    PrefIndicator = 30
    Pricer = 31
    Signal = 32
    StopLongLoss = 33
    StopRule = enuStop
    StopShortLoss = 35
    Strategy = 36
    TargetFormula = 37
    TradePlan = enuTradePlans
    UnmatchedCriterias = 38
    Utility = 39
    VBAScriptFilter = enuFilter
    VBAScriptIndicator = enuIndicator
    VBAScriptStop = enuStop
    VBAScriptSystem = enuSystem
    Wizard = 44
    dateTimeBoolean = 45
    dateTimeSeries = 46
    doubleBar = 47
    eIndicator = enuIndicator
    eVBAStops = enuStop
    eVBATradePlans = enuTradePlans
    enuAll = enuAny
    enuBooleanFunc = enuBoolFunc
    enuColorChartFunc = enuColorChartsFunc
    enuFilterFunc = enuFilter
    enuNone = enuInvalid
    enuSymbolList = enuTechFormula
    enuTradePlan = enuTradePlans
    enuVBAEndUser = enuOmniPilot
    enumNamedFormula = enuNamedFormulas
    singleBar = 57
    timeSeries = 58
    vbStrategyScript = 59
    vbaFilter = enuFilter
End Enum

<System.Runtime.InteropServices.Guid("12004340-C272-4334-866D-B9C062070CB4")> _
Public Enum enuTrendlineProp As Short
    enuLinePropStyle = 100
    enuLinePropWidth = 101
    enuLinePropColor = 102
    enuLinePropDate1 = 103
    enuLinePropDate2 = 104
    enuLinePropPrice1 = 105
    enuLinePropPrice2 = 106
    enuLinePropTag = 107
    enuLinePropAlert = 108
    enuLinePropAlertEnabled = 109
End Enum

<System.Runtime.InteropServices.Guid("4D76AEEE-C4FA-4222-8F5F-B8E7E7FFC799")> _
Public Enum enuZOrder
    enuZOrderBack
    enuZOrderMiddle
    enuZOrderFront
    enuZOrderFrontFront
    ' Further names that callers use (added for the callers; see albetix notes).
    Background = enuZOrderBack
End Enum

<System.Runtime.InteropServices.Guid("431EE1E4-E1F4-4BE3-A345-784304D68955")> _
Public Enum enuTrackType
    enuTrackTypeVote
    enuTrackTypeSystem
    enuTrackTypeFilter
    ' Further names that callers use (added for the callers; see albetix notes).
    enuTTIndicator = 3
End Enum


<System.Runtime.InteropServices.Guid("5B1F4108-8972-4730-8D24-58FB5130676E")> _
Public Enum enumRunType
    enuPartialRun = 1
    enuFullRun
    ' Further names that callers use (added for the callers; see albetix notes).
    tendTypeBacktest = 3
End Enum

<System.Runtime.InteropServices.Guid("BDE641FE-5B31-4a61-A811-D2BF2AB7DA59")> _
Public Enum enuTradeTypes
    enuShorts = 1
    enuLongs = 2
    enuBoth = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    [Long] = enuLongs
    [Short] = enuShorts
    TT_ALL = enuBoth
    TT_LONG = enuLongs
    TT_SHORT = enuShorts
    eBoth = enuBoth
    eLong = enuLongs
    teNetProfit = 5
End Enum


<System.Runtime.InteropServices.Guid("B329296D-05A2-4082-8BE9-3A59C8E4A165")> _
Public Enum enuTerm
    enuTermNone = -1
    enuTermShort
    enuTermMedium
    enuTermLong
    ' Further names that callers use (added for the callers; see albetix notes).
    [Long] = enuTermLong
    Medium = enuTermMedium
    TERM_LONG = enuTermLong
    enuLongTerm = enuTermLong
    enuMediumTerm = enuTermMedium
    enuShortTerm = enuTermShort
    nLONGTERM = enuTermLong
    nSHORTTERM = enuTermShort
    [short] = enuTermShort
    ''' <summary>
    ''' tEntireTerm is 8, well above the base range of 0 to 2.
    ''' </summary>
    tEntireTerm = 8
End Enum

<System.Runtime.InteropServices.Guid("D0D1F7EA-C51A-45D7-B77E-966BABA25166")> _
Public Enum enuTestPeriodType
    enuTestPeriodTypeFloating
    enuTestPeriodTypeFixed
End Enum


<System.Runtime.InteropServices.Guid("F5BE4EEB-96C6-42B0-B062-2F7AEAFCDBBA")> _
Public Enum enumNotifyPriority
    enuLowest = 0
    enuMedium = 1
    enuHighest2 = 2
    enuHighest1 = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    Medium = enuMedium
    NOTIFY_DO_NOT_NOTIFY = 4
    ProjectLevel = enuMedium
    Support_Script_Changed = enuHighest2
    TradePlan = enuMedium
    VBA_Script_Changed = enuLowest
    enuCoreObjects = enuHighest1
    enuVeryLast = enuLowest
End Enum

<System.Runtime.InteropServices.Guid("592D2BD6-6ABB-436A-A5BC-8F6A2DD8E895")> _
Public Enum enuSystemSignalsMethod
    enuSystemSignalsMethodOFF
    enuSystemSignalsMethodANY
    enuSystemSignalsMethodALL
    enuSystemSignalsMethodPERCENT
End Enum

<System.Runtime.InteropServices.Guid("3FFC9E5A-D80A-45D1-AC2F-DE39C519CE85")> _
Public Enum enuSystemPlotType
    ''' <summary>
    ''' With None at -1, enuSystemPlotTypeFull is 0 and is therefore the value of an unassigned
    ''' variable; Annotation is 1 and Both is 2.
    ''' </summary>
    enuSystemPlotTypeNone = -1
    enuSystemPlotTypeFull
    enuSystemPlotTypeAnnotation
    enuSystemPlotTypeBoth
End Enum

<System.Runtime.InteropServices.Guid("48AE2914-58A3-4C1F-AA28-487B190AB859")> _
Public Enum enuSystemPalette
    enuSystemPaletteGreen
    enuSystemPaletteBrightPurple
    enuSystemPaletteDarkRed
    enuSystemPaletteDarkGrey
    enuSystemPaletteBrightRed
    enuSystemPaletteWhite
    enuSystemPaletteBlue
End Enum

<System.Runtime.InteropServices.Guid("DF5FBF19-0957-44BB-9803-B19BE01CD71C")> _
Public Enum enuSymbolType
    ''' <summary>
    ''' Invalid is -1 and Stock starts at 1, so 0 has no name: an unassigned variable matches
    ''' neither a real type nor enuSymbolTypeInvalid. The implicit values then run from Group at 2
    ''' to ForexBase at 12.
    ''' </summary>
    enuSymbolTypeInvalid = -1
    enuSymbolTypeStock = 1
    enuSymbolTypeGroup
    enuSymbolTypeIndex
    enuSymbolTypeStockSpread
    enuSymbolTypeCommodity
    enuSymbolTypeFuture
    enuSymbolTypeFutureSpread
    enuSymbolTypeFund
    enuSymbolTypeComposite
    enuSymbolTypeOption
    enuSymbolTypeForex
    enuSymbolTypeForexBase
    ' Further names that callers use (added for the callers; see albetix notes).
    All = 13
    Bond = 14
    Commodity = enuSymbolTypeCommodity
    Composite = enuSymbolTypeComposite
    CompositeBasket = enuSymbolTypeComposite
    CompositeCurrency = enuSymbolTypeComposite
    CompositeStock = enuSymbolTypeComposite
    Contract = enuSymbolTypeFuture
    Currency = enuSymbolTypeForex
    CurrencyType = enuSymbolTypeForex
    CurrentMonthFuture = 21
    ETF = 22
    Equity = enuSymbolTypeStock
    FarMonthFuture = 24
    Forex = enuSymbolTypeForex
    ForexType = enuSymbolTypeForex
    Fund = enuSymbolTypeFund
    Funds = enuSymbolTypeFund
    Future = enuSymbolTypeFuture
    FutureOption = 26
    Futures = enuSymbolTypeFuture
    Group = enuSymbolTypeGroup
    GroupIndex = enuSymbolTypeGroup
    GroupWithChildren = enuSymbolTypeGroup
    Index = enuSymbolTypeIndex
    Indexes = enuSymbolTypeIndex
    ManualIndex = 30
    MutualFunds = enuSymbolTypeFund
    NearMonthFuture = 32
    NewsHeadline = 33
    NoSymbolType = enuSymbolTypeInvalid
    None = enuSymbolTypeInvalid
    OT_CASH_RATE = 36
    OT_COMMODITY = enuSymbolTypeCommodity
    OT_CONTINUOUS_CONTRACT = enuSymbolTypeFuture
    OT_FIXED_INCOME_SECURITY = 38
    OT_FUTURES = enuSymbolTypeFuture
    OT_INDEX = enuSymbolTypeIndex
    OT_SECTOR = 39
    OmniScanOnly = 40
    [Option] = enuSymbolTypeOption
    Options = enuSymbolTypeOption
    OptionsOnFutures = 41
    ST_Fund = enuSymbolTypeFund
    ST_Future = enuSymbolTypeFuture
    ST_Stock = enuSymbolTypeStock
    SYMBOLTYPE_COMPOSITE = enuSymbolTypeComposite
    SingleSecurity = 45
    Stock = enuSymbolTypeStock
    Undefined = enuSymbolTypeInvalid
    Unknown = enuSymbolTypeInvalid
    eCurrency = enuSymbolTypeForex
    eDerivative = 49
    eForex = enuSymbolTypeForex
    eIC = 50
    eStock = enuSymbolTypeStock
    enBond = 51
    enEquity = enuSymbolTypeStock
    enFund = enuSymbolTypeFund
    enMoneyMarket = 54
    enuCBOTBond = 55
    enuCommodity = enuSymbolTypeCommodity
    enuContinuousContract = enuSymbolTypeFuture
    enuCustomGroup = 57
    enuFixedPercentage = 58
    enuForex = enuSymbolTypeForex
    enuFunds = enuSymbolTypeFund
    enuFuture = enuSymbolTypeFuture
    enuIndex = enuSymbolTypeIndex
    enuMutualFund = enuSymbolTypeFund
    enuSectorGroup = 60
    enuStock = enuSymbolTypeStock
    enuStockGroup = enuSymbolTypeGroup
    onctGroup = enuSymbolTypeGroup
    onctWatchGroup = enuSymbolTypeGroup
    symtyStock = enuSymbolTypeStock
    sytCOT = 65
    sytStock = enuSymbolTypeStock
    tySYMBOLTYPE_GENERIC = 67
    enuUOM = 68
    ' Names OTCore2008 uses.
    enuPerformance = 93
    enuSymbolTypeTickItem = 94
End Enum

<System.Runtime.InteropServices.Guid("BDA22BCC-F31B-446D-86A7-2040348F2E80")> _
Public Enum enuSystemClass
    enuSystemClassOscillator
    enuSystemClassMovingAverage
    enuSystemClassTrend
    enuSystemClassPattern
    enuSystemClassDivergence
    ' Name a caller uses (OTVotingEngine2008 CBlockTradePlans, for the voting block's system assistant).
    eVoting
End Enum

<System.Runtime.InteropServices.Guid("E400E706-4ACE-4B41-BDE3-36A6E2A7EC2E")> _
Public Enum enuTextAlign
    enuTextAlignLeft = 0
    enuTextAlignRight = 2
    enuTextAlignCenter = 6
    enuTextAlignTop = 0
    enuTextAlignBottom = 8
    enuTextAlignBaseLine = 24
    enuTextAlignNoUpdateCP = 0
    enuTextAlignUpdateCP = 1
End Enum

<System.Runtime.InteropServices.Guid("9ACB7BE4-D532-48C7-9B3F-305540E11E26")> _
Public Enum enuTextFormat
    enuTextFormatLeftTop = 0
    enuTextFormatLeftBottom = 8
    enuTextFormatLeft = 0
    enuTextFormatTop = 0
    enuTextFormatRightTop = 2
    enuTextFormatRightBottom = 10
    enuTextFormatRight = 2
    enuTextFormatBottom = 8
    enuTextFormatHCenter = 1
    enuTextFormatVCenter = 4
    enuTextFormatCenter = 5
    enuTextFormatWordBreak = 16
    enuTextFormatSingleLine = 32
    enuTextFormatExpandTabs = 64
    enuTextFormatTabStop = 128
    enuTextFormatNoClip = 256
    enuTextFormatExternalLeading = 512
    enuTextFormatCalcRect = 1024
    enuTextFormatNoPrefix = 2048
    enuTextFormatPathEllipsis = 16384
    enuTextFormatEndEllipsis = 32768
    enuTextFormatWordEllipsis = 262144
    ' Further names that callers use (added for the callers; see albetix notes).
    DT_PATH_ELLIPSIS = enuTextFormatPathEllipsis
    DT_RIGHT = enuTextFormatRight
    DT_VCENTER = enuTextFormatVCenter
    enuCentered = enuTextFormatCenter
    enuTextFormat_Bottom = enuTextFormatBottom
    enuTextFormat_CenterH = enuTextFormatHCenter
    enuTextFormat_CenterV = enuTextFormatVCenter
    enuTextFormat_Right = enuTextFormatRight
End Enum
