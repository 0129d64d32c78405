<System.Runtime.InteropServices.Guid("D9769A2D-0A80-4186-B91E-B1EACC906C53")>
Public Enum enuPivotPointType
    ''' <summary>
    ''' enuPeak is 0, enuValley 1 and enuAny 2.
    ''' </summary>
    enuPeak = 0
    enuValley
    enuAny
    ' Further names that callers use (added for the callers; see albetix notes).
    R1 = enuPeak
    S1 = enuValley
    ePivotHigh = enuPeak
    ePivotLow = enuValley
End Enum
