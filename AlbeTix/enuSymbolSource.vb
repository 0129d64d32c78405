''' <summary>
''' Symbol sources 0 to 2; the later names alias these three one for one.
''' </summary>
<System.Runtime.InteropServices.Guid("B2A10E7C-2F12-44B1-8C6D-9D7CD95BAB97")>
Public Enum enuSymbolSource
    enuPortfolio = 0
    enuSymbolList
    enuSymbol
    ' Names OTCore2008 uses.
    eAccount = enuPortfolio
    eList = enuSymbolList
    eSingleStock = enuSymbol
End Enum
