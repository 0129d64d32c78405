<System.Runtime.InteropServices.Guid("542C828B-C860-473A-954B-5C93099002B7")>
Public Enum enuOrderTransactions
    ''' <summary>
    ''' Starts at 1, so None is 5 rather than 0, and InLong is 6.
    ''' </summary>
    enuOrderTransactionsBuy = 1
    enuOrderTransactionsSell
    enuOrderTransactionsSellShort
    enuOrderTransactionsCover
    enuOrderTransactionsNone
    enuOrderTransactionsInLong
    ' Further names that callers use (added for the callers; see albetix notes).
    NoPosition = enuOrderTransactionsNone
End Enum
