<System.Runtime.InteropServices.Guid("0C7D710F-7FA8-4781-9A82-0B4BFF453665")>
Public Enum enuPositionUnit
    ''' <summary>
    ''' enuDollars is 0, the value an unset field holds, and enuShares is 1.
    ''' </summary>
    enuDollars = 0
    enuShares
    ' Further names that callers use (added for the callers; see albetix notes).
    UNIT_CONTRACTS = enuShares
    UNIT_DOLLARS = enuDollars
End Enum
