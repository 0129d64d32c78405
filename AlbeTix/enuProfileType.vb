<System.Runtime.InteropServices.Guid("42F07E06-8404-4C32-944B-7D07E9B630EA")>
Public Enum enuProfileType
    enuInvalid = -1
    ''' <summary>
    ''' Stocks is 0, so an unset type reads as Stocks, not as enuInvalid at -1.
    ''' </summary>
    enuStocks = 0
    enuFutures
    enuFunds
    ' Further names that callers use (added for the callers; see albetix notes).
    Futures = enuFutures
    PROFTYPE_FUND = enuFunds
    PROFTYPE_FUTURE = enuFutures
    PROFTYPE_STOCK = enuStocks
End Enum
