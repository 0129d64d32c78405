''' <summary>How an order's entry or exit is executed (the order-type bits of nEntryExecution / nExitExecution).</summary>
Public Module modTradeExecutionConstants

    Public Enum enuTradeExecutionType
        ''' <summary>Executed at the next bar's open (market on open, OTUtility2008.modSignals.SIG_ORDER_MARKETONOPEN).</summary>
        enuTEPCloseAtNextOpen = &H4000000
    End Enum

End Module
