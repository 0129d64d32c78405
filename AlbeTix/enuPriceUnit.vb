<System.Runtime.InteropServices.Guid("D66AC2EE-DCD0-4105-99A1-F93601FFCC36")>
Public Enum enuPriceUnit
    ''' <summary>
    ''' Zero means no unit. The unit values are fixed explicitly at 1 to 3.
    ''' </summary>
    enuPriceUnitNone = 0
    enuPriceUnitATR = 1
    enuPriceUnitPercent = 2
    enuPriceUnitPoints = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    ATR = enuPriceUnitATR
    Points = enuPriceUnitPoints
    RO = 4
End Enum
