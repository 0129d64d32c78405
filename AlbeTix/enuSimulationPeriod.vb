<System.Runtime.InteropServices.Guid("4722555D-11D8-42A4-89E3-3FAACD6C6718")>
Public Enum enuSimulationPeriod
    ''' <summary>
    ''' enuBackTest is 0, the value an unset field holds. The others follow as 1 to 3.
    ''' </summary>
    enuBackTest = 0
    enuForwardTest
    enuBoth
    enuDateRange
    ' Further names that callers use (added for the callers; see albetix notes).
    BOTH = enuBoth
    BackTest = enuBackTest
    ForwardTest = enuForwardTest
    SPIBACKTEST = enuBackTest
    SPIFORWARDTEST = enuForwardTest
    ' Names OTCore2008 uses.
    eBTOnly = enuBackTest
    eFTOnly = enuForwardTest
    eBTandFT = enuBoth
    eDateRange = enuDateRange
End Enum
