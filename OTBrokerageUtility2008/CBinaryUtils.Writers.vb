Imports System.IO
Imports AlbeTix

''' <summary>
''' The writers of the order, position and account records. Each writes exactly the fields, in the
''' order and widths, that the matching reader in CBinaryUtils.vb reads back.
''' </summary>
Partial Public Class CBinaryUtils

    ''' <summary>
    ''' Writes the order as one fixed sequence: four symbol strings, three Shorts, seven strings,
    ''' five Shorts, TimeLimit and Acknowledged, five dates, then prices, quantities, Commission and
    ''' Submitted. Each non-string value takes the width of its property's type. Adding, removing,
    ''' reordering or retyping any field shifts every later byte.
    ''' </summary>
    Public Shared Sub OrderToBinary(ByVal oOrder As IOrder, ByVal oWriter As BinaryWriter)
        StringToBinary(oOrder.AccountName, oWriter)
        StringToBinary(oOrder.Symbol, oWriter)
        StringToBinary(oOrder.Country, oWriter)
        StringToBinary(oOrder.Exchange, oWriter)
        ' CShort narrows each enum to two bytes. An enum value outside Short's range makes CShort
        ' throw an OverflowException, and the record is then left partly written.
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
        oWriter.Write(oOrder.TimeLimit)
        oWriter.Write(oOrder.Acknowledged)
        ' Each date is stored as an OLE Automation double of eight bytes, so ticks below a
        ' millisecond are lost. For example, noon on 1 Jan 1900 is written as 2.5, and
        ' Date.MinValue is written as 0.
        oWriter.Write(oOrder.BarExecutedDate.ToOADate)
        oWriter.Write(oOrder.BarSubmittedDate.ToOADate)
        oWriter.Write(oOrder.OrderDate.ToOADate)
        oWriter.Write(oOrder.ExecutionDate.ToOADate)
        oWriter.Write(oOrder.OrderAtTime.ToOADate)
        oWriter.Write(oOrder.ExecutionPrice)
        oWriter.Write(oOrder.PriceFactor)
        oWriter.Write(oOrder.Margin)
        oWriter.Write(oOrder.LastPrice)
        oWriter.Write(oOrder.LimitPrice)
        oWriter.Write(oOrder.StopPrice)
        oWriter.Write(oOrder.Quantity)
        oWriter.Write(oOrder.QuantityFilled)
        oWriter.Write(oOrder.Commission)
        oWriter.Write(oOrder.Submitted)
    End Sub

    ''' <summary>
    ''' Writes the same leading symbol block as OrderToBinary: four strings and three Shorts. It
    ''' then writes four dates, the quantities, prices and P/L values, Advisor and Memo, and finally
    ''' the transaction list.
    ''' </summary>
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
        oWriter.Write(oPosition.BarEntryDate.ToOADate)
        oWriter.Write(oPosition.BarExitDate.ToOADate)
        oWriter.Write(oPosition.EntryDate.ToOADate)
        oWriter.Write(oPosition.ExitDate.ToOADate)
        oWriter.Write(oPosition.CloseableQuantity)
        oWriter.Write(oPosition.PendingBuyQuantity)
        oWriter.Write(oPosition.PendingSellQuantity)
        oWriter.Write(oPosition.PriceFactor)
        oWriter.Write(oPosition.Margin)
        oWriter.Write(oPosition.EntryPrice)
        oWriter.Write(oPosition.ExitPrice)
        oWriter.Write(oPosition.OrderPrice)
        oWriter.Write(oPosition.CurrentPL)
        oWriter.Write(oPosition.RealizedPL)
        oWriter.Write(oPosition.CurrentCommission)
        oWriter.Write(oPosition.LastPrice)
        oWriter.Write(oPosition.Advisor)
        StringToBinary(oPosition.Memo, oWriter)

        ' The count is written before the records so that the reader knows how many to read. A
        ' position with zero transactions writes only the count, because the loop then runs no
        ' passes. Each record is a date, two Shorts and four values.
        oWriter.Write(oPosition.NumTransactions)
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

    ''' <summary>
    ''' Produces the blob that CAccountData.Update stores in the AccountData field. It writes five
    ''' strings, AccountType and DefaultAccount, then the commission settings, the balance fields,
    ''' and finally the transaction list.
    ''' </summary>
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
        oWriter.Write(oAccount.DefaultAccount)

        ' The Commissions structure is read once into a local copy. Its fields are then written in
        ' a fixed order: each enum is narrowed to a Short, and every other field keeps its
        ' declared width.
        tAcctComms = oAccount.Commissions
        With tAcctComms
            oWriter.Write(.dCommissionStocks)
            oWriter.Write(CShort(.nCommissionTypeStocks))
            oWriter.Write(CShort(.nCommissionReferenceStocks))
            oWriter.Write(.bIncrementalCommissionEnabled)
            oWriter.Write(.dIncrementalCommission)
            oWriter.Write(CShort(.nIncrementalCommissionType))
            oWriter.Write(.nIncrementalCommissionLimit)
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

        ' The balance and daily-count fields follow in a fixed order. TaxType is the only enum
        ' among them and is narrowed to a Short.
        oWriter.Write(oAccount.Credit)
        oWriter.Write(oAccount.CurrentCash)
        oWriter.Write(oAccount.CurrentBP)
        oWriter.Write(oAccount.CurrentEquity)
        oWriter.Write(oAccount.LongPositionsValue)
        oWriter.Write(oAccount.ShortPositionsValue)
        oWriter.Write(oAccount.CurrentExcess)
        oWriter.Write(oAccount.RealizedPL)
        oWriter.Write(oAccount.Margin)
        oWriter.Write(oAccount.MorningBP)
        oWriter.Write(oAccount.MorningCash)
        oWriter.Write(oAccount.MorningEquity)
        oWriter.Write(oAccount.MorningExcess)
        oWriter.Write(oAccount.MorningOvernightBP)
        oWriter.Write(oAccount.OpeningBalance)
        oWriter.Write(oAccount.QuantityToday)
        oWriter.Write(CShort(oAccount.TaxType))
        oWriter.Write(oAccount.TradesToday)
        oWriter.Write(oAccount.RequireNotificationConfirmation)

        ' The transaction count comes before the records. Each record ends with a memo written by
        ' StringToBinary, so records can differ in length, and a reader can only find a record by
        ' reading every field before it.
        oWriter.Write(oAccount.NumTransactions)
        For lCnt = 0 To oAccount.NumTransactions - 1
            tTrans = oAccount.Transaction(lCnt)
            oWriter.Write(tTrans.dTransDate.ToOADate)
            oWriter.Write(CShort(tTrans.nTransType))
            oWriter.Write(tTrans.dAmount)
            StringToBinary(tTrans.sMemo, oWriter)
        Next lCnt
    End Sub

End Class
