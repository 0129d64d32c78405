''' <summary>
''' Signal codes built from bits. The low sixteen bits are single flags shared by the core members
''' and the caller aliases. Bits 16 to 19 hold a small numeric field, and the higher members are
''' single bits again.
''' </summary>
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
    Bearish = enuSignalsShort
    Bullish = enuSignalsLong
    ''' <summary>
    ''' These share the &amp;HF0000 field as numbers, not flags. Shifted right by 16, EndOfChainID
    ''' gives 3 and ShortChangeOut gives 7, so test them by masking with enuOrderType and then
    ''' comparing, not with And alone.
    ''' </summary>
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
    enuAllowedPartialExitDown = &H8
    enuAllowedPartialExitUp = &H10
    ''' <summary>
    ''' enuEntry is 3, meaning either entry direction, so And with it is nonzero for a long or a
    ''' short.
    ''' </summary>
    enuEntry = enuSignalsLong Or enuSignalsShort
    enuEntryDown = enuSignalsShort
    enuEntryUp = enuSignalsLong
    enuExit = enuSignalsExit
    ''' <summary>
    ''' Both directions equal the plain exit flag, so the direction cannot be read back from the
    ''' value.
    ''' </summary>
    enuExitDown = enuSignalsExit
    enuExitUp = enuSignalsExit
    enuNoSignal = enuSignalsNone
    enuOrderType = 983040
    enuPlannedEntryDown = enuSignalsPendingShort
    enuPlannedEntryUp = enuSignalsPendingLong
    enuPlannedExitDown = enuSignalsPendingExit
    enuPlannedExitUp = enuSignalsPendingExit
    enuReinforcedCounter_LongEntry = &H20
    enuReinforcedCounter_ShortEntry = &H40
    enuReinforcedEntry = enuSignalsReinforcingLong Or enuSignalsReinforcingShort
    enuReinforcedEntryDown = enuSignalsReinforcingShort
    enuReinforcedEntryUp = enuSignalsReinforcingLong
    enuReinforcedExitDown = &H80
    enuReinforcedExitUp = &H100
    enuReinforcedPartialExitDown = &H100000
    enuReinforcedReversal = &H200000
    enuReversalDown = &H400000
    enuReversalUp = &H800000
    enuStopOut = &H1000000
    kuLong = enuSignalsLong
    kuShort = enuSignalsShort
End Enum
