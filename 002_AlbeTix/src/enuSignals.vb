<System.Runtime.InteropServices.Guid("9A815D2B-F9BD-4F81-B709-7FD19D44F588")>
Public Enum enuSignals
    ''' <summary>
    ''' Each signal is its own bit, so signals combine with Or. Members are not listed in bit order.
    ''' </summary>
    enuSignalsNone = &H0
    enuSignalsLong = &H1
    enuSignalsShort = &H2
    enuSignalsExit = &H4
    enuSignalsReinforcingLong = &H200
    enuSignalsReinforcingShort = &H400
    enuSignalsTradingLong = &H4000
    enuSignalsTradingShort = &H8000
    enuSignalsPendingLong = &H1000
    enuSignalsPendingShort = &H2000
    enuSignalsPendingExit = &H800
    ' Further names that callers use (added for the callers; see albetix notes).
    Bearish = 65536
    Bullish = 131072
    EndOfChainID = 196608
    [Exit] = enuSignalsExit
    [Long] = enuSignalsLong
    LongChangeIn = 262144
    LongChangeOut = 327680
    NoneSignal = enuSignalsNone
    [Short] = enuSignalsShort
    ShortChangeIn = 393216
    ShortChangeOut = 458752
    eExit = enuSignalsExit
    eLong = enuSignalsLong
    eShort = enuSignalsShort
    enuAllowedPartialExitDown = 524288
    enuAllowedPartialExitUp = 589824
    enuEntry = 655360
    enuEntryDown = 720896
    enuEntryUp = 786432
    enuExit = enuSignalsExit
    enuExitDown = 851968
    enuExitUp = 917504
    enuNoSignal = enuSignalsNone
    enuOrderType = 983040
    enuPlannedEntryDown = 1048576
    enuPlannedEntryUp = 1114112
    enuPlannedExitDown = 1179648
    enuPlannedExitUp = 1245184
    enuReinforcedCounter_LongEntry = 1310720
    enuReinforcedCounter_ShortEntry = 1376256
    enuReinforcedEntry = 1441792
    enuReinforcedEntryDown = 1507328
    enuReinforcedEntryUp = 1572864
    enuReinforcedExitDown = 1638400
    enuReinforcedExitUp = 1703936
    enuReinforcedPartialExitDown = 1769472
    enuReinforcedReversal = 1835008
    enuReversalDown = 1900544
    enuReversalUp = 1966080
    enuStopOut = 2031616
    kuLong = 2097152
    kuShort = 2162688
End Enum
