' Stand-in for Microsoft DAO 3.6 (namespace dao): DBEngine, Database, Recordset, Field(s), TableDef(s),
' QueryDef(s), Parameter(s), Index(es), Property/Properties, as the program calls them, over the Jet engine
' stand-in (JetEngine.CJetFile: one SQLite file per Jet database). Recordsets read their rows when opened;
' dynaset and table recordsets over one table write back by rowid. See DAO.vb for the enums.
Option Strict Off
Imports System.Collections.Generic
Imports JetEngine

Namespace dao

    Friend Module modDAOHelpers
        Friend Function IsPosition(ByVal oIndex As Object) As Boolean
            Return TypeOf oIndex Is Integer OrElse TypeOf oIndex Is Short OrElse TypeOf oIndex Is Long OrElse TypeOf oIndex Is Byte OrElse
                   TypeOf oIndex Is Double OrElse TypeOf oIndex Is Single OrElse TypeOf oIndex Is Decimal
        End Function

        Friend Function NotInCollection() As Exception
            Return CJetError.Make(3265, "Item not found in this collection.")
        End Function

        ''' <summary>An optional DAO argument as a number (Nothing and Missing give nDefault).</summary>
        Friend Function OptInt(ByVal oValue As Object, ByVal nDefault As Integer) As Integer
            If oValue Is Nothing OrElse TypeOf oValue Is System.Reflection.Missing OrElse TypeOf oValue Is DBNull Then Return nDefault
            Return CInt(oValue)
        End Function

        Friend Function Unbracket(ByVal s As String) As String
            s = s.Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then s = s.Substring(1, s.Length - 2)
            Return s
        End Function

        Friend Function FindItem(Of T)(ByVal oList As List(Of T), ByVal oIndex As Object, ByVal fnName As Func(Of T, String)) As T
            If IsPosition(oIndex) Then
                Dim n As Integer = CInt(oIndex)
                If n < 0 OrElse n >= oList.Count Then Throw NotInCollection()
                Return oList(n)
            End If
            Dim sName As String = Unbracket(CStr(oIndex))
            For Each oItem As T In oList
                If String.Equals(fnName(oItem), sName, StringComparison.OrdinalIgnoreCase) Then Return oItem
            Next
            Throw NotInCollection()
        End Function
    End Module

    Public Class DBEngine
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            ' Exclusive/read-only options and the ";pwd=" password are accepted and not enforced: SQLite has neither.
            Return New Database(CJetFile.Open(Name, False), Name)
        End Function

        ''' <summary>
        ''' Locale and Options are ignored in this stub, unlike DAO, where Locale sets the sort
        ''' order (and may carry a ";pwd=" password) and Options sets the file version and
        ''' encryption.
        ''' </summary>
        Public Function CreateDatabase(ByVal Name As String, ByVal Locale As String, Optional ByVal Options As Object = Nothing) As Database
            Return New Database(CJetFile.Open(Name, True), Name)
        End Function

        ''' <summary>Writes a compacted copy of SrcName to DstName (which must not exist).</summary>
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String, Optional ByVal DstLocale As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal SrcLocale As Object = Nothing)
            ' DstLocale, Options and SrcLocale are ignored in this stub, unlike DAO, where they
            ' set the compacted copy's sort order, version and encryption.
            Dim sDst As String = CJetFile.ResolvePath(DstName)
            If IO.File.Exists(sDst) Then Throw CJetError.Make(3204, "Database already exists.")
            ' As Jet, compaction needs the file closed (this also keeps no handle on a file about to be replaced).
            If CJetFile.IsOpen(SrcName) Then Throw CJetError.Make(3356, "You attempted to open a database that is already opened exclusively by user 'Admin'.")
            Dim oFile As CJetFile = CJetFile.Open(SrcName, False)
            Try
                oFile.ExecuteRaw("VACUUM INTO ?", sDst)
            Catch ex As Mono.Data.Sqlite.SqliteException
                Throw CJetError.FromSqlite(ex, "")
            Finally
                oFile.Release()
            End Try
        End Sub

        ''' <summary>Nothing to do: every read sees the file's current state.</summary>
        Public Sub Idle(Optional ByVal Action As Object = Nothing)
        End Sub
    End Class

    Public Class _Database
        Private moFile As CJetFile
        Private ReadOnly msName As String
        Friend mnAffected As Integer

        Friend Sub New(ByVal oFile As CJetFile, ByVal sName As String)
            moFile = oFile
            msName = sName
        End Sub

        Friend ReadOnly Property File As CJetFile
            Get
                If moFile Is Nothing Then Throw CJetError.Make(3420, "Object invalid or no longer set.")
                Return moFile
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer
            Get
                Return mnAffected
            End Get
        End Property

        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Dim bFail As Boolean = (OptInt(Options, 0) And RecordsetOptionEnum.dbFailOnError) <> 0
            Dim sSql As String = Query
            For Each aoQuery As Object() In File.QueryNames()
                If String.Equals(CStr(aoQuery(0)), Unbracket(Query), StringComparison.OrdinalIgnoreCase) Then sSql = CStr(aoQuery(1))
            Next
            Dim oBatch As CJetBatch = File.Translate(sSql, True, False, bFail)
            If oBatch.IsSelect Then Throw CJetError.Make(3065, "Cannot execute a select query.")
            mnAffected = File.Execute(oBatch, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' LockEdit is ignored in this stub, unlike DAO, where dbPessimistic locks the record from
        ''' Edit until Update and dbOptimistic locks it only during Update.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(Me, Name, OptInt(Type, 0), OptInt(Options, 0), Nothing, Nothing)
        End Function

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public ReadOnly Property QueryDefs As QueryDefs
            Get
                Return New QueryDefs(Me)
            End Get
        End Property

        ''' <summary>A named query is saved in the file at once; an unnamed one is temporary.</summary>
        Public Function CreateQueryDef(Optional ByVal Name As Object = Nothing, Optional ByVal SQLText As Object = Nothing) As QueryDef
            Dim sName As String = If(Name Is Nothing OrElse TypeOf Name Is System.Reflection.Missing, "", CStr(Name))
            Dim sSql As String = If(SQLText Is Nothing OrElse TypeOf SQLText Is System.Reflection.Missing, "", CStr(SQLText))
            If sName <> "" Then File.SaveQuery(sName, sSql, True)
            Return New QueryDef(Me, sName, sSql)
        End Function

        Public Function CreateTableDef(Optional ByVal Name As Object = Nothing, Optional ByVal Attributes As Object = Nothing, Optional ByVal SourceTableName As Object = Nothing, Optional ByVal Connect As Object = Nothing) As TableDef
            ' Attributes is ignored in this stub, unlike DAO, where it sets flags such as
            ' dbAttachExclusive or dbAttachSavePWD on a linked table.
            Dim oTable As New TableDef(Me, If(Name Is Nothing OrElse TypeOf Name Is System.Reflection.Missing, "", CStr(Name)), False)
            If SourceTableName IsNot Nothing AndAlso Not TypeOf SourceTableName Is System.Reflection.Missing Then oTable.SourceTableName = CStr(SourceTableName)
            If Connect IsNot Nothing AndAlso Not TypeOf Connect Is System.Reflection.Missing Then oTable.Connect = CStr(Connect)
            Return oTable
        End Function

        Public Sub Close()
            If moFile Is Nothing Then Return
            moFile.Release()
            moFile = Nothing
        End Sub
    End Class

    Public Class Database
        Inherits _Database

        Friend Sub New(ByVal oFile As CJetFile, ByVal sName As String)
            MyBase.New(oFile, sName)
        End Sub
    End Class

    Public Class Recordset
        Friend Class CCol
            Public Name As String
            Public Type As Integer
            Public Size As Integer
            Public BaseName As String
            Public Required As Boolean
        End Class

        Private ReadOnly moDb As _Database
        Private ReadOnly moBatch As CJetBatch
        Private ReadOnly moNamed As IDictionary(Of String, Object)
        Private ReadOnly mnType As Integer
        Private ReadOnly mbReadOnly As Boolean
        Private msTable As String
        Friend ReadOnly moCols As New List(Of CCol)
        Private moRows As New List(Of Object())
        Private moIds As New List(Of Long)
        Private mnPos As Integer
        Private mbDeleted As Boolean
        Friend mnEdit As Integer
        Private moBuffer() As Object
        Private mabChanged() As Boolean
        Private mbNoMatch As Boolean
        Private mnChanges As Long ' the file's change count when the rows were read
        Private msIndex As String
        Private moFields As Fields
        Private mbClosed As Boolean

        Private ReadOnly moPositional As IList(Of Object)

        Friend Sub New(ByVal oDb As _Database, ByVal sSource As String, ByVal nType As Integer, ByVal nOptions As Integer, ByVal oBatch As CJetBatch, ByVal oNamed As IDictionary(Of String, Object), Optional ByVal oPositional As IList(Of Object) = Nothing)
            moDb = oDb
            moNamed = oNamed
            moPositional = oPositional
            Dim oFile As CJetFile = oDb.File
            If oBatch Is Nothing Then
                Dim sTable As String = oFile.TableName(Unbracket(sSource))
                Dim sSql As String = sSource
                If sTable IsNot Nothing Then
                    sSql = "SELECT * FROM " & CJetSql.QuoteName(sTable)
                    If nType = 0 Then nType = If(oFile.IsLink(sTable), RecordsetTypeEnum.dbOpenDynaset, RecordsetTypeEnum.dbOpenTable)
                Else
                    For Each aoQuery As Object() In oFile.QueryNames()
                        If String.Equals(CStr(aoQuery(0)), Unbracket(sSource), StringComparison.OrdinalIgnoreCase) Then sSql = CStr(aoQuery(1))
                    Next
                End If
                oBatch = oFile.Translate(sSql, True, False)
            End If
            If nType = 0 Then nType = RecordsetTypeEnum.dbOpenDynaset
            mnType = nType
            moBatch = oBatch
            If Not oBatch.IsSelect Then Throw CJetError.Make(3219, "Invalid operation.")
            ' Of the Options, only dbReadOnly has an effect in this stub: dbDenyWrite and
            ' dbDenyRead lock nothing. In DAO, those options keep other users from writing to or
            ' reading the table while the recordset is open.
            mbReadOnly = (nOptions And RecordsetOptionEnum.dbReadOnly) <> 0 OrElse nType = RecordsetTypeEnum.dbOpenSnapshot OrElse nType = RecordsetTypeEnum.dbOpenForwardOnly
            If oBatch.IsSimple AndAlso Not oFile.IsLink(oBatch.BaseTable) Then msTable = oFile.TableName(oBatch.BaseTable)
            Load()
            moFields = New Fields(Function() BuildFields(), Nothing, Nothing)
        End Sub

        Private ReadOnly Property File As CJetFile
            Get
                If mbClosed Then Throw CJetError.Make(3420, "Object invalid or no longer set.")
                Return moDb.File
            End Get
        End Property

        Private moFieldList As List(Of Field)
        Private Function BuildFields() As List(Of Field)
            If moFieldList Is Nothing Then
                moFieldList = New List(Of Field)
                For i As Integer = 0 To moCols.Count - 1
                    moFieldList.Add(New Field(Me, i))
                Next
            End If
            Return moFieldList
        End Function

        Private Sub Load()
            Dim oFile As CJetFile = File
            Dim sSql As String = moBatch.Statements(0).Sql
            If msTable IsNot Nothing Then sSql = CJetSql.WithRowid(sSql, msTable)
            Dim oTableCols As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
            If msTable IsNot Nothing Then
                For Each aoCol As Object() In oFile.Columns(msTable)
                    oTableCols(CStr(aoCol(0))) = aoCol
                Next
            End If
            Dim bFirst As Boolean = moCols.Count = 0
            mnChanges = oFile.Changes()
            moRows = New List(Of Object())
            moIds = New List(Of Long)
            Using oReader As Mono.Data.Sqlite.SqliteDataReader = oFile.OpenReader(moBatch, moNamed, moPositional, sSql)
                Dim nStart As Integer = If(msTable Is Nothing, 0, 1)
                If bFirst Then
                    For i As Integer = nStart To oReader.FieldCount - 1
                        Dim oCol As New CCol()
                        oCol.Name = oReader.GetName(i)
                        Dim sDeclared As String = oReader.GetDataTypeName(i)
                        oCol.Type = CJetTypes.FromDeclared(sDeclared)
                        oCol.Size = CJetTypes.SizeOf(sDeclared, oCol.Type)
                        Dim aoTableCol As Object() = Nothing
                        If oTableCols.TryGetValue(oCol.Name, aoTableCol) Then
                            oCol.BaseName = CStr(aoTableCol(0))
                            oCol.Required = CBool(aoTableCol(2))
                        End If
                        moCols.Add(oCol)
                    Next
                End If
                While oReader.Read()
                    Dim aoRow(moCols.Count - 1) As Object
                    For i As Integer = 0 To moCols.Count - 1
                        aoRow(i) = CJetTypes.ToJet(CJetFile.SafeGetValue(oReader, i + nStart), moCols(i).Type)
                    Next
                    moRows.Add(aoRow)
                    If msTable IsNot Nothing Then moIds.Add(Convert.ToInt64(oReader.GetValue(0)))
                End While
            End Using
            For i As Integer = 0 To moCols.Count - 1
                If moCols(i).Type <> 0 Then Continue For
                moCols(i).Type = DataTypeEnum.dbText
                For Each aoRow As Object() In moRows
                    If Not TypeOf aoRow(i) Is DBNull Then
                        moCols(i).Type = CJetTypes.TypeOfValue(aoRow(i))
                        Exit For
                    End If
                Next
            Next
            mnPos = 0
            mbDeleted = False
            mnEdit = 0
            If msIndex IsNot Nothing Then SortByIndex()
        End Sub

        ' ---------- position ----------

        Public ReadOnly Property BOF As Boolean
            Get
                Return moRows.Count = 0 OrElse mnPos < 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return moRows.Count = 0 OrElse mnPos >= moRows.Count
            End Get
        End Property

        Public ReadOnly Property NoMatch As Boolean
            Get
                Return mbNoMatch
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' RecordCount gives every row at once here, since all rows are read when the
                ' recordset opens or reloads. In DAO, a dynaset or snapshot counts only the rows
                ' visited so far until MoveLast has been called.
                Return moRows.Count
            End Get
        End Property

        Friend Sub CheckCurrent()
            If mbDeleted Then Throw CJetError.Make(3167, "Record is deleted.")
            If BOF OrElse EOF Then Throw CJetError.Make(3021, "No current record.")
        End Sub

        Private Sub LeaveEdit()
            mnEdit = 0
        End Sub

        Public Sub MoveNext()
            LeaveEdit()
            If mbDeleted Then
                ' the row after the deleted one is already at mnPos (or EOF when it was the last)
                mbDeleted = False
                Return
            End If
            If EOF Then Throw CJetError.Make(3021, "No current record.")
            mnPos += 1
        End Sub

        Public Sub MoveFirst()
            LeaveEdit()
            If moRows.Count = 0 Then Throw CJetError.Make(3021, "No current record.")
            mbDeleted = False
            mnPos = 0
        End Sub

        Public Sub MoveLast(Optional ByVal Options As Integer = 0)
            LeaveEdit()
            If moRows.Count = 0 Then Throw CJetError.Make(3021, "No current record.")
            mbDeleted = False
            mnPos = moRows.Count - 1
        End Sub

        ' ---------- fields ----------

        Public ReadOnly Property Fields As Fields
            Get
                Return moFields
            End Get
        End Property

        ' DAO's default member: rs("Name") is rs.Fields("Name")
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return moFields(Index)
            End Get
        End Property

        Friend Function GetValue(ByVal nCol As Integer) As Object
            If mnEdit <> 0 Then Return moBuffer(nCol)
            CheckCurrent()
            Return moRows(mnPos)(nCol)
        End Function

        ''' <summary>Whether the field was set since Edit or AddNew.</summary>
        Friend Function IsChanged(ByVal nCol As Integer) As Boolean
            Return mnEdit <> 0 AndAlso mabChanged(nCol)
        End Function

        Friend Sub SetValue(ByVal nCol As Integer, ByVal oValue As Object)
            If mnEdit = 0 Then Throw CJetError.Make(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim oCol As CCol = moCols(nCol)
            If oCol.BaseName Is Nothing Then Throw CJetError.Make(3164, "Field can't be updated.")
            Dim oJet As Object = CJetTypes.ToJet(oValue, oCol.Type)
            If oCol.Type = DataTypeEnum.dbText AndAlso oCol.Size > 0 AndAlso TypeOf oJet Is String AndAlso CStr(oJet).Length > oCol.Size Then
                Throw CJetError.Make(3163, "The field is too small to accept the amount of data you attempted to add. Try inserting or pasting less data.")
            End If
            moBuffer(nCol) = oJet
            mabChanged(nCol) = True
        End Sub

        ' ---------- changes ----------

        Private Sub CheckUpdatable()
            ' Only a recordset whose rows come from a simple query over one local table can change
            ' here; a join or a linked table raises 3027. In DAO, many multi-table dynasets and
            ' dynasets on linked tables are updatable.
            If mbReadOnly OrElse msTable Is Nothing Then Throw CJetError.Make(3027, "Cannot update. Database or object is read-only.")
        End Sub

        Friend ReadOnly Property EditMode As Integer
            Get
                Return mnEdit
            End Get
        End Property

        Public Sub Edit()
            CheckUpdatable()
            CheckCurrent()
            moBuffer = CType(moRows(mnPos).Clone(), Object())
            ReDim mabChanged(moCols.Count - 1)
            mnEdit = EditModeEnum.dbEditInProgress
        End Sub

        Public Sub AddNew()
            CheckUpdatable()
            ReDim moBuffer(moCols.Count - 1)
            For i As Integer = 0 To moCols.Count - 1
                moBuffer(i) = DBNull.Value
            Next
            ReDim mabChanged(moCols.Count - 1)
            mnEdit = EditModeEnum.dbEditAdd
        End Sub

        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            ' UpdateType and Force are ignored in this stub, unlike DAO, where UpdateType can ask
            ' for a batch update and Force writes over changes another user made since Edit.
            If mnEdit = 0 Then Throw CJetError.Make(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim oFile As CJetFile = File
            Dim oNames As New List(Of String)
            Dim oValues As New List(Of Object)
            For i As Integer = 0 To moCols.Count - 1
                If mabChanged(i) Then
                    oNames.Add(CJetSql.QuoteName(moCols(i).BaseName))
                    oValues.Add(CJetTypes.ToStore(moBuffer(i)))
                End If
            Next
            Dim sTable As String = CJetSql.QuoteName(msTable)
            Try
                If mnEdit = EditModeEnum.dbEditInProgress Then
                    If oNames.Count > 0 Then
                        oValues.Add(moIds(mnPos))
                        oFile.ExecuteRaw("UPDATE " & sTable & " SET " & String.Join(" = ?, ", oNames.ToArray()) & " = ? WHERE rowid = ?", oValues.ToArray())
                        RefreshRow(mnPos)
                        PlaceRow(mnPos)
                    End If
                Else
                    If oNames.Count = 0 Then
                        oFile.ExecuteRaw("INSERT INTO " & sTable & " DEFAULT VALUES")
                    Else
                        oFile.ExecuteRaw("INSERT INTO " & sTable & " (" & String.Join(", ", oNames.ToArray()) & ") VALUES (" &
                                         String.Join(", ", New String(oNames.Count - 1) {}.Select(Function(s) "?").ToArray()) & ")", oValues.ToArray())
                    End If
                    Dim bWasEOF As Boolean = EOF
                    moIds.Add(Convert.ToInt64(oFile.ExecuteScalarRaw("SELECT last_insert_rowid()")))
                    moRows.Add(CType(moBuffer.Clone(), Object()))
                    RefreshRow(moRows.Count - 1)
                    If bWasEOF Then mnPos = moRows.Count
                    PlaceRow(moRows.Count - 1)
                    If bWasEOF Then mnPos = moRows.Count
                End If
            Catch ex As Mono.Data.Sqlite.SqliteException
                Throw CJetError.FromSqlite(ex, "")
            End Try
            mnEdit = 0
        End Sub

        ''' <summary>Reads a row back from the table (defaults, counters and triggers filled in).</summary>
        Private Sub RefreshRow(ByVal nRow As Integer)
            Dim oList As New List(Of String)
            For Each oCol As CCol In moCols
                oList.Add(If(oCol.BaseName Is Nothing, "NULL", CJetSql.QuoteName(oCol.BaseName)))
            Next
            Dim oRows As List(Of Object()) = File.QueryRaw("SELECT " & String.Join(", ", oList.ToArray()) & " FROM " & CJetSql.QuoteName(msTable) & " WHERE rowid = ?", moIds(nRow))
            If oRows.Count = 0 Then Return
            For i As Integer = 0 To moCols.Count - 1
                If moCols(i).BaseName IsNot Nothing Then moRows(nRow)(i) = CJetTypes.ToJet(oRows(0)(i), moCols(i).Type)
            Next
        End Sub

        Public Sub Delete()
            CheckUpdatable()
            CheckCurrent()
            mnEdit = 0
            Try
                File.ExecuteRaw("DELETE FROM " & CJetSql.QuoteName(msTable) & " WHERE rowid = ?", moIds(mnPos))
            Catch ex As Mono.Data.Sqlite.SqliteException
                Throw CJetError.FromSqlite(ex, "")
            End Try
            moRows.RemoveAt(mnPos)
            moIds.RemoveAt(mnPos)
            mbDeleted = True
        End Sub

        Public Sub Requery(Optional ByVal NewQueryDef As Object = Nothing)
            Load()
        End Sub

        Public Sub Close()
            ' After Close, this stub still answers BOF, EOF, RecordCount, the Move methods and
            ' field reads from the rows it holds, since only members that go through File check
            ' mbClosed. In DAO, any use of a closed recordset raises error 3420.
            mbClosed = True
            mnEdit = 0
        End Sub

        ' ---------- Find and Seek ----------

        Private Function Matching(ByVal sCriteria As String) As HashSet(Of Long)
            ' Find needs rows from one local table and matches them by rowid against the criteria
            ' run on the file, so it also works on a table-type recordset. In DAO, FindFirst
            ' serves dynasets and snapshots of any query and raises 3251 on a table-type
            ' recordset.
            If msTable Is Nothing Then Throw CJetError.Make(3251, "Operation is not supported for this type of object.")
            Dim oSet As New HashSet(Of Long)
            Dim oBatch As CJetBatch = File.Translate("SELECT rowid FROM " & CJetSql.QuoteName(msTable) & " WHERE " & sCriteria, True, False)
            Using oReader As Mono.Data.Sqlite.SqliteDataReader = File.OpenReader(oBatch, Nothing, Nothing)
                While oReader.Read()
                    oSet.Add(Convert.ToInt64(oReader.GetValue(0)))
                End While
            End Using
            Return oSet
        End Function

        Private Sub Find(ByVal sCriteria As String, ByVal nFrom As Integer, ByVal nStep As Integer)
            mnEdit = 0
            Dim oSet As HashSet(Of Long) = Matching(sCriteria)
            Dim i As Integer = nFrom
            While i >= 0 AndAlso i < moRows.Count
                If oSet.Contains(moIds(i)) Then
                    mnPos = i
                    mbDeleted = False
                    mbNoMatch = False
                    Return
                End If
                i += nStep
            End While
            mbNoMatch = True
        End Sub

        Public Sub FindFirst(ByVal Criteria As String)
            Find(Criteria, 0, 1)
        End Sub

        ''' <summary>The current index of a table-type recordset; setting it orders the rows by it.</summary>
        Public Property Index As String
            Get
                Return msIndex
            End Get
            Set(ByVal Value As String)
                If mnType <> RecordsetTypeEnum.dbOpenTable Then Throw CJetError.Make(3251, "Operation is not supported for this type of object.")
                If File.RealIndexName(msTable, Value) Is Nothing Then Throw CJetError.Make(3800, "'" & Value & "' is not an index in this table.")
                msIndex = Value
                SortByIndex()
                mnPos = 0
                mbDeleted = False
            End Set
        End Property

        Private Function IndexColumns() As List(Of Integer)
            Dim oCols As New List(Of Integer)
            For Each aoIndex As Object() In File.Indexes(msTable)
                If String.Equals(CStr(aoIndex(0)), msIndex, StringComparison.OrdinalIgnoreCase) Then
                    For Each sCol As String In CType(aoIndex(4), List(Of String))
                        oCols.Add(moCols.FindIndex(Function(c) String.Equals(c.BaseName, sCol, StringComparison.OrdinalIgnoreCase)))
                    Next
                End If
            Next
            Return oCols
        End Function

        Private Sub SortByIndex()
            Dim oCols As List(Of Integer) = IndexColumns()
            Dim anOrder As New List(Of Integer)(Enumerable.Range(0, moRows.Count))
            Dim oRows As List(Of Object()) = moRows
            anOrder.Sort(Function(a, b)
                             For Each nCol As Integer In oCols
                                 Dim n As Integer = CJetTypes.Compare(oRows(a)(nCol), oRows(b)(nCol))
                                 If n <> 0 Then Return n
                             Next
                             Return a.CompareTo(b)
                         End Function)
            moRows = anOrder.Select(Function(i) oRows(i)).ToList()
            Dim oIds As List(Of Long) = moIds
            moIds = anOrder.Select(Function(i) oIds(i)).ToList()
        End Sub

        ''' <summary>Binary search over the index order: the first row whose key compares above (bAbove) or not below the keys.</summary>
        Private Function Bound(ByVal fnCompare As Func(Of Integer, Integer), ByVal bAbove As Boolean) As Integer
            Dim nLow As Integer = 0
            Dim nHigh As Integer = moRows.Count
            While nLow < nHigh
                Dim nMid As Integer = (nLow + nHigh) \ 2
                Dim n As Integer = fnCompare(nMid)
                If n < 0 OrElse (bAbove AndAlso n = 0) Then
                    nLow = nMid + 1
                Else
                    nHigh = nMid
                End If
            End While
            Return nLow
        End Function

        ''' <summary>Moves row nRow to its place in the current index order; keeps the current record current.</summary>
        Private Sub PlaceRow(ByVal nRow As Integer)
            If msIndex Is Nothing Then Return
            Dim oCols As List(Of Integer) = IndexColumns()
            Dim aoRow As Object() = moRows(nRow)
            Dim nId As Long = moIds(nRow)
            Dim bCurrent As Boolean = (nRow = mnPos)
            moRows.RemoveAt(nRow)
            moIds.RemoveAt(nRow)
            If mnPos > nRow Then mnPos -= 1
            Dim nAt As Integer = Bound(Function(i)
                                           For Each nCol As Integer In oCols
                                               Dim n As Integer = CJetTypes.Compare(moRows(i)(nCol), aoRow(nCol))
                                               If n <> 0 Then Return n
                                           Next
                                           Return 0
                                       End Function, True)
            moRows.Insert(nAt, aoRow)
            moIds.Insert(nAt, nId)
            If bCurrent Then
                mnPos = nAt
            ElseIf mnPos >= nAt Then
                mnPos += 1
            End If
        End Sub

        Public Sub Seek(ByVal Comparison As String, ByVal Key1 As Object, Optional ByVal Key2 As Object = Nothing, Optional ByVal Key3 As Object = Nothing,
                        Optional ByVal Key4 As Object = Nothing, Optional ByVal Key5 As Object = Nothing, Optional ByVal Key6 As Object = Nothing,
                        Optional ByVal Key7 As Object = Nothing, Optional ByVal Key8 As Object = Nothing, Optional ByVal Key9 As Object = Nothing,
                        Optional ByVal Key10 As Object = Nothing, Optional ByVal Key11 As Object = Nothing, Optional ByVal Key12 As Object = Nothing,
                        Optional ByVal Key13 As Object = Nothing)
            If mnType <> RecordsetTypeEnum.dbOpenTable Then Throw CJetError.Make(3251, "Operation is not supported for this type of object.")
            If msIndex Is Nothing Then Throw CJetError.Make(3019, "Operation invalid without a current index.")
            ' a table-type recordset sees what other statements changed since it read its rows
            If File.Changes() <> mnChanges Then Load()
            mnEdit = 0
            Dim oCols As List(Of Integer) = IndexColumns()
            Dim aoKeys As New List(Of Object)
            For Each oKey As Object In New Object() {Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13}
                If oKey Is Nothing OrElse TypeOf oKey Is System.Reflection.Missing OrElse aoKeys.Count >= oCols.Count Then Exit For
                aoKeys.Add(CJetTypes.ToJet(oKey, moCols(oCols(aoKeys.Count)).Type))
            Next
            Dim fnCompare As Func(Of Integer, Integer) =
                Function(nRow)
                    For k As Integer = 0 To aoKeys.Count - 1
                        Dim n As Integer = CJetTypes.Compare(moRows(nRow)(oCols(k)), aoKeys(k))
                        If n <> 0 Then Return n
                    Next
                    Return 0
                End Function
            ' the rows are in index order: the first row not below the keys, and the first row above them
            Dim nLower As Integer = Bound(fnCompare, False)
            Dim nUpper As Integer = Bound(fnCompare, True)
            Dim nFound As Integer = -1
            Select Case Comparison.Trim()
                Case "="
                    If nLower < moRows.Count AndAlso fnCompare(nLower) = 0 Then nFound = nLower
                Case ">="
                    nFound = nLower
                Case ">"
                    nFound = nUpper
                Case "<="
                    nFound = nUpper - 1
                Case "<"
                    nFound = nLower - 1
                Case Else
                    Throw CJetError.Make(3001, "Invalid argument.")
            End Select
            If nFound >= moRows.Count Then nFound = -1
            mbNoMatch = nFound < 0
            If Not mbNoMatch Then
                mnPos = nFound
                mbDeleted = False
            End If
        End Sub
    End Class

    Public Class _Field
        ' a recordset's field
        Private ReadOnly moRs As Recordset
        Private ReadOnly mnCol As Integer
        ' a table's field (bound) or a new one
        Friend moTable As _TableDef
        Private msName As String
        Private mnType As Integer
        Private mnSize As Integer
        Private mbRequired As Boolean
        Private mbAllowZeroLength As Boolean
        Private moDefault As Object = ""
        Private msValidationRule As String = ""
        Private mnAttributes As Integer
        Friend ReadOnly moCustom As New List(Of [Property])
        Private mbLoadedProps As Boolean

        Friend Sub New(ByVal oRs As Recordset, ByVal nCol As Integer)
            moRs = oRs
            mnCol = nCol
        End Sub

        Friend Sub New(ByVal sName As String, ByVal nType As Integer, ByVal nSize As Integer)
            msName = sName
            mnType = nType
            mnSize = If(nSize > 0, nSize, CJetTypes.SizeOf("", nType))
        End Sub

        ''' <summary>A field of a table in the file, from its declared column.</summary>
        Friend Sub New(ByVal oTable As _TableDef, ByVal aoColumn As Object())
            moTable = oTable
            msName = CStr(aoColumn(0))
            Dim sDeclared As String = CStr(aoColumn(1))
            mnType = CJetTypes.FromDeclared(sDeclared)
            mnSize = CJetTypes.SizeOf(sDeclared, mnType)
            mbRequired = CBool(aoColumn(2)) OrElse CLng(aoColumn(4)) > 0
            moDefault = If(TypeOf aoColumn(3) Is DBNull, "", CStr(aoColumn(3)))
            If sDeclared.StartsWith("COUNTER", StringComparison.OrdinalIgnoreCase) Then mnAttributes = FieldAttributeEnum.dbAutoIncrField
        End Sub

        Private ReadOnly Property IsBound As Boolean
            Get
                Return moTable IsNot Nothing AndAlso moTable.IsBound
            End Get
        End Property

        ''' <summary>Stored properties (AllowZeroLength, ValidationRule, Description, ...) of a bound field.</summary>
        Private Sub LoadProps()
            If mbLoadedProps OrElse Not IsBound Then Return
            mbLoadedProps = True
            For Each aoProp As Object() In moTable.Db.File.GetProps(moTable.Name, msName)
                Dim sProp As String = CStr(aoProp(0))
                If String.Equals(sProp, "AllowZeroLength", StringComparison.OrdinalIgnoreCase) Then
                    mbAllowZeroLength = CJetTypes.ToJet(aoProp(2), DataTypeEnum.dbBoolean)
                ElseIf String.Equals(sProp, "ValidationRule", StringComparison.OrdinalIgnoreCase) Then
                    msValidationRule = CStr(aoProp(2))
                Else
                    Dim nType As Integer = CInt(If(TypeOf aoProp(1) Is DBNull, DataTypeEnum.dbText, aoProp(1)))
                    moCustom.Add(New [Property](Me, sProp, nType, CJetTypes.ToJet(aoProp(2), nType)))
                End If
            Next
        End Sub

        Friend Sub SaveProp(ByVal sName As String, ByVal nType As Integer, ByVal oValue As Object)
            If IsBound Then moTable.Db.File.SetProp(moTable.Name, msName, sName, nType, oValue)
        End Sub

        ''' <summary>Writes the properties a new field was given, once its table is in the file.</summary>
        Friend Sub SaveAllProps()
            If mbAllowZeroLength Then SaveProp("AllowZeroLength", DataTypeEnum.dbBoolean, True)
            If msValidationRule <> "" Then SaveProp("ValidationRule", DataTypeEnum.dbText, msValidationRule)
            For Each oProp As [Property] In moCustom
                SaveProp(oProp.Name, oProp.Type, oProp.Value)
            Next
            mbLoadedProps = True
        End Sub

        Public Property Value As Object
            Get
                If moRs Is Nothing Then Throw CJetError.Make(3219, "Invalid operation.")
                Return moRs.GetValue(mnCol)
            End Get
            Set(ByVal v As Object)
                If moRs Is Nothing Then Throw CJetError.Make(3219, "Invalid operation.")
                moRs.SetValue(mnCol, v)
            End Set
        End Property

        Public Property Name As String
            Get
                If moRs IsNot Nothing Then Return moRs.moCols(mnCol).Name
                Return msName
            End Get
            Set(ByVal v As String)
                ' Renaming a field of a table already in the file raises 3219 in this stub, unlike
                ' DAO, where a TableDef's field can be renamed by setting Name.
                If moRs IsNot Nothing OrElse IsBound Then Throw CJetError.Make(3219, "Invalid operation.")
                msName = v
            End Set
        End Property

        Public Property Type As Short
            Get
                If moRs IsNot Nothing Then Return CShort(moRs.moCols(mnCol).Type)
                Return CShort(mnType)
            End Get
            Set(ByVal v As Short)
                If moRs IsNot Nothing OrElse IsBound Then Throw CJetError.Make(3219, "Invalid operation.")
                mnType = v
            End Set
        End Property

        Public Property Size As Integer
            Get
                If moRs IsNot Nothing Then Return moRs.moCols(mnCol).Size
                Return mnSize
            End Get
            Set(ByVal v As Integer)
                If moRs IsNot Nothing OrElse IsBound Then Throw CJetError.Make(3219, "Invalid operation.")
                mnSize = v
            End Set
        End Property

        Public Property Required As Boolean
            Get
                If moRs IsNot Nothing Then Return moRs.moCols(mnCol).Required
                Return mbRequired
            End Get
            Set(ByVal v As Boolean)
                ' On a recordset field the value set here is never read back, and on a field of a
                ' table already in the file it changes nothing in the file. In DAO, setting
                ' Required on a table's field alters the column.
                mbRequired = v
            End Set
        End Property

        Public Property AllowZeroLength As Boolean
            Get
                LoadProps()
                Return mbAllowZeroLength
            End Get
            Set(ByVal v As Boolean)
                LoadProps()
                mbAllowZeroLength = v
                SaveProp("AllowZeroLength", DataTypeEnum.dbBoolean, v)
            End Set
        End Property

        Public Property DefaultValue As Object
            Get
                Return moDefault
            End Get
            Set(ByVal v As Object)
                ' On a field of a table already in the file, a new DefaultValue is only kept here
                ' and never written to the file, unlike DAO, where setting it changes the column's
                ' stored default.
                moDefault = v
            End Set
        End Property

        ''' <summary>Kept with the field; not enforced.</summary>
        Public Property ValidationRule As String
            Get
                LoadProps()
                Return msValidationRule
            End Get
            Set(ByVal v As String)
                LoadProps()
                msValidationRule = v
                SaveProp("ValidationRule", DataTypeEnum.dbText, v)
            End Set
        End Property

        ''' <summary>Bytes (long binary) or characters (memo, text) in the current value.</summary>
        Public ReadOnly Property FieldSize As Integer
            Get
                Dim oValue As Object = Value
                If TypeOf oValue Is Byte() Then Return CType(oValue, Byte()).Length
                If TypeOf oValue Is String Then Return CStr(oValue).Length
                Return 0
            End Get
        End Property

        Public Function GetChunk(ByVal Offset As Integer, ByVal Bytes As Integer) As Object
            Dim oValue As Object = Value
            If TypeOf oValue Is DBNull Then Return DBNull.Value
            If TypeOf oValue Is String Then Return Mid(CStr(oValue), Offset + 1, Bytes)
            Dim abValue As Byte() = CType(oValue, Byte())
            Dim nCount As Integer = Math.Max(0, Math.Min(Bytes, abValue.Length - Offset))
            Dim abChunk(nCount - 1) As Byte
            Array.Copy(abValue, Offset, abChunk, 0, nCount)
            Return abChunk
        End Function

        ''' <summary>Appends to what the field holds in the edit buffer; the first chunk after Edit or AddNew replaces the stored data.</summary>
        Public Sub AppendChunk(ByVal Val As Object)
            Dim oOld As Object = If(moRs IsNot Nothing AndAlso Not moRs.IsChanged(mnCol), DBNull.Value, Value)
            If TypeOf Val Is String OrElse (CJetTypes.IsText(Type) AndAlso Not TypeOf Val Is Byte()) Then
                Value = If(TypeOf oOld Is DBNull, "", CStr(oOld)) & CStr(Val)
            Else
                Dim abOld As Byte() = If(TypeOf oOld Is Byte(), CType(oOld, Byte()), New Byte() {})
                Dim abAdd As Byte() = CType(CJetTypes.ToJet(Val, DataTypeEnum.dbLongBinary), Byte())
                Dim abNew(abOld.Length + abAdd.Length - 1) As Byte
                Array.Copy(abOld, abNew, abOld.Length)
                Array.Copy(abAdd, 0, abNew, abOld.Length, abAdd.Length)
                Value = abNew
            End If
        End Sub

        Public ReadOnly Property Properties As Properties
            Get
                LoadProps()
                Return New Properties(Me)
            End Get
        End Property

        Public Function CreateProperty(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Value As Object = Nothing, Optional ByVal DDL As Object = Nothing) As [Property]
            Return New [Property](Nothing, If(Name Is Nothing, "", CStr(Name)), OptInt(Type, DataTypeEnum.dbText), Value)
        End Function

        ''' <summary>The Jet DDL of a new field.</summary>
        Friend Function Definition() As String
            Dim sDef As String = CJetSql.QuoteName(msName) & " " &
                If((mnAttributes And FieldAttributeEnum.dbAutoIncrField) <> 0, "COUNTER", CJetTypes.DeclaredFor(mnType, mnSize))
            If mbRequired Then sDef &= " NOT NULL"
            Dim sDefault As String = DefaultLiteral()
            If sDefault IsNot Nothing Then sDef &= " DEFAULT " & sDefault
            Return sDef
        End Function

        ''' <summary>The DefaultValue expression as an SQL literal (Nothing when there is none).</summary>
        Private Function DefaultLiteral() As String
            Dim oValue As Object = moDefault
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return Nothing
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), "-1", "0")
            If TypeOf oValue Is Date Then Return CJetSql.QuoteString(CJetTypes.FormatDate(CDate(oValue)))
            If Not TypeOf oValue Is String Then Return Convert.ToString(CJetTypes.ToStore(oValue), Globalization.CultureInfo.InvariantCulture)
            Dim s As String = CStr(oValue).Trim()
            If s.StartsWith("=") Then s = s.Substring(1).Trim()
            If s = "" Then Return Nothing
            If s.Length >= 2 AndAlso ((s.StartsWith("""") AndAlso s.EndsWith("""")) OrElse (s.StartsWith("'") AndAlso s.EndsWith("'"))) Then
                Return CJetSql.QuoteString(s.Substring(1, s.Length - 2))
            End If
            Dim d As Double
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return s
            If String.Equals(s, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "Yes", StringComparison.OrdinalIgnoreCase) Then Return "-1"
            If String.Equals(s, "False", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "No", StringComparison.OrdinalIgnoreCase) Then Return "0"
            If String.Equals(s, "Now()", StringComparison.OrdinalIgnoreCase) Then Return "(datetime('now', 'localtime'))"
            If String.Equals(s, "Date()", StringComparison.OrdinalIgnoreCase) Then Return "(date('now', 'localtime') || ' 00:00:00')"
            If mnType = DataTypeEnum.dbDate Then
                Dim oDate As Date? = CJetSql.ParseJetDate(s.Trim("#"c))
                If oDate.HasValue Then Return CJetSql.QuoteString(CJetTypes.FormatDate(oDate.Value))
            End If
            If CJetTypes.IsText(mnType) Then Return CJetSql.QuoteString(s)
            Return Nothing
        End Function
    End Class

    Public Class Field
        Inherits _Field

        Friend Sub New(ByVal oRs As Recordset, ByVal nCol As Integer)
            MyBase.New(oRs, nCol)
        End Sub

        Friend Sub New(ByVal sName As String, ByVal nType As Integer, ByVal nSize As Integer)
            MyBase.New(sName, nType, nSize)
        End Sub

        Friend Sub New(ByVal oTable As _TableDef, ByVal aoColumn As Object())
            MyBase.New(oTable, aoColumn)
        End Sub
    End Class

    ''' <summary>Fields of a recordset, a table or an index.</summary>
    Public Class Fields
        Implements IEnumerable

        Private ReadOnly mfnList As Func(Of List(Of Field))
        Private ReadOnly mfnAppend As Action(Of Field)
        Private ReadOnly mfnDelete As Action(Of String)

        Friend Sub New(ByVal fnList As Func(Of List(Of Field)), ByVal fnAppend As Action(Of Field), ByVal fnDelete As Action(Of String))
            mfnList = fnList
            mfnAppend = fnAppend
            mfnDelete = fnDelete
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return FindItem(mfnList(), Index, Function(f) f.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(mfnList().Count)
            End Get
        End Property

        Public Sub Append(ByVal [Object] As Object)
            If mfnAppend Is Nothing Then Throw CJetError.Make(3219, "Invalid operation.")
            mfnAppend(CType([Object], Field))
        End Sub

        Public Sub Delete(ByVal Name As String)
            If mfnDelete Is Nothing Then Throw CJetError.Make(3219, "Invalid operation.")
            mfnDelete(Name)
        End Sub

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of Field)(mfnList()).GetEnumerator()
        End Function
    End Class

    Public Class _TableDef
        Friend ReadOnly Db As _Database
        Private msName As String
        Private mbBound As Boolean
        Private msConnect As String = ""
        Private msSourceTable As String = ""
        Private ReadOnly moNewFields As New List(Of Field)
        Private moBoundFields As List(Of Field)

        Friend Sub New(ByVal oDb As _Database, ByVal sName As String, ByVal bBound As Boolean)
            Db = oDb
            msName = sName
            mbBound = bBound
        End Sub

        Friend ReadOnly Property IsBound As Boolean
            Get
                Return mbBound
            End Get
        End Property

        Public Property Name As String
            Get
                Return msName
            End Get
            Set(ByVal Value As String)
                If mbBound Then
                    Db.File.ExecuteRaw("ALTER TABLE " & CJetSql.QuoteName(msName) & " RENAME TO " & CJetSql.QuoteName(Value))
                End If
                msName = Value
            End Set
        End Property

        Public Property Connect As String
            Get
                If mbBound Then Return Db.File.LinkConnect(msName)
                Return msConnect
            End Get
            Set(ByVal Value As String)
                ' On a TableDef bound to the file, the value set is never read back, because the
                ' getter reads the link from the file. In DAO, a new Connect followed by
                ' RefreshLink relinks the table.
                msConnect = If(Value, "")
            End Set
        End Property

        Public Property SourceTableName As String
            Get
                If mbBound Then Return Db.File.LinkSource(msName)
                Return msSourceTable
            End Get
            Set(ByVal Value As String)
                msSourceTable = If(Value, "")
            End Set
        End Property

        Private Function FieldList() As List(Of Field)
            If Not mbBound Then Return moNewFields
            If moBoundFields Is Nothing Then
                moBoundFields = New List(Of Field)
                For Each aoColumn As Object() In Db.File.Columns(msName)
                    moBoundFields.Add(New Field(Me, aoColumn))
                Next
            End If
            Return moBoundFields
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(AddressOf FieldList, AddressOf AppendField, AddressOf DeleteField)
            End Get
        End Property

        Private Sub AppendField(ByVal oField As Field)
            For Each oOld As Field In FieldList()
                If String.Equals(oOld.Name, oField.Name, StringComparison.OrdinalIgnoreCase) Then Throw CJetError.Make(3191, "Cannot define field more than once.")
            Next
            If Not mbBound Then
                moNewFields.Add(oField)
                Return
            End If
            Dim oFile As CJetFile = Db.File
            oFile.Execute(oFile.Translate("ALTER TABLE " & CJetSql.QuoteName(msName) & " ADD COLUMN " & oField.Definition(), True, False), Nothing, Nothing)
            oField.moTable = Me
            oField.SaveAllProps()
            moBoundFields = Nothing
        End Sub

        Private Sub DeleteField(ByVal sName As String)
            If Not mbBound Then
                moNewFields.Remove(FindItem(moNewFields, sName, Function(f) f.Name))
                Return
            End If
            Dim oField As Field = FindItem(FieldList(), sName, Function(f) f.Name)
            Dim oFile As CJetFile = Db.File
            oFile.Execute(oFile.Translate("ALTER TABLE " & CJetSql.QuoteName(msName) & " DROP COLUMN " & CJetSql.QuoteName(oField.Name), True, False), Nothing, Nothing)
            oFile.DropProps(msName, oField.Name)
            moBoundFields = Nothing
        End Sub

        Private Function IndexList() As List(Of Index)
            If Not mbBound Then Return New List(Of Index)
            Dim oList As New List(Of Index)
            For Each aoIndex As Object() In Db.File.Indexes(msName)
                oList.Add(New Index(CStr(aoIndex(0)), CBool(aoIndex(2)), CBool(aoIndex(3)), CType(aoIndex(4), List(Of String))))
            Next
            Return oList
        End Function

        Public ReadOnly Property Indexes As Indexes
            Get
                Return New Indexes(AddressOf IndexList)
            End Get
        End Property

        Public Function CreateField(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Size As Object = Nothing) As Field
            Return New Field(If(Name Is Nothing, "", CStr(Name)), OptInt(Type, DataTypeEnum.dbText), OptInt(Size, 0))
        End Function

        ''' <summary>Creates the table (or the link) in the file; from then on the TableDef is bound to it.</summary>
        Friend Sub Create()
            Dim oFile As CJetFile = Db.File
            If oFile.TableName(msName) IsNot Nothing Then Throw CJetError.Make(3010, "Table '" & msName & "' already exists.")
            If msConnect <> "" Then
                Dim nAt As Integer = msConnect.IndexOf("DATABASE=", StringComparison.OrdinalIgnoreCase)
                Dim sPath As String = If(nAt >= 0, msConnect.Substring(nAt + 9).Split(";"c)(0), msConnect)
                oFile.AddLink(msName, sPath, If(msSourceTable <> "", msSourceTable, msName), True)
            Else
                If moNewFields.Count = 0 Then Throw CJetError.Make(3264, "No field defined--cannot append TableDef or Index.")
                Dim oDefs As New List(Of String)
                For Each oField As Field In moNewFields
                    oDefs.Add(oField.Definition())
                Next
                oFile.Execute(oFile.Translate("CREATE TABLE " & CJetSql.QuoteName(msName) & " (" & String.Join(", ", oDefs.ToArray()) & ")", True, False), Nothing, Nothing)
            End If
            mbBound = True
            For Each oField As Field In moNewFields
                oField.moTable = Me
                oField.SaveAllProps()
            Next
            moBoundFields = Nothing
        End Sub
    End Class

    Public Class TableDef
        Inherits _TableDef

        Friend Sub New(ByVal oDb As _Database, ByVal sName As String, ByVal bBound As Boolean)
            MyBase.New(oDb, sName, bBound)
        End Sub
    End Class

    Public Class TableDefs
        Implements IEnumerable

        Private ReadOnly moDb As _Database

        Friend Sub New(ByVal oDb As _Database)
            moDb = oDb
        End Sub

        Private Function List() As List(Of TableDef)
            Dim oList As New List(Of TableDef)
            For Each sName As String In moDb.File.TableNames()
                oList.Add(New TableDef(moDb, sName, True))
            Next
            Return oList
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As TableDef
            Get
                Return FindItem(List(), Index, Function(t) t.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(moDb.File.TableNames().Count)
            End Get
        End Property

        Public Sub Append(ByVal [Object] As Object)
            CType([Object], _TableDef).Create()
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim oFile As CJetFile = moDb.File
            Dim sTable As String = oFile.TableName(Unbracket(Name))
            If sTable Is Nothing Then Throw NotInCollection()
            oFile.Execute(oFile.Translate("DROP TABLE " & CJetSql.QuoteName(sTable), True, False), Nothing, Nothing)
        End Sub

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class QueryDef
        Private ReadOnly moDb As _Database
        Private ReadOnly msName As String
        Private msSql As String
        Private moBatch As CJetBatch
        Private ReadOnly moValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private mnAffected As Integer

        Friend Sub New(ByVal oDb As _Database, ByVal sName As String, ByVal sSql As String)
            moDb = oDb
            msName = sName
            msSql = sSql
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        Public Property SQL As String
            Get
                Return msSql
            End Get
            Set(ByVal Value As String)
                msSql = Value
                moBatch = Nothing
                If msName <> "" Then moDb.File.SaveQuery(msName, Value, False)
            End Set
        End Property

        ''' <summary>The translated query; names that are no column are its parameters, as in Jet.</summary>
        Friend ReadOnly Property Batch As CJetBatch
            Get
                If moBatch Is Nothing Then moBatch = moDb.File.Translate(msSql, True, True)
                Return moBatch
            End Get
        End Property

        Public ReadOnly Property Parameters As Parameters
            Get
                Dim oList As New List(Of Parameter)
                For i As Integer = 0 To Batch.ParamNames.Count - 1
                    oList.Add(New Parameter(Batch.ParamNames(i), Batch.ParamTypes(i), moValues))
                Next
                Return New Parameters(oList)
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer
            Get
                Return mnAffected
            End Get
        End Property

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            If Batch.IsSelect Then Throw CJetError.Make(3065, "Cannot execute a select query.")
            Dim bFail As Boolean = (OptInt(Options, 0) And RecordsetOptionEnum.dbFailOnError) <> 0
            Dim oBatch As CJetBatch = If(bFail, Batch, moDb.File.Translate(msSql, True, True, False))
            mnAffected = moDb.File.Execute(oBatch, moValues, Nothing)
            moDb.mnAffected = mnAffected
        End Sub

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(moDb, msSql, OptInt(Type, 0), OptInt(Options, 0), Batch, New Dictionary(Of String, Object)(moValues, StringComparer.OrdinalIgnoreCase))
        End Function

        Public Sub Close()
        End Sub
    End Class

    Public Class QueryDefs
        Implements IEnumerable

        Private ReadOnly moDb As _Database

        Friend Sub New(ByVal oDb As _Database)
            moDb = oDb
        End Sub

        Private Function List() As List(Of QueryDef)
            Dim oList As New List(Of QueryDef)
            For Each aoQuery As Object() In moDb.File.QueryNames()
                oList.Add(New QueryDef(moDb, CStr(aoQuery(0)), CStr(If(TypeOf aoQuery(1) Is DBNull, "", aoQuery(1)))))
            Next
            Return oList
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As QueryDef
            Get
                Return FindItem(List(), Index, Function(q) q.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(moDb.File.QueryNames().Count)
            End Get
        End Property

        Public Sub Delete(ByVal Name As String)
            moDb.File.DeleteQuery(Unbracket(Name))
        End Sub

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Parameter
        Private ReadOnly msName As String
        Private ReadOnly mnType As Integer
        Private ReadOnly moValues As Dictionary(Of String, Object)

        Friend Sub New(ByVal sName As String, ByVal nType As Integer, ByVal oValues As Dictionary(Of String, Object))
            msName = sName
            mnType = nType
            moValues = oValues
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        Public ReadOnly Property Type As Short
            Get
                Return CShort(mnType)
            End Get
        End Property

        ' a Jet query's parameters are all input parameters
        Public ReadOnly Property Direction As ParameterDirectionEnum
            Get
                Return ParameterDirectionEnum.dbParamInput
            End Get
        End Property

        Public Property Value As Object
            Get
                Dim oValue As Object = Nothing
                If moValues.TryGetValue(msName, oValue) Then Return oValue
                Return DBNull.Value
            End Get
            Set(ByVal v As Object)
                moValues(msName) = If(mnType <> 0, CJetTypes.ToJet(v, mnType), v)
            End Set
        End Property
    End Class

    Public Class Parameters
        Implements IEnumerable

        Private ReadOnly moList As List(Of Parameter)

        Friend Sub New(ByVal oList As List(Of Parameter))
            moList = oList
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
            Get
                Return FindItem(moList, Index, Function(p) p.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(moList.Count)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    ''' <summary>An index of a table (read from the file; indexes are made and dropped through SQL).</summary>
    Public Class Index
        Private ReadOnly msName As String
        Private ReadOnly mbPrimary As Boolean
        Private ReadOnly mbUnique As Boolean
        Private ReadOnly moColumns As List(Of String)

        Friend Sub New(ByVal sName As String, ByVal bPrimary As Boolean, ByVal bUnique As Boolean, ByVal oColumns As List(Of String))
            msName = sName
            mbPrimary = bPrimary
            mbUnique = bUnique
            moColumns = oColumns
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        Public ReadOnly Property Primary As Boolean
            Get
                Return mbPrimary
            End Get
        End Property

        Public ReadOnly Property Unique As Boolean
            Get
                Return mbUnique OrElse mbPrimary
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Function() moColumns.Select(Function(s) New Field(s, DataTypeEnum.dbText, 0)).ToList(), Nothing, Nothing)
            End Get
        End Property
    End Class

    Public Class Indexes
        Implements IEnumerable

        Private ReadOnly mfnList As Func(Of List(Of Index))

        Friend Sub New(ByVal fnList As Func(Of List(Of Index)))
            mfnList = fnList
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Index
            Get
                Return FindItem(mfnList(), Index, Function(i) i.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(mfnList().Count)
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mfnList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A field property: a built-in one reads and writes the field; a custom one (Description) is kept in the file.</summary>
    Public Class [Property]
        Private moField As _Field
        Private ReadOnly msName As String
        Private ReadOnly mnType As Integer
        Private moValue As Object
        Private ReadOnly mbBuiltIn As Boolean

        Friend Sub New(ByVal oField As _Field, ByVal sName As String, ByVal nType As Integer, ByVal oValue As Object, Optional ByVal bBuiltIn As Boolean = False)
            moField = oField
            msName = sName
            mnType = nType
            moValue = oValue
            mbBuiltIn = bBuiltIn
        End Sub

        Friend Sub Attach(ByVal oField As _Field)
            moField = oField
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        Public ReadOnly Property Type As Short
            Get
                Return CShort(mnType)
            End Get
        End Property

        Public Property Value As Object
            Get
                If mbBuiltIn Then Return CallByName(moField, msName, CallType.Get)
                Return moValue
            End Get
            Set(ByVal v As Object)
                If mbBuiltIn Then
                    CallByName(moField, msName, CallType.Let, v)
                    Return
                End If
                moValue = v
                If moField IsNot Nothing Then moField.SaveProp(msName, mnType, v)
            End Set
        End Property
    End Class

    Public Class Properties
        Implements IEnumerable

        ''' <summary>
        ''' Only these seven built-in properties are listed in this stub, unlike DAO, whose fields
        ''' also carry others such as Attributes, OrdinalPosition and SourceTable.
        ''' </summary>
        Private Shared ReadOnly masBuiltIn() As String = {"Name", "Type", "Size", "Required", "AllowZeroLength", "DefaultValue", "ValidationRule"}
        Private ReadOnly moField As _Field

        Friend Sub New(ByVal oField As _Field)
            moField = oField
        End Sub

        Private Function List() As List(Of [Property])
            Dim oList As New List(Of [Property])
            For Each sName As String In masBuiltIn
                ' Every built-in property reports type dbText here, unlike DAO, where for example
                ' Required and AllowZeroLength are dbBoolean and Size is dbLong.
                oList.Add(New [Property](moField, sName, DataTypeEnum.dbText, Nothing, True))
            Next
            oList.AddRange(moField.moCustom)
            Return oList
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
            Get
                Try
                    Return FindItem(List(), Index, Function(p) p.Name)
                Catch ex As System.Runtime.InteropServices.COMException
                    Throw CJetError.Make(3270, "Property not found.")
                End Try
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(List().Count)
            End Get
        End Property

        Public Sub Append(ByVal [Object] As Object)
            Dim oProp As [Property] = CType([Object], [Property])
            For Each oOld As [Property] In List()
                If String.Equals(oOld.Name, oProp.Name, StringComparison.OrdinalIgnoreCase) Then Throw CJetError.Make(3367, "Cannot append. An object with that name already exists in the collection.")
            Next
            oProp.Attach(moField)
            moField.moCustom.Add(oProp)
            moField.SaveProp(oProp.Name, oProp.Type, oProp.Value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

End Namespace
