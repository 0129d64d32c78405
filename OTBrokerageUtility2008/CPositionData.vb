' Stores and loads trading positions for one brokerage in a DAO (Jet) database, keeping open and
' historical positions in two tables whose rows hold key columns plus a serialized PositionData
' blob. CPositionData's public methods check their inputs, route to private helpers by the
' bHistorical flag, and catch failures through the FilterNativeException filter and LogError.
' Writes serialize a position with CBinaryUtils.PositionToBinary into a memory stream, and loads
' read each blob back through ReadBinaryData and CBinaryUtils.PositionFromBinary. Deletes run
' through six stored parameterized queries that SetupQueryDefs creates, so those must exist before
' any Remove, Insert, RemoveAll or RemoveAllByAccount call. CPositionHistoryList is an ArrayList
' that LoadHistPositions can fill through its IPositionHistoryList interface.
#Region " Imports "
Imports System.Collections.Generic
Imports OTBrokerageUtility2008.CDBUtils
Imports AlbeTix
Imports AlbeTix.modOTError
Imports OTUtility2008.modDBUtils
Imports dao
Imports System.IO
#End Region

#Region " Position Data Class "
''' <summary>
''' Caught exceptions are logged and not rethrown, so a caller cannot tell from a normal return
''' whether a load or write succeeded; exceptions the When filter rejects still propagate to the
''' caller.
''' </summary>
Public Class CPositionData
    Implements IDisposable

#Region " Constants "
    ''' <summary>
    ''' Both table names are also the prefixes of the stored delete queries, so OPEN_POSITIONS_TABLE
    ''' &amp; QUERYDEF_DELETE gives the query name "OpenPositions_DELETE". The SELECT statements
    ''' spell the same names inline, so renaming a table means changing both places.
    ''' </summary>
    Private Const OPEN_POSITIONS_TABLE As String = "OpenPositions"
    Private Const HIST_POSITIONS_TABLE As String = "HistoricalPositions"

    ''' <summary>
    ''' Suffixes appended to a table name to name its three stored delete queries: one row by full
    ''' key, every row of the brokerage, and every row of one account in the brokerage.
    ''' </summary>
    Private Const QUERYDEF_DELETE As String = "_DELETE"
    Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
    Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"
#End Region

#Region " Private Member Variables "

    ''' <summary>
    ''' Brokerage name that scopes every read, write and delete in this class, so one database can
    ''' hold rows for several brokerages while this instance touches only rows whose Brokerage
    ''' column equals it.
    ''' </summary>
    Private msBroker As String

    ''' <summary>
    ''' DAO database holding both position tables and the stored delete queries. The Load methods,
    ''' RemoveAll, RemoveAllByAccount and the private Remove helpers return without doing anything
    ''' when it is Nothing.
    ''' </summary>
    Private moBrokerageDB As DAO.Database

#End Region

