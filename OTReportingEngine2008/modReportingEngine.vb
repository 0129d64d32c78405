Option Strict Off
Option Explicit On

''' <summary>
''' Trade calculations shared by the reporting engine (COrders) and the voting engine
''' (CBlockTradePlans).
''' </summary>
Public Module modReportingEngine

    ''' <summary>Round-trip cost of one unit traded at fEntryValue and closed at fExitValue (OTUtility2008.modProfit.TradeCommissions).</summary>
    Public Function CalculateCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fEntryValue As Single, ByVal fExitValue As Single) As Double
        Return OTUtility2008.modProfit.TradeCommissions(tCommissions, oProfitData, fEntryValue, fExitValue)
    End Function

End Module
