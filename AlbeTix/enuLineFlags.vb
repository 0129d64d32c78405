<System.Runtime.InteropServices.Guid("22257040-71B6-4403-9CAA-69691300070E")>
Public Enum enuLineFlags As Int16
    ''' <summary>
    ''' Stored as Int16. B evaluates to 22 and BF to 38, differing only in bit 16 versus bit 32.
    ''' </summary>
    B = 2 Or 16 Or 4
    BF = 2 Or 32 Or 4
    ' Further names that callers use (added for the callers; see albetix notes).
    enuLineData = &H40
    enuLineInvisible = &H80
    enuLinePriceScale = &H100
    enuLineUnScaled = &H200
End Enum