#Region " IDisposable implementation "

    ''' <summary>
    ''' Only drops this object's reference to the database; it does not call Close on it. After
    ''' Dispose, the methods that test moBrokerageDB for Nothing silently do nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        Const sPROCEDURE As String = "Dispose"

        Dim sNative As String = String.Empty

        Try

            moBrokerageDB = Nothing

            GC.SuppressFinalize(Me)

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

#End Region

#Region " Public Interface Method Implementation "

    ''' <summary>
    ''' Replaces the collection's contents with every open position stored for msBroker. Each row's
    ''' PositionData blob carries the whole position, so only that column is read and deserialized.
    ''' </summary>
    Public Sub LoadOpenPositions(ByVal colPositions As IPositionCollection)

        Const sPROCEDURE As String = "LoadOpenPositions"

        Dim sNative As String = String.Empty

        Try

            If moBrokerageDB Is Nothing Then Exit Sub
            If colPositions Is Nothing Then Exit Sub

            ' The collection is cleared before the query runs, so if opening the recordset or
            ' decoding a row fails, the caller is left with an empty or partly filled collection
            ' rather than its old contents.
            colPositions.ClearPositions()

            Dim sSQL As String
            Dim rsRecords As DAO.Recordset
            Dim binData As BinaryReader
            Dim oPosition As IPosition

            ' The broker name goes through SQLFixup before being concatenated into the string
            ' literal. There is no Order By, so positions arrive in whatever order Jet returns
            ' them.
            sSQL = "Select [PositionData] From [OpenPositions] Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "'"

            ' A forward-only recordset is enough because rows are visited once, front to back.
            rsRecords = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)

            While Not rsRecords.EOF

                ' ReadBinaryData gives a BinaryReader over the field's bytes, and
                ' PositionFromBinary reads them back in the layout PositionToBinary wrote during
                ' Insert or Update.
                binData = ReadBinaryData(rsRecords.Fields("PositionData"))
                oPosition = CBinaryUtils.PositionFromBinary(binData)

                colPositions.AddPosition(oPosition)

                ' Each row gets its own reader, closed once its position has been built and added.
                binData.Close()

                rsRecords.MoveNext()

            End While

            rsRecords.Close()
            rsRecords = Nothing

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as LoadOpenPositions, but reading the HistoricalPositions table into an
    ''' IPositionHistoryList, which it clears first.
    ''' </summary>
    Public Sub LoadHistPositions(ByVal colPositions As IPositionHistoryList)

        Const sPROCEDURE As String = "LoadHistPositions"

        Dim sNative As String = String.Empty

        Try

            If moBrokerageDB Is Nothing Then Exit Sub
            If colPositions Is Nothing Then Exit Sub

            colPositions.ClearPositions()

            Dim sSQL As String
            Dim rsRecords As DAO.Recordset
            Dim binData As BinaryReader
            Dim oPosition As IPosition

            sSQL = "Select [PositionData] From [HistoricalPositions] Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "'"

            rsRecords = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)

            While Not rsRecords.EOF

                binData = ReadBinaryData(rsRecords.Fields("PositionData"))
                oPosition = CBinaryUtils.PositionFromBinary(binData)

                colPositions.AddPosition(oPosition)

                binData.Close()

                rsRecords.MoveNext()

            End While

            rsRecords.Close()
            rsRecords = Nothing

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    ''' <summary>
    ''' Both helpers delete any row with the same key before adding one, so Insert acts as an
    ''' upsert: inserting the same position twice leaves a single row.
    ''' </summary>
    Public Sub Insert(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)

        Const sPROCEDURE As String = "Insert"

        Dim sNative As String = String.Empty

        Try

            If bHistorical Then
                InsertHistoricalPosition(oPosition)
            Else
                InsertOpenPosition(oPosition)
            End If

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the stored data of an existing row only; when no row matches the position's key,
    ''' nothing is written and no row is added.
    ''' </summary>
    Public Sub Update(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)

        Const sPROCEDURE As String = "Update"

        Dim sNative As String = String.Empty

        Try

            If bHistorical Then
                UpdateHistoricalPosition(oPosition)
            Else
                UpdateOpenPosition(oPosition)
            End If

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the row matching the position's key through the stored _DELETE query of the chosen
    ''' table; the historical key also includes EntryDate.
    ''' </summary>
    Public Sub Remove(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)

        Const sPROCEDURE As String = "Remove"

        Dim sNative As String = String.Empty

        Try

            If bHistorical Then
                RemoveHistoricalPosition(oPosition)
            Else
                RemoveOpenPosition(oPosition)
            End If

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    'This method removes all historical and open positions from a given account
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)

        Const sPROCEDURE As String = "RemoveAllByAccount"

        Dim sNative As String = String.Empty

        Try

            If moBrokerageDB Is Nothing Then Exit Sub

            Dim qdDelete As QueryDef

            ' Both by-account queries filter on Brokerage and AccountName only, so every symbol
            ' the account holds is removed. The open table goes first; if that Execute throws, the
            ' historical table is left untouched.
            qdDelete = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            qdDelete.Parameters("parBrokerage").Value = msBroker
            qdDelete.Parameters("parAccountName").Value = sAccountName
            qdDelete.Execute()

            qdDelete = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            qdDelete.Parameters("parBrokerage").Value = msBroker
            qdDelete.Parameters("parAccountName").Value = sAccountName
            qdDelete.Execute()

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    ''' <summary>
    ''' Clears both tables only for msBroker; rows of other brokerages in the same database stay.
    ''' Open rows are deleted first, then historical ones.
    ''' </summary>
    Public Sub RemoveAll()

        Const sPROCEDURE As String = "RemoveAll"

        Dim sNative As String = String.Empty

        Try

            If moBrokerageDB Is Nothing Then Exit Sub

            Dim qdDelete As QueryDef

            qdDelete = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL)
            qdDelete.Parameters("parBrokerage").Value = msBroker
            qdDelete.Execute()

            qdDelete = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL)
            qdDelete.Parameters("parBrokerage").Value = msBroker
            qdDelete.Execute()

        Catch exThis As Exception When FilterNativeException(IntPtr.Zero, sNative)

            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

#End Region

#Region " Utility Methods "

    ''' <summary>
    ''' Creates the six parameterized delete queries that the Remove methods look up by name. Each
    ''' Jet query's Parameters clause declares typed parameters that callers fill through
    ''' QueryDef.Parameters, so those values are never quoted into SQL text.
    ''' </summary>
    Private Sub SetupQueryDefs()

        ' Older queries with these names are deleted first, because creating a QueryDef under a
        ' name that already exists in the database fails.
        ClearQueryDefs()

        Dim sDeleteOpen As String
        Dim sDeleteOpenByAcct As String
        Dim sDeleteAllOpen As String
        Dim sDeleteHist As String
        Dim sDeleteHistByAcct As String
        Dim sDeleteAllHist As String

        'Delete From Open SQL
        sDeleteOpen = "Parameters [parBrokerage] Text, [parAccountName] Text, " & _
             "           [parSymbol] Text, [parCountry] Text, " & _
             "           [parExchange] Text, [parSymbolType] Int; " & _
             "Delete From [" & modDBUtils.SQLFixup(OPEN_POSITIONS_TABLE) & "] " & _
             "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " & _
             "      [Symbol] = [parSymbol] AND [Country] = [parCountry] AND " & _
             "      [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType];"

        'Delete From Hist SQL
        sDeleteHist = "Parameters [parBrokerage] Text, [parAccountName] Text, " & _
             "           [parSymbol] Text, [parCountry] Text, " & _
             "           [parExchange] Text, [parSymbolType] Int, " & _
             "           [parEntryDate] Date; " & _
             "Delete From [" & modDBUtils.SQLFixup(HIST_POSITIONS_TABLE) & "] " & _
             "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " & _
             "      [Symbol] = [parSymbol] AND [Country] = [parCountry] AND " & _
             "      [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] AND " & _
             "      [EntryDate] = [parEntryDate];"

        'Delete all positions in open table SQL
        sDeleteAllOpen = "Parameters [parBrokerage] Text; " & _
                         "Delete From [" & modDBUtils.SQLFixup(OPEN_POSITIONS_TABLE) & "] " & _
                         "Where [Brokerage] = [parBrokerage];"

        'Delete all positions in historical table SQL
        sDeleteAllHist = "Parameters [parBrokerage] Text; " & _
                         "Delete From [" & modDBUtils.SQLFixup(HIST_POSITIONS_TABLE) & "] " & _
                         "Where [Brokerage] = [parBrokerage];"

        ' The by-account queries match on Brokerage and AccountName alone, and the all queries
        ' above on Brokerage alone.
        sDeleteOpenByAcct = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
             "Delete From [" & modDBUtils.SQLFixup(OPEN_POSITIONS_TABLE) & "] " & _
             "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"

        sDeleteHistByAcct = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
             "Delete From [" & modDBUtils.SQLFixup(HIST_POSITIONS_TABLE) & "] " & _
             "Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"

        ' Names are table name plus suffix, such as "HistoricalPositions_DELETE". The parameter
        ' names declared above must match the ones the Remove methods set, or those Parameters
        ' lookups fail.
        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE, sDeleteOpen)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE, sDeleteHist)

        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, sDeleteAllOpen)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, sDeleteAllHist)

        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sDeleteOpenByAcct)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sDeleteHistByAcct)

    End Sub

    ''' <summary>
    ''' Deletes any of the six delete queries already stored, comparing names case-insensitively, so
    ''' "openpositions_delete" also counts as a match.
    ''' </summary>
    Private Sub ClearQueryDefs()

        Dim nQueryDef As Integer = 0

        ' Count is read again on each pass because deleting shrinks the collection.
        Do While nQueryDef < moBrokerageDB.QueryDefs.Count
            If _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE, CompareMethod.Text) = 0 Or _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE, CompareMethod.Text) = 0 Or _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0 Or _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0 Or _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0 Or _
                StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0 Then

                ' After a delete the next query slides into this index, so the index stays put and
                ' only advances past a non-matching name. With [A, OpenPositions_DELETE, B], index
                ' 1 is deleted and B, now at index 1, is checked next instead of being skipped.
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(nQueryDef).Name)
            Else

                nQueryDef += 1
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Removing any row with the same key first keeps at most one open row per brokerage, account,
    ''' symbol, country, exchange and symbol type, with the new data replacing the old.
    ''' </summary>
    Private Sub InsertOpenPosition(ByVal oPosition As IPosition)

        RemoveOpenPosition(oPosition)

        ' Selecting on that same, just emptied key yields an updatable recordset with no rows that
        ' serves only as the target of AddNew.
        Dim sSQL As String = "Select * From [OpenPositions] " & _
                             "Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "' AND " & _
                             "      [AccountName] = '" & modDBUtils.SQLFixup(oPosition.AccountName) & "' AND " & _
                             "      [Symbol] = '" & modDBUtils.SQLFixup(oPosition.Symbol) & "' AND " & _
                             "      [Country] = '" & modDBUtils.SQLFixup(oPosition.Country) & "' AND " & _
                             "      [Exchange] = '" & modDBUtils.SQLFixup(oPosition.Exchange) & "' AND " & _
                             "      [SymbolType] = " & CInt(oPosition.SymbolType)

        Dim rsPositions As DAO.Recordset

        rsPositions = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream)

        ' The position is serialized before the record is started; the key columns are also
        ' written separately so the selects and delete queries can filter on them without decoding
        ' the blob.
        CBinaryUtils.PositionToBinary(oPosition, oWriter)

        rsPositions.AddNew()

        rsPositions.Fields("Brokerage").Value = msBroker
        rsPositions.Fields("AccountName").Value = oPosition.AccountName
        rsPositions.Fields("Symbol").Value = oPosition.Symbol
        rsPositions.Fields("Country").Value = oPosition.Country
        rsPositions.Fields("Exchange").Value = oPosition.Exchange
        rsPositions.Fields("SymbolType").Value = oPosition.SymbolType
        rsPositions.Fields("Periodicity").Value = oPosition.Periodicity
        rsPositions.Fields("Compression").Value = oPosition.Compression

        ' AppendBinaryData copies the serialized bytes from the memory stream into the
        ' PositionData field.
        CDBUtils.AppendBinaryData(oMemStream, rsPositions.Fields("PositionData"))

        ' Update commits the new record; until then the AddNew buffer is not part of the table.
        rsPositions.Update()

        ' Closing the writer also closes the underlying MemoryStream, which is why it comes after
        ' AppendBinaryData has read from it.
        oWriter.Close()
        rsPositions.Close()
        rsPositions = Nothing

    End Sub

    ''' <summary>
    ''' Works like InsertOpenPosition, but the key also includes EntryDate, so one account can hold
    ''' several historical rows for the same symbol that differ by entry date.
    ''' </summary>
    Private Sub InsertHistoricalPosition(ByVal oPosition As IPosition)

        RemoveHistoricalPosition(oPosition)
        RemoveHistoricalPosition(oPosition)

        ' SymbolType is cast to its integer value for the SQL literal, matching the Int parameter
        ' the delete query declares for the same column.
        Dim sSQL As String = "Select * From [HistoricalPositions] " & _
                            "Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "' AND " & _
                            "      [AccountName] = '" & modDBUtils.SQLFixup(oPosition.AccountName) & "' AND " & _
                            "      [Symbol] = '" & modDBUtils.SQLFixup(oPosition.Symbol) & "' AND " & _
                            "      [Country] = '" & modDBUtils.SQLFixup(oPosition.Country) & "' AND " & _
                            "      [Exchange] = '" & modDBUtils.SQLFixup(oPosition.Exchange) & "' AND " & _
                            "      [SymbolType] = " & CInt(oPosition.SymbolType) & " AND " & _
                            "      [EntryDate] = #" & modDBUtils.DateFormatToUS(oPosition.EntryDate) & "#"

        Dim rsPositions As DAO.Recordset

        rsPositions = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream)

        CBinaryUtils.PositionToBinary(oPosition, oWriter)

        rsPositions.AddNew()

        rsPositions.Fields("Brokerage").Value = msBroker
        rsPositions.Fields("AccountName").Value = oPosition.AccountName
        rsPositions.Fields("Symbol").Value = oPosition.Symbol
        rsPositions.Fields("Country").Value = oPosition.Country
        rsPositions.Fields("Exchange").Value = oPosition.Exchange
        rsPositions.Fields("SymbolType").Value = oPosition.SymbolType
        rsPositions.Fields("Periodicity").Value = oPosition.Periodicity
        rsPositions.Fields("Compression").Value = oPosition.Compression
        ' EntryDate is stored and passed to the delete parameter as a Date value, and the #
        ' literal uses DateFormatToUS, so all three match. Jet reads #...# literals in month/day
        ' order, so a day/month string would find a different row.
        rsPositions.Fields("EntryDate").Value = oPosition.EntryDate

        CDBUtils.AppendBinaryData(oMemStream, rsPositions.Fields("PositionData"))

        rsPositions.Update()

        oWriter.Close()
        rsPositions.Close()
        rsPositions = Nothing

    End Sub

    ''' <summary>
    ''' Changes only Periodicity, Compression and the PositionData blob of the existing open row;
    ''' the key columns stay as stored, and selecting just those three columns limits the edit to
    ''' them.
    ''' </summary>
    Private Sub UpdateOpenPosition(ByVal oPosition As IPosition)

        Dim sSQL As String = "Select [Periodicity], [Compression], [PositionData] From [OpenPositions] " & _
                             "Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "' AND " & _
                             "      [AccountName] = '" & modDBUtils.SQLFixup(oPosition.AccountName) & "' AND " & _
                             "      [Symbol] = '" & modDBUtils.SQLFixup(oPosition.Symbol) & "' AND " & _
                             "      [Country] = '" & modDBUtils.SQLFixup(oPosition.Country) & "' AND " & _
                             "      [Exchange] = '" & modDBUtils.SQLFixup(oPosition.Exchange) & "' AND " & _
                             "      [SymbolType] = " & CInt(oPosition.SymbolType)

        Dim rsPositions As DAO.Recordset

        rsPositions = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' No matching row means the position was never inserted; nothing happens and no error is
        ' raised, so new positions must go through Insert.
        If Not rsPositions.EOF Then

            Dim oMemStream As New MemoryStream
            Dim oWriter As New BinaryWriter(oMemStream)

            CBinaryUtils.PositionToBinary(oPosition, oWriter)

            ' Edit opens the current row for changes, which Update below commits.
            rsPositions.Edit()

            rsPositions.Fields("Periodicity").Value = oPosition.Periodicity
            rsPositions.Fields("Compression").Value = oPosition.Compression

            CDBUtils.AppendBinaryData(oMemStream, rsPositions.Fields("PositionData"))

            rsPositions.Update()

            oWriter.Close()

        End If

        rsPositions.Close()
        rsPositions = Nothing

    End Sub

    ''' <summary>
    ''' Only the PositionData blob of the historical row is rewritten; unlike the open table, its
    ''' Periodicity and Compression columns keep whatever Insert stored.
    ''' </summary>
    Private Sub UpdateHistoricalPosition(ByVal oPosition As IPosition)

        Dim sSQL As String = "Select [PositionData] From [HistoricalPositions] " & _
                             "Where [Brokerage] = '" & modDBUtils.SQLFixup(msBroker) & "' AND " & _
                             "      [AccountName] = '" & modDBUtils.SQLFixup(oPosition.AccountName) & "' AND " & _
                             "      [Symbol] = '" & modDBUtils.SQLFixup(oPosition.Symbol) & "' AND " & _
                             "      [Country] = '" & modDBUtils.SQLFixup(oPosition.Country) & "' AND " & _
                             "      [Exchange] = '" & modDBUtils.SQLFixup(oPosition.Exchange) & "' AND " & _
                             "      [SymbolType] = " & CInt(oPosition.SymbolType) & " AND " & _
                             "      [EntryDate] = #" & modDBUtils.DateFormatToUS(oPosition.EntryDate) & "#"

        Dim rsPositions As DAO.Recordset

        rsPositions = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' As with open positions, no row with this key and entry date means no change.
        If Not rsPositions.EOF Then

            Dim oMemStream As New MemoryStream
            Dim oWriter As New BinaryWriter(oMemStream)

            CBinaryUtils.PositionToBinary(oPosition, oWriter)

            rsPositions.Edit()

            CDBUtils.AppendBinaryData(oMemStream, rsPositions.Fields("PositionData"))

            rsPositions.Update()

            oWriter.Close()

        End If

        rsPositions.Close()
        rsPositions = Nothing

    End Sub

    ''' <summary>
    ''' Runs the stored OpenPositions_DELETE query with the position's key. It has no Try block of
    ''' its own, so failures such as a missing query reach the catch of the public method that
    ''' called it.
    ''' </summary>
    Private Sub RemoveOpenPosition(ByVal oPosition As IPosition)

        If moBrokerageDB Is Nothing Then Exit Sub

        Dim qdDelete As QueryDef

        qdDelete = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE)
        qdDelete.Parameters("parBrokerage").Value = msBroker
        qdDelete.Parameters("parAccountName").Value = oPosition.AccountName
        qdDelete.Parameters("parSymbol").Value = oPosition.Symbol
        qdDelete.Parameters("parCountry").Value = oPosition.Country
        qdDelete.Parameters("parExchange").Value = oPosition.Exchange
        ' SymbolType fills the parameter declared Int in SetupQueryDefs.
        qdDelete.Parameters("parSymbolType").Value = oPosition.SymbolType
        qdDelete.Execute()

    End Sub

    ''' <summary>
    ''' Same as RemoveOpenPosition against the historical table, with EntryDate as an extra key
    ''' part.
    ''' </summary>
    Private Sub RemoveHistoricalPosition(ByVal oPosition As IPosition)

        If moBrokerageDB Is Nothing Then Exit Sub

        Dim qdDelete As QueryDef

        qdDelete = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE)
        qdDelete.Parameters("parBrokerage").Value = msBroker
        qdDelete.Parameters("parAccountName").Value = oPosition.AccountName
        qdDelete.Parameters("parSymbol").Value = oPosition.Symbol
        qdDelete.Parameters("parCountry").Value = oPosition.Country
        qdDelete.Parameters("parExchange").Value = oPosition.Exchange
        qdDelete.Parameters("parSymbolType").Value = oPosition.SymbolType
        ' This uses the same Date value as the insert, so only the row with this exact entry
        ' date is deleted.
        qdDelete.Parameters("parEntryDate").Value = oPosition.EntryDate
        qdDelete.Execute()

    End Sub

