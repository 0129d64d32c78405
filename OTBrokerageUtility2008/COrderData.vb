' Stores brokerage orders and confirmations in a DAO (Jet) database across four tables: open
' orders, historical orders, open confirmations and historical confirmations, each scoped by the
' broker name in msBroker. Each row holds key columns plus an OrderData blob that
' CBinaryUtils.OrderToBinary writes and OrderFromBinary reads back. The Load methods clear a
' caller's collection and refill it from those blobs, while Insert, Update and Remove route on the
' historical and confirmation flags to private helpers. Deletes run through stored QueryDefs named
' table name plus suffix; SetupQueryDefs builds them, and the delete, insert and purge paths look
' them up by name, so they must already exist. An exception that passes
' AlbeTix.FilterNativeException is logged and swallowed, so callers get no error signal.
Option Strict Off
Option Explicit On

Imports dao

Imports System.IO
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Wraps one open DAO Database and one broker name; every read, write and delete is limited to rows
''' whose Brokerage column equals that name.
''' </summary>
Public Class COrderData
       Implements IDisposable

       ''' <summary>
       ''' Table names. The open tables and the historical confirmations table share one key shape;
       ''' HistoricalOrders adds an Event column, which the delete SQL and the historical order
       ''' helpers match on.
       ''' </summary>
       Private Const OPEN_ORDERS_TABLE As String = "OpenOrders"
       Private Const HIST_ORDERS_TABLE As String = "HistoricalOrders"
       Private Const OPEN_CONFIRMATIONS_TABLE As String = "OpenConfirmations"
       Private Const HIST_CONFIRMATIONS_TABLE As String = "HistoricalConfirmations"

       ''' <summary>
       ''' Suffixes appended to a table name to form a QueryDef name, e.g. "OpenOrders" &amp;
       ''' QUERYDEF_DELETE_OPEN gives "OpenOrders_DELETE_OPEN". The same concatenation is repeated
       ''' wherever a QueryDef is fetched, so changing a suffix here renames both the creation and
       ''' every lookup.
       ''' </summary>
       Private Const QUERYDEF_DELETE_OPEN As String = "_DELETE_OPEN"
       Private Const QUERYDEF_DELETE_HIST As String = "_DELETE_HIST"
       Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
       Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"
       ''' <summary>
       ''' The constant name and its text differ: the stored QueryDef is named
       ''' "..._DELETE_BY_DATE_PRIOR". It is only ever created for the historical tables.
       ''' </summary>
       Private Const QUERYDEF_DELETE_BY_DATE As String = "_DELETE_BY_DATE_PRIOR"

       ''' <summary>
       ''' When this is Nothing, the public Load, Insert and RemoveAll methods and the private
       ''' Remove helpers exit quietly without touching the database.
       ''' </summary>
       Private moBrokerageDB As Database

       ''' <summary>
       ''' Used in every WHERE clause and QueryDef parameter and written into the Brokerage column
       ''' of each new row, so rows written under one broker name are invisible to an instance using
       ''' another.
       ''' </summary>
       Private msBroker As String

       ''' <summary>
       ''' Only drops the reference to the database; it does not call Close on it. After this, most
       ''' methods return early on the Nothing check, but Update has no such check, so its helpers
       ''' would hit a null reference and fall into their caller's catch.
       ''' </summary>
       Public Sub Dispose() Implements IDisposable.Dispose
           Dim sProc As String = String.Empty

           Try

               moBrokerageDB = Nothing
               GC.SuppressFinalize(Me)

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               ' The When clause runs AlbeTix.FilterNativeException before the stack unwinds; only
               ' when it returns True is the exception logged here, otherwise it propagates to the
               ' caller. sProc is appended to the logged stack text under the native-info heading.
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Takes the next value from the single counter in LastNums, stores value + 1 back, then
       ''' formats it. Month and day are not zero-padded, so counter 57, month 4, day 9 and route
       ''' "R" give "57-49", then the four-digit year, then "-R".
       ''' </summary>
       Public Function CreateOrderNumber(ByVal sRoute As String, ByVal dDate As Date) As String
           Dim sProc As String = String.Empty
           Dim sNum As String

           Try

               Dim oRS As Recordset
               Dim sSQL As String
               Dim iNextNum As Integer

               'Get and update the last order number
               sSQL = "Select [OrderNumber] From LastNums"
               ' A dynaset is needed here because the row is edited in place; the forward-only
               ' recordsets used by the Load methods cannot be edited.
               oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
               ' With an empty LastNums table, iNextNum keeps its default of 0, nothing is written
               ' back, and the result starts with "0-".
               If Not oRS.EOF Then
                   iNextNum = CInt(oRS.Fields("OrderNumber").Value)
                   ' Edit, assign, Update is the DAO order for changing the current row; without
                   ' Update the incremented counter is discarded when the recordset closes.
                   oRS.Edit()
                   oRS.Fields("OrderNumber").Value = iNextNum + 1
                   oRS.Update()
               End If
               oRS.Close()

               'Create a unique order number for the given date/route
               sNum = iNextNum & "-" & dDate.Month & dDate.Day & dDate.Year & "-" & sRoute

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try

           ' If an exception was caught and logged, sNum was never assigned and Nothing is
           ' returned.
           Return sNum
       End Function

       ''' <summary>
       ''' Clears the collection before reading, so a failure part-way through the loop leaves it
       ''' holding only the rows read so far. Each order is keyed in the collection by its own
       ''' OrderNumber taken from the decoded blob, not by the table column.
       ''' </summary>
       Public Sub LoadOpenOrders(ByVal colOpenOrders As IOrderCollection)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub
               If colOpenOrders Is Nothing Then Exit Sub
               colOpenOrders.ClearOrders()

               Dim oOrder As IOrder
               Dim oReader As BinaryReader
               Dim sSQL As String
               Dim oRS As Recordset

               sSQL = "Select [OrderData] From [" & OPEN_ORDERS_TABLE & "] " & _
                      "Where [Brokerage] = '" & SQLFixup(msBroker) & "'"
               ' Forward-only suits a single pass over the blobs; the cursor cannot move back or
               ' edit.
               oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
               Do Until oRS.EOF
                   ' ReadBinaryData turns the OrderData field into a reader; the reader is closed
                   ' at the end of each row, once the order has been decoded and handed to the
                   ' collection.
                   oReader = CDBUtils.ReadBinaryData(oRS.Fields("OrderData"))
                   oOrder = CBinaryUtils.OrderFromBinary(oReader)
                   colOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
                   oReader.Close()
                   oRS.MoveNext()
               Loop
               oRS.Close()
               oRS = Nothing

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Same flow as LoadOpenOrders, but reads the OpenConfirmations table into the given
       ''' collection, keyed by each decoded order's OrderNumber.
       ''' </summary>
       Public Sub LoadOpenConfirmations(ByVal colOpenConfirmations As IOrderCollection)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub
               If colOpenConfirmations Is Nothing Then Exit Sub
               colOpenConfirmations.ClearOrders()

               Dim oOrder As IOrder
               Dim oReader As BinaryReader
               Dim sSQL As String
               Dim oRS As Recordset

               sSQL = "Select [OrderData] From [" & OPEN_CONFIRMATIONS_TABLE & "] " & _
                      "Where [Brokerage] = '" & SQLFixup(msBroker) & "'"
               oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
               Do Until oRS.EOF
                   oReader = CDBUtils.ReadBinaryData(oRS.Fields("OrderData"))
                   oOrder = CBinaryUtils.OrderFromBinary(oReader)
                   colOpenConfirmations.AddOrder(oOrder.OrderNumber, oOrder)
                   oReader.Close()
                   oRS.MoveNext()
               Loop
               oRS.Close()
               oRS = Nothing

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Fills an IOrderHistoryList rather than a keyed collection: HistoricalOrders rows that
       ''' differ only by Event can share an order number, and this list's AddOrder takes the order
       ''' without a key.
       ''' </summary>
       Public Sub LoadHistOrders(ByVal colHistOrders As IOrderHistoryList)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub
               If colHistOrders Is Nothing Then Exit Sub
               colHistOrders.ClearOrders()

               Dim oReader As BinaryReader
               Dim sSQL As String
               Dim oRS As Recordset

               sSQL = "Select [OrderData] From [" & HIST_ORDERS_TABLE & "] " & _
                      "Where [Brokerage] = '" & SQLFixup(msBroker) & "'"
               oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
               Do Until oRS.EOF
                   oReader = CDBUtils.ReadBinaryData(oRS.Fields("OrderData"))
                   colHistOrders.AddOrder(CBinaryUtils.OrderFromBinary(oReader))
                   oReader.Close()
                   oRS.MoveNext()
               Loop
               oRS.Close()
               oRS = Nothing

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Unlike historical orders, historical confirmations go into a keyed IOrderCollection, each
       ''' entry keyed by the decoded order's OrderNumber.
       ''' </summary>
       Public Sub LoadHistConfirmations(ByVal colHistConfirmations As IOrderCollection)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub
               If colHistConfirmations Is Nothing Then Exit Sub
               colHistConfirmations.ClearOrders()

               Dim oOrder As IOrder
               Dim oReader As BinaryReader
               Dim sSQL As String
               Dim oRS As Recordset

               sSQL = "Select [OrderData] From [" & HIST_CONFIRMATIONS_TABLE & "] " & _
                      "Where [Brokerage] = '" & SQLFixup(msBroker) & "'"
               oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
               Do Until oRS.EOF
                   oReader = CDBUtils.ReadBinaryData(oRS.Fields("OrderData"))
                   oOrder = CBinaryUtils.OrderFromBinary(oReader)
                   colHistConfirmations.AddOrder(oOrder.OrderNumber, oOrder)
                   oReader.Close()
                   oRS.MoveNext()
               Loop
               oRS.Close()
               oRS = Nothing

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Routes by flags: historical with confirmation goes to InsertHistoricalConfirmation,
       ''' historical alone to InsertHistoricalOrder, and any non-historical order to InsertOpen,
       ''' where bConfirmation picks the open table. A Nothing order or database is ignored.
       ''' </summary>
       Public Sub Insert(ByVal oOrder As IOrder, ByVal bHistorical As Boolean, ByVal bConfirmation As Boolean)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub
               If oOrder Is Nothing Then Exit Sub

               If bHistorical Then
                   If bConfirmation Then
                       InsertHistoricalConfirmation(oOrder)
                   Else
                       InsertHistoricalOrder(oOrder)
                   End If
               Else
                   InsertOpen(oOrder, bConfirmation)
               End If

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Unlike Insert, this checks neither the order nor the database for Nothing before routing;
       ''' either being Nothing raises inside the helper and ends in this catch.
       ''' </summary>
       Public Sub Update(ByVal oOrder As IOrder, ByVal bHistorical As Boolean, ByVal bConfirmation As Boolean)
           Dim sProc As String = String.Empty

           Try

               If bHistorical Then
                   UpdateHistorical(oOrder, bConfirmation)
               Else
                   UpdateOpen(oOrder, bConfirmation)
               End If

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Same routing as Insert. The Remove helpers check the database themselves but not the
       ''' order, so a Nothing order raises when its properties are read.
       ''' </summary>
       Public Sub Remove(ByVal oOrder As IOrder, ByVal bHistorical As Boolean, ByVal bConfirmation As Boolean)
           Dim sProc As String = String.Empty

           Try

               If bHistorical Then
                   If bConfirmation Then
                       RemoveHistoricalConfirmation(oOrder)
                   Else
                       RemoveHistoricalOrder(oOrder)
                   End If
               Else
                   RemoveOpen(oOrder, bConfirmation)
               End If

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Runs the by-account delete on all four tables in turn, which needs the _DELETE_BY_ACCOUNT
       ''' QueryDefs from SetupQueryDefs called with both False and True. There is no transaction:
       ''' if a lookup or Execute fails, the tables already handled stay purged and the rest are
       ''' untouched.
       ''' </summary>
       Public Sub RemoveAllByAccount(ByVal sAccountName As String)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub

               Dim oQD As QueryDef

               ' The name is built from the raw table constant, matching the name SetupQueryDefs
               ' creates from the same constant.
               oQD = moBrokerageDB.QueryDefs.Item(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
               With oQD
                   .Parameters("parBrokerage").Value = msBroker
                   .Parameters("parAccountName").Value = sAccountName
                   .Execute()
               End With

               oQD = moBrokerageDB.QueryDefs.Item(HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
               With oQD
                   .Parameters("parBrokerage").Value = msBroker
                   .Parameters("parAccountName").Value = sAccountName
                   .Execute()
               End With

               oQD = moBrokerageDB.QueryDefs.Item(OPEN_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
               With oQD
                   .Parameters("parBrokerage").Value = msBroker
                   .Parameters("parAccountName").Value = sAccountName
                   .Execute()
               End With

               oQD = moBrokerageDB.QueryDefs.Item(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
               With oQD
                   .Parameters("parBrokerage").Value = msBroker
                   .Parameters("parAccountName").Value = sAccountName
                   .Execute()
               End With

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Deletes every row for this broker from all four tables using the _DELETE_ALL QueryDefs;
       ''' as in RemoveAllByAccount, a failure part-way leaves the earlier tables emptied.
       ''' </summary>
       Public Sub RemoveAll()
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub

               Dim oQD As QueryDef

               oQD = moBrokerageDB.QueryDefs.Item(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_ALL)
               oQD.Parameters("parBrokerage").Value = msBroker
               oQD.Execute()
               oQD = moBrokerageDB.QueryDefs.Item(HIST_ORDERS_TABLE & QUERYDEF_DELETE_ALL)
               oQD.Parameters("parBrokerage").Value = msBroker
               oQD.Execute()
               oQD = moBrokerageDB.QueryDefs.Item(OPEN_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_ALL)
               oQD.Parameters("parBrokerage").Value = msBroker
               oQD.Execute()
               oQD = moBrokerageDB.QueryDefs.Item(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_ALL)
               oQD.Parameters("parBrokerage").Value = msBroker
               oQD.Execute()

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Purges only the two historical tables. The stored query compares with &lt;=, so rows
       ''' dated exactly dDatePrior are removed too, not only earlier ones.
       ''' </summary>
       Public Sub RemoveAllHistoricalPriorTo(ByVal dDatePrior As Date)
           Dim sProc As String = String.Empty

           Try

               If moBrokerageDB Is Nothing Then Exit Sub

               Dim oQD As QueryDef

               oQD = moBrokerageDB.QueryDefs.Item(HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_DATE)
               oQD.Parameters("parBrokerage").Value = msBroker
               ' Passed as a Date value, the same form written to [Date] on insert, so both
               ' sides of the comparison are built alike.
               oQD.Parameters("parDatePrior").Value = dDatePrior
               oQD.Execute()
               oQD = moBrokerageDB.QueryDefs.Item(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_DATE)
               oQD.Parameters("parBrokerage").Value = msBroker
               oQD.Parameters("parDatePrior").Value = dDatePrior
               oQD.Execute()

           Catch ex As Exception When AlbeTix.FilterNativeException(IntPtr.Zero, sProc)
               AlbeTix.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, False)
           End Try
       End Sub

       ''' <summary>
       ''' Rebuilds the seven delete QueryDefs for one family of tables: orders when bConfirmation
       ''' is False, confirmations when True. Calling it once with each value gives all fourteen
       ''' names that the Remove and purge methods look up.
       ''' </summary>
       Private Sub SetupQueryDefs(ByVal bConfirmation As Boolean)
           ' Existing QueryDefs with the same names are dropped first, because CreateQueryDef
           ' fails on a name already in the database.
           ClearQueryDefs(bConfirmation)

           Dim sDeleteOpenSQL As String
           Dim sDeleteHistSQL As String
           Dim sDeleteAllOpenSQL As String
           Dim sDeleteAllHistSQL As String
           Dim sDeleteByAccountOpenSQL As String
           Dim sDeleteByAccountHistSQL As String
           Dim sDeleteHistByDateSQL As String
           Dim sOpenTable As String
           Dim sHistTable As String

           ' IIf picks the table name for the family; its Object result is passed on to SQLFixup
           ' as is, relying on Option Strict Off.
           sOpenTable = SQLFixup(IIf(bConfirmation, OPEN_CONFIRMATIONS_TABLE, OPEN_ORDERS_TABLE))
           sHistTable = SQLFixup(IIf(bConfirmation, HIST_CONFIRMATIONS_TABLE, HIST_ORDERS_TABLE))
           'Build the open delete querydef
           sDeleteOpenSQL = "Parameters [parBrokerage] Text, [parAccountName] Text," & _
                            "            [parOrderNumber] Text, [parSymbol] Text, [parCountry] Text," & _
                            "            [parExchange] Text, [parSymbolType] Int," & _
                            "            [parDate] Date; " & _
                            "Delete From [" & SQLFixup(sOpenTable) & "] " & _
                            "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " & _
                            "      [OrderNumber] = [parOrderNumber] AND [Symbol] = [parSymbol] AND " & _
                            "      [Country] = [parCountry] AND [Exchange] = [parExchange] AND " & _
                            "      [SymbolType] = [parSymbolType] AND [Date] = [parDate];"

           ' Historical confirmations have no Event column, so for bConfirmation True both IIf
           ' calls drop the Event part. The text then ends "[parDate] Date;" and "[Date] =
           ' [parDate];" instead of adding ", [parEvent] Int; " and " AND [Event] = [parEvent];".
           sDeleteHistSQL = "Parameters [parBrokerage] Text, [parAccountName] Text," & _
                            "            [parOrderNumber] Text, [parSymbol] Text, [parCountry] Text," & _
                            "            [parExchange] Text, [parSymbolType] Int," & _
                            "            [parDate] Date" & _
                            CStr(IIf(bConfirmation, ";", ", [parEvent] Int; ")) & _
                            "Delete From [" & SQLFixup(sHistTable) & "] " & _
                            "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " & _
                            "      [OrderNumber] = [parOrderNumber] AND [Symbol] = [parSymbol] AND " & _
                            "      [Country] = [parCountry] AND [Exchange] = [parExchange] AND " & _
                            "      [SymbolType] = [parSymbolType] AND [Date] = [parDate]" & _
                            CStr(IIf(bConfirmation, ";", " AND [Event] = [parEvent];"))

           ' Both by-account deletes ignore order number, symbol and date, so every row of that
           ' account under this broker goes.
           sDeleteByAccountOpenSQL = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
                                     "Delete From [" & SQLFixup(sOpenTable) & "] " & _
                                     "Where [Brokerage] = [parBrokerage] AND " & _
                                           "[AccountName] = [parAccountName];"

           sDeleteByAccountHistSQL = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
                                     "Delete From [" & SQLFixup(sHistTable) & "] " & _
                                     "Where [Brokerage] = [parBrokerage] AND " & _
                                           "[AccountName] = [parAccountName];"

           sDeleteAllOpenSQL = "Parameters [parBrokerage] Text; " & _
                               "Delete From [" & SQLFixup(sOpenTable) & "] " & _
                               "Where [Brokerage] = [parBrokerage];"

           sDeleteAllHistSQL = "Parameters [parBrokerage] Text; " & _
                               "Delete From [" & SQLFixup(sHistTable) & "] " & _
                               "Where [Brokerage] = [parBrokerage];"

           ' Built for the historical table only; open tables have no date purge.
           sDeleteHistByDateSQL = "Parameters [parBrokerage] Text, [parDatePrior] Date; " & _
                                  "Delete From [" & SQLFixup(sHistTable) & "] " & _
                                  "Where [Brokerage] = [parBrokerage] AND " & _
                                        "[Date] <= [parDatePrior];"

           ' Names are the table name plus suffix, e.g. "HistoricalOrders_DELETE_HIST" or, with
           ' bConfirmation True, "OpenConfirmations_DELETE_BY_ACCOUNT".
           moBrokerageDB.CreateQueryDef(sOpenTable & QUERYDEF_DELETE_OPEN, sDeleteOpenSQL)
           moBrokerageDB.CreateQueryDef(sHistTable & QUERYDEF_DELETE_HIST, sDeleteHistSQL)
           moBrokerageDB.CreateQueryDef(sOpenTable & QUERYDEF_DELETE_ALL, sDeleteAllOpenSQL)
           moBrokerageDB.CreateQueryDef(sHistTable & QUERYDEF_DELETE_ALL, sDeleteAllHistSQL)
           moBrokerageDB.CreateQueryDef(sOpenTable & QUERYDEF_DELETE_BY_ACCOUNT, sDeleteByAccountOpenSQL)
           moBrokerageDB.CreateQueryDef(sHistTable & QUERYDEF_DELETE_BY_ACCOUNT, sDeleteByAccountHistSQL)
           moBrokerageDB.CreateQueryDef(sHistTable & QUERYDEF_DELETE_BY_DATE, sDeleteHistByDateSQL)
       End Sub

       ''' <summary>
       ''' Walks the QueryDefs collection and deletes any of the seven names for the chosen family,
       ''' compared without regard to case. Others are left alone.
       ''' </summary>
       Private Sub ClearQueryDefs(ByVal bNotification As Boolean)
           Dim lIndex As Integer
           Dim sOpen As String
           Dim sHist As String

           sOpen = SQLFixup(IIf(bNotification, OPEN_CONFIRMATIONS_TABLE, OPEN_ORDERS_TABLE))
           sHist = SQLFixup(IIf(bNotification, HIST_CONFIRMATIONS_TABLE, HIST_ORDERS_TABLE))

           ' Count is read again on each pass because a Delete shrinks the collection.
           Do Until lIndex >= moBrokerageDB.QueryDefs.Count
               If (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sOpen & QUERYDEF_DELETE_OPEN, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sHist & QUERYDEF_DELETE_HIST, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sOpen & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sHist & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sOpen & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sHist & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0) Or _
                  (StrComp(moBrokerageDB.QueryDefs.Item(lIndex).Name, sHist & QUERYDEF_DELETE_BY_DATE, CompareMethod.Text) = 0) Then
                   ' The index is not advanced after a delete: the next QueryDef slides into the
                   ' same position, and advancing would skip it.
                   moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs.Item(lIndex).Name)
               Else
                   lIndex = lIndex + 1
               End If
           Loop
       End Sub

       ''' <summary>
       ''' First deletes any row that matches the order on all eight key columns, then looks up by
       ''' broker and order number alone. It adds a row only if that lookup is empty; so a leftover
       ''' row with the same order number but another account, symbol or date blocks the insert and
       ''' is not overwritten.
       ''' </summary>
       Private Sub InsertOpen(ByVal oOrder As IOrder, ByVal bConfirmation As Boolean)
           RemoveOpen(oOrder, bConfirmation)

           Dim oRS As Recordset
           Dim sSQL As String
           Dim oStream As MemoryStream
           Dim oWriter As BinaryWriter
           Dim sFullTable As String

           sFullTable = SQLFixup(CStr(IIf(bConfirmation, OPEN_CONFIRMATIONS_TABLE, OPEN_ORDERS_TABLE)))
           sSQL = "Select * From [" & sFullTable & "] " & _
                  "Where [Brokerage] = '" & SQLFixup(msBroker) & "' AND " & _
                  "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "'"

           oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
           If oRS.EOF Then
               ' The order is serialized into an in-memory stream first, and AppendBinaryData
               ' copies that stream into the OrderData field before Update commits the new row.
               oStream = New MemoryStream
               oWriter = New BinaryWriter(oStream)
               CBinaryUtils.OrderToBinary(oOrder, oWriter)
               oRS.AddNew()
               oRS.Fields("Brokerage").Value = msBroker
               oRS.Fields("AccountName").Value = oOrder.AccountName
               oRS.Fields("OrderNumber").Value = oOrder.OrderNumber
               oRS.Fields("Symbol").Value = oOrder.Symbol
               oRS.Fields("Country").Value = oOrder.Country
               oRS.Fields("Exchange").Value = oOrder.Exchange
               oRS.Fields("SymbolType").Value = oOrder.SymbolType
               oRS.Fields("Periodicity").Value = oOrder.Periodicity
               oRS.Fields("Compression").Value = oOrder.Compression
               ' Stored as a Date value; the delete queries and date purge pass the date the
               ' same way, and the # literals use DateFormatToUS, which Jet reads month first.
               oRS.Fields("Date").Value = oOrder.OrderDate
               CDBUtils.AppendBinaryData(oStream, oRS.Fields("OrderData"))
               oRS.Update()
               ' Closing the BinaryWriter also closes the MemoryStream beneath it, so this must
               ' follow AppendBinaryData and Update.
               oWriter.Close()
           End If
           oRS.Close()
           oRS = Nothing
       End Sub

       ''' <summary>
       ''' Deletes the exact match (all keys including Event) through the stored QueryDef, then
       ''' always adds a new row. The filtered recordset is opened only as a dynaset to call AddNew
       ''' on; its rows are never checked, so this acts as a replace rather than a conditional
       ''' insert.
       ''' </summary>
       Private Sub InsertHistoricalOrder(ByVal oOrder As IOrder)
           RemoveHistoricalOrder(oOrder)

           Dim oRS As Recordset
           Dim oStream As MemoryStream
           Dim oWriter As BinaryWriter
           Dim sSQL As String
           Dim sFullTable As String

           sFullTable = SQLFixup(HIST_ORDERS_TABLE)
           sSQL = "Select * From [" & sFullTable & "] " & _
                   "Where [Brokerage] = '" & SQLFixup(msBroker) & "' AND " & _
                   "      [AccountName] = '" & SQLFixup(oOrder.AccountName) & "' AND " & _
                   "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "' AND " & _
                   "      [Symbol] = '" & SQLFixup(oOrder.Symbol) & "' AND " & _
                   "      [Country] = '" & SQLFixup(oOrder.Country) & "' AND " & _
                   "      [Exchange] = '" & SQLFixup(oOrder.Exchange) & "' AND " & _
                   "      [SymbolType] = " & CInt(oOrder.SymbolType) & " AND " & _
                   "      [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "# AND " & _
                   "      [Event] = " & CInt(oOrder.OrderEvent)

           oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
           oStream = New MemoryStream
           oWriter = New BinaryWriter(oStream)
           CBinaryUtils.OrderToBinary(oOrder, oWriter)
           oRS.AddNew()
           oRS.Fields("Brokerage").Value = msBroker
           oRS.Fields("AccountName").Value = oOrder.AccountName
           oRS.Fields("OrderNumber").Value = oOrder.OrderNumber
           oRS.Fields("Symbol").Value = oOrder.Symbol
           oRS.Fields("Country").Value = oOrder.Country
           oRS.Fields("Exchange").Value = oOrder.Exchange
           oRS.Fields("SymbolType").Value = oOrder.SymbolType
           oRS.Fields("Periodicity").Value = oOrder.Periodicity
           oRS.Fields("Compression").Value = oOrder.Compression
           oRS.Fields("Date").Value = oOrder.OrderDate
           ' Event is the extra key that separates several historical rows for the same order; the
           ' matching delete and lookup both include it.
           oRS.Fields("Event").Value = oOrder.OrderEvent
           CDBUtils.AppendBinaryData(oStream, oRS.Fields("OrderData"))
           oRS.Update()
           oWriter.Close()
           oRS.Close()
           oRS = Nothing
       End Sub

       ''' <summary>
       ''' Same replace-then-add flow as InsertHistoricalOrder, on the confirmations table and
       ''' without the Event column, so an exact-key match is deleted on all eight columns and a new
       ''' row is always added.
       ''' </summary>
       Private Sub InsertHistoricalConfirmation(ByVal oOrder As IOrder)
           RemoveHistoricalConfirmation(oOrder)

           Dim oRS As Recordset
           Dim oStream As MemoryStream
           Dim oWriter As BinaryWriter
           Dim sSQL As String
           Dim sFullTable As String

           sFullTable = SQLFixup(HIST_CONFIRMATIONS_TABLE)
           sSQL = "Select * From [" & sFullTable & "] " & _
                   "Where [Brokerage] = '" & SQLFixup(msBroker) & "' AND " & _
                   "      [AccountName] = '" & SQLFixup(oOrder.AccountName) & "' AND " & _
                   "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "' AND " & _
                   "      [Symbol] = '" & SQLFixup(oOrder.Symbol) & "' AND " & _
                   "      [Country] = '" & SQLFixup(oOrder.Country) & "' AND " & _
                   "      [Exchange] = '" & SQLFixup(oOrder.Exchange) & "' AND " & _
                   "      [SymbolType] = " & CInt(oOrder.SymbolType) & " AND " & _
                   "      [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "#"

           oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
           oStream = New MemoryStream
           oWriter = New BinaryWriter(oStream)
           CBinaryUtils.OrderToBinary(oOrder, oWriter)
           oRS.AddNew()
           oRS.Fields("Brokerage").Value = msBroker
           oRS.Fields("AccountName").Value = oOrder.AccountName
           oRS.Fields("OrderNumber").Value = oOrder.OrderNumber
           oRS.Fields("Symbol").Value = oOrder.Symbol
           oRS.Fields("Country").Value = oOrder.Country
           oRS.Fields("Exchange").Value = oOrder.Exchange
           oRS.Fields("SymbolType").Value = oOrder.SymbolType
           oRS.Fields("Periodicity").Value = oOrder.Periodicity
           oRS.Fields("Compression").Value = oOrder.Compression
           oRS.Fields("Date").Value = oOrder.OrderDate
           CDBUtils.AppendBinaryData(oStream, oRS.Fields("OrderData"))
           oRS.Update()
           oWriter.Close()
           oRS.Close()
           oRS = Nothing
       End Sub

       ''' <summary>
       ''' Finds the row by broker and order number alone and rewrites its key columns and blob from
       ''' the order; Brokerage is left as stored. If no row matches, nothing is written, and if
       ''' several match, only the first is changed.
       ''' </summary>
       Private Sub UpdateOpen(ByVal oOrder As IOrder, ByVal bNotification As Boolean)
           Dim sFullTable As String = SQLFixup(CStr(IIf(bNotification, OPEN_CONFIRMATIONS_TABLE, OPEN_ORDERS_TABLE)))
           Dim sSQL As String = "Select * From [" & sFullTable & "] " & _
                                "Where [Brokerage] = '" & SQLFixup(msBroker) & "' AND " & _
                                "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "'"
           Dim oRS As Recordset
           Dim oStream As MemoryStream
           Dim oWriter As BinaryWriter

           oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
           If Not oRS.EOF Then
               oStream = New MemoryStream
               oWriter = New BinaryWriter(oStream)
               CBinaryUtils.OrderToBinary(oOrder, oWriter)
               ' Edit puts the current row in edit mode; the new blob replaces OrderData through
               ' AppendBinaryData before Update saves it.
               oRS.Edit()
               oRS.Fields("AccountName").Value = oOrder.AccountName
               oRS.Fields("OrderNumber").Value = oOrder.OrderNumber
               oRS.Fields("Symbol").Value = oOrder.Symbol
               oRS.Fields("Country").Value = oOrder.Country
               oRS.Fields("Exchange").Value = oOrder.Exchange
               oRS.Fields("SymbolType").Value = oOrder.SymbolType
               oRS.Fields("Periodicity").Value = oOrder.Periodicity
               oRS.Fields("Compression").Value = oOrder.Compression
               oRS.Fields("Date").Value = oOrder.OrderDate
               CDBUtils.AppendBinaryData(oStream, oRS.Fields("OrderData"))
               oRS.Update()
               oWriter.Close()
           End If
           oRS.Close()
           oRS = Nothing
       End Sub

       ''' <summary>
       ''' Filters on every key column plus Event, so only a row whose keys already equal the
       ''' order's is found. Because the keys matched, only the OrderData blob is rewritten; if no
       ''' row matches, nothing happens.
       ''' </summary>
       Private Sub UpdateHistorical(ByVal oOrder As IOrder, ByVal bNotification As Boolean)
           Dim sFullTable As String = SQLFixup(CStr(IIf(bNotification, HIST_CONFIRMATIONS_TABLE, HIST_ORDERS_TABLE)))
           Dim sSQL As String = "Select [OrderData] From [" & sFullTable & "] " & _
                                "Where [Brokerage] = '" & SQLFixup(msBroker) & "' AND " & _
                                "      [AccountName] = '" & SQLFixup(oOrder.AccountName) & "' AND " & _
                                "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "' AND " & _
                                "      [Symbol] = '" & SQLFixup(oOrder.Symbol) & "' AND " & _
                                "      [Country] = '" & SQLFixup(oOrder.Country) & "' AND " & _
                                "      [Exchange] = '" & SQLFixup(oOrder.Exchange) & "' AND " & _
                                "      [SymbolType] = " & CInt(oOrder.SymbolType) & " AND " & _
                                "      [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "# AND " & _
                                "      [Event] = " & CInt(oOrder.OrderEvent)
           Dim oRS As Recordset
           Dim oStream As MemoryStream
           Dim oWriter As BinaryWriter

           oRS = moBrokerageDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
           If Not oRS.EOF Then
               oStream = New MemoryStream
               oWriter = New BinaryWriter(oStream)
               CBinaryUtils.OrderToBinary(oOrder, oWriter)
               oRS.Edit()
               CDBUtils.AppendBinaryData(oStream, oRS.Fields("OrderData"))
               oRS.Update()
               oWriter.Close()
           End If
           oRS.Close()
           oRS = Nothing
       End Sub

       ''' <summary>
       ''' Fills all nine parameters of HistoricalOrders_DELETE_HIST, including Event, and executes
       ''' it, so exactly the rows equal to this order on every key are removed. It throws if
       ''' SetupQueryDefs(False) has not created that QueryDef.
       ''' </summary>
       Private Sub RemoveHistoricalOrder(ByVal oOrder As IOrder)
           If moBrokerageDB Is Nothing Then Exit Sub

           Dim oQD As QueryDef
           Dim sFullTable As String = SQLFixup(HIST_ORDERS_TABLE)

           oQD = moBrokerageDB.QueryDefs.Item(sFullTable & QUERYDEF_DELETE_HIST)
           oQD.Parameters("parBrokerage").Value = msBroker
           oQD.Parameters("parAccountName").Value = oOrder.AccountName
           oQD.Parameters("parOrderNumber").Value = oOrder.OrderNumber
           oQD.Parameters("parSymbol").Value = oOrder.Symbol
           oQD.Parameters("parCountry").Value = oOrder.Country
           oQD.Parameters("parExchange").Value = oOrder.Exchange
           oQD.Parameters("parSymbolType").Value = oOrder.SymbolType
           oQD.Parameters("parDate").Value = oOrder.OrderDate
           oQD.Parameters("parEvent").Value = oOrder.OrderEvent
           oQD.Execute()
       End Sub

       ''' <summary>
       ''' The confirmations version of the historical delete declares no parEvent, so only eight
       ''' parameters are set here; setting parEvent would fail because that parameter does not
       ''' exist in this QueryDef.
       ''' </summary>
       Private Sub RemoveHistoricalConfirmation(ByVal oOrder As IOrder)
           If moBrokerageDB Is Nothing Then Exit Sub

           Dim oQD As QueryDef
           Dim sFullTable As String = SQLFixup(HIST_CONFIRMATIONS_TABLE)

           oQD = moBrokerageDB.QueryDefs.Item(sFullTable & QUERYDEF_DELETE_HIST)
           oQD.Parameters("parBrokerage").Value = msBroker
           oQD.Parameters("parAccountName").Value = oOrder.AccountName
           oQD.Parameters("parOrderNumber").Value = oOrder.OrderNumber
           oQD.Parameters("parSymbol").Value = oOrder.Symbol
           oQD.Parameters("parCountry").Value = oOrder.Country
           oQD.Parameters("parExchange").Value = oOrder.Exchange
           oQD.Parameters("parSymbolType").Value = oOrder.SymbolType
           oQD.Parameters("parDate").Value = oOrder.OrderDate
           oQD.Execute()
       End Sub

       ''' <summary>
       ''' Uses the _DELETE_OPEN QueryDef of whichever open table bNotification selects; all eight
       ''' key parameters must equal the stored row for it to be removed.
       ''' </summary>
       Private Sub RemoveOpen(ByVal oOrder As IOrder, ByVal bNotification As Boolean)
           If moBrokerageDB Is Nothing Then Exit Sub

           Dim oQD As QueryDef
           Dim sFullTable As String = SQLFixup(CStr(IIf(bNotification, OPEN_CONFIRMATIONS_TABLE, OPEN_ORDERS_TABLE)))

           oQD = moBrokerageDB.QueryDefs.Item(sFullTable & QUERYDEF_DELETE_OPEN)
           oQD.Parameters("parBrokerage").Value = msBroker
           oQD.Parameters("parAccountName").Value = oOrder.AccountName
           oQD.Parameters("parOrderNumber").Value = oOrder.OrderNumber
           oQD.Parameters("parSymbol").Value = oOrder.Symbol
           oQD.Parameters("parCountry").Value = oOrder.Country
           oQD.Parameters("parExchange").Value = oOrder.Exchange
           oQD.Parameters("parSymbolType").Value = oOrder.SymbolType
           oQD.Parameters("parDate").Value = oOrder.OrderDate
           oQD.Execute()
       End Sub

   End Class
