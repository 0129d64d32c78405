<System.Runtime.InteropServices.Guid("870B1E9D-3F50-4509-A22F-9A8505C67363")>
Public Enum enuLockType
    ''' <summary>
    ''' enuLockSymbolCurrent is 0, and the rest follow in order up to enuLockSymbolSymbol at 5.
    ''' </summary>
    enuLockSymbolCurrent = 0
    enuLockSymbolSector
    enuLockSymbolGroup
    enuLockSymbolSubGroup
    enuLockSymbolIndex
    enuLockSymbolSymbol
    ' Further names that callers use (added for the callers; see albetix notes).
    eNone = 6
    enuLockSymbol = enuLockSymbolSymbol
    ' Names OTCore2008 uses.
    enuLockGroup = enuLockSymbolGroup
    enuLockSector = enuLockSymbolSector
    enuLockSubGroup = enuLockSymbolSubGroup
    enuLockSymbolEx = 9
End Enum
