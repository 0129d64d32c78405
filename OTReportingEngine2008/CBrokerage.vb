Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Brokerage reports of one broker (OTBrokerageEngine2008 CReporting): hands out the empty data sets the caller
''' fills (accounts, positions, orders, transactions) and shows or prints the filled set.
''' </summary>
Public Class CBrokerage

    ''' <summary>
    ''' Each title below is passed through TL together with the account name and dates the Generate
    ''' method appends, and ShowReport then adds " - " and the broker name.
    ''' </summary>
    Private Const TITLE_ACCOUNT_SUMMARY As String = "Account Summary"
    Private Const TITLE_OPEN_POSITIONS As String = "Open Position Summary"
    Private Const TITLE_CLOSED_POSITIONS As String = "Closed Position Summary"
    Private Const TITLE_OPEN_ORDERS As String = "Open Orders Summary"
    Private Const TITLE_SCHEDULE_D As String = "Schedule D"
    Private Const TITLE_TRANSACTIONS As String = "Transaction Summary"

    ''' <summary>
    ''' The broker given to the constructor; ShowReport appends it to every report title.
    ''' </summary>
    Private msBroker As String

    Public Sub New(ByVal sBroker As String)
        msBroker = sBroker
    End Sub

    ''' <summary>
    ''' Merging an empty typed data set with MissingSchemaAction.Add copies its tables and columns
    ''' into oDS without rows, so the caller receives an empty schema to fill; tables oDS already
    ''' holds under the same names are matched, not duplicated.
    ''' </summary>
    Public Sub GetAccountDataSchema(ByRef oDS As DataSet)
        oDS.Merge(New AccountData, False, MissingSchemaAction.Add)
    End Sub

    Public Sub GetPositionDataSchema(ByRef oDS As DataSet)
        oDS.Merge(New PositionData, False, MissingSchemaAction.Add)
    End Sub

    Public Sub GetTransactionDataSchema(ByRef oDS As DataSet)
        oDS.Merge(New TransactionData, False, MissingSchemaAction.Add)
    End Sub

    ''' <summary>The Orders table (no typed data set holds one): the columns OTBrokerageEngine2008 fills.</summary>
    Public Sub GetOrderDataSchema(ByRef oDS As DataSet)
        ' This table is added directly rather than merged, so calling this twice on one data set
        ' fails: a DataTableCollection rejects a second table named "Orders".
        Dim oTable As New DataTable("Orders")
        With oTable.Columns
            .Add("AccountName", GetType(String))
            .Add("AccountNumber", GetType(String))
            .Add("OrderNumber", GetType(String))
            .Add("Symbol", GetType(String))
            .Add("Country", GetType(String))
            .Add("Exchange", GetType(String))
            ' SymbolType is the only integer column; the other identifying columns are strings.
            .Add("SymbolType", GetType(Integer))
            .Add("Date", GetType(Date))
            .Add("OrderAction", GetType(String))
            .Add("OrderType", GetType(String))
            .Add("Quantity", GetType(Double))
            .Add("Price", GetType(Double))
            .Add("StopPrice", GetType(Double))
            .Add("OrderEvent", GetType(String))
        End With
        oDS.Tables.Add(oTable)
    End Sub

    Public Sub GenerateAccountSummary(ByVal oDS As DataSet, ByVal bPrint As Boolean)
        ShowReport(oDS, enuReportTypes.AccountReport, TITLE_ACCOUNT_SUMMARY, bPrint)
    End Sub

    Public Sub GenerateOpenPositionSummary(ByVal oDS As DataSet, ByVal sAccountName As String, ByVal bPrint As Boolean)
        ShowReport(oDS, enuReportTypes.OpenPositionsReport, TITLE_OPEN_POSITIONS & " - " & sAccountName, bPrint)
    End Sub

    Public Sub GenerateClosedPositionSummary(ByVal oDS As DataSet, ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean)
        ' The title reads "Closed Position Summary - <account> (<begin> - <end>)", with both dates
        ' in the machine's short date format.
        ShowReport(oDS, enuReportTypes.ClosedPositionsReport, TITLE_CLOSED_POSITIONS & " - " & sAccountName & " (" & dBeginDate.ToShortDateString & " - " & dEndDate.ToShortDateString & ")", bPrint)
    End Sub

    Public Sub GenerateOpenOrdersSummary(ByVal oDS As DataSet, ByVal sAccountName As String, ByVal bPrint As Boolean)
        ShowReport(oDS, enuReportTypes.OpenOrdersReport, TITLE_OPEN_ORDERS & " - " & sAccountName, bPrint)
    End Sub

    Public Sub GenerateScheduleD(ByVal oDS As DataSet, ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal sTermType As String, ByVal bPrint As Boolean)
        ' sTermType goes in parentheses right after "Schedule D", before the account name and the
        ' date range.
        ShowReport(oDS, enuReportTypes.ClosedPositionsReportScheduleD, TITLE_SCHEDULE_D & " (" & sTermType & ") - " & sAccountName & " (" & dBeginDate.ToShortDateString & " - " & dEndDate.ToShortDateString & ")", bPrint)
    End Sub

    Public Sub GenerateTransactionSummary(ByVal oDS As DataSet, ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean)
        ShowReport(oDS, enuReportTypes.TransactionReport, TITLE_TRANSACTIONS & " - " & sAccountName & " (" & dBeginDate.ToShortDateString & " - " & dEndDate.ToShortDateString & ")", bPrint)
    End Sub

    ''' <summary>
    ''' Releases nothing: the class holds only the broker name string.
    ''' </summary>
    Public Sub Dispose()
    End Sub

    Private Sub ShowReport(ByVal oDS As DataSet, ByVal nReportType As enuReportTypes, ByVal sTitle As String, ByVal bPrint As Boolean)
        ' The whole data set is the report's data source, so every table the caller merged and
        ' filled reaches the report.
        Dim oReport As New ReportDocument
        oReport.SetDataSource(oDS)
        ' No owner window and bModal True: CCrystalUtils.ShowReport either prints one copy or
        ' blocks in a viewer window until it closes, then disposes that window; nReportType ends
        ' up in the window's Tag.
        CCrystalUtils.ShowReport(oReport, nReportType, TL(sTitle) & " - " & msBroker, Nothing, bPrint, True)
    End Sub

End Class
