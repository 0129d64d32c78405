<System.Runtime.InteropServices.Guid("457D2F5B-6085-4B7D-BAE9-91E7AE5489D8")>
Public Enum enuProfileMode
    enuInvalid = -1
    ''' <summary>
    ''' EOD is 0, so an unset mode reads as EOD, not as enuInvalid at -1.
    ''' </summary>
    enuEOD = 0
    enuRT
    enuTest
    ' Further names that callers use (added for the callers; see albetix notes).
    Backtesting = enuTest
    Client = 4
    EndOfDay = enuEOD
    Optimization = 6
    PROFMODE_EOD = enuEOD
    PROFMODE_RT = enuRT
    PROFMODE_TEST = enuTest
    PaperTrading = 10
    RELEASE = 11
    RealTime = enuRT
    RealtimeMode = enuRT
    Simulation = 14
    Trading = 15
    enuRealTime = enuRT
    otBack100Days = 17
    enuProfileModeWork = 18
End Enum
