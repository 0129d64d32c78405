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
End Enum
