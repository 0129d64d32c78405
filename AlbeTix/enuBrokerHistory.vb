' Numbers broker history entries from 1 to 7, so a default-initialised variable holds 0, which
' matches no name.
Imports System.Runtime.InteropServices

<Guid("4BBAB212-E232-451E-BEC1-C2BD7EBBDFD7")>
Public Enum enuBrokerHistory
    enuBrokerHistoryBought = 1
    enuBrokerHistorySold = 2
    enuBrokerHistoryCashDividend = 3
    enuBrokerHistoryCredit = 4
    enuBrokerHistoryMargin = 5
    enuBrokerHistoryOrderFlowRebate = 6
    enuBrokerHistoryOther = 7
End Enum
