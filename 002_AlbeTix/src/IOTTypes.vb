Imports System.Runtime.InteropServices

''' <summary>
''' Values start at 1, so a default 0 matches no change type.
''' </summary>
<Guid("CF091045-E0FE-4BE2-9DB3-335F3B175302")>
Public Enum enuDataChangedType
    enuRTData_SeizeDPUsage = 1
    enuRTData_DPChanged = 2
    enuRTData_ReduceBarsPC = 3
    enuRTData_StatusChanged = 4
    enuRTData_StatusChangedPC = 5
End Enum

''' <summary>
''' Values run from 1 to 10, so a default 0 matches no calculation type.
''' </summary>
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
End Enum

<Guid("D3E92CD8-E5E6-43FF-96DD-EAD88A71C6AA")>
Public Enum enuDPConfirmation
    enuDPConfirmationTimeFrame = 0
    enuDPConfirmationIndex = 1
    enuDPConfirmationSector = 2
    enuDPConfirmationGroup = 3
    enuDPConfirmationSubGroup = 4
End Enum

''' <summary>
''' Success is 0 and every failure is negative, so a result below 0 means an error of some kind.
''' </summary>
<Guid("D1CC7FA7-A7C1-4BAA-8478-FE2B40C504DF")>
Public Enum enuErrorCode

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
End Enum

' ATTN: If you change this enumeration, you must also change the corresponding enumeration 
' in the ZipActivateAPI! or things won't work properly!
<Guid("2561AE90-42C2-4230-8B4C-E23C877DE470")>
Public Enum enuField
    ''' <summary>
    ''' Each member is a distinct power of two, so fields combine with Or into one mask. For
    ''' example, Open Or Last is 1 + 8 = 9. Test a field with (mask And enuFieldBid) &lt;&gt; 0.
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
    ''' <summary>
    ''' This is 2^20. A new field must take the next free bit, 2097152 (2^21), so that the bits stay
    ''' distinct.
    ''' </summary>
    enuFieldSymbolType = 1048576
    ''' <summary>
    ''' &amp;H7FFFFFFF sets all 31 low bits, so it covers every field above and any later one up to
    ''' 2^30. It leaves the sign bit clear, so the value stays positive in an Integer.
    ''' </summary>
    enuFieldAll = &H7FFFFFFF
End Enum

''' <summary>
''' String is 0, so an unset field type reads as String.
''' </summary>
<Guid("8407FF40-6EA7-47BF-8F00-61F67E9BE8E5")>
Public Enum enuFieldType
    enuFieldTypeString = 0
    enuFieldTypeDate = 1
    enuFieldTypeBoolean = 2
    enuFieldTypeLong = 3
    enuFieldTypeSingle = 4
    enuFieldTypeDouble = 5
    enuFieldTypeBinary = 6
End Enum

<Guid("DB34AACB-0EA1-43B7-BA67-FB76B67D0C22")>
Public Enum enuBarPos
    enuBarPosLeft = 0
    enuBarPosMiddle = 1
    enuBarPosRight = 2
End Enum

<Guid("700D7A7E-6B46-4E51-864A-6A88A1E173CF")>
Public Enum enuDrawCommand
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
End Enum

''' <summary>
''' Values start at 1, so a default 0 matches no fill style.
''' </summary>
<Guid("1E942E03-9A30-46A2-BFCE-A7FF9ABE845A")>
Public Enum enuFillStyle
    enuFillStyleTransparent = 1
    enuFillStyleOpaque = 2
End Enum

<Guid("2B1B2CF5-2364-4BED-9956-51DBB9A61ABC")>
Public Enum enuChartType
    enuChartTypeBar = 0
    enuChartTypeCandle = 1
    enuChartTypeLine = 2
    enuChartTypeAuto = 3
End Enum

''' <summary>
''' Defines all the possible commands this program can execute.
''' </summary>
''' <remarks></remarks>
<Guid("77C2E32D-D7B3-4329-B14F-19F0F81EC0EE")>
Public Enum enuCommandId
    ''' <summary>
    ''' Members have no explicit values: enuNone is 0 and each later command is one higher.
    ''' Inserting a member shifts the number of every command after it.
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
End Enum
