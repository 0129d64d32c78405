Imports AlbeTix

Partial Public Class CBlockTradePlans

    Public Sub New()
        moVote = New CBlockVoting
        moTradePlanMgr = goTradePlanManager
    End Sub

    ''' <summary>
    ''' Commission and slippage of one fill (entry or exit side): a percentage of the fill's value,
    ''' or the fixed amount per fill, as OTReportingEngine2008.CalculateCommissions charges both sides.
    ''' </summary>
    Private Function CalcTradePlanCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fFillPrice As Single, ByVal fQuantity As Single, ByVal bEntry As Boolean) As Single
        Dim dFactor As Double = 1
        Dim fCommission As Single
        If oProfitData IsNot Nothing AndAlso oProfitData.PriceFactor > 1 Then dFactor = oProfitData.PriceFactor
        With tCommissions
            fCommission = If(bEntry, .fEntryCommission, .fExitCommission)
            If .nCalculationMethod = enuCalculationMethod.enuCalculationMethodPercent Then
                Return CSng(CDbl(fFillPrice) * Math.Abs(fQuantity) * (fCommission + .fSlippage) * dFactor / 100.0#)
            Else
                Return fCommission + .fSlippage
            End If
        End With
    End Function

End Class
