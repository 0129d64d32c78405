Imports System.IO
Imports AlbeTix

''' <summary>
''' The writers of the order, position and account records. Each writes exactly the fields, in the
''' order and widths, that the matching reader in CBinaryUtils.vb reads back.
''' </summary>
Partial Public Class CBinaryUtils

    Public Shared Sub OrderToBinary(ByVal oOrder As IOrder, ByVal oWriter As BinaryWriter)
        StringToBinary(oOrder.AccountName, oWriter)
        StringToBinary(oOrder.Symbol, oWriter)
        StringToBinary(oOrder.Country, oWriter)
        StringToBinary(oOrder.Exchange, oWriter)
        oWriter.Write(CShort(oOrder.SymbolType))
        oWriter.Write(CShort(oOrder.Periodicity))
        oWriter.Write(CShort(oOrder.Compression))
        StringToBinary(oOrder.OrderNumber, oWriter)
        StringToBinary(oOrder.Token, oWriter)
        StringToBinary(oOrder.Message, oWriter)
        StringToBinary(oOrder.RemoteID, oWriter)
        StringToBinary(oOrder.TraderID, oWriter)
        StringToBinary(oOrder.OrigTraderID, oWriter)
        StringToBinary(oOrder.Route, oWriter)
        oWriter.Write(CShort(oOrder.OrderAction))
        oWriter.Write(CShort(oOrder.OrderType))
        oWriter.Write(CShort(oOrder.OrderEvent))
        oWriter.Write(CShort(oOrder.TimeInForce))
        oWriter.Write(CShort(oOrder.VolumeType))
        oWriter.Write(CInt(oOrder.TimeLimit))
        oWriter.Write(CBool(oOrder.Acknowledged))
        oWriter.Write(CDate(oOrder.BarExecutedDate).ToOADate)
        oWriter.Write(CDate(oOrder.BarSubmittedDate).ToOADate)
        oWriter.Write(CDate(oOrder.OrderDate).ToOADate)
        oWriter.Write(CDate(oOrder.ExecutionDate).ToOADate)
        oWriter.Write(CDate(oOrder.OrderAtTime).ToOADate)
        oWriter.Write(CDbl(oOrder.ExecutionPrice))
        oWriter.Write(CDbl(oOrder.PriceFactor))
        oWriter.Write(CDbl(oOrder.Margin))
        oWriter.Write(CDbl(oOrder.LastPrice))
        oWriter.Write(CDbl(oOrder.LimitPrice))
        oWriter.Write(CDbl(oOrder.StopPrice))
        oWriter.Write(CSng(oOrder.Quantity))
        oWriter.Write(CSng(oOrder.QuantityFilled))
        oWriter.Write(CDbl(oOrder.Commission))
        oWriter.Write(CBool(oOrder.Submitted))
    End Sub

    Public Shared Sub PositionToBinary(ByVal oPosition As IPosition, ByVal oWriter As BinaryWriter)
        Dim lCnt As Integer
        Dim tTransRec As IPosition.TypePositionTransaction

        StringToBinary(oPosition.AccountName, oWriter)
        StringToBinary(oPosition.Symbol, oWriter)
        StringToBinary(oPosition.Country, oWriter)
        StringToBinary(oPosition.Exchange, oWriter)
        oWriter.Write(CShort(oPosition.SymbolType))
        oWriter.Write(CShort(oPosition.Periodicity))
        oWriter.Write(CShort(oPosition.Compression))
        oWriter.Write(CDate(oPosition.BarEntryDate).ToOADate)
        oWriter.Write(CDate(oPosition.BarExitDate).ToOADate)
        oWriter.Write(CDate(oPosition.EntryDate).ToOADate)
        oWriter.Write(CDate(oPosition.ExitDate).ToOADate)
        oWriter.Write(CSng(oPosition.CloseableQuantity))
        oWriter.Write(CSng(oPosition.PendingBuyQuantity))
        oWriter.Write(CSng(oPosition.PendingSellQuantity))
        oWriter.Write(CDbl(oPosition.PriceFactor))
        oWriter.Write(CDbl(oPosition.Margin))
        oWriter.Write(CDbl(oPosition.EntryPrice))
        oWriter.Write(CDbl(oPosition.ExitPrice))
        oWriter.Write(CDbl(oPosition.OrderPrice))
        oWriter.Write(CDbl(oPosition.CurrentPL))
        oWriter.Write(CDbl(oPosition.RealizedPL))
        oWriter.Write(CDbl(oPosition.CurrentCommission))
        oWriter.Write(CDbl(oPosition.LastPrice))
        oWriter.Write(CInt(oPosition.Advisor))
        StringToBinary(oPosition.Memo, oWriter)

        oWriter.Write(CInt(oPosition.NumTransactions))
        For lCnt = 0 To oPosition.NumTransactions - 1
            tTransRec = oPosition.Transaction(lCnt)
            oWriter.Write(tTransRec.dTransDate.ToOADate)
            oWriter.Write(CShort(tTransRec.nOrderAction))
            oWriter.Write(CShort(tTransRec.nOrderType))
            oWriter.Write(tTransRec.fQuantity)
            oWriter.Write(tTransRec.dPrice)
            oWriter.Write(tTransRec.dCommission)
            oWriter.Write(tTransRec.dAmount)
        Next lCnt
    End Sub

    Public Shared Sub AccountToBinary(ByVal oAccount As IAccount, ByVal oWriter As BinaryWriter)
        Dim lCnt As Integer
        Dim tAcctComms As IAccount.TypeAccountCommission
        Dim tTrans As IAccount.TypeAccountTransaction

        StringToBinary(oAccount.AccountName, oWriter)
        StringToBinary(oAccount.AccountNumber, oWriter)
        StringToBinary(oAccount.Bank, oWriter)
        StringToBinary(oAccount.Branch, oWriter)
        StringToBinary(oAccount.CustomerInfo, oWriter)
        oWriter.Write(CShort(oAccount.AccountType))
        oWriter.Write(CBool(oAccount.DefaultAccount))

        tAcctComms = oAccount.Commissions
        With tAcctComms
            oWriter.Write(.dCommissionStocks)
            oWriter.Write(CShort(.nCommissionTypeStocks))
            oWriter.Write(CShort(.nCommissionReferenceStocks))
            oWriter.Write(.bIncrementalCommissionEnabled)
            oWriter.Write(.dIncrementalCommission)
            oWriter.Write(CShort(.nIncrementalCommissionType))
            oWriter.Write(CInt(.nIncrementalCommissionLimit))
            oWriter.Write(.bMaxCommissionEnabled)
            oWriter.Write(.dMaxCommission)
            oWriter.Write(CShort(.nMaxCommissionType))
            oWriter.Write(.bMinCommissionEnabled)
            oWriter.Write(.dMinCommission)
            oWriter.Write(.dCommissionFunds)
            oWriter.Write(CShort(.nCommissionTypeFunds))
            oWriter.Write(.dCommissionOptions)
            oWriter.Write(CShort(.nCommissionTypeOptions))
            oWriter.Write(.dCommissionFutures)
            oWriter.Write(CShort(.nCommissionTypeFutures))
            oWriter.Write(CShort(.nCommissionReferenceFutures))
        End With

        oWriter.Write(CDbl(oAccount.Credit))
        oWriter.Write(CDbl(oAccount.CurrentCash))
        oWriter.Write(CDbl(oAccount.CurrentBP))
        oWriter.Write(CDbl(oAccount.CurrentEquity))
        oWriter.Write(CDbl(oAccount.LongPositionsValue))
        oWriter.Write(CDbl(oAccount.ShortPositionsValue))
        oWriter.Write(CDbl(oAccount.CurrentExcess))
        oWriter.Write(CDbl(oAccount.RealizedPL))
        oWriter.Write(CDbl(oAccount.Margin))
        oWriter.Write(CDbl(oAccount.MorningBP))
        oWriter.Write(CDbl(oAccount.MorningCash))
        oWriter.Write(CDbl(oAccount.MorningEquity))
        oWriter.Write(CDbl(oAccount.MorningExcess))
        oWriter.Write(CDbl(oAccount.MorningOvernightBP))
        oWriter.Write(CDbl(oAccount.OpeningBalance))
        oWriter.Write(CSng(oAccount.QuantityToday))
        oWriter.Write(CShort(oAccount.TaxType))
        oWriter.Write(CInt(oAccount.TradesToday))
        oWriter.Write(CBool(oAccount.RequireNotificationConfirmation))

        oWriter.Write(CInt(oAccount.NumTransactions))
        For lCnt = 0 To oAccount.NumTransactions - 1
            tTrans = oAccount.Transaction(lCnt)
            oWriter.Write(tTrans.dTransDate.ToOADate)
            oWriter.Write(CShort(tTrans.nTransType))
            oWriter.Write(tTrans.dAmount)
            StringToBinary(tTrans.sMemo, oWriter)
        Next lCnt
    End Sub

End Class
