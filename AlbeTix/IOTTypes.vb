' Declares the numeric codes the program's parts exchange: data-change notices, calculation kinds,
' confirmation sources, connection error codes, a bit mask of quote fields, configuration field
' types, drawing commands, chart types and command ids. Each enum carries a Guid attribute so it
' keeps a fixed identity when exposed to COM. Most enums pair their enu names with further names
' bound to existing members, so one value often has several names. Only names given a literal of
' their own add new values. Because aliases share values, neither a Select Case nor Enum.ToString
' can tell which alias a caller used.
Imports System.Runtime.InteropServices

<Guid("CF091045-E0FE-4BE2-9DB3-335F3B175302")>
Public Enum enuDataChangedType
    ''' <summary>
    ''' Values run 1 to 7 and then 9 to 23; 8, 15, 16, 18 and 21 are not used.
    ''' </summary>
    enuRTData_SeizeDPUsage = 1
    enuRTData_DPChanged = 2
    enuRTData_ReduceBarsPC = 3
    enuRTData_StatusChanged = 4
    enuRTData_StatusChangedPC = 5
    ' Further names that callers use (added for the callers; see albetix notes).
    DATACHANGED_DISPOSE = 6
    DATACHANGED_LOADED = 7
    DataLoadDone = DATACHANGED_LOADED
    EODReload = 9
    LoadFailed = 10
    Loading = 11
    NewDataArrived = 12
    NewSourceMode = 13
    eCompressionChange = 14
    ''' <summary>
    ''' eDPUnload and enuClear both equal DATACHANGED_DISPOSE (6), and DataLoadDone equals
    ''' DATACHANGED_LOADED (7), so a handler receives the same number for each pair.
    ''' </summary>
    eDPUnload = DATACHANGED_DISPOSE
    ''' <summary>
    ''' eDataAdded, enuDataUpdated and enuDataChangeOnHistory are all one value, 20.
    ''' </summary>
    eDataAdded = enuDataChangeOnHistory
    ePeriodicityChange = 17
    enuClear = DATACHANGED_DISPOSE
    enuDataAllDataLoaded = 19
    enuDataChangeOnHistory = 20
    enuDataUpdated = enuDataChangeOnHistory
    enuPartialData = 22
    enuRealtimeUpdated = 23
End Enum

<Guid("79284452-9C48-4DE4-A8B2-C787B0508964")>
Public Enum enuDPCalculationType
    enuDPCalculationTypeVolatility = 1
    enuDPCalculationTypeTrendLines = 2
    enuDPCalculationTypePivotPoints = 3
    enuDPCalculationTypeMedian = 4
    enuDPCalculationTypeSimpleMovAvg = 5
    enuDPCalculationTypeCOTNetLongData = 6
    enuDPCalculationTypePointAndFigure = 7
    enuDPCalculationSWLevels = 8
    enuDPCalculationEquityCurve = 9
    enuDPCalculationTypeSeasonalityModule = 10
    ' Further names that callers use (added for the callers; see albetix notes).
    CalcObjectCOTData = enuDPCalculationTypeCOTNetLongData
    CalcObjectMedian = enuDPCalculationTypeMedian
    CalcObjectPointAndFigure = enuDPCalculationTypePointAndFigure
    CalcObjectSimpleMovingAverage = enuDPCalculationTypeSimpleMovAvg
    CalcObjectTrendLines = enuDPCalculationTypeTrendLines
    CalcObjectVolatility = enuDPCalculationTypeVolatility
    ''' <summary>
    ''' CalcObjectZigZags takes DPCALC_ZIGZAGS's 27. Together with dpADV at 29, these are the only
    ''' values outside the 1 to 10 range of the base names.
    ''' </summary>
    CalcObjectZigZags = DPCALC_ZIGZAGS
    DPCALC_COTDATA = enuDPCalculationTypeCOTNetLongData
    DPCALC_EQUITY_CURVE = enuDPCalculationEquityCurve
    DPCALC_MEDIAN = enuDPCalculationTypeMedian
    DPCALC_POINTANDFIGURE = enuDPCalculationTypePointAndFigure
    DPCALC_SEASONALITY = enuDPCalculationTypeSeasonalityModule
    DPCALC_SIMPLEMOVAVG = enuDPCalculationTypeSimpleMovAvg
    DPCALC_SWING_LEVELS = enuDPCalculationSWLevels
    DPCALC_TRENDLINES = enuDPCalculationTypeTrendLines
    DPCALC_VOLATILITY = enuDPCalculationTypeVolatility
    DPCALC_ZIGZAGS = 27
    cltEquitySimulation = enuDPCalculationEquityCurve
    dpADV = 29
    eCalcEquityVS = enuDPCalculationEquityCurve
