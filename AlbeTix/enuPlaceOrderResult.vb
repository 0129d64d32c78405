''' <summary>
''' Outcomes of placing an order, numbered 0 to 10: 0 is success, 1 to 7 name failures, and 8 to 10
''' are pending or pre-submitted states.
''' </summary>
<System.Runtime.InteropServices.Guid("DC90631F-A188-4652-B673-28D0402D93C8")>
Public Enum enuPlaceOrderResult
    enuPlaceOrderResultSuccess = 0
    enuPlaceOrderResultUnknownError
    enuPlaceOrderResultUnknownSymbol
    enuPlaceOrderResultNotEnoughMoney
    enuPlaceOrderResultInvalidOrder
    enuPlaceOrderResultCantShort
    enuPlaceOrderResultNotUpTick
    enuPlaceOrderResultRejected
    enuPlaceOrderResultPendingSubmit
    enuPlaceOrderResultPendingCancel
    enuPlaceOrderResultPreSubmitted
End Enum
