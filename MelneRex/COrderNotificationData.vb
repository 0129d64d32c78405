Option Explicit On

Imports AlbeTix
Imports dao

''' <summary>
''' The paper broker's order notifications (stop levels a trade plan asks the user to act on) in
''' Brokerage.otd: OpenNotifications until acknowledged, then HistoricalNotifications. Columns:
''' Brokerage, AccountName, Symbol, Country, Exchange, SymbolType, Periodicity, Compression,
''' Date, ProfitStopLevel, LossStopLevel, Acknowledged.
''' </summary>
Friend Class COrderNotificationData
    Implements IDisposable

    ''' <summary>
    ''' Both table names are spliced into the SQL text inside square brackets, and only the values
    ''' go in as query parameters, so a table name here must not contain a closing bracket.
    ''' </summary>
    Private Const OPEN_TABLE As String = "OpenNotifications"
    Private Const HIST_TABLE As String = "HistoricalNotifications"

    ''' <summary>
    ''' Every row this class writes carries msBroker in [Brokerage], and every load and delete
    ''' filters on it, so several paper clients can share the same two tables without reading or
    ''' removing each other's rows.
    ''' </summary>
    Private msBroker As String
    ''' <summary>
    ''' When this is Nothing, every method returns at once without touching storage, so the class
    ''' then behaves as an empty store.
    ''' </summary>
    Private moBrokerageDB As Database

    Friend Sub New(ByVal sBroker As String, ByVal oBrokerageDB As Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        If moBrokerageDB Is Nothing Then Exit Sub
        ' Both tables are checked on each construction. A table that already exists is left as it
        ' is, so a column change made in this statement does not reach databases created earlier.
        For Each sTable As String In New String() {OPEN_TABLE, HIST_TABLE}
            If Not OTBrokerageUtility2008.CDBUtils.TableExists(moBrokerageDB, sTable) Then
                moBrokerageDB.Execute("CREATE TABLE [" & sTable & "] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [Symbol] TEXT(50), " & _
                                      "[Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, " & _
                                      "[Date] DATETIME, [ProfitStopLevel] DOUBLE, [LossStopLevel] DOUBLE, [Acknowledged] BIT)")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Load, Insert and Remove all pick their table through this, so a given bHistorical flag
    ''' always means the same table for all three.
    ''' </summary>
    Private Shared Function TableName(ByVal bHistorical As Boolean) As String
        Return If(bHistorical, HIST_TABLE, OPEN_TABLE)
    End Function

    Friend Sub Load(ByVal colNotifications As IOrderNotificationCollection, ByVal bHistorical As Boolean)
        If moBrokerageDB Is Nothing OrElse colNotifications Is Nothing Then Exit Sub
        ' The broker name is passed as a parameter; only the table name is concatenated into the
        ' text. A snapshot is enough because the rows are only read.
        Dim oQD As QueryDef = moBrokerageDB.CreateQueryDef("", "PARAMETERS [parBrokerage] Text; Select * From [" & TableName(bHistorical) & "] Where [Brokerage] = [parBrokerage]")
        oQD.Parameters("parBrokerage").Value = msBroker
        Dim oRS As Recordset = oQD.OpenRecordset(RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not oRS.EOF
            Dim oNotify As IOrderNotification = New COrderNotification
            With oNotify
                ' The Brokerage column is not copied back; the loaded notification carries only
                ' the fields it shares with the stored row.
                .AccountName = CStr(oRS.Fields("AccountName").Value)
                .Symbol = CStr(oRS.Fields("Symbol").Value)
                .Country = CStr(oRS.Fields("Country").Value)
                .Exchange = CStr(oRS.Fields("Exchange").Value)
                ' SymbolType and Periodicity are stored as SHORT and go through CInt before the
                ' cast back to their enums, mirroring the CInt used when they are written.
                .SymbolType = CType(CInt(oRS.Fields("SymbolType").Value), enuSymbolType)
                .Periodicity = CType(CInt(oRS.Fields("Periodicity").Value), enuPeriodicity)
                .Compression = CShort(oRS.Fields("Compression").Value)
                .Date = CDate(oRS.Fields("Date").Value)
                .ProfitStopLevel = CDbl(oRS.Fields("ProfitStopLevel").Value)
                .LossStopLevel = CDbl(oRS.Fields("LossStopLevel").Value)
                .Acknowledged = CBool(oRS.Fields("Acknowledged").Value)
            End With
            ' Rows are added in whatever order the snapshot returns them, because the query asks
            ' for no sort.
            colNotifications.AddNotification(oNotify)
            oRS.MoveNext()
        Loop
        oRS.Close()
    End Sub

    Friend Sub Insert(ByVal oNotify As IOrderNotification, ByVal bHistorical As Boolean)
        If moBrokerageDB Is Nothing OrElse oNotify Is Nothing Then Exit Sub
        ' A dynaset on the whole table is opened only so that AddNew and Update can append one
        ' row.
        Dim oRS As Recordset = moBrokerageDB.OpenRecordset(TableName(bHistorical), RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        With oNotify
            ' Brokerage always comes from msBroker rather than from the notification, so every
            ' inserted row belongs to this client.
            oRS.Fields("Brokerage").Value = msBroker
            oRS.Fields("AccountName").Value = .AccountName
            oRS.Fields("Symbol").Value = .Symbol
            oRS.Fields("Country").Value = .Country
            oRS.Fields("Exchange").Value = .Exchange
            oRS.Fields("SymbolType").Value = CInt(.SymbolType)
            oRS.Fields("Periodicity").Value = CInt(.Periodicity)
            oRS.Fields("Compression").Value = .Compression
            oRS.Fields("Date").Value = .Date
            oRS.Fields("ProfitStopLevel").Value = .ProfitStopLevel
            oRS.Fields("LossStopLevel").Value = .LossStopLevel
            oRS.Fields("Acknowledged").Value = .Acknowledged
        End With
        ' Update commits the row started by AddNew; if the recordset were closed without it, the
        ' new row would be dropped.
        oRS.Update()
        oRS.Close()
    End Sub

    Friend Sub Remove(ByVal oNotify As IOrderNotification, ByVal bHistorical As Boolean)
        If moBrokerageDB Is Nothing OrElse oNotify Is Nothing Then Exit Sub
        ' Rows match on broker, account, symbol key and Date only, not on periodicity, compression
        ' or stop levels. Every row sharing all the matched fields is deleted, not just one.
        Dim oQD As QueryDef = moBrokerageDB.CreateQueryDef("", "PARAMETERS [parBrokerage] Text, [parAccount] Text, [parSymbol] Text, [parCountry] Text, " & _
                                                           "[parExchange] Text, [parSymbolType] Short, [parDate] DateTime; " & _
                                                           "Delete From [" & TableName(bHistorical) & "] Where [Brokerage] = [parBrokerage] And [AccountName] = [parAccount] " & _
                                                           "And [Symbol] = [parSymbol] And [Country] = [parCountry] And [Exchange] = [parExchange] " & _
                                                           "And [SymbolType] = [parSymbolType] And [Date] = [parDate]")
        With oNotify
            oQD.Parameters("parBrokerage").Value = msBroker
            oQD.Parameters("parAccount").Value = .AccountName
            oQD.Parameters("parSymbol").Value = .Symbol
            oQD.Parameters("parCountry").Value = .Country
            oQD.Parameters("parExchange").Value = .Exchange
            oQD.Parameters("parSymbolType").Value = CInt(.SymbolType)
            ' The stored DATETIME has to equal the notification's Date exactly for the delete to
            ' hit the row.
            oQD.Parameters("parDate").Value = .Date
        End With
        oQD.Execute()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the reference is dropped. The Database belongs to the caller and is not closed
        ' here.
        moBrokerageDB = Nothing
    End Sub

End Class