End Enum

<Guid("D3E92CD8-E5E6-43FF-96DD-EAD88A71C6AA")>
Public Enum enuDPConfirmation
    enuDPConfirmationTimeFrame = 0
    enuDPConfirmationIndex = 1
    enuDPConfirmationSector = 2
    enuDPConfirmationGroup = 3
    enuDPConfirmationSubGroup = 4
    ' Further names that callers use (added for the callers; see albetix notes).
    CONFIRM_GROUP = enuDPConfirmationGroup
    CONFIRM_INDEX = enuDPConfirmationIndex
    CONFIRM_INDUSTRY = enuDPConfirmationSubGroup
    ''' <summary>
    ''' CONFIRM_NONE, enuConfirmReadOnly, enuDPRealTime and enuFinal all equal 0, the time-frame
    ''' value, so none of them can be told apart from enuDPConfirmationTimeFrame.
    ''' </summary>
    CONFIRM_NONE = enuDPConfirmationTimeFrame
    CONFIRM_SECTOR = enuDPConfirmationSector
    enuConfirmReadOnly = enuDPConfirmationTimeFrame
    enuDPRealTime = enuDPConfirmationTimeFrame
    enuFinal = enuDPConfirmationTimeFrame
End Enum

<Guid("D1CC7FA7-A7C1-4BAA-8478-FE2B40C504DF")>
Public Enum enuErrorCode

    ''' <summary>
    ''' Success is 0, and every enuError code is negative, from -1 down to -41.
    ''' </summary>
    enuSuccess = 0
    enuErrorServerBusy = -1
    enuErrorTooManyConnections = -2
    enuErrorAlreadyConnected = -3
    enuErrorWrongUserName = -4
    enuErrorWrongPassword = -5
    enuErrorWrongUserNamePassword = -6
    enuErrorClosedByAdmin = -7
    enuErrorServerNotAvailable = -8
    enuErrorNotEntitled = -9
    enuErrorAddressChange = -10
    enuErrorNotEndOfDay = -11
    enuErrorNotConnected = -12
    enuErrorMemoryAlloc = -13
    enuErrorNotSupported = -14
    enuErrorNotInitialized = -15
    enuErrorInvalidParam = -16
    enuErrorInvalidHostAddress = -17
    enuErrorConnRefused = -18
    enuErrorWinsock = -19
    enuErrorProxy = -20
    enuErrorServerClosed = -21
    enuErrorTooManySymbols = -22
    enuErrorInvalidSymbol = -23
    enuErrorConnectTimeout = -24
    enuErrorLoginCancelledByUser = -25
    enuErrorInvalidProgID = -26
    enuErrorUnknown = -27
    enuErrorAccountViolation = -28
    enuErrorBadResponse = -29
    enuErrorBadData = -30
    enuErrorFatal = -31
    enuErrorComponentNotRegistered = -32
    enuErrorPasswordLockedTooManyLoginFailures = -33
    enuErrorPasswordExpired = -34
    enuErrorAccessDenied = -35
    enuErrorAPINotInstalled = -36
    enuErrorAPIInstallationCorrupted = -37
    enuErrorAPIIncorrectVersion = -38
    enuErrorUserWorkOffline = -39
    enuErrorAPIInstallationEnforced = -40
    enuErrorProgramaticDisconnect = -41              ' this error code is internal usage only
    ' Further names that callers use (added for the callers; see albetix notes).
    RTS_ACCESS_DENIED = enuErrorAccessDenied
    RTS_ADDRESS_CHANGE_DISCONNECT = enuErrorAddressChange
    RTS_ALREADY_CONNECTED = enuErrorAlreadyConnected
    ''' <summary>
    ''' This and the other RTS_ names with literals (7, 9, 11, 23, 26, 35) are positive. They share
    ''' no value with the negative codes, and a below-zero test does not catch them. The remaining
    ''' RTS_ names reuse an enu code.
    ''' </summary>
    RTS_ANOTHER_USER_LOGIN = 4
    RTS_BAD_DATA_FROM_SERVER = enuErrorBadData
    RTS_BAD_RESPONSE_FROM_SERVER = enuErrorBadResponse
    RTS_CONNECTION_FAILED = 7
    RTS_CONNECTION_REFUSED = enuErrorConnRefused
    RTS_DLL_NOT_FOUND = 9
    RTS_DLL_SERVER_CLOSED = enuErrorServerClosed
    RTS_DLL_SERVER_SHUTDOWN = 11
    RTS_FAILED_ACCOUNT_CONNECTION_LIMIT = enuErrorTooManyConnections
    RTS_FAILED_OUT_OF_MEMORY = enuErrorMemoryAlloc
    RTS_FAILED_SERVER_OVERLOADED = enuErrorServerBusy
    RTS_FAILED_SYMBOL_LIMIT_FOR_SERVICE = enuErrorTooManySymbols
    RTS_FUNCTION_NOT_SUPPORTED = enuErrorNotSupported
    RTS_INVALID_HOSTNAME_OR_IP_ADDRESS = enuErrorInvalidHostAddress
    RTS_INVALID_PARAMETER = enuErrorInvalidParam
    RTS_INVALID_PASSWORD = enuErrorWrongPassword
    RTS_INVALID_SYMBOL = enuErrorInvalidSymbol
    RTS_INVALID_USERNAME = enuErrorWrongUserName
    RTS_INVALID_USERNAME_AND_PASSWORD = enuErrorWrongUserNamePassword
    RTS_LOAD_PROVIDER_FAILED = 23
    RTS_LOGIN_CANCELLED = enuErrorLoginCancelledByUser
    RTS_NOERROR = enuSuccess
    RTS_NOT_AUTHORIZED_OUTSIDE_RTH = 26
    RTS_NOT_CONNECTED = enuErrorNotConnected
    RTS_NOT_ENTITLED = enuErrorNotEntitled
    RTS_NOT_INITIALIZED = enuErrorNotInitialized
    RTS_PASSWORD_EXPIRED = enuErrorPasswordExpired
    RTS_PASSWORD_LOCKED = enuErrorPasswordLockedTooManyLoginFailures
    RTS_PROGRAM_CLOSED_BY_ADMIN = enuErrorClosedByAdmin
    RTS_PROVIDER_INCORRECT_VERSION = enuErrorAPIIncorrectVersion
    RTS_PROVIDER_INSTALL_CORRUPT = enuErrorAPIInstallationCorrupted
    RTS_PROVIDER_INSTALL_FAILED = 35
    RTS_PROVIDER_NOT_INSTALLED = enuErrorAPINotInstalled
    RTS_PROXY_SERVER_ERROR = enuErrorProxy
    RTS_SERVER_UNAVAILABLE = enuErrorServerNotAvailable
    RTS_UNKNOWN_ERROR = enuErrorUnknown
    RTS_UNKNOWN_ERROR_FATAL = enuErrorFatal
    RTS_WINSOCK_ERROR = enuErrorWinsock
    SymbolError = enuErrorInvalidSymbol
