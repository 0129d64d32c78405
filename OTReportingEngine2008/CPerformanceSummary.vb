Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Summary performance report of one symbol over the loaded back-test orders (COrders): one row of
''' statistics for the back test and one for the forward test.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CPerformanceSummaryClassId)> _
Public Class CPerformanceSummary

    ''' <summary>
    ''' Order store that computes every statistic; the order-type filter is fixed at construction
    ''' and passed to each call.
    ''' </summary>
    Private moOrders As COrders
    Private mnOrderType As enuTradeTypes

    Public Sub New(ByVal oOrders As COrders, ByVal nOrderType As enuTradeTypes)
        moOrders = oOrders
        mnOrderType = nOrderType
    End Sub

    ''' <summary>
    ''' Returns a ReportDocument, typed as Object, bound to a "Summary" table that always holds
    ''' exactly two rows for the symbol, even when a period has no trades.
    ''' </summary>
    Public Function GetSymbolReport(ByVal sSymbol As String) As Object
        Dim oTable As New DataTable("Summary")
        Dim oReport As New ReportDocument

        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("Period", GetType(String))
        oTable.Columns.Add("Trades", GetType(Integer))
        oTable.Columns.Add("ProfitableTrades", GetType(Integer))
        oTable.Columns.Add("HitRate", GetType(Single))
        oTable.Columns.Add("AverageNetProfitPct", GetType(Single))
        oTable.Columns.Add("AverageTradeLength", GetType(Single))
        oTable.Columns.Add("AverageAPR", GetType(Single))
        oTable.Columns.Add("HighestProfit", GetType(Single))
        oTable.Columns.Add("HighestLoss", GetType(Single))
        oTable.Columns.Add("ConsecutiveWins", GetType(Integer))
        oTable.Columns.Add("ConsecutiveLosses", GetType(Integer))
        oTable.Columns.Add("WorstWDD", GetType(Single))

        ' True comes first, so the back-test row always precedes the forward-test row.
        For Each bBackTest As Boolean In New Boolean() {True, False}
            ' IIf evaluates both TL calls before picking the period label. Each statistic is a
            ' separate query on moOrders with the same symbol, period and type, so the figures in
            ' one row share the same filter. The values must stay in the column order declared
            ' above, because Rows.Add maps them by position.
            oTable.Rows.Add(sSymbol, IIf(bBackTest, TL("Back Test"), TL("Forward Test")), _
                moOrders.NumberofTrades(sSymbol, bBackTest, mnOrderType), _
                moOrders.ProfitableTrades(sSymbol, bBackTest, mnOrderType), _
                moOrders.AverageHitRate(sSymbol, bBackTest, mnOrderType), _
                moOrders.AverageNetProfitPct(sSymbol, bBackTest, mnOrderType), _
                moOrders.AverageTradeLength(sSymbol, bBackTest, mnOrderType), _
                moOrders.AverageAPR(sSymbol, bBackTest, mnOrderType), _
                moOrders.HighestProfit(sSymbol, bBackTest, mnOrderType), _
                moOrders.HighestLoss(sSymbol, bBackTest, mnOrderType), _
                moOrders.ConsecutiveWins(sSymbol, bBackTest, mnOrderType), _
                moOrders.ConsecutiveLosses(sSymbol, bBackTest, mnOrderType), _
                moOrders.WorstWDD(sSymbol, bBackTest, mnOrderType))
        Next

        ' The caption is translated by TL while the symbol text stays as passed in; the table is
        ' bound only after all rows are added.
        oReport.Title = TL("Symbol Performance Summary") & " - " & sSymbol
        oReport.SetDataSource(oTable)
        Return oReport
    End Function

End Class
