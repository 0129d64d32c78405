Option Strict Off
Option Explicit On

''' <summary>
''' Maps a symbol and its timeframe (symbol, country, exchange, type, periodicity, compression) to
''' the SymbolIndex under which COrders stores the symbol's order blob. The map is the table
''' TableName in the results database; a new combination gets the next free index.
''' </summary>
Public Class CResultSymbolMgr

    ''' <summary>
    ''' Every statement in this class takes the table name from this constant. Changing it points
    ''' the map at a different table, and the constructor then creates that table empty.
    ''' </summary>
    Private Const RESULT_SYMBOLS_TABLE As String = "_ResultSymbols"

    ''' <summary>
    ''' This is the results database that holds the map. When it is Nothing, the constructor creates
    ''' nothing, and every method except the two properties needs a database.
    ''' </summary>
    Private moDB As dao.Database
    ''' <summary>
    ''' -1 means no symbol is current yet. SetSymbolInfo replaces it with a stored index or a newly
    ''' allocated one, and both are 0 or more.
    ''' </summary>
    Private mnSymbolIndex As Integer = -1

    Public Sub New(ByVal oDB As dao.Database)
        moDB = oDB
        If moDB Is Nothing Then Exit Sub
        ' The table is created only once per database. SymbolIndex is its primary key, so no two
        ' rows share an index, but the six descriptive columns carry no unique constraint.
        If Not DAOTableExists(moDB, RESULT_SYMBOLS_TABLE) Then
            moDB.Execute("CREATE TABLE [" & RESULT_SYMBOLS_TABLE & "] ([SymbolIndex] INT NOT NULL, [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), " & _
                         "[SymbolType] INT, [Periodicity] INT, [Compression] INT, Primary Key ([SymbolIndex]))")
        End If
    End Sub

    ''' <summary>The name of the map table, for queries that join against it.</summary>
    Public ReadOnly Property TableName() As String
        Get
            Return RESULT_SYMBOLS_TABLE
        End Get
    End Property

    ''' <summary>The index of the symbol last set with SetSymbolInfo (-1 before).</summary>
    Public ReadOnly Property SymbolIndex() As Integer
        Get
            Return mnSymbolIndex
        End Get
    End Property

    ''' <summary>Makes the symbol current, adding it to the map when it is not there yet.</summary>
    Public Sub SetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim oQD As dao.QueryDef
        Dim oRS As dao.Recordset

        ' The lookup is a parameterized QueryDef, so symbol text that contains quotes needs no
        ' escaping. A row matches only when all six fields are equal.
        oQD = moDB.CreateQueryDef("", "PARAMETERS pSymbol Text, pCountry Text, pExchange Text, pType Long, pPeriodicity Long, pCompression Long; " & _
                                  "SELECT [SymbolIndex] FROM [" & RESULT_SYMBOLS_TABLE & "] WHERE [Symbol] = pSymbol AND [Country] = pCountry AND [Exchange] = pExchange " & _
                                  "AND [SymbolType] = pType AND [Periodicity] = pPeriodicity AND [Compression] = pCompression")
        oQD.Parameters("pSymbol").Value = sSymbol
        oQD.Parameters("pCountry").Value = sCountry
        oQD.Parameters("pExchange").Value = sExchange
        oQD.Parameters("pType").Value = CInt(nSymbolType)
        oQD.Parameters("pPeriodicity").Value = CInt(nPeriodicity)
        oQD.Parameters("pCompression").Value = CInt(nCompression)
        ' A snapshot is enough because only the first matching row is read.
        oRS = oQD.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        ' A match makes that index current and writes nothing, so repeated calls with the same
        ' combination keep reusing one index.
        If Not oRS.EOF Then
            mnSymbolIndex = CInt(oRS.Fields("SymbolIndex").Value)
            oRS.Close()
            Exit Sub
        End If
        oRS.Close()

        ' A new index is one above the largest stored index, and gaps are never reused. For
        ' example, stored indexes 0, 1 and 5 give 6.
        oRS = moDB.OpenRecordset("SELECT Max([SymbolIndex]) AS [MaxIndex] FROM [" & RESULT_SYMBOLS_TABLE & "]", dao.RecordsetTypeEnum.dbOpenSnapshot)
        ' On an empty table, Max returns one row whose value is Null. Both that case and EOF give
        ' index 0.
        If oRS.EOF OrElse IsDBNull(oRS.Fields("MaxIndex").Value) Then
            mnSymbolIndex = 0
        Else
            mnSymbolIndex = CInt(oRS.Fields("MaxIndex").Value) + 1
        End If
        oRS.Close()

        ' The table is opened by name as a dynaset so that AddNew and Update can write to it.
        oRS = moDB.OpenRecordset(RESULT_SYMBOLS_TABLE, dao.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        oRS.Fields("SymbolIndex").Value = mnSymbolIndex
        oRS.Fields("Symbol").Value = sSymbol
        oRS.Fields("Country").Value = sCountry
        oRS.Fields("Exchange").Value = sExchange
        oRS.Fields("SymbolType").Value = CInt(nSymbolType)
        oRS.Fields("Periodicity").Value = CInt(nPeriodicity)
        oRS.Fields("Compression").Value = CInt(nCompression)
        oRS.Update()
        oRS.Close()
    End Sub

    ''' <summary>
    ''' The symbols of the timeframe that have orders in sOrdersTable and are listed in the linked
    ''' filter table sFilterTable, sorted.
    ''' </summary>
    Public Function GetOrderSymbols(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sOrdersTable As String, ByVal sFilterTable As String) As String()
        Dim oQD As dao.QueryDef
        Dim oRS As dao.Recordset
        Dim oSymbols As New List(Of String)

        ' The orders and filter table names cannot be query parameters, so they are concatenated
        ' into the text inside brackets. The caller must pass names that exist in this database.
        oQD = moDB.CreateQueryDef("", "PARAMETERS pPeriodicity Long, pCompression Long; " & _
            "SELECT DISTINCT S.[Symbol] FROM ([" & RESULT_SYMBOLS_TABLE & "] AS S INNER JOIN [" & sOrdersTable & "] AS O ON S.[SymbolIndex] = O.[SymbolIndex]) " & _
            "INNER JOIN [" & sFilterTable & "] AS F ON S.[Symbol] = F.[Symbol] " & _
            "WHERE S.[Country] = F.[Country] AND S.[Exchange] = F.[ExchangeName] AND S.[SymbolType] = F.[Type] AND S.[Periodicity] = pPeriodicity AND S.[Compression] = pCompression " & _
            "ORDER BY S.[Symbol]")
        oQD.Parameters("pPeriodicity").Value = CInt(nPeriodicity)
        oQD.Parameters("pCompression").Value = CInt(nCompression)
        ' DISTINCT returns each symbol name once, however many orders or map rows it has. A symbol
        ' listed under several countries or exchanges still appears once.
        oRS = oQD.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        ' The rows are already ordered by symbol, so the array comes out sorted. No matching rows
        ' give a zero-length array, not Nothing.
        While Not oRS.EOF
            oSymbols.Add(CStr(oRS.Fields("Symbol").Value))
            oRS.MoveNext()
        End While
        oRS.Close()
        Return oSymbols.ToArray()
    End Function

    ''' <summary>
    ''' Removes from the map every symbol that the profile's focus list (FocusList in the profile
    ''' database sProfileDBPath) no longer holds; COrders.CleanupTable then drops their orders.
    ''' </summary>
    Public Sub DeleteSymbolsNotInFL(ByVal sProfileDBPath As String)
        Dim oProfileDB As dao.Database
        Dim oRS As dao.Recordset
        ' Keys compare without regard to case, so "ibm" in the focus list keeps the map row "IBM".
        Dim oKeep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim oDrop As New List(Of Integer)

        ' The profile database is opened and closed here. It is closed before the results table is
        ' read.
        oProfileDB = goDBEngine.OpenDatabase(sProfileDBPath)
        oRS = oProfileDB.OpenRecordset("SELECT [Symbol], [Country], [ExchangeName], [Type] FROM [FocusList]", dao.RecordsetTypeEnum.dbOpenSnapshot)
        While Not oRS.EOF
            ' The focus list's ExchangeName and Type columns fill the same key positions as the
            ' map's Exchange and SymbolType, so SymbolKey makes the two comparable.
            oKeep.Add(SymbolKey(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("ExchangeName").Value, oRS.Fields("Type").Value))
            oRS.MoveNext()
        End While
        oRS.Close()
        oProfileDB.Close()

        ' Indexes to drop are collected while reading and deleted only after this recordset is
        ' closed, so the table is not changed during the scan.
        oRS = moDB.OpenRecordset("SELECT [SymbolIndex], [Symbol], [Country], [Exchange], [SymbolType] FROM [" & RESULT_SYMBOLS_TABLE & "]", dao.RecordsetTypeEnum.dbOpenSnapshot)
        While Not oRS.EOF
            If Not oKeep.Contains(SymbolKey(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("SymbolType").Value)) Then
                oDrop.Add(CInt(oRS.Fields("SymbolIndex").Value))
            End If
            oRS.MoveNext()
        End While
        oRS.Close()

        DeleteIndexes(oDrop)
    End Sub

    ''' <summary>
    ''' Removes the symbols that the list filter sKeepFilter (COrders.GetProfileFilter) does not keep:
    ''' for a static list the profile's FocusList rows it selects, else the rows of the data
    ''' database's Symbols table it selects (joined as COrders.CreateListSymbolsTable joins them).
    ''' </summary>
    Public Sub DeleteSymbolsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim oProfileDB As dao.Database
        Dim oRS As dao.Recordset
        Dim sQuery As String
        Dim bLinked As Boolean
        Dim oKeep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim oDrop As New List(Of Integer)

        oProfileDB = goDBEngine.OpenDatabase(sProfilePath)
        ' The static-list query aliases ExchangeName as Exchange, so the loop below reads the same
        ' four field names in both branches. The Stocks join lets the filter refer to Stocks
        ' columns.
        If bStaticList Then
            sQuery = "SELECT FocusList.Symbol, FocusList.Country, FocusList.ExchangeName AS Exchange, FocusList.Type" & _
                " FROM [FocusList] LEFT JOIN [Stocks]" & _
                " ON FocusList.Symbol = Stocks.Symbol AND FocusList.Country = Stocks.Country" & _
                " AND FocusList.ExchangeName = Stocks.ExchangeName " & _
                " WHERE " & sKeepFilter
        Else
            ' The Symbols table is linked from the data database only when the profile has none.
            ' bLinked records that the link was made here, so only that link is removed
            ' afterwards.
            If Not DAOTableExists(oProfileDB, "Symbols") Then
                DAOCreateLinkedTable(oProfileDB, "Symbols", "Symbols", sOmniDataDBPath)
                bLinked = True
            End If
            sQuery = "SELECT Symbols.Symbol, Symbols.Country, Symbols.Exchange, Symbols.Type" & _
                " FROM ([Symbols] LEFT JOIN [FocusList]" & _
                " ON Symbols.Symbol = FocusList.Symbol AND Symbols.Country = FocusList.Country" & _
                " AND Symbols.Exchange = FocusList.ExchangeName AND Symbols.Type = FocusList.Type)" & _
                " LEFT JOIN [Stocks] ON Symbols.Symbol = Stocks.Symbol AND Symbols.Country = Stocks.Country" & _
                " AND Symbols.Exchange = Stocks.ExchangeName" & _
                " WHERE " & sKeepFilter
        End If
        ' sKeepFilter is appended after WHERE, so it must be a non-empty Jet condition over the
        ' joined tables.
        oRS = oProfileDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenSnapshot)
        While Not oRS.EOF
            oKeep.Add(SymbolKey(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("Type").Value))
            oRS.MoveNext()
        End While
        oRS.Close()
        ' Only the temporary link is removed; the data database's own Symbols table is not
        ' touched.
        If bLinked Then DAODeleteTable(oProfileDB, "Symbols")
        oProfileDB.Close()

        oRS = moDB.OpenRecordset("SELECT [SymbolIndex], [Symbol], [Country], [Exchange], [SymbolType] FROM [" & RESULT_SYMBOLS_TABLE & "]", dao.RecordsetTypeEnum.dbOpenSnapshot)
        While Not oRS.EOF
            If Not oKeep.Contains(SymbolKey(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("SymbolType").Value)) Then
                oDrop.Add(CInt(oRS.Fields("SymbolIndex").Value))
            End If
            oRS.MoveNext()
        End While
        oRS.Close()

        DeleteIndexes(oDrop)
    End Sub

    ''' <summary>
    ''' Dispose only drops the reference. It does not close the database, which remains with the
    ''' code that passed it in.
    ''' </summary>
    Public Sub Dispose()
        moDB = Nothing
    End Sub

    ''' <summary>
    ''' Each index gets one parameterized delete, and an empty list runs nothing. Order rows stored
    ''' under these indexes are not touched here.
    ''' </summary>
    Private Sub DeleteIndexes(ByVal oDrop As List(Of Integer))
        Dim oQD As dao.QueryDef
        For Each nIndex As Integer In oDrop
            oQD = moDB.CreateQueryDef("", "PARAMETERS pIndex Long; DELETE FROM [" & RESULT_SYMBOLS_TABLE & "] WHERE [SymbolIndex] = pIndex")
            oQD.Parameters("pIndex").Value = nIndex
            oQD.Execute()
        Next
    End Sub

    ''' <summary>
    ''' Appending "" turns Null into "", so missing fields do not raise. Val makes the type numeric
    ''' text, so text "3" and number 3 both give "3", and Null gives "0".
    ''' </summary>
    Private Shared Function SymbolKey(ByVal vSymbol As Object, ByVal vCountry As Object, ByVal vExchange As Object, ByVal vType As Object) As String
        Return CStr(vSymbol & "") & "|" & CStr(vCountry & "") & "|" & CStr(vExchange & "") & "|" & CStr(Val(vType & ""))
    End Function

End Class
