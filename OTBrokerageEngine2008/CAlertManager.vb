Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The brokerage engine's price and trend-line alerts, kept in the [Alerts] table of the brokerage database: added from
''' a chart (a price line or a trend line), edited, moved, removed, listed in the alerts window and imported from an
''' older portfolio or program database that holds the same table.
''' </summary>
Public Class CAlertManager
    Implements IAlertManager

    ''' <summary>
    ''' Name of the table used in the brokerage database, and the table ImportAlerts looks for in
    ''' the databases it reads.
    ''' </summary>
    Private Const ALERTS_TABLE As String = "Alerts"

    ''' <summary>
    ''' These collaborators are set to Nothing by Dispose; LastClose and RemoveAlert check for that
    ''' before using them.
    ''' </summary>
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Each save opens and closes the database at this path; the constructor reads it once.
    ''' </summary>
    Private msBrokerageDBPath As String
    ''' <summary>
    ''' In-memory copy of every alert, keyed and sorted by AlertID. NewAlert relies on the sort to
    ''' find the highest id, and SaveAlert shows this list in the alerts window, so the list must be
    ''' updated before each save.
    ''' </summary>
    Private ReadOnly mcolAlerts As New SortedList(Of Integer, IAlert)
    ''' <summary>
    ''' Nothing until the first ViewAlerts call, and remade there when the user has closed it.
    ''' </summary>
    Private mfrmAlerts As frmAlerts

    Public Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, ByVal sBrokerageDBPath As String)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        msBrokerageDBPath = sBrokerageDBPath
        ' OpenAlertsDB creates the table when it is missing, so a new database loads with an empty
        ' list.
        Dim oDB As dao.Database = OpenAlertsDB()
        For Each oAlert As IAlert In ReadAlerts(oDB)
            ' Assigning by key rather than calling Add means a repeated id replaces the earlier
            ' alert instead of throwing; the table's primary key keeps ids unique.
            mcolAlerts(oAlert.AlertID) = oAlert
        Next
        oDB.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the window and the collaborators are released. The cached alerts and the database
        ' path stay, so later saves still reach the database.
        If mfrmAlerts IsNot Nothing AndAlso Not mfrmAlerts.IsDisposed Then mfrmAlerts.Close()
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
    End Sub

