''' <summary>
''' Real-time quote fields numbered 1 to 20 in declaration order; no member is 0, so a zero value
''' names no field.
''' </summary>
<System.Runtime.InteropServices.Guid("A5F3C257-05A7-48E9-B864-AAA41595967D")>
Public Enum enuRTStatistic
    enuRTOpen = 1
    enuRTHigh
    enuRTLow
    enuRTLast
    enuRTPrevClose
    enuRTBid
    enuRTAsk
    enuRTVolume
    enuRTOpenInt
    enuRTTradeSize
    enuRTBidSize
    enuRTAskSize
    enuRTBidExchange
    enuRTAskExchange
    enuRTTradeTime
    enuRT52WeekHigh
    enuRT52WeekLow
    enuRTNet
    enuRTNetPct
    enuRTBidIndicator
End Enum