End Enum

' ATTN: If you change this enumeration, you must also change the corresponding enumeration 
' in the ZipActivateAPI! or things won't work properly!
<Guid("2561AE90-42C2-4230-8B4C-E23C877DE470")>
Public Enum enuField
    ''' <summary>
    ''' Each base field is a distinct power of two, from 1 up to 1048576 (&amp;H100000), so fields
    ''' combine into one mask with Or and are tested with And. For example, enuFieldBid Or
    ''' enuFieldAsk is 96, and (mask And enuFieldAsk) &lt;&gt; 0 checks for the ask.
    ''' </summary>
    enuFieldOpen = 1
    enuFieldHigh = 2
    enuFieldLow = 4
    enuFieldLast = 8
    enuFieldPrevClose = 16
    enuFieldBid = 32
    enuFieldAsk = 64
    enuFieldVolume = 128
    enuFieldOpenInt = 256
    enuFieldTradeSize = 512
    enuFieldBidSize = 1024
    enuFieldAskSize = 2048
    enuFieldBidExchange = 4096
    enuFieldAskExchange = 8192
    enuFieldTradeTime = 16384
    enuField52WeekHigh = 32768
    enuField52WeekLow = 65536
    enuFieldNet = 131072
    enuFieldNetPct = 262144
    enuFieldBidIndicator = 524288
    enuFieldSymbolType = 1048576
    ''' <summary>
    ''' &amp;H7FFFFFFF sets all 31 low bits, so this mask includes every flag in the enum, including
    ''' the later ones up to &amp;H8000000.
    ''' </summary>
    enuFieldAll = &H7FFFFFFF
    ' Further names that callers use (added for the callers; see albetix notes).
    Ask = enuFieldAsk
    AskExchange = enuFieldAskExchange
    AskSize = enuFieldAskSize
    Bid = enuFieldBid
    BidExchange = enuFieldBidExchange
    BidIndicator = enuFieldBidIndicator
    BidSize = enuFieldBidSize
    ''' <summary>
    ''' DayNet and DayNetPct continue the power-of-two sequence at &amp;H200000 and &amp;H400000.
    ''' F_REQUESTFIELDS (&amp;H800000), Trades, VolumeDn, VolumeUp and enuFieldAskIndicator follow,
    ''' so no new flag overlaps another.
    ''' </summary>
    DayNet = 2097152
    DayNetPct = 4194304
    F_52WEEKHIGH = enuField52WeekHigh
    F_52WEEKLOW = enuField52WeekLow
    F_ASK = enuFieldAsk
    F_ASKEX = enuFieldAskExchange
    F_ASKSIZE = enuFieldAskSize
    F_BID = enuFieldBid
    F_BIDEX = enuFieldBidExchange
    F_BIDINDICATOR = enuFieldBidIndicator
    F_BIDSIZE = enuFieldBidSize
    F_HIGH = enuFieldHigh
    F_LAST = enuFieldLast
    F_LOW = enuFieldLow
    F_NET = enuFieldNet
    F_NETPCT = enuFieldNetPct
    F_OPEN = enuFieldOpen
    F_OPENINT = enuFieldOpenInt
    F_PREVCLOSE = enuFieldPrevClose
    F_REQUESTFIELDS = &H800000
    F_TRADESIZE = enuFieldTradeSize
    F_TRADETIME = enuFieldTradeTime
    F_VOLUME = enuFieldVolume
    High = enuFieldHigh
    High52Week = enuField52WeekHigh
    Last = enuFieldLast
    Low = enuFieldLow
    Low52Week = enuField52WeekLow
    Net = enuFieldNet
    NetPct = enuFieldNetPct
    ''' <summary>
    ''' None is 0, the empty mask; And-ing any mask with it gives 0, so it cannot be tested for like
    ''' the other flags.
    ''' </summary>
    None = 0
    OI = enuFieldOpenInt
    Open = enuFieldOpen
    PrevClose = enuFieldPrevClose
    TradeSize = enuFieldTradeSize
    TradeTime = enuFieldTradeTime
    Trades = &H1000000
    Volume = enuFieldVolume
    VolumeDn = &H2000000
    VolumeUp = &H4000000
    enuFieldAskIndicator = &H8000000