#Region " The [Alerts] table "

    ''' <summary>
    ''' Each entry is both a column of the [Alerts] table and a CAlert property name, read and
    ''' written by CallByName. Adding a field needs the column in the CREATE TABLE, the name here
    ''' and the property on CAlert. OpenAlertsDB does not alter tables that already exist.
    ''' </summary>
    Private Shared ReadOnly masFields() As String = {"AlertID", "Symbol", "Country", "Exchange", "SymbolType", "Periodicity", "Compression", "Limit", "DirectionBelow", "RTField", "Status", "GTC", "DateCreated", "AlertType", "WAVPath", "DateHit", "RTValueHit", "Trendline", "TrendlineDate1", "TrendlineDate2", "TrendlinePrice1", "TrendlinePrice2"}

    ''' <summary>The brokerage database, with its [Alerts] table made when missing.</summary>
    Private Function OpenAlertsDB() As dao.Database
        ' The caller owns the returned database and must close it.
        Dim oDB As dao.Database = goDBEngine.OpenDatabase(msBrokerageDBPath)
        If Not OTBrokerageUtility2008.CDBUtils.TableExists(oDB, ALERTS_TABLE) Then
            oDB.Execute("CREATE TABLE [Alerts] ([AlertID] Long NOT NULL, [Symbol] TEXT(50) NOT NULL, [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] Int, [Periodicity] Int, [Compression] Int, " & _
                "[Limit] SINGLE, [DirectionBelow] BIT, [RTField] Int, [Status] Int, [GTC] BIT, [DateCreated] Date, [AlertType] Int, [WAVPath] TEXT(255), [DateHit] Date, [RTValueHit] SINGLE, " & _
                "[Trendline] BIT, [TrendlineDate1] Date, [TrendlineDate2] Date, [TrendlinePrice1] SINGLE, [TrendlinePrice2] SINGLE, Primary Key ([AlertID]))")
        End If
        Return oDB
    End Function

    ''' <summary>
    ''' Shared and given an open database, so it can read both the brokerage database and those
    ''' ImportAlerts opens. It closes its recordset but leaves the database open.
    ''' </summary>
    Private Shared Function ReadAlerts(ByVal oDB As dao.Database) As List(Of IAlert)
        Dim colAlerts As New List(Of IAlert)
        Dim oRS As dao.Recordset = oDB.OpenRecordset(ALERTS_TABLE)
        Do While Not oRS.EOF
            Dim oAlert As New CAlert
            For Each sField As String In masFields
                ' Null columns are skipped, so the CAlert default stays: an empty string for
                ' Symbol, Country, Exchange and WAVPath, and zero or False for the rest. Option
                ' Strict Off lets CallByName convert each column value to the property's type.
                If Not IsDBNull(oRS.Fields(sField).Value) Then CallByName(oAlert, sField, CallType.Let, oRS.Fields(sField).Value)
            Next
            colAlerts.Add(oAlert)
            oRS.MoveNext()
        Loop
        oRS.Close()
        Return colAlerts
    End Function

    ''' <summary>Writes the alert (a new row when its id is not in the table), or removes its row when bRemove.</summary>
    Private Sub SaveAlert(ByVal oAlert As IAlert, Optional ByVal bRemove As Boolean = False)
        Dim oDB As dao.Database = OpenAlertsDB()
        Dim oRS As dao.Recordset = oDB.OpenRecordset(ALERTS_TABLE)
        ' Scans the table row by row for the matching id, ending on EOF when the alert has no row
        ' yet.
        Do While Not oRS.EOF AndAlso CInt(oRS.Fields("AlertID").Value) <> oAlert.AlertID
            oRS.MoveNext()
        Loop
        If bRemove Then
            ' Removing an id that has no row does nothing.
            If Not oRS.EOF Then oRS.Delete()
        Else
            ' EOF means no row matched, so a new row is added; otherwise the found row is edited
            ' in place.
            If oRS.EOF Then oRS.AddNew() Else oRS.Edit()
            For Each sField As String In masFields
                ' Every field, AlertID included, is written from the alert.
                oRS.Fields(sField).Value = CallByName(oAlert, sField, CallType.Get)
            Next
            oRS.Update()
        End If
        oRS.Close()
        oDB.Close()
        ' Redraws the open window from the cache, not from the table. That is why RemoveAlert
        ' removes the entry before saving and the Add methods store the alert before saving.
        If mfrmAlerts IsNot Nothing AndAlso Not mfrmAlerts.IsDisposed Then mfrmAlerts.ShowAlerts(mcolAlerts.Values)
    End Sub

    Private Function NewAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal fLimit As Single) As IAlert
        Dim oAlert As New CAlert
        ' The id is one past the highest cached id: keys {1, 2, 5} give 6, and an empty list gives
        ' 1. The alert is not cached here, so the caller must store it before the next NewAlert
        ' call or two alerts get the same id. Removing the highest alert lets its id be given out
        ' again.
        oAlert.AlertID = If(mcolAlerts.Count = 0, 1, mcolAlerts.Keys(mcolAlerts.Count - 1) + 1)
        oAlert.Symbol = sSymbol
        oAlert.Country = sCountry
        oAlert.Exchange = sExchange
        oAlert.SymbolType = nSymbolType
        oAlert.Limit = fLimit
        ' New alerts watch the last price, are active and are good till cancelled. Periodicity,
        ' Compression and DirectionBelow are left at their defaults for the caller to set.
        oAlert.RTField = IAlertManager.enuAlertType.ALERT_rtLast
        oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active
        oAlert.GTC = True
        oAlert.DateCreated = Now
        ' DateHit starts at the zero OLE Automation date, the value kept while the alert has not
        ' been hit.
        oAlert.DateHit = Date.FromOADate(0)
        oAlert.WAVPath = ""
        Return oAlert
    End Function

    ''' <summary>The last close of the symbol's bars (False when it has none loaded).</summary>
    Private Function LastClose(ByVal oAlert As IAlert, ByRef dDate As Date, ByRef dClose As Double) As Boolean
        ' Returns False after Dispose, when no data manager is left.
        If moDataManager Is Nothing Then Return False
        Dim oDP As CNSDPBase = moDataManager.GetDP(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType, oAlert.Periodicity, oAlert.Compression)
        If oDP Is Nothing Then Return False
        Dim nBar As Integer
        ' dDate and dClose are filled by GetLastBarInfo. A negative nBar counts as no bar, and
        ' then the caller must ignore them.
        moDataManager.GetLastBarInfo(oDP, nBar, dDate, dClose)
        Return nBar >= 0
    End Function

    ''' <summary>The trend line's price on dDate (extended through its two points).</summary>
    Private Shared Function LinePrice(ByVal oAlert As IAlert, ByVal dDate As Date) As Double
        ' Span between the two points, in fractional days.
        Dim fDays As Double = (oAlert.TrendlineDate2 - oAlert.TrendlineDate1).TotalDays
        ' Two points on one date give no slope, so the second point's price is returned instead of
        ' dividing by zero.
        If fDays = 0 Then Return oAlert.TrendlinePrice2
        ' Straight-line extension through both points. For example, points (day 0, 10) and (day
        ' 10, 20) give, on day 15, 10 + 10 × 15 / 10 = 25.
        Return oAlert.TrendlinePrice1 + (oAlert.TrendlinePrice2 - oAlert.TrendlinePrice1) * (dDate - oAlert.TrendlineDate1).TotalDays / fDays
    End Function

    ''' <summary>Sets the trend line's points; with bAutoPriceCalc the alert fires when the price crosses from the side it is on now.</summary>
    Private Sub SetTrendline(ByVal oAlert As IAlert, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal bAutoPriceCalc As Boolean)
        Dim dDate As Date, dClose As Double
        oAlert.Trendline = True
        oAlert.TrendlineDate1 = dX1 : oAlert.TrendlinePrice1 = fY1
        oAlert.TrendlineDate2 = dX2 : oAlert.TrendlinePrice2 = fY2
        ' Needs both the flag and a loaded last bar; otherwise the Else branch runs.
        If bAutoPriceCalc AndAlso LastClose(oAlert, dDate, dClose) Then
            ' The limit is the line's price on the last bar's date, not at either end point.
            oAlert.Limit = CSng(LinePrice(oAlert, dDate))
            ' A last close of 27 over a line price of 25 gives DirectionBelow True, so the alert
            ' waits for a fall to the line. A close equal to the line gives False.
            oAlert.DirectionBelow = dClose > oAlert.Limit
        Else
            ' Without bars or auto calculation, the limit is the second point's price and
            ' DirectionBelow keeps its earlier value.
            oAlert.Limit = fY2
        End If
    End Sub

