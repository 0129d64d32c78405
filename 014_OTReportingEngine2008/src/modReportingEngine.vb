Option Strict Off
Option Explicit On

''' <summary>
''' Trade calculations shared by the reporting engine (COrders) and the voting engine
''' (CBlockTradePlans).
''' </summary>
Public Module modReportingEngine

    ''' <summary>
    ''' Round-trip cost of one unit traded at fEntryValue and closed at fExitValue: the entry and
    ''' exit commissions plus slippage on both fills. With enuCalculationMethodPercent the
    ''' commissions and slippage are percents of the fill values (times the price factor where it
    ''' is above 1); otherwise they are amounts per trade.
    ''' </summary>
    Public Function CalculateCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fEntryValue As Single, ByVal fExitValue As Single) As Double
        Dim dFactor As Double = 1

        If Not oProfitData Is Nothing AndAlso oProfitData.PriceFactor > 1 Then dFactor = oProfitData.PriceFactor

        With tCommissions
            If .nCalculationMethod = enuCalculationMethod.enuCalculationMethodPercent Then
                Return ((CDbl(fEntryValue) * (.fEntryCommission + .fSlippage)) + (CDbl(fExitValue) * (.fExitCommission + .fSlippage))) * dFactor / 100.0#
            Else
                Return CDbl(.fEntryCommission) + CDbl(.fExitCommission) + 2.0# * CDbl(.fSlippage)
            End If
        End With
    End Function

End Module
