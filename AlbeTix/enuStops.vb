''' <summary>
''' Stop kinds coded as multiples of 16, each built by adding base values 16, 32, 64, 128 and 256,
''' so every member's low four bits are zero and None is 0. The sums are whole codes, not flag sets:
''' enuStopFixedLoss is 16 + 32 = 48, yet And-testing 48 against enuStopReversing still gives a
''' nonzero result.
''' </summary>
<System.Runtime.InteropServices.Guid("79719290-2528-408F-B2D4-CFFAFE4D42EE")>
Public Enum enuStops
    enuStopReversing = &H10
    enuStopSystemDefined = &H20
    enuStopFixedLoss = enuStops.enuStopReversing + enuStops.enuStopSystemDefined
    enuStopLossPivot = &H40
    enuStopInactivity = enuStops.enuStopReversing + enuStops.enuStopLossPivot
    enuStopFixedProfit = enuStops.enuStopSystemDefined + enuStops.enuStopLossPivot
    enuStopProfitPivot = enuStops.enuStopReversing + enuStops.enuStopSystemDefined + enuStops.enuStopLossPivot
    enuStopProfitTrail = &H80
    enuStopBreakEven = enuStops.enuStopReversing + enuStops.enuStopProfitTrail
    enuStopTrailPivot = enuStops.enuStopReversing + enuStops.enuStopLossPivot + enuStops.enuStopProfitTrail
    ''' <summary>
    ''' 32 + 208 = 240.
    ''' </summary>
    enuStopNextPivot = enuStops.enuStopSystemDefined + enuStops.enuStopTrailPivot
    enuStopMovAvgXOver = &H100
    enuStop2MovAvgXOver = enuStops.enuStopMovAvgXOver + enuStops.enuStopReversing
    enuStopEights = enuStops.enuStopMovAvgXOver + enuStops.enuStopFixedLoss
    ''' <summary>
    ''' &amp;H140 is 320, that is 256 + 64; NBar and TimeBoundary add 16 and 32 to it, giving 336
    ''' and 352.
    ''' </summary>
    enuStopUserDefined = &H140
    enuStopNBar = enuStops.enuStopUserDefined + enuStops.enuStopReversing
    enuStopTimeBoundary = enuStops.enuStopUserDefined + enuStops.enuStopSystemDefined
    ''' <summary>
    ''' &amp;H1F0 is 496, above every other member.
    ''' </summary>
    enuStopEndOfData = &H1F0

    ' Further names that callers use (added for the callers; see albetix notes).
    None = 0
End Enum
