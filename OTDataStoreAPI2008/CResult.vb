' Stores and reads one symbol's analysis results in a single DAO table. Each row is found by a
' Seek on nine key values: the symbol identity (unique ID, symbol, country, exchange, symbol
' type), then periodicity, compression, item name and an item number. Scalars use item number 0,
' arrays use 0 to n-1, and serialized blobs use -1. The owning CResultsMgr supplies the shared
' cache and the named parameter queries. Float, float-array and binary reads check that cache
' first, and writes of those kinds refresh it. Writes either run an insert or update query chosen
' by a prior Seek, or add and edit rows directly through the recordset.
Option Strict On
Option Explicit On 

Imports AlbeTix
Imports OTUtility2008
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections


''' <summary>
''' One instance stands for one symbol identity. All its methods share the single recordset and move
''' its current record with Seek, so calls on the same instance must not interleave.
''' </summary>
Friend Class CResult
    Inherits CVotingResultBase

    ''' <summary>
    ''' These suffixes are appended to msTableName to name the stored queries fetched from the
    ''' manager. With a table name of T, the update query is looked up as T_UPDATE_RESULTS.
    ''' </summary>
    Private Const QUERYDEF_INSERT_NAME As String = "_INSERT_RESULTS"
    Private Const QUERYDEF_UPDATE_NAME As String = "_UPDATE_RESULTS"
    Private Const QUERYDEF_DELETE_ALL_NAME As String = "_DELETE_ALL_RESULTS"
    Private Const QUERYDEF_DELETE_ITEM_NAME As String = "_DELETE_ITEM_RESULTS"

    ''' <summary>
    ''' The owner that supplies the cache, the stored queries and other symbols' results. It is set
    ''' once in the constructor.
    ''' </summary>
    Private moResultsMgr As CResultsMgr

    ''' <summary>
    ''' This object owns the recordset from construction until Dispose closes it. Every Seek here
    ''' assumes the recordset's current index covers the nine key columns in the order they are
    ''' passed.
    ''' </summary>
    Private mrsData As DAO.Recordset

    Private msUniqueID As String
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType

    ''' <summary>
    ''' The identity prefix for cache keys, built once so that MakeKey only has to append the
    ''' per-item parts.
    ''' </summary>
    Private msKey As String
    Private msTableName As String


    Friend Sub New(ByVal oResultsMgr As CResultsMgr, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sTableName As String, ByVal rsData As DAO.Recordset)
        moResultsMgr = oResultsMgr
        mrsData = rsData

        msUniqueID = sUniqueID
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        ' Example: ID U1, symbol ABC, country US, exchange X and a symbol type of numeric value 2
        ' give U1;ABC;US;X;2. The enum is written as its number, not its name.
        msKey = msUniqueID + ";" + sSymbol + ";" + sCountry + ";" + sExchange + ";" + CType(nSymbolType, Integer).ToString
        msTableName = sTableName
    End Sub

    Public Overrides Sub Dispose()
        ' The field is cleared after closing, so a second Dispose does nothing. Every other method
        ' uses mrsData, so none of them can run after Dispose.
        If Not mrsData Is Nothing Then
            mrsData.Close()
            mrsData = Nothing
        End If
    End Sub

#Region "Properties"

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Return msUniqueID
        End Get
    End Property

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

#End Region

#Region "Public Functions"

    Public Overrides Function LoadBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef bData As Boolean) As Boolean
        ' Reads DataSingle from the item-number-0 row, which is the same column and row LoadFloat
        ' reads, and skips the cache. On no match the function ends without a Return, so it yields
        ' False and bData keeps its incoming value.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)
        If Not mrsData.NoMatch Then
            bData = CBool(mrsData.Fields("DataSingle").Value)
            Return True
        End If
    End Function

    Public Overrides Function LoadDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef dValue As Date) As Boolean
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)
        ' On no match dValue is left untouched. The date is kept in the DataDate column, not in
        ' DataSingle.
        If mrsData.NoMatch Then
            Return False
        Else
            dValue = CType(mrsData.Fields("DataDate").Value, Date)
            Return True
        End If
    End Function

    Public Overrides Function LoadFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef fData As Single) As Boolean
        Dim sKey As String

        ' The cache is shared through the manager across results, so the key carries the full
        ' identity as well as item, periodicity and compression. A cache hit returns without
        ' moving the recordset.
        sKey = MakeKey(sItem, nPeriodicity, nCompression)
        If moResultsMgr.Cache.GetItem(sKey, fData) Then
            Return True
        End If

        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)
        If Not mrsData.NoMatch Then
            fData = CSng(mrsData.Fields("DataSingle").Value)
            ' Only rows that were found get cached. A miss falls through and returns False,
            ' leaving fData as passed in.
            moResultsMgr.Cache.AddItem(sKey, fData)
            Return True
        End If
    End Function

    Public Overrides Function LoadFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef afValues() As Single) As Integer
        Dim fData() As Single
        Dim nIndex As Integer
        Dim sKey As String

        sKey = MakeKey(sItem, nPeriodicity, nCompression)
        If moResultsMgr.Cache.GetItem(sKey, afValues) Then
            Return afValues.Length
        End If

        ' Reads consecutive item numbers from 0 up to the first gap. With rows 0, 1 and 2 the
        ' fourth Seek fails and 3 values come back. With rows 0, 1 and 3 only 2 come back, because
        ' row 3 is never reached.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, nIndex)
        Do While Not mrsData.NoMatch
            ' The array grows by one per row found, so it has exactly nIndex elements when the
            ' loop ends.
            ReDim Preserve fData(nIndex)
            fData(nIndex) = CSng(mrsData.Fields("DataSingle").Value)
            nIndex += 1
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, nIndex)
        Loop

        ' With no rows nIndex is 0, so nothing is cached, afValues is left unchanged and the
        ' function returns its default of 0.
        If nIndex > 0 Then
            afValues = fData
            moResultsMgr.Cache.AddItem(sKey, afValues)
            Return nIndex
        End If
    End Function

    Public Overrides Sub SaveBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal bData As Boolean)
        Dim qd As DAO.QueryDef

        ' The Seek only decides between the update and insert queries. The write itself goes
        ' through a stored query, not through the recordset.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)

        If Not mrsData.NoMatch Then
            ' Both branches set the same parameters; only the query fetched differs. Item number 0
            ' matches the row that LoadBoolean seeks.
            qd = moResultsMgr.Item(msTableName + QUERYDEF_UPDATE_NAME)
            qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
            qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
            qd.Parameters("parCountry").Value = SQLFixup(msCountry)
            qd.Parameters("parExchange").Value = SQLFixup(msExchange)
            qd.Parameters("parSymbolType").Value = mnSymbolType
            qd.Parameters("parPeriodicity").Value = nPeriodicity
            qd.Parameters("parCompression").Value = nCompression
            qd.Parameters("parItem").Value = SQLFixup(sItem)
            qd.Parameters("parItemNr").Value = 0
            qd.Parameters("parData").Value = bData
        Else
            qd = moResultsMgr.Item(msTableName + QUERYDEF_INSERT_NAME)
            qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
            qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
            qd.Parameters("parCountry").Value = SQLFixup(msCountry)
            qd.Parameters("parExchange").Value = SQLFixup(msExchange)
            qd.Parameters("parSymbolType").Value = mnSymbolType
            qd.Parameters("parPeriodicity").Value = nPeriodicity
            qd.Parameters("parCompression").Value = nCompression
            qd.Parameters("parItem").Value = SQLFixup(sItem)
            qd.Parameters("parItemNr").Value = 0
            qd.Parameters("parData").Value = bData
        End If
        ' dbFailOnError makes a failing query raise an error and roll back its changes, instead of
        ' quietly skipping rows.
        qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
    End Sub

    Public Overrides Sub SaveDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal dValue As Date)
        ' Unlike the other scalar saves, the date is written through the recordset. A missing row
        ' is created with all nine key fields, an existing row is edited in place, and DataDate is
        ' set in both cases.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)
        If mrsData.NoMatch Then
            mrsData.AddNew()
            mrsData.Fields("UniqueID").Value = SQLFixup(msUniqueID)
            mrsData.Fields("Symbol").Value = SQLFixup(msSymbol)
            mrsData.Fields("Country").Value = SQLFixup(msCountry)
            mrsData.Fields("Exchange").Value = SQLFixup(msExchange)
            mrsData.Fields("SymbolType").Value = mnSymbolType
            mrsData.Fields("Periodicity").Value = nPeriodicity
            mrsData.Fields("Compression").Value = nCompression
            mrsData.Fields("Item").Value = SQLFixup(sItem)
            mrsData.Fields("ItemNr").Value = 0
        Else
            mrsData.Edit()
        End If
        mrsData.Fields("DataDate").Value = dValue
        ' Update commits the pending AddNew or Edit. Without it, the change is lost when the
        ' recordset moves.
        mrsData.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
    End Sub

    Public Overrides Sub SaveFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal fData As Single)
        Dim qd As DAO.QueryDef

        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, 0)

        If Not mrsData.NoMatch Then
            qd = moResultsMgr.Item(msTableName + QUERYDEF_UPDATE_NAME)
            qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
            qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
            qd.Parameters("parCountry").Value = SQLFixup(msCountry)
            qd.Parameters("parExchange").Value = SQLFixup(msExchange)
            qd.Parameters("parSymbolType").Value = mnSymbolType
            qd.Parameters("parPeriodicity").Value = nPeriodicity
            qd.Parameters("parCompression").Value = nCompression
            qd.Parameters("parItem").Value = SQLFixup(sItem)
            qd.Parameters("parItemNr").Value = 0
            qd.Parameters("parData").Value = fData
        Else
            qd = moResultsMgr.Item(msTableName + QUERYDEF_INSERT_NAME)
            qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
            qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
            qd.Parameters("parCountry").Value = SQLFixup(msCountry)
            qd.Parameters("parExchange").Value = SQLFixup(msExchange)
            qd.Parameters("parSymbolType").Value = mnSymbolType
            qd.Parameters("parPeriodicity").Value = nPeriodicity
            qd.Parameters("parCompression").Value = nCompression
            qd.Parameters("parItem").Value = SQLFixup(sItem)
            qd.Parameters("parItemNr").Value = 0
            qd.Parameters("parData").Value = fData
        End If
        qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
        ' The cache entry is refreshed only after Execute returns, so a failed write raises an
        ' error before the cache changes.
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression), fData)
    End Sub

    Public Overrides Sub SaveFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef afValue() As Single)
        ' The copy is sized from the caller's array. An empty array gives a zero-length copy, so
        ' no rows are written and the trailing delete starts at item number 0.
        Dim fData(afValue.Length - 1) As Single
        Dim nIndex As Integer
        Dim qd As DAO.QueryDef

        afValue.CopyTo(fData, 0)

        ' Each element is inserted or updated. A Seek on its item number picks the update or
        ' insert query, so existing rows are overwritten and missing ones are added.
        For nIndex = 0 To fData.Length - 1
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, nIndex)
            If Not mrsData.NoMatch Then
                qd = moResultsMgr.Item(msTableName + QUERYDEF_UPDATE_NAME)
                qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
                qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
                qd.Parameters("parCountry").Value = SQLFixup(msCountry)
                qd.Parameters("parExchange").Value = SQLFixup(msExchange)
                qd.Parameters("parSymbolType").Value = mnSymbolType
                qd.Parameters("parPeriodicity").Value = nPeriodicity
                qd.Parameters("parCompression").Value = nCompression
                qd.Parameters("parItem").Value = SQLFixup(sItem)
                qd.Parameters("parItemNr").Value = nIndex
                qd.Parameters("parData").Value = fData(nIndex)
            Else
                qd = moResultsMgr.Item(msTableName + QUERYDEF_INSERT_NAME)
                qd.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
                qd.Parameters("parSymbol").Value = SQLFixup(msSymbol)
                qd.Parameters("parCountry").Value = SQLFixup(msCountry)
                qd.Parameters("parExchange").Value = SQLFixup(msExchange)
                qd.Parameters("parSymbolType").Value = mnSymbolType
                qd.Parameters("parPeriodicity").Value = nPeriodicity
                qd.Parameters("parCompression").Value = nCompression
                qd.Parameters("parItem").Value = SQLFixup(sItem)
                qd.Parameters("parItemNr").Value = nIndex
                qd.Parameters("parData").Value = fData(nIndex)
            End If
            qd.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
        Next
        ' Rows beyond the new length are removed so a shorter list does not keep old values.
        nIndex = fData.Length
        ' Example: 5 stored rows and 3 new values delete rows 3 and 4. The loop stops at the first
        ' missing item number.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, nIndex)
        Do While Not mrsData.NoMatch
            ' Delete removes the row found by the Seek. The next Seek repositions the recordset
            ' before it is read again.
            mrsData.Delete()
            nIndex += 1
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, nIndex)
        Loop
        ' The cache receives the caller's array afValue, not the copy written to the table.
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression), afValue)
    End Sub

    Public Overrides Function LoadResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByRef atResults() As TypeResult) As Integer
        Dim atResDummy() As TypeResult
        Dim nIndex As Integer
        Dim oFormatter As New BinaryFormatter
        Dim htTable As SortedList
        Dim msData As New MemoryStream(1024)

        ' Result sets and binary data both use the item-number -1 row. For the same item,
        ' periodicity and compression they therefore share one DataBlob.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, -1)

        If mrsData.NoMatch Then
            Return 0
        End If

        ' The stream created at declaration is replaced here by one over the stored bytes.
        msData = New MemoryStream(CType(mrsData.Fields("DataBlob").Value, Byte()))
        ' The blob is expected to hold the SortedList from item name to Single array that
        ' SaveResults serializes.
        htTable = CType(oFormatter.Deserialize(msData), SortedList)
        msData.Close()

        ReDim atResDummy(htTable.Count - 1)
        ' SortedList orders by key, so results come back sorted by item name. Saving items B then
        ' A loads them as A then B.
        For nIndex = 0 To htTable.Count - 1
            atResDummy(nIndex).sItem = CType(htTable.GetKey(nIndex), String)
            atResDummy(nIndex).afValues = CType(htTable.GetByIndex(nIndex), Single())
            atResDummy(nIndex).nNumValues = atResDummy(nIndex).afValues.Length
        Next
        atResults = atResDummy
        Return htTable.Count
    End Function

    Public Overrides Sub SaveResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal nNumResults As Integer, ByRef atResults() As TypeResult)
        Dim nIndex As Integer
        Dim oFormatter As New BinaryFormatter
        Dim htTable As SortedList

        Dim msData As New MemoryStream(1024)

        ' With zero results nothing is written, so any blob already stored for this key stays as
        ' it was.
        If nNumResults = 0 Then
            Exit Sub
        End If

        ' SortedList.Add raises an error on a duplicate key, so every sItem among the first
        ' nNumResults entries must differ. Entries past nNumResults are ignored.
        htTable = New SortedList(nNumResults)
        For nIndex = 0 To nNumResults - 1
            htTable.Add(CType(atResults.GetValue(nIndex), TypeResult).sItem, CType(CType(atResults.GetValue(nIndex), TypeResult).afValues, Object))
        Next nIndex


        ' Serializing happens before the Seek, so a failure here leaves the recordset with no
        ' pending AddNew or Edit.
        oFormatter.Serialize(msData, htTable)

        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, -1)
        If mrsData.NoMatch Then
            ' New rows get item number -1, the value that LoadResults and LoadBinary seek.
            mrsData.AddNew()
            mrsData.Fields("UniqueId").Value = SQLFixup(msUniqueID)
            mrsData.Fields("Symbol").Value = SQLFixup(msSymbol)
            mrsData.Fields("Country").Value = SQLFixup(msCountry)
            mrsData.Fields("Exchange").Value = SQLFixup(msExchange)
            mrsData.Fields("SymbolType").Value = mnSymbolType
            mrsData.Fields("Periodicity").Value = nPeriodicity
            mrsData.Fields("Compression").Value = nCompression
            mrsData.Fields("Item").Value = sItem
            mrsData.Fields("ItemNr").Value = -1
        Else
            mrsData.Edit()
        End If
        mrsData.Fields("DataBlob").Value = msData.GetBuffer()
        mrsData.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)

        msData.Close()
    End Sub

    Public Overrides Function LoadBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String) As Byte()
        Dim abyData As Byte()
        Dim sKey As String

        sKey = MakeKey(sItem, nPeriodicity, nCompression)
        ' Works like LoadFloat, except that a missing row returns Nothing and is not cached.
        If moResultsMgr.Cache.GetItem(sKey, abyData) Then
            Return abyData
        End If

        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, -1)
        If mrsData.NoMatch Then
            Return Nothing
        End If
        abyData = CType(mrsData.Fields("DataBlob").Value, Byte())
        moResultsMgr.Cache.AddItem(sKey, abyData)
        Return abyData
    End Function

    Public Overrides Sub SaveBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String, ByVal abyData() As Byte)
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, sItem, -1)

        If mrsData.NoMatch Then
            mrsData.AddNew()
            mrsData.Fields("UniqueId").Value = SQLFixup(msUniqueID)
            mrsData.Fields("Symbol").Value = SQLFixup(msSymbol)
            mrsData.Fields("Country").Value = SQLFixup(msCountry)
            mrsData.Fields("Exchange").Value = SQLFixup(msExchange)
            mrsData.Fields("SymbolType").Value = mnSymbolType
            mrsData.Fields("Periodicity").Value = nPeriodicity
            mrsData.Fields("Compression").Value = nCompression
            mrsData.Fields("Item").Value = sItem
            mrsData.Fields("ItemNr").Value = -1
        Else
            mrsData.Edit()
        End If
        ' The bytes are stored exactly as given. SaveResults writes its serialized list into this
        ' same column of the same row.
        mrsData.Fields("DataBlob").Value = abyData
        mrsData.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
        ' The cache is refreshed after Update, so it holds the bytes just stored.
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression), abyData)
    End Sub

    Public Overrides Sub DeleteAll()
        Dim qdResults As DAO.QueryDef

        ' Only the five identity parameters are set. No periodicity, compression, item or item
        ' number is passed.
        qdResults = moResultsMgr.Item(msTableName + QUERYDEF_DELETE_ALL_NAME)
        qdResults.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
        qdResults.Parameters("parSymbol").Value = SQLFixup(msSymbol)
        qdResults.Parameters("parCountry").Value = SQLFixup(msCountry)
        qdResults.Parameters("parExchange").Value = SQLFixup(msExchange)
        qdResults.Parameters("parSymbolType").Value = mnSymbolType
        qdResults.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
    End Sub

    Public Overrides Sub DeleteItem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sItem As String)
        Dim qdResults As DAO.QueryDef

        ' Sets the identity plus periodicity, compression and item, but no item number. It then
        ' drops the matching cache entry, so later LoadFloat, LoadFloatArray or LoadBinary calls
        ' read the table again.
        qdResults = moResultsMgr.Item(msTableName + QUERYDEF_DELETE_ITEM_NAME)
        qdResults.Parameters("parUniqueID").Value = SQLFixup(msUniqueID)
        qdResults.Parameters("parSymbol").Value = SQLFixup(msSymbol)
        qdResults.Parameters("parCountry").Value = SQLFixup(msCountry)
        qdResults.Parameters("parExchange").Value = SQLFixup(msExchange)
        qdResults.Parameters("parSymbolType").Value = mnSymbolType
        qdResults.Parameters("parPeriodicity").Value = nPeriodicity
        qdResults.Parameters("parCompression").Value = nCompression
        qdResults.Parameters("parItem").Value = SQLFixup(sItem)
        qdResults.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
        moResultsMgr.Cache.RemoveItem(MakeKey(sItem, nPeriodicity, nCompression))
    End Sub

    Public Overrides Function GetResult(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase
        ' Lets a caller reach another symbol's results through the same manager. None of this
        ' instance's own fields are used.
        Return moResultsMgr.GetResult(sUniqueID, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Example: with prefix U1;ABC;US;X;2, item Close, a periodicity of value 1 and compression 5,
    ''' the key is U1;ABC;US;X;2;Close;1;5. Every cache read, write and removal in this class builds
    ''' its key here.
    ''' </summary>
    Private Function MakeKey(ByVal sItem As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Return msKey + ";" + sItem + ";" + CType(nPeriodicity, Integer).ToString + ";" + nCompression.ToString
    End Function

#End Region

End Class
