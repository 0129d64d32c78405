'**********************************************************************
'   Symbol helpers for order sizing
'**********************************************************************

''' <summary>
''' Symbol-type rules that trade sizing (OTTradePlanEngine2008 CTradeSize, ctlAllocation) relies on.
''' </summary>
Public Class CSymbolUtils

   ''' <summary>
   ''' True for instruments traded on margin (futures, their spreads, commodities and forex), which
   ''' are sized by margin per contract rather than by price per share.
   ''' </summary>
   Public Shared Function LeveragedInstrument(ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean
      Select Case nSymbolType
         Case AlbeTix.enuSymbolType.enuSymbolTypeFuture, AlbeTix.enuSymbolType.enuSymbolTypeFutureSpread, _
              AlbeTix.enuSymbolType.enuSymbolTypeCommodity, AlbeTix.enuSymbolType.enuSymbolTypeForex, _
              AlbeTix.enuSymbolType.enuSymbolTypeForexBase
            Return True
         Case Else
            Return False
      End Select
   End Function

End Class
