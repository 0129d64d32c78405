<System.Runtime.InteropServices.Guid("DA696CE9-4C6D-40f2-B86F-0E0CE9B663A5")>
Public Enum enuPortSimCompareField
    enuNone = 0
    ''' <summary>
    ''' enuStart (0) and enuEnd (16) alias the first and last fields. A field added after
    ''' enuStrategy needs enuEnd moved.
    ''' </summary>
    enuStart = enuNone
    enuLongShort
    enuSymbol
    enuExchange
    enuAdvisor
    enuBTHR
    enuBTAPR
    enuBTNumLongs
    enuBTNumShorts
    enuBTNumTrades
    enuBTNumProfitableLongs
    enuBTNumProfitableShorts
    enuBTNumProfitableTrades
    enuBTNetProfit
    enuBTAvgProfitPerTrade
    enuBTNumDaysInTrade
    enuStrategy
    enuEnd = enuStrategy
    ' Further names that callers use (added for the callers; see albetix notes).
    eAlgoValue = 17
    eNone = enuNone
End Enum