End Enum

<Guid("8407FF40-6EA7-47BF-8F00-61F67E9BE8E5")>
Public Enum enuFieldType
    ''' <summary>
    ''' The base types run 0 to 6. The extra names either reuse one of them or add 7, 13, 15 or 17.
    ''' </summary>
    enuFieldTypeString = 0
    enuFieldTypeDate = 1
    enuFieldTypeBoolean = 2
    enuFieldTypeLong = 3
    enuFieldTypeSingle = 4
    enuFieldTypeDouble = 5
    enuFieldTypeBinary = 6
    ' Further names that callers use (added for the callers; see albetix notes).
    [Boolean] = enuFieldTypeBoolean
    CONFIG_FIELD_COMBO = 7
    [Integer] = enuFieldTypeLong
    ''' <summary>
    ''' Numeric, NumericField, enuDouble and enuNumeric all equal enuFieldTypeDouble (5), and
    ''' [Integer] and enuLong equal the Long type (3).
    ''' </summary>
    Numeric = enuFieldTypeDouble
    NumericField = enuFieldTypeDouble
    ShortDateType = enuFieldTypeDate
    StringType = enuFieldTypeString
    TradePlan = 13
    TrueFalseField = enuFieldTypeBoolean
    enuCurrency = 15
    enuDouble = enuFieldTypeDouble
    enuLong = enuFieldTypeLong
    enuNumeric = enuFieldTypeDouble
    enuPercentage = 17
    otBoolean = enuFieldTypeBoolean
End Enum

<Guid("DB34AACB-0EA1-43B7-BA67-FB76B67D0C22")>
Public Enum enuBarPos
    enuBarPosLeft = 0
    enuBarPosMiddle = 1
    enuBarPosRight = 2
End Enum

<Guid("700D7A7E-6B46-4E51-864A-6A88A1E173CF")>
Public Enum enuDrawCommand
    ''' <summary>
    ''' The base commands run 0 to 18. The extra shapes start at 21, leaving 19 and 20 unused.
    ''' Reused names keep the base values; for example, enuLine is 3.
    ''' </summary>
    enuDrawPointer = 0
    enuDrawSupport = 1
    enuDrawRay = 2
    enuDrawLine = 3
    enuDrawSegment = 4
    enuDrawAlert = 5
    enuDrawEights = 6
    enuDrawFibonacciRetracement = 7
    enuDrawRewardRisk = 8
    enuDrawText = 9
    enuDrawLongSignal = 10
    enuDrawShortSignal = 11
    enuDrawReinforcingLongSignal = 12
    enuDrawReinforcingShortSignal = 13
    enuDrawDelete = 14
    enuDrawPriceMagnet = 15
    enuDrawProp = 16
    enuDrawPublish = 17
    enuDrawFulcrum = 18
    ' Further names that callers use (added for the callers; see albetix notes).
    INS_FULCRUM = enuDrawFulcrum
    ' Names OTCore2008 uses.
    enuLine = enuDrawLine
    enuRay = enuDrawRay
    enuSegment = enuDrawSegment
    enuLabel = enuDrawText
    enuFibonacciRetracement = enuDrawFibonacciRetracement
    enuRectangleGraph = 21
    enuPolygon = 22
    enuTrendChannel = 23
    enuEllipse = 24
    enuFibonacciProjection = 25
    enuFibonacciExtension = 26
    enuFibonacciFan = 27
    enuGannAngle = 28
    enuAndrewsPitchfork = 29
End Enum

<Guid("1E942E03-9A30-46A2-BFCE-A7FF9ABE845A")>
Public Enum enuFillStyle
    enuFillStyleTransparent = 1
    enuFillStyleOpaque = 2
End Enum

<Guid("2B1B2CF5-2364-4BED-9956-51DBB9A61ABC")>
Public Enum enuChartType
    ''' <summary>
    ''' The base names give 0 to 3, and the extra names add 6 and 11 to 13. enuChartTypeCandleStick
    ''' is another name for candle (1).
    ''' </summary>
    enuChartTypeBar = 0
    enuChartTypeCandle = 1
    enuChartTypeLine = 2
    enuChartTypeAuto = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    AutoDetect = enuChartTypeAuto
    Bar = enuChartTypeBar
    Candle = enuChartTypeCandle
    Line = enuChartTypeLine
    enuChartTypeCandleStick = enuChartTypeCandle
    enuChartTypeWeb = 6
    ' Names OTCore2008 uses.
    enuChartTypeLineCandle = 11
    enuChartTypePrices = 12
    enuChartTypeTics = 13
End Enum

''' <summary>
''' Defines all the possible commands this program can execute.
''' </summary>
''' <remarks></remarks>
<Guid("77C2E32D-D7B3-4329-B14F-19F0F81EC0EE")>
Public Enum enuCommandId
    ''' <summary>
    ''' Members have no explicit values, so they are numbered from 0 in declaration order, from
    ''' enuNone = 0 and enuExit = 1 up to enuCloseProfile = 41. Inserting a member shifts the value
    ''' of every member after it.
    ''' </summary>
    enuNone
    enuExit
    enuModeChange
    enuModeChangeProgramatically
    enuOpenProfile
    enuSelectProfile
    enuCopyProfile
    enuNewProfile
    enuImportProfile
    enuDataPeriods_Update
    enuProfile_EditStrategy
    enuViewTODOList
    enuViewPatternSettings
    enuContinueTODOList
    enuFL_EditSymbols
    enuFL_RemoveSymbols
    enuFL_DeleteData
    enuMDI_ViewDataSettings
    enuMDI_ViewBrokerageSettings
    enuMenuReloadData
    enuReloadAllData
    enuSymbolReloadData
    enuFL_ConfigureFL
    enuUpdatePortfolio
    enuTrainNeuralNetwork
    enuFLResort
    enuRunPortfolioSimulation
    enuCallFreeKeepGetReferences
    enuFL_SetQuickChart
    enuMDI_PrintReports
    enuCalculateGroupStatistics
    'Map Options--Used in Group Trader Map Module in OTBase.
    enuSaveMapAs
    enuTimeframesToVote
    enuOpenMap
    enuNewMap
    enuImportSymbols
    enuConnectToDatafeed
    enuDisconnectFromDatafeed
    enuOpenHandle
    enuCloseHandle
    enuRequestData
    enuCloseProfile
    ' Further names that callers use (added for the callers; see albetix notes).
    PROC_SHUTDOWN = enuExit
    ''' <summary>
    ''' 42 is the number right after enuCloseProfile (41). A member added after enuCloseProfile
    ''' without a value would also get 42.
    ''' </summary>
    RTAddDataItem = 42
    SetModeCommandId = enuModeChange
    cidCopyStrategy = enuCopyProfile
    cidImportStrategy = enuImportProfile
    cidNewStrategy = enuNewProfile
    cidOpenStrategy = enuOpenProfile
    cmdEdBrokerage = enuMDI_ViewBrokerageSettings
    cmdEdDataSettings = enuMDI_ViewDataSettings
    ''' <summary>
    ''' cmdEditStrategy is 50, not enuProfile_EditStrategy's 10, so the two edit-strategy names are
    ''' different commands.
    ''' </summary>
    cmdEditStrategy = 50
    ''' <summary>
    ''' cmdMeasureMode and SetModeCommandId both equal enuModeChange (2), and cmdUpdateCurrentSetup
    ''' equals enuSelectProfile (5).
    ''' </summary>
    cmdMeasureMode = enuModeChange
    cmdReportPrint = enuMDI_PrintReports
    cmdUpdateCurrentSetup = enuSelectProfile
End Enum
