<System.Runtime.InteropServices.Guid("6A9856F4-9536-485E-89F0-45B54F0A07E1")>
Public Enum enuSymbolClass
    ''' <summary>
    ''' Zero is invalid and the rest are single bits, so a symbol can hold several. ETF plus
    ''' Optionable gives 12.
    ''' </summary>
    enuInvalid = 0
    enuDefault = &H1
    enuGroup = &H2
    enuETF = &H4
    enuOptionable = &H8
    ' Further names that callers use (added for the callers; see albetix notes).
    Normal = enuDefault
    enuStockEquity = enuDefault
    enuStockGroup = enuGroup
End Enum