#End Region

    Public Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddRegularAlert
        Dim oAlert As IAlert = NewAlert(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, fPrice)
        Dim dDate As Date, dClose As Double
        ' Daily bars with compression 1 are what LastClose looks up to set the direction.
        oAlert.Periodicity = enuPeriodicity.Daily
        oAlert.Compression = 1
        ' A close of 50 and a price of 45 give DirectionBelow True, waiting for a fall. With no
        ' bars, DirectionBelow stays False.
        If LastClose(oAlert, dDate, dClose) Then oAlert.DirectionBelow = dClose > fPrice
        ' Cached before SaveAlert so the refreshed window includes it.
        mcolAlerts(oAlert.AlertID) = oAlert
        SaveAlert(oAlert)
        nAlertID = oAlert.AlertID
        ' The result is always True.
        Return True
    End Function

    Public Sub AddTrendlineAlert(ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreateDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByRef nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType) Implements IAlertManager.AddTrendlineAlert
        Dim nBand As Short, bAbove As Boolean
        ' A band count of 0 is passed, and the band and side outputs are discarded; only the id
        ' and the watched field go back.
        nAlertID = AddTrendlineAlertEx(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, nPeriodicity, nCompression, dCreateDate, dX1, fY1, dX2, fY2, 0, nBand, bAbove)
        ' The field comes from the cached alert, which NewAlert set to the last price.
        nRTField = mcolAlerts(nAlertID).RTField
    End Sub

    Public Function AddTrendlineAlertEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreationDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByRef bPriceAbove As Boolean) As Integer Implements IAlertManager.AddTrendlineAlertEx
        Dim oAlert As IAlert = NewAlert(sSymbol, sCountry, sExchange, nSymbolType, fY2)
        oAlert.Periodicity = nPeriodicity
        oAlert.Compression = nCompression
        ' The chart's creation date replaces the Now that NewAlert set.
        oAlert.DateCreated = dCreationDate
        SetTrendline(oAlert, dX1, fY1, dX2, fY2, True)
        ' Taken from DirectionBelow, so it is True when the last close was above the line.
        bPriceAbove = oAlert.DirectionBelow
        ' Bands are not kept, so the band output is always 0.
        nAlertBand = 0
        mcolAlerts(oAlert.AlertID) = oAlert
        SaveAlert(oAlert)
        Return oAlert.AlertID
    End Function

    ''' <summary>Asks the alert's price again; nRTField gives back the field it watches. For an id it does not hold (a chart's
    ''' "Add Alert..." gives 0), the price asked makes a new price alert of oSymbol.</summary>
    Public Sub EditAlert(ByVal nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType, ByVal oSymbol As INSSymbol) Implements IAlertManager.EditAlert
        Dim oAlert As IAlert = Nothing
        If Not mcolAlerts.TryGetValue(nAlertID, oAlert) Then
            ' An unknown id with no symbol, as sent from the alerts window, does nothing and
            ' leaves nRTField as it was.
            If oSymbol Is Nothing Then Exit Sub
            Dim sLimit As String = InputBox(TL("Alert price of %1:", oSymbol.Symbol), TL("Add Alert"))
            ' IsNumeric rejects the empty string InputBox gives on Cancel, so no alert is added.
            ' CSng reads the text in the current culture.
            If IsNumeric(sLimit) AndAlso AddRegularAlert(oSymbol, CSng(sLimit), nAlertID) Then nRTField = mcolAlerts(nAlertID).RTField
            Exit Sub
        End If
        ' The current limit is offered as the default answer.
        Dim sPrice As String = InputBox(TL("Alert price of %1:", oAlert.Symbol), TL("Edit Alert"), CStr(oAlert.Limit))
        If IsNumeric(sPrice) Then
            oAlert.Limit = CSng(sPrice)
            ' A new price sets the alert active again, whatever its status was.
            oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active
            SaveAlert(oAlert)
        End If
        ' Set even when the answer was not a number and nothing changed. For a trend-line alert
        ' this edit changes only Limit, not the line's points.
        nRTField = oAlert.RTField
    End Sub

    Public Sub EditTrendlineAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean) Implements IAlertManager.EditTrendlineAlert
        Dim oAlert As IAlert = Nothing
        ' Unknown ids are ignored, and the ByRef outputs keep their values.
        If Not mcolAlerts.TryGetValue(nAlertID, oAlert) Then Exit Sub
        ' Unlike UpdateAlert, the caller decides whether the limit is recomputed from the last
        ' bar.
        SetTrendline(oAlert, dX1, fY1, dX2, fY2, bAutoPriceCalc)
        bPriceAbove = oAlert.DirectionBelow
        nAlertBand = 0
        SaveAlert(oAlert)
    End Sub

    ''' <summary>The alert's line was moved on the chart.</summary>
    Public Sub UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single) Implements IAlertManager.UpdateAlert
        Dim oAlert As IAlert = Nothing
        If Not mcolAlerts.TryGetValue(nAlertID, oAlert) Then Exit Sub
        ' A trend line is recomputed from its new points with auto calculation on. A price alert
        ' takes the first point's price as its limit and keeps its direction.
        If oAlert.Trendline Then
            SetTrendline(oAlert, dX1, fY1, dX2, fY2, True)
        Else
            oAlert.Limit = fY1
        End If
        SaveAlert(oAlert)
    End Sub

    ''' <summary>Removes the alert; with bRemoveChart its line goes from the symbol's charts too.</summary>
    Public Sub RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IAlertManager.RemoveAlert
        Dim oAlert As IAlert = Nothing
        If Not mcolAlerts.TryGetValue(nAlertID, oAlert) Then Exit Sub
        ' Removed from the cache first, so SaveAlert's window refresh no longer lists it. The
        ' local oAlert still supplies the symbol for the chart call.
        mcolAlerts.Remove(nAlertID)
        SaveAlert(oAlert, True)
        ' Skipped after Dispose, when no utility is left.
        If bRemoveChart AndAlso moOTUtility IsNot Nothing Then moOTUtility.RemoveTrendlineAlert(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType, nAlertID, True)
    End Sub

    Public Sub ViewAlerts() Implements IAlertManager.ViewAlerts
        If mfrmAlerts Is Nothing OrElse mfrmAlerts.IsDisposed Then
            mfrmAlerts = New frmAlerts
            ' Handlers are attached only when a new window is made, so each click reaches the
            ' manager once. A removal from the window also takes the line off the charts.
            AddHandler mfrmAlerts.OnRemoveAlert, Sub(nAlertID As Integer) RemoveAlert(nAlertID, True)
            ' Passing Nothing for the symbol means an id not in the cache is ignored rather than
            ' prompting for a new alert.
            AddHandler mfrmAlerts.OnEditAlert, Sub(nAlertID As Integer) EditAlert(nAlertID, Nothing, Nothing)
        End If
        ' Fills the grid from the cache before showing, whether the window is new or reused.
        mfrmAlerts.ShowAlerts(mcolAlerts.Values)
        mfrmAlerts.Show()
        mfrmAlerts.BringToFront()
    End Sub

    ''' <summary>Adds, under new ids, the alerts kept in the [Alerts] table of an older portfolio database and of the program's database.</summary>
    Public Sub ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IAlertManager.ImportAlerts
        For Each sPath As String In New String() {sPortfolioDBPath, sOTDBPath}
            ' Empty paths and missing files are skipped. The separator swap is only for the
            ' existence check; the database is opened with the path as given.
            If Len(sPath) = 0 OrElse Not IO.File.Exists(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then Continue For
            Dim oDB As dao.Database = goDBEngine.OpenDatabase(sPath)
            Dim colAlerts As List(Of IAlert) = Nothing
            ' A database without the table is closed and skipped.
            If OTBrokerageUtility2008.CDBUtils.TableExists(oDB, ALERTS_TABLE) Then colAlerts = ReadAlerts(oDB)
            oDB.Close()
            If colAlerts Is Nothing Then Continue For
            For Each oImported As IAlert In colAlerts
                ' NewAlert is called only to draw the next free id.
                Dim oAlert As IAlert = NewAlert(oImported.Symbol, oImported.Country, oImported.Exchange, oImported.SymbolType, oImported.Limit)
                Dim nAlertID As Integer = oAlert.AlertID
                ' CopyProperties overwrites every field, the imported id included, so the fresh id
                ' is put back after it. With cached ids up to 7, imported rows with ids 1 and 2
                ' are stored as 8 and 9. Importing the same database again adds them once more.
                oAlert.CopyProperties(oImported)
                oAlert.AlertID = nAlertID
                ' Cached before the next NewAlert so each imported alert gets its own id.
                mcolAlerts(nAlertID) = oAlert
                SaveAlert(oAlert)
            Next
        Next
    End Sub

End Class

''' <summary>One price or trend-line alert (a row of the [Alerts] table).</summary>
Friend Class CAlert
    Implements IAlert

    ''' <summary>
    ''' Property names must equal the masFields entries, since the manager reads and writes them by
    ''' name.
    ''' </summary>
    Public Property AlertID As Integer Implements IAlert.AlertID
    Public Property Symbol As String = "" Implements IAlert.Symbol
    Public Property Country As String = "" Implements IAlert.Country
    Public Property Exchange As String = "" Implements IAlert.Exchange
    Public Property SymbolType As enuSymbolType Implements IAlert.SymbolType
    Public Property Periodicity As enuPeriodicity Implements IAlert.Periodicity
    Public Property Compression As Short Implements IAlert.Compression
    Public Property Limit As Single Implements IAlert.Limit
    Public Property DirectionBelow As Boolean Implements IAlert.DirectionBelow
    Public Property RTField As IAlertManager.enuAlertType Implements IAlert.RTField
    Public Property Status As IAlertManager.enuAlertStatus Implements IAlert.Status
    Public Property GTC As Boolean Implements IAlert.GTC
    Public Property DateCreated As Date Implements IAlert.DateCreated
    Public Property AlertType As Integer Implements IAlert.AlertType
    Public Property WAVPath As String = "" Implements IAlert.WAVPath
    Public Property DateHit As Date Implements IAlert.DateHit
    Public Property RTValueHit As Single Implements IAlert.RTValueHit
    Public Property Trendline As Boolean Implements IAlert.Trendline
    Public Property TrendlineDate1 As Date Implements IAlert.TrendlineDate1
    Public Property TrendlineDate2 As Date Implements IAlert.TrendlineDate2
    Public Property TrendlinePrice1 As Single Implements IAlert.TrendlinePrice1
    Public Property TrendlinePrice2 As Single Implements IAlert.TrendlinePrice2

    ''' <summary>
    ''' Copies every field, AlertID included, so the clone carries the same id.
    ''' </summary>
    Public Function Clone() As IAlert Implements IAlert.Clone
        Dim oAlert As New CAlert
        oAlert.CopyProperties(Me)
        Return oAlert
    End Function

    Public Sub CopyProperties(ByVal oAlertSource As IAlert) Implements IAlert.CopyProperties
        ' Reflects over the properties declared on IAlert, not on CAlert, so only interface fields
        ' are copied, and each value is assigned as it is.
        For Each oProperty As Reflection.PropertyInfo In GetType(IAlert).GetProperties()
            oProperty.SetValue(Me, oProperty.GetValue(oAlertSource, Nothing), Nothing)
        Next
    End Sub

End Class

''' <summary>View > Alerts: the alerts with their state; the chosen one is edited or removed.</summary>
Friend Class frmAlerts
    Inherits Form

    ''' <summary>
    ''' Raised with the selected row's id. The window only reports the choice, and the manager makes
    ''' the change.
    ''' </summary>
    Public Event OnRemoveAlert(ByVal nAlertID As Integer)
    Public Event OnEditAlert(ByVal nAlertID As Integer)

    Private WithEvents grdAlerts As New DataGridView
    Private WithEvents cmdEdit As New Button
    Private WithEvents cmdRemove As New Button

    ''' <summary>
    ''' The grid fills the client area above the buttons and grows with the window; the buttons stay
    ''' at the bottom right.
    ''' </summary>
    Public Sub New()
        Text = TL("Alerts")
        ClientSize = New Drawing.Size(640, 300)
        StartPosition = FormStartPosition.CenterScreen
        grdAlerts.SetBounds(8, 8, 624, 248)
        grdAlerts.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grdAlerts.ReadOnly = True
        grdAlerts.AllowUserToAddRows = False
        grdAlerts.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        cmdEdit.Text = TL("Edit")
        cmdEdit.SetBounds(464, 264, 80, 28)
        cmdRemove.Text = TL("Remove")
        cmdRemove.SetBounds(552, 264, 80, 28)
        cmdEdit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdRemove.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange(New Control() {grdAlerts, cmdEdit, cmdRemove})
    End Sub

    Public Sub ShowAlerts(ByVal colAlerts As IEnumerable(Of IAlert))
        ' A new table on each call, so every call replaces the whole grid rather than updating
        ' rows.
        Dim dt As New DataTable
        ' The ID column must stay first, since SelectedAlertID reads Cells(0).
        dt.Columns.Add("ID", GetType(Integer))
        For Each sColumn As String In New String() {"Symbol", "Type", "Price", "Direction", "Status", "Created"}
            dt.Columns.Add(sColumn)
        Next
        For Each oAlert As IAlert In colAlerts
            ' Price shows two decimals, so 12.5 appears as "12.50". Direction reads Below when the
            ' alert waits for a fall, and Status shows the enum name without its Alert_ prefix.
            dt.Rows.Add(oAlert.AlertID, oAlert.Symbol, If(oAlert.Trendline, TL("Trend line"), TL("Price")), FormatNumber(oAlert.Limit, 2), _
                If(oAlert.DirectionBelow, TL("Below"), TL("Above")), oAlert.Status.ToString().Replace("Alert_", ""), oAlert.DateCreated.ToString("g"))
        Next
        grdAlerts.DataSource = dt
    End Sub

    Private Function SelectedAlertID(ByRef nAlertID As Integer) As Boolean
        ' There is no current row when the grid is empty, and then neither button raises an event.
        If grdAlerts.CurrentRow Is Nothing Then Return False
        nAlertID = CInt(grdAlerts.CurrentRow.Cells(0).Value)
        Return True
    End Function

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        Dim nAlertID As Integer
        If SelectedAlertID(nAlertID) Then RaiseEvent OnEditAlert(nAlertID)
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        Dim nAlertID As Integer
        If SelectedAlertID(nAlertID) Then RaiseEvent OnRemoveAlert(nAlertID)
    End Sub

End Class
