Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Detail performance report of one symbol: one row per loaded order (COrders) of the symbol.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CPerformanceDetailClassId)> _
Public Class CPerformanceDetail

    ''' <summary>
    ''' Order store that both the filtering and the per-order figures come from; the order-type
    ''' filter is fixed at construction and applied to every query.
    ''' </summary>
    Private moOrders As COrders
    Private mnOrderType As enuTradeTypes

    Public Sub New(ByVal oOrders As COrders, ByVal nOrderType As enuTradeTypes)
        moOrders = oOrders
        mnOrderType = nOrderType
    End Sub

    ''' <summary>
    ''' Builds a DataTable named "Detail" with one row per order and returns it bound to a new
    ''' ReportDocument, typed as Object.
    ''' </summary>
    Public Function GetSymbolReport(ByVal sSymbol As String) As Object
        Dim oTable As New DataTable("Detail")
        Dim oReport As New ReportDocument

        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("BackTest", GetType(Boolean))
        oTable.Columns.Add("EntryDate", GetType(Date))
        oTable.Columns.Add("ExitDate", GetType(Date))
        oTable.Columns.Add("EntryPrice", GetType(Single))
        oTable.Columns.Add("ExitPrice", GetType(Single))
        oTable.Columns.Add("Bars", GetType(Integer))
        oTable.Columns.Add("NetProfitPct", GetType(Single))
        oTable.Columns.Add("Commissions", GetType(Single))
        oTable.Columns.Add("ADV", GetType(Integer))

        ' Back-test orders (True) are added before forward-test orders (False), so rows keep that
        ' grouping.
        For Each bBackTest As Boolean In New Boolean() {True, False}
            Dim aoData() As COrders.COrderData = moOrders.FilterOrderData(sSymbol, bBackTest, mnOrderType, False, 0)
            ' A symbol with no matching data for a period adds no rows rather than failing.
            If aoData Is Nothing Then Continue For
            For Each oData As COrders.COrderData In aoData
                ' Data entries without orders are skipped.
                If oData.aoOrders Is Nothing Then Continue For
                For Each oOrder As COrders.COrderRecord In oData.aoOrders
                    ' Values must follow the column order declared above; profit percent uses each
                    ' entry's own symbol type and price factor.
                    oTable.Rows.Add(oData.sSymbol, oOrder.bBackTest, oOrder.dEntryDate, oOrder.dExitDate, oOrder.EntryPrice, oOrder.ExitPrice, _
                                    oOrder.BarsInTrade(), oOrder.PctNetProfit(oData.nSymbolType, oData.dPriceFactor), oOrder.Comissions(), oOrder.nADV)
                Next
            Next
        Next

        ' Only the fixed caption is passed through TL; the symbol is appended as given.
        oReport.Title = TL("Symbol Performance Detail") & " - " & sSymbol
        oReport.SetDataSource(oTable)
        Return oReport
    End Function

End Class
