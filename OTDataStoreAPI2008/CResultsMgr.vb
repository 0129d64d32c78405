Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modDBUtils

''' <summary>
''' Owns one results database (.otr): opens or creates it, hands out a CResult per symbol over
''' a table recordset indexed for Seek, keeps the stored queries CResult runs by name, and holds
''' the value cache that every CResult of this manager shares.
''' </summary>
Public Class CResultsMgr
    Implements IDisposable

    Friend Const RESULTS_TABLE As String = "Results"
    Private Const RESULTS_INDEX As String = "PrimaryKey"

    Private mdbResults As DAO.Database
    Private msPath As String
    Private msUniqueID As String
    Private moCache As New CResultsCache

    Public Sub New(ByVal sPath As String, ByVal sUniqueID As String)
        Initialize(sPath, sUniqueID)
    End Sub

    ''' <summary>
    ''' Opens the database, creating the file, the results table and its queries when missing.
    ''' A database already open is closed first, so a released manager can be opened again.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String)
        Dim sNativeStack As String = String.Empty

        Try
            Dispose()
            msPath = sPath
            msUniqueID = sUniqueID
            moCache.Clear()

            If System.IO.File.Exists(sPath) Then
                mdbResults = goDBEngine.OpenDatabase(sPath)
            Else
                If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sPath)) Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sPath))
                End If
                mdbResults = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            End If
            If Not DAOTableExists(mdbResults, RESULTS_TABLE) Then CreateResultsTable(mdbResults)
            CreateQueryDefs()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mdbResults Is Nothing Then
            mdbResults.Close()
            mdbResults = Nothing
        End If
    End Sub

    ''' <summary>The value cache shared by the CResult objects of this manager.</summary>
    Public ReadOnly Property Cache() As CResultsCache
        Get
            Return moCache
        End Get
    End Property

    ''' <summary>A stored query of the results database, by name.</summary>
    Public ReadOnly Property Item(ByVal sQueryName As String) As DAO.QueryDef
        Get
            Return mdbResults.QueryDefs(sQueryName)
        End Get
    End Property

    Public Sub ResetCache()
        moCache.Clear()
    End Sub

    Public Function GetResult(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase
        Dim rsData As DAO.Recordset

        rsData = mdbResults.OpenRecordset(RESULTS_TABLE, DAO.RecordsetTypeEnum.dbOpenTable)
        rsData.Index = RESULTS_INDEX
        Return New CResult(Me, sUniqueID, sSymbol, sCountry, sExchange, nSymbolType, RESULTS_TABLE, rsData)
    End Function

    ''' <summary>Deletes every result of one symbol for this manager's unique ID.</summary>
    Public Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim oResult As CVotingResultBase

        oResult = GetResult(msUniqueID, sSymbol, sCountry, sExchange, nSymbolType)
        oResult.DeleteAll()
        oResult.Dispose()
        moCache.Clear()
    End Sub

    ''' <summary>
    ''' Deletes the results of this manager's unique ID for every symbol that is not in the
    ''' FocusList table of the profile database.
    ''' </summary>
    Public Sub DeleteResultsNotInFL(ByVal sProfileDBPath As String)
        DeleteResultsNotIn(SymbolsOf(sProfileDBPath, "SELECT Symbol, Country, ExchangeName, Type FROM [FocusList]"))
    End Sub

    ''' <summary>
    ''' Keeps the results of the symbols that pass the list filter and deletes the others. A
    ''' static list filters the focus list, a dynamic one every symbol of the profile; the filter
    ''' may name columns of FocusList and Stocks, as in the symbol list tables (OTReportingEngine2008 COrders).
    ''' </summary>
    Public Sub DeleteResultsByFilter(ByVal sProfileDBPath As String, ByVal sOmniDataDBPath As String, ByVal sListID As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim sQuery As String

        If bStaticList Then
            sQuery = "SELECT FocusList.Symbol, FocusList.Country, FocusList.ExchangeName, FocusList.Type" & _
                " FROM [FocusList] LEFT JOIN [Stocks]" & _
                " ON FocusList.Symbol = Stocks.Symbol AND FocusList.Country = Stocks.Country" & _
                " AND FocusList.ExchangeName = Stocks.ExchangeName " & _
                " WHERE " & sKeepFilter
        Else
            sQuery = "SELECT Symbols.Symbol, Symbols.Country, Symbols.Exchange As ExchangeName, Symbols.Type" & _
                " FROM ([Symbols] LEFT JOIN [FocusList]" & _
                " ON Symbols.Symbol = FocusList.Symbol AND Symbols.Country = FocusList.Country" & _
                " AND Symbols.Exchange = FocusList.ExchangeName AND Symbols.Type = FocusList.Type)" & _
                " LEFT JOIN [Stocks] ON Symbols.Symbol = Stocks.Symbol AND Symbols.Country = Stocks.Country" & _
                " AND Symbols.Exchange = Stocks.ExchangeName" & _
                " WHERE " & sKeepFilter
        End If
        DeleteResultsNotIn(SymbolsOf(sProfileDBPath, sQuery))
    End Sub

    ''' <summary>The symbol keys (Symbol, Country, ExchangeName, Type) a query of the profile database returns.</summary>
    Private Shared Function SymbolsOf(ByVal sProfileDBPath As String, ByVal sQuery As String) As Collections.Generic.HashSet(Of String)
        Dim dbProfile As DAO.Database
        Dim rs As DAO.Recordset
        Dim colKeep As New Collections.Generic.HashSet(Of String)

        dbProfile = goDBEngine.OpenDatabase(sProfileDBPath)
        Try
            rs = dbProfile.OpenRecordset(sQuery, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            Do While Not rs.EOF
                colKeep.Add(SymbolKey(rs.Fields("Symbol").Value, rs.Fields("Country").Value, rs.Fields("ExchangeName").Value, rs.Fields("Type").Value))
                rs.MoveNext()
            Loop
            rs.Close()
        Finally
            dbProfile.Close()
        End Try
        Return colKeep
    End Function

    ''' <summary>Deletes the results of this manager's unique ID for every symbol not in colKeep.</summary>
    Private Sub DeleteResultsNotIn(ByVal colKeep As Collections.Generic.HashSet(Of String))
        Dim rs As DAO.Recordset
        Dim colDelete As New Collections.Generic.List(Of Object())
        Dim qd As DAO.QueryDef

        qd = mdbResults.CreateQueryDef("", "PARAMETERS parUniqueID Text ( 255 ); SELECT DISTINCT Symbol, Country, Exchange, SymbolType FROM [" & RESULTS_TABLE & "] WHERE UniqueID = parUniqueID")
        qd.Parameters("parUniqueID").Value = msUniqueID
        rs = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            If Not colKeep.Contains(SymbolKey(rs.Fields("Symbol").Value, rs.Fields("Country").Value, rs.Fields("Exchange").Value, rs.Fields("SymbolType").Value)) Then
                colDelete.Add(New Object() {rs.Fields("Symbol").Value, rs.Fields("Country").Value, rs.Fields("Exchange").Value, rs.Fields("SymbolType").Value})
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        For Each aoKey As Object() In colDelete
            DeleteSymbolResults(CStr(aoKey(0)), CStr(aoKey(1)), CStr(aoKey(2)), CType(CInt(aoKey(3)), enuSymbolType))
        Next
    End Sub

    ''' <summary>
    ''' Deletes every result stored under one strategy's unique ID, without a manager. A missing
    ''' database holds no results.
    ''' </summary>
    Public Shared Sub DeleteAllResults(ByVal sResultsPath As String, ByVal sUniqueID As String)
        Dim db As DAO.Database
        Dim qd As DAO.QueryDef

        If Not System.IO.File.Exists(sResultsPath) Then Exit Sub
        db = goDBEngine.OpenDatabase(sResultsPath)
        Try
            If DAOTableExists(db, RESULTS_TABLE) Then
                qd = db.CreateQueryDef("", "PARAMETERS parUniqueID Text ( 255 ); DELETE FROM [" & RESULTS_TABLE & "] WHERE UniqueID = parUniqueID")
                qd.Parameters("parUniqueID").Value = sUniqueID
                qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
            End If
        Finally
            db.Close()
        End Try
    End Sub

#Region "Private Functions"

    Private Shared Function SymbolKey(ByVal oSymbol As Object, ByVal oCountry As Object, ByVal oExchange As Object, ByVal oType As Object) As String
        Return CStr(oSymbol) & ";" & CStr(oCountry) & ";" & CStr(oExchange) & ";" & CInt(oType).ToString
    End Function

    Private Shared Sub CreateResultsTable(ByVal db As DAO.Database)
        Dim oTable As DAO.TableDef

        oTable = DAOCreateTable(db, RESULTS_TABLE)
        CreateDBFieldText(oTable, "UniqueID", 64, True, "")
        CreateDBFieldText(oTable, "Symbol", 32, True, "")
        CreateDBFieldText(oTable, "Country", 16, True, "")
        CreateDBFieldText(oTable, "Exchange", 16, True, "")
        CreateDBField(oTable, "SymbolType", DAO.DataTypeEnum.dbInteger, True, 0)
        CreateDBField(oTable, "Periodicity", DAO.DataTypeEnum.dbInteger, True, 0)
        CreateDBField(oTable, "Compression", DAO.DataTypeEnum.dbInteger, True, 0)
        CreateDBFieldText(oTable, "Item", 64, True, "")
        CreateDBField(oTable, "ItemNr", DAO.DataTypeEnum.dbLong, True, 0)
        CreateDBField(oTable, "DataSingle", DAO.DataTypeEnum.dbSingle, False, 0)
        CreateDBField(oTable, "DataDate", DAO.DataTypeEnum.dbDate, False, Nothing)
        CreateDBField(oTable, "DataBlob", DAO.DataTypeEnum.dbLongBinary, False, Nothing)
        db.TableDefs.Append(oTable)
        CreatePrimaryKey(db, RESULTS_TABLE, New String() {"UniqueID", "Symbol", "Country", "Exchange", "SymbolType", "Periodicity", "Compression", "Item", "ItemNr"})
    End Sub

    ''' <summary>
    ''' The four stored queries CResult runs, named table name plus suffix, created once.
    ''' </summary>
    Private Sub CreateQueryDefs()
        Const KEY_PARAMS As String = "parUniqueID Text ( 255 ), parSymbol Text ( 255 ), parCountry Text ( 255 ), parExchange Text ( 255 ), parSymbolType Short"
        Const KEY_WHERE As String = "UniqueID = parUniqueID AND Symbol = parSymbol AND Country = parCountry AND Exchange = parExchange AND SymbolType = parSymbolType"
        Const ITEM_PARAMS As String = ", parPeriodicity Short, parCompression Short, parItem Text ( 255 )"
        Const ITEM_WHERE As String = " AND Periodicity = parPeriodicity AND Compression = parCompression AND Item = parItem"

        AddQueryDef(RESULTS_TABLE & "_INSERT_RESULTS", "PARAMETERS " & KEY_PARAMS & ITEM_PARAMS & ", parItemNr Long, parData IEEESingle; " & _
            "INSERT INTO [" & RESULTS_TABLE & "] (UniqueID, Symbol, Country, Exchange, SymbolType, Periodicity, Compression, Item, ItemNr, DataSingle) " & _
            "VALUES (parUniqueID, parSymbol, parCountry, parExchange, parSymbolType, parPeriodicity, parCompression, parItem, parItemNr, parData)")
        AddQueryDef(RESULTS_TABLE & "_UPDATE_RESULTS", "PARAMETERS " & KEY_PARAMS & ITEM_PARAMS & ", parItemNr Long, parData IEEESingle; " & _
            "UPDATE [" & RESULTS_TABLE & "] SET DataSingle = parData WHERE " & KEY_WHERE & ITEM_WHERE & " AND ItemNr = parItemNr")
        AddQueryDef(RESULTS_TABLE & "_DELETE_ALL_RESULTS", "PARAMETERS " & KEY_PARAMS & "; " & _
            "DELETE FROM [" & RESULTS_TABLE & "] WHERE " & KEY_WHERE)
        AddQueryDef(RESULTS_TABLE & "_DELETE_ITEM_RESULTS", "PARAMETERS " & KEY_PARAMS & ITEM_PARAMS & "; " & _
            "DELETE FROM [" & RESULTS_TABLE & "] WHERE " & KEY_WHERE & ITEM_WHERE)
    End Sub

    Private Sub AddQueryDef(ByVal sName As String, ByVal sSQL As String)
        Dim qd As DAO.QueryDef

        For Each qd In mdbResults.QueryDefs
            If String.Compare(qd.Name, sName, True) = 0 Then Exit Sub
        Next
        mdbResults.CreateQueryDef(sName, sSQL)
    End Sub

#End Region

End Class

''' <summary>
''' Values read from or written to the results store, by the key CResult.MakeKey builds. A
''' number, a number list and a binary block of one item share a key.
''' </summary>
Public Class CResultsCache

    Private mcolItems As New Collections.Generic.Dictionary(Of String, Object)

    Public Function GetItem(ByVal sKey As String, ByRef fData As Single) As Boolean
        Dim oValue As Object = Nothing
        If Not mcolItems.TryGetValue(sKey, oValue) OrElse Not TypeOf oValue Is Single Then Return False
        fData = CSng(oValue)
        Return True
    End Function

    Public Function GetItem(ByVal sKey As String, ByRef afData() As Single) As Boolean
        Dim oValue As Object = Nothing
        If Not mcolItems.TryGetValue(sKey, oValue) OrElse Not TypeOf oValue Is Single() Then Return False
        afData = DirectCast(oValue, Single())
        Return True
    End Function

    Public Function GetItem(ByVal sKey As String, ByRef abyData() As Byte) As Boolean
        Dim oValue As Object = Nothing
        If Not mcolItems.TryGetValue(sKey, oValue) OrElse Not TypeOf oValue Is Byte() Then Return False
        abyData = DirectCast(oValue, Byte())
        Return True
    End Function

    Public Sub AddItem(ByVal sKey As String, ByVal oValue As Object)
        mcolItems(sKey) = oValue
    End Sub

    Public Sub UpdateItem(ByVal sKey As String, ByVal oValue As Object)
        mcolItems(sKey) = oValue
    End Sub

    Public Sub RemoveItem(ByVal sKey As String)
        mcolItems.Remove(sKey)
    End Sub

    Public Sub Clear()
        mcolItems.Clear()
    End Sub

End Class