#End Region

End Class
#End Region

#Region " Position History List "
''' <summary>
''' ArrayList of IPosition objects exposed through IPositionHistoryList. Every interface member is
''' implemented as Private, so those members are reachable only through an IPositionHistoryList
''' reference; through the class type only the ArrayList members are visible.
''' </summary>
Public Class CPositionHistoryList
    Inherits System.Collections.ArrayList
    Implements IPositionHistoryList


    Private Sub ClearPositions() Implements IPositionHistoryList.ClearPositions

        Clear()

    End Sub

    ''' <summary>
    ''' Returns the index ArrayList.Add assigns, which is the count before adding; nothing stops the
    ''' same position being added twice.
    ''' </summary>
    Private Function AddPosition(ByVal oHistPosition As IPosition) As Integer Implements IPositionHistoryList.AddPosition

        'Add the position
        Return MyBase.Add(oHistPosition)

    End Function

    ''' <summary>
    ''' ArrayList.Remove drops only the first element equal to the argument and does nothing when
    ''' there is none.
    ''' </summary>
    Private Sub RemovePosition(ByVal oHistPosition As IPosition) Implements IPositionHistoryList.RemovePosition

        Remove(oHistPosition)

    End Sub

    ''' <summary>
    ''' Out-of-range indices are ignored rather than raising ArgumentOutOfRangeException.
    ''' </summary>
    Private Sub RemovePositionAt(ByVal nIndex As Integer) Implements IPositionHistoryList.RemovePositionAt

        If ValidIndex(nIndex) Then
            RemoveAt(nIndex)
        End If

    End Sub

    ''' <summary>
    ''' Linear search returning the first index whose key matches, or -1 when none does or the list
    ''' is empty.
    ''' </summary>
    Private Function IndexOfPosition(ByVal oHistPosition As IPosition) As Integer Implements IPositionHistoryList.IndexOfPosition

        If Count > 0 Then

            Dim nRecord As Integer

            For nRecord = 0 To Count - 1

                Dim oTestPosition As IPosition

                oTestPosition = Me(nRecord)

                With oTestPosition
                    ' Text fields compare case-insensitively, while SymbolType, EntryDate and
                    ' ExitDate must be exactly equal. ExitDate is part of this key but not of the
                    ' database delete key, so two positions stored as one database row can still
                    ' be distinct entries here.
                    If _
                        StrComp(.AccountName, oHistPosition.AccountName, CompareMethod.Text) = 0 And _
                        StrComp(.Symbol, oHistPosition.Symbol, CompareMethod.Text) = 0 And _
                        StrComp(.Country, oHistPosition.Country, CompareMethod.Text) = 0 And _
                        StrComp(.Exchange, oHistPosition.Exchange, CompareMethod.Text) = 0 And _
                        .SymbolType.CompareTo(oHistPosition.SymbolType) = 0 And _
                        .EntryDate.CompareTo(oHistPosition.EntryDate) = 0 And _
                        .ExitDate.CompareTo(oHistPosition.ExitDate) = 0 Then

                        'Return the index of the security
                        Return nRecord
                    End If
                End With
            Next

        End If

        'Security not found
        Return -1

    End Function

    ''' <summary>
    ''' Collects the positions whose AccountName equals sAccountName, keeping list order.
    ''' </summary>
    Private Function PositionsByAccount(ByVal sAccountName As String) As AlbeTix.IPosition() Implements IPositionHistoryList.PositionsByAccount


        Dim aryPositions() As AlbeTix.IPosition = {}
        Dim nCount As Integer
        Dim oPosition As AlbeTix.IPosition

        For Each oPosition In Me
            ' String.CompareTo is case-sensitive, unlike the text comparisons in IndexOfPosition,
            ' so "Acct1" does not match "ACCT1".
            If oPosition.AccountName.CompareTo(sAccountName) = 0 Then
                ' The array grows by one slot per match; with accounts A, B, A and sAccountName A,
                ' it ends as a two-element array holding the first and third positions.
                ReDim Preserve aryPositions(nCount)
                aryPositions(nCount) = oPosition
                nCount += 1
            End If
        Next

        ' With no match this is the empty array it started as, not Nothing.
        Return aryPositions

    End Function

    ''' <summary>
    ''' Serves both the Item and Position members of the interface. The getter returns Nothing for
    ''' an index outside 0 to Count - 1.
    ''' </summary>
    Private Property Positions(ByVal nIndex As Integer) As AlbeTix.IPosition Implements IPositionHistoryList.Item, IPositionHistoryList.Position
        Get
            If ValidIndex(nIndex) Then
                Return Me(nIndex)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As AlbeTix.IPosition)
            ' The setter has no range check, so an invalid index raises
            ' ArgumentOutOfRangeException from the ArrayList.
            Me(nIndex) = Value
        End Set
    End Property

    Private ReadOnly Property Positions() As AlbeTix.IPosition() Implements IPositionHistoryList.Positions
        Get
            ' ToArray with the IPosition type copies the current elements into a new typed array,
            ' so later changes to the list do not alter the returned array.
            Return CType(MyBase.ToArray(GetType(AlbeTix.IPosition)), AlbeTix.IPosition())
        End Get
    End Property

    Private ReadOnly Property NumPositions() As Integer Implements IPositionHistoryList.NumPositions
        Get
            Return MyBase.Count
        End Get
    End Property

    ''' <summary>
    ''' True only for 0 &lt;= nIndex &lt; Count: with three positions, 0 through 2 pass while 3 and
    ''' -1 fail.
    ''' </summary>
    Private Function ValidIndex(ByVal nIndex As Integer) As Boolean

        Return ((Me.Count > nIndex) And (nIndex >= 0))

    End Function

End Class
#End Region
