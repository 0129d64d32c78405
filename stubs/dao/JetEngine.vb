' Stand-in for the Microsoft Jet 4.0 database engine core, shared by the DAO (namespace dao), Jet OLE DB
' (namespace JetOleDb) and ADODB stand-ins: every Jet database file (.mdb .otd .otp .ots .ott) is one SQLite
' file reached through Mono.Data.Sqlite; the Jet SQL dialect is translated to SQLite SQL (CJetSql), Jet types
' are kept as the SQLite declared column types (CJetTypes), and the Jet functions the SQL uses are registered
' as SQLite functions (JetFunctions.vb). Internal tables MSysJetProps, MSysJetQueries and MSysJetLinks hold
' field properties, saved queries and linked tables.
Option Strict Off
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace JetEngine

    ''' <summary>Jet errors: a COMException with HRESULT 0x800A0000 + the Jet error number, so that VB's Err.Number
    ''' (which maps only that exact type) and the HelpLink's last four digits give the number as Jet did.</summary>
    Public NotInheritable Class CJetError

        Public Shared Function Make(ByVal nNumber As Integer, ByVal sMessage As String, Optional ByVal oInner As Exception = Nothing) As System.Runtime.InteropServices.COMException
            Dim ex As New System.Runtime.InteropServices.COMException(sMessage, &H800A0000 Or nNumber)
            ex.HelpLink = "jeterr40.chm#500" & CStr(nNumber)
            ex.Source = "DAO.Database"
            If oInner IsNot Nothing Then ex.Data("Inner") = oInner.Message
            Return ex
        End Function

        Public Shared Function IsJet(ByVal ex As Exception) As Boolean
            Return TypeOf ex Is System.Runtime.InteropServices.COMException AndAlso (ex.HResult And &HFFFF0000) = &H800A0000
        End Function

        ''' <summary>Maps an SQLite error to the Jet error the program would have seen.</summary>
        Public Shared Function FromSqlite(ByVal ex As Exception, ByVal sSql As String) As System.Runtime.InteropServices.COMException
            If IsJet(ex) Then Return DirectCast(ex, System.Runtime.InteropServices.COMException)
            Dim sMsg As String = ex.Message
            Dim sLow As String = sMsg.ToLowerInvariant()
            If sLow.Contains("unique constraint") OrElse sLow.Contains("not unique") Then
                Return Make(3022, "The changes you requested to the table were not successful because they would create duplicate values in the index, primary key, or relationship.", ex)
            ElseIf sLow.Contains("not null constraint") OrElse sLow.Contains("may not be null") Then
                Return Make(3314, "The field cannot contain a Null value because the Required property for this field is set to True. (" & sMsg & ")", ex)
            ElseIf sLow.Contains("no such table") Then
                Return Make(3078, "The Microsoft Jet database engine cannot find the input table or query '" & AfterColon(sMsg) & "'.", ex)
            ElseIf sLow.Contains("no such column") Then
                ' The count in this message is always 1, and the name is only the one SQLite
                ' reports first, whereas Jet's "Too few parameters" counts every name it could not
                ' resolve.
                Return Make(3061, "Too few parameters. Expected 1. (" & AfterColon(sMsg) & ")", ex)
            ElseIf sLow.Contains("already exists") Then
                Return Make(3010, "Table or object already exists. (" & sMsg & ")", ex)
            ElseIf sLow.Contains("locked") OrElse sLow.Contains("busy") Then
                Return Make(3050, "Could not lock file.", ex)
            ElseIf sLow.Contains("syntax error") OrElse sLow.Contains("incomplete input") Then
                Return Make(3075, "Syntax error in query expression '" & sSql & "'. (" & sMsg & ")", ex)
            ElseIf sLow.Contains("not a database") OrElse sLow.Contains("malformed") Then
                Return Make(3343, "Unrecognized database format.", ex)
            End If
            Return Make(3000, sMsg, ex)
        End Function

        Private Shared Function AfterColon(ByVal s As String) As String
            Dim n As Integer = s.LastIndexOf(":"c)
            If n < 0 Then Return s
            Return s.Substring(n + 1).Trim()
        End Function
    End Class

    ''' <summary>One open Jet database file: one SQLite connection shared by every DAO, OLE DB and ADODB user
    ''' of that path in this process (so readers never lock out writers of the same file).</summary>
    Public Class CJetFile
        Private Shared ReadOnly moFiles As New Dictionary(Of String, CJetFile)(StringComparer.Ordinal)
        Private Shared ReadOnly moLock As New Object
        Private Shared mbFunctions As Boolean

        Public ReadOnly Property Connection As SqliteConnection
        Public ReadOnly Property Path As String
        Private mnRefs As Integer
        Private ReadOnly moLinks As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private mnLinkSeq As Integer
        ''' <summary>The OLE DB / ADODB transaction open on this file, if any.</summary>
        Public Transaction As SqliteTransaction

        Private Sub New(ByVal sPath As String, ByVal oConn As SqliteConnection)
            Path = sPath
            Connection = oConn
        End Sub

        ''' <summary>Turns a Windows path into this machine's path, matching each part without regard to case.</summary>
        Public Shared Function ResolvePath(ByVal sPath As String) As String
            Dim s As String = sPath.Trim().Trim(""""c)
            If IO.Path.DirectorySeparatorChar = "/"c Then s = s.Replace("\"c, "/"c)
            s = IO.Path.GetFullPath(s)
            If IO.File.Exists(s) OrElse IO.Path.DirectorySeparatorChar <> "/"c Then Return s
            Dim asParts() As String = s.Split("/"c)
            Dim sCur As String = "/"
            For i As Integer = 1 To asParts.Length - 1
                If asParts(i) = "" Then Continue For
                Dim sNext As String = IO.Path.Combine(sCur, asParts(i))
                If Not IO.Directory.Exists(sNext) AndAlso Not IO.File.Exists(sNext) AndAlso IO.Directory.Exists(sCur) Then
                    For Each sEntry As String In IO.Directory.GetFileSystemEntries(sCur)
                        If String.Equals(IO.Path.GetFileName(sEntry), asParts(i), StringComparison.OrdinalIgnoreCase) Then
                            sNext = sEntry
                            Exit For
                        End If
                    Next
                End If
                sCur = sNext
            Next
            Return sCur
        End Function

        Private Shared Sub RegisterFunctions()
            If mbFunctions Then Return
            mbFunctions = True
            For Each oType As Type In GetType(CJetFile).Assembly.GetTypes()
                If oType.IsSubclassOf(GetType(SqliteFunction)) AndAlso Not oType.IsAbstract AndAlso
                   oType.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then
                    SqliteFunction.RegisterFunction(oType)
                End If
            Next
        End Sub

        ''' <summary>Opens (or with bCreate creates) the file; the caller must Release it.</summary>
        Public Shared Function Open(ByVal sPath As String, ByVal bCreate As Boolean) As CJetFile
            If String.IsNullOrEmpty(sPath) Then Throw CJetError.Make(3044, "'' isn't a valid path.")
            Dim sFull As String = ResolvePath(sPath)
            SyncLock moLock
                RegisterFunctions()
                Dim oFile As CJetFile = Nothing
                If bCreate Then
                    If IO.File.Exists(sFull) Then Throw CJetError.Make(3204, "Database already exists.")
                    If Not IO.Directory.Exists(IO.Path.GetDirectoryName(sFull)) Then Throw CJetError.Make(3044, "'" & IO.Path.GetDirectoryName(sPath) & "' isn't a valid path.")
                ElseIf moFiles.TryGetValue(sFull, oFile) AndAlso IO.File.Exists(sFull) Then
                    oFile.mnRefs += 1
                    Return oFile
                ElseIf Not IO.File.Exists(sFull) Then
                    Throw CJetError.Make(3024, "Could not find file '" & sPath & "'.")
                End If
                Dim oBuilder As New SqliteConnectionStringBuilder()
                oBuilder.DataSource = sFull
                Dim oConn As New SqliteConnection(oBuilder.ConnectionString)
                oConn.Open()
                oFile = New CJetFile(sFull, oConn)
                Try
                    oFile.ExecuteRaw("PRAGMA busy_timeout=10000")
                    If bCreate Then
                        oFile.ExecuteRaw("CREATE TABLE MSysJetProps (ObjName TEXT NOT NULL COLLATE NOCASE, SubName TEXT NOT NULL COLLATE NOCASE, PropName TEXT NOT NULL COLLATE NOCASE, PropType INTEGER, PropValue, PRIMARY KEY (ObjName, SubName, PropName))")
                        oFile.ExecuteRaw("CREATE TABLE MSysJetQueries (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, SQL TEXT)")
                        oFile.ExecuteRaw("CREATE TABLE MSysJetLinks (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, DatabasePath TEXT, SourceTable TEXT)")
                    Else
                        ' Reading the schema proves the file is an SQLite database.
                        oFile.ExecuteScalarRaw("SELECT count(*) FROM sqlite_master")
                        oFile.RestoreLinks()
                    End If
                Catch ex As Exception
                    oConn.Close()
                    Throw CJetError.Make(3343, "Unrecognized database format '" & sPath & "'.", ex)
                End Try
                oFile.mnRefs = 1
                moFiles(sFull) = oFile
                Return oFile
            End SyncLock
        End Function

        ''' <summary>True while some DAO, OLE DB or ADODB object holds the file open.</summary>
        Public Shared Function IsOpen(ByVal sPath As String) As Boolean
            SyncLock moLock
                Return moFiles.ContainsKey(ResolvePath(sPath))
            End SyncLock
        End Function

        Public Sub Release()
            SyncLock moLock
                mnRefs -= 1
                If mnRefs > 0 Then Return
                Dim oFile As CJetFile = Nothing
                If moFiles.TryGetValue(Path, oFile) AndAlso oFile Is Me Then moFiles.Remove(Path)
                Try
                    If Transaction IsNot Nothing Then Transaction.Rollback()
                Catch
                End Try
                Transaction = Nothing
                Connection.Close()
                Connection.Dispose()
            End SyncLock
        End Sub

        ' ---------- raw access (SQLite SQL) ----------

        Public Function NewCommand(ByVal sSql As String) As SqliteCommand
            Dim oCmd As SqliteCommand = Connection.CreateCommand()
            oCmd.CommandText = sSql
            If Transaction IsNot Nothing Then oCmd.Transaction = Transaction
            Return oCmd
        End Function

        Public Function ExecuteRaw(ByVal sSql As String, ParamArray aoValues() As Object) As Integer
            Using oCmd As SqliteCommand = NewCommand(sSql)
                For Each oValue As Object In aoValues
                    oCmd.Parameters.Add(New SqliteParameter() With {.Value = If(oValue, DBNull.Value)})
                Next
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalarRaw(ByVal sSql As String, ParamArray aoValues() As Object) As Object
            Using oCmd As SqliteCommand = NewCommand(sSql)
                For Each oValue As Object In aoValues
                    oCmd.Parameters.Add(New SqliteParameter() With {.Value = If(oValue, DBNull.Value)})
                Next
                Return oCmd.ExecuteScalar()
            End Using
        End Function

        ' rows changed on this file's connection so far
        Public Function Changes() As Long
            Return Convert.ToInt64(ExecuteScalarRaw("SELECT total_changes()"))
        End Function

        Public Function QueryRaw(ByVal sSql As String, ParamArray aoValues() As Object) As List(Of Object())
            Dim oRows As New List(Of Object())
            Using oCmd As SqliteCommand = NewCommand(sSql)
                For Each oValue As Object In aoValues
                    oCmd.Parameters.Add(New SqliteParameter() With {.Value = If(oValue, DBNull.Value)})
                Next
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    While oReader.Read()
                        Dim aoRow(oReader.FieldCount - 1) As Object
                        For i As Integer = 0 To oReader.FieldCount - 1
                            aoRow(i) = SafeGetValue(oReader, i)
                        Next
                        oRows.Add(aoRow)
                    End While
                End Using
            End Using
            Return oRows
        End Function

        ''' <summary>Reads a value, falling back to text where Mono.Data.Sqlite's declared-type conversion fails.</summary>
        Public Shared Function SafeGetValue(ByVal oReader As SqliteDataReader, ByVal i As Integer) As Object
            Try
                Return oReader.GetValue(i)
            Catch
                Try
                    Return oReader.GetString(i)
                Catch
                    Return DBNull.Value
                End Try
            End Try
        End Function

        ' ---------- schema ----------

        Public Function HasMeta() As Boolean
            Return CLng(ExecuteScalarRaw("SELECT count(*) FROM sqlite_master WHERE type='table' AND name='MSysJetProps'")) > 0
        End Function

        Private Sub EnsureMeta()
            If HasMeta() Then Return
            ExecuteRaw("CREATE TABLE IF NOT EXISTS MSysJetProps (ObjName TEXT NOT NULL COLLATE NOCASE, SubName TEXT NOT NULL COLLATE NOCASE, PropName TEXT NOT NULL COLLATE NOCASE, PropType INTEGER, PropValue, PRIMARY KEY (ObjName, SubName, PropName))")
            ExecuteRaw("CREATE TABLE IF NOT EXISTS MSysJetQueries (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, SQL TEXT)")
            ExecuteRaw("CREATE TABLE IF NOT EXISTS MSysJetLinks (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, DatabasePath TEXT, SourceTable TEXT)")
        End Sub

        ''' <summary>User tables and linked tables, in creation order.</summary>
        Public Function TableNames() As List(Of String)
            Dim oNames As New List(Of String)
            For Each aoRow As Object() In QueryRaw("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%' AND name NOT LIKE 'MSysJet%' ORDER BY rowid")
                oNames.Add(CStr(aoRow(0)))
            Next
            oNames.AddRange(moLinks.Keys)
            Return oNames
        End Function

        Public Function TableName(ByVal sName As String) As String
            For Each sTable As String In TableNames()
                If String.Equals(sTable, sName, StringComparison.OrdinalIgnoreCase) Then Return sTable
            Next
            Return Nothing
        End Function

        Public Function IsLink(ByVal sName As String) As Boolean
            Return moLinks.ContainsKey(sName)
        End Function

        Public Function LinkConnect(ByVal sName As String) As String
            If Not moLinks.ContainsKey(sName) Then Return ""
            Return ";DATABASE=" & CStr(ExecuteScalarRaw("SELECT DatabasePath FROM MSysJetLinks WHERE Name=?", sName))
        End Function

        Public Function LinkSource(ByVal sName As String) As String
            If Not moLinks.ContainsKey(sName) Then Return ""
            Return CStr(ExecuteScalarRaw("SELECT SourceTable FROM MSysJetLinks WHERE Name=?", sName))
        End Function

        ''' <summary>Columns of a table: name, declared type, not null, default (SQLite text), primary-key order.</summary>
        Public Function Columns(ByVal sTable As String) As List(Of Object())
            Dim sSchema As String = "main"
            Dim sReal As String = sTable
            If moLinks.ContainsKey(sTable) Then
                sSchema = moLinks(sTable)
                sReal = LinkSource(sTable)
            End If
            Dim oCols As New List(Of Object())
            For Each aoRow As Object() In QueryRaw("PRAGMA [" & sSchema & "].table_info(" & CJetSql.QuoteName(sReal) & ")")
                ' cid, name, type, notnull, dflt_value, pk
                oCols.Add(New Object() {CStr(aoRow(1)), CStr(If(TypeOf aoRow(2) Is DBNull, "", aoRow(2))), CLng(aoRow(3)) <> 0, aoRow(4), CLng(aoRow(5))})
            Next
            Return oCols
        End Function

        ''' <summary>Indexes of a table: Jet name, SQLite name, primary, unique, column names.</summary>
        Public Function Indexes(ByVal sTable As String) As List(Of Object())
            Dim oList As New List(Of Object())
            If moLinks.ContainsKey(sTable) Then Return oList
            For Each aoRow As Object() In QueryRaw("SELECT name FROM sqlite_master WHERE type='index' AND tbl_name=? COLLATE NOCASE ORDER BY rowid", sTable)
                Dim sReal As String = CStr(aoRow(0))
                Dim sName As String = sReal
                Dim bPrimary As Boolean = False
                Dim asParts() As String = sReal.Split("|"c)
                If asParts.Length >= 2 Then
                    sName = asParts(1)
                    bPrimary = asParts.Length >= 3 AndAlso asParts(2) = "P"
                ElseIf sReal.StartsWith("sqlite_autoindex_", StringComparison.OrdinalIgnoreCase) Then
                    sName = "PrimaryKey"
                    bPrimary = True
                End If
                Dim bUnique As Boolean = False
                For Each aoList As Object() In QueryRaw("PRAGMA index_list(" & CJetSql.QuoteName(sTable) & ")")
                    If String.Equals(CStr(aoList(1)), sReal, StringComparison.Ordinal) Then bUnique = CLng(aoList(2)) <> 0
                Next
                Dim oCols As New List(Of String)
                For Each aoInfo As Object() In QueryRaw("PRAGMA index_info(" & CJetSql.QuoteName(sReal) & ")")
                    oCols.Add(CStr(aoInfo(2)))
                Next
                oList.Add(New Object() {sName, sReal, bPrimary, bUnique OrElse bPrimary, oCols})
            Next
            Return oList
        End Function

        Public Function RealIndexName(ByVal sTable As String, ByVal sIndex As String) As String
            For Each aoIndex As Object() In Indexes(sTable)
                If String.Equals(CStr(aoIndex(0)), sIndex, StringComparison.OrdinalIgnoreCase) Then Return CStr(aoIndex(1))
            Next
            Return Nothing
        End Function

        ' ---------- field properties ----------

        Public Function GetProps(ByVal sObj As String, ByVal sSub As String) As List(Of Object())
            If Not HasMeta() Then Return New List(Of Object())
            Return QueryRaw("SELECT PropName, PropType, PropValue FROM MSysJetProps WHERE ObjName=? AND SubName=? ORDER BY rowid", sObj, sSub)
        End Function

        Public Sub SetProp(ByVal sObj As String, ByVal sSub As String, ByVal sProp As String, ByVal nType As Integer, ByVal oValue As Object)
            EnsureMeta()
            ExecuteRaw("INSERT OR REPLACE INTO MSysJetProps (ObjName, SubName, PropName, PropType, PropValue) VALUES (?, ?, ?, ?, ?)",
                       sObj, sSub, sProp, nType, CJetTypes.ToStore(oValue))
        End Sub

        Public Sub DropProps(ByVal sObj As String, ByVal sSub As String)
            If Not HasMeta() Then Return
            If sSub Is Nothing Then
                ExecuteRaw("DELETE FROM MSysJetProps WHERE ObjName=?", sObj)
            Else
                ExecuteRaw("DELETE FROM MSysJetProps WHERE ObjName=? AND SubName=?", sObj, sSub)
            End If
        End Sub

        ' ---------- saved queries ----------

        Public Function QueryNames() As List(Of Object())
            If Not HasMeta() Then Return New List(Of Object())
            Return QueryRaw("SELECT Name, SQL FROM MSysJetQueries ORDER BY Name")
        End Function

        Public Sub SaveQuery(ByVal sName As String, ByVal sSql As String, ByVal bNew As Boolean)
            EnsureMeta()
            If bNew Then
                If CLng(ExecuteScalarRaw("SELECT count(*) FROM MSysJetQueries WHERE Name=?", sName)) > 0 OrElse TableName(sName) IsNot Nothing Then
                    Throw CJetError.Make(3012, "Object '" & sName & "' already exists.")
                End If
            End If
            ExecuteRaw("INSERT OR REPLACE INTO MSysJetQueries (Name, SQL) VALUES (?, ?)", sName, sSql)
        End Sub

        Public Sub DeleteQuery(ByVal sName As String)
            If Not HasMeta() OrElse ExecuteRaw("DELETE FROM MSysJetQueries WHERE Name=?", sName) = 0 Then
                Throw CJetError.Make(3265, "Item not found in this collection.")
            End If
        End Sub

        ' ---------- linked tables ----------

        ''' <summary>A linked table is an attached database and a temporary view of its table.</summary>
        Public Sub AddLink(ByVal sName As String, ByVal sDatabase As String, ByVal sSource As String, ByVal bSave As Boolean)
            Dim sPath As String = ResolvePath(sDatabase)
            If Not IO.File.Exists(sPath) Then Throw CJetError.Make(3024, "Could not find file '" & sDatabase & "'.")
            mnLinkSeq += 1
            Dim sSchema As String = "jetlink" & CStr(mnLinkSeq)
            ExecuteRaw("ATTACH DATABASE ? AS " & sSchema, sPath)
            ExecuteRaw("CREATE TEMP VIEW " & CJetSql.QuoteName(sName) & " AS SELECT * FROM " & sSchema & "." & CJetSql.QuoteName(sSource))
            moLinks(sName) = sSchema
            If bSave Then
                EnsureMeta()
                ExecuteRaw("INSERT OR REPLACE INTO MSysJetLinks (Name, DatabasePath, SourceTable) VALUES (?, ?, ?)", sName, sDatabase, sSource)
            End If
        End Sub

        Public Sub DropLink(ByVal sName As String)
            Dim sSchema As String = moLinks(sName)
            ExecuteRaw("DROP VIEW temp." & CJetSql.QuoteName(sName))
            ExecuteRaw("DETACH DATABASE " & sSchema)
            moLinks.Remove(sName)
            If HasMeta() Then ExecuteRaw("DELETE FROM MSysJetLinks WHERE Name=?", sName)
        End Sub

        Private ReadOnly moExternal As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Attaches another Jet file (for Jet's "table IN 'file'"); returns its schema name.</summary>
        Public Function AttachExternal(ByVal sDatabase As String) As String
            Dim sPath As String = ResolvePath(sDatabase)
            Dim sSchema As String = Nothing
            If moExternal.TryGetValue(sPath, sSchema) Then Return sSchema
            If Not IO.File.Exists(sPath) Then Throw CJetError.Make(3024, "Could not find file '" & sDatabase & "'.")
            mnLinkSeq += 1
            sSchema = "jetin" & CStr(mnLinkSeq)
            ExecuteRaw("ATTACH DATABASE ? AS " & sSchema, sPath)
            moExternal(sPath) = sSchema
            Return sSchema
        End Function

        Private Sub RestoreLinks()
            If Not HasMeta() Then Return
            For Each aoRow As Object() In QueryRaw("SELECT Name, DatabasePath, SourceTable FROM MSysJetLinks")
                Try
                    AddLink(CStr(aoRow(0)), CStr(aoRow(1)), CStr(aoRow(2)), False)
                Catch
                    ' A link whose file is gone stays listed in MSysJetLinks but is not shown, as Jet
                    ' reports it only when used.
                End Try
            Next
        End Sub

        ' ---------- running Jet SQL ----------

        ''' <summary>Binds a translated statement's parameter slots: named slots from oNamed, the rest in order from oPositional.</summary>
        Public Function PrepareCommand(ByVal oStmt As CJetStatement, ByVal oNamed As IDictionary(Of String, Object), ByVal oPositional As IList(Of Object)) As SqliteCommand
            Dim oCmd As SqliteCommand = NewCommand(oStmt.Sql)
            Dim nNext As Integer = 0
            For Each sSlot As String In oStmt.Slots
                Dim oValue As Object = DBNull.Value
                If sSlot IsNot Nothing AndAlso oNamed IsNot Nothing AndAlso oNamed.ContainsKey(sSlot) Then
                    oValue = oNamed(sSlot)
                ElseIf sSlot IsNot Nothing AndAlso oStmt.Declared.Contains(sSlot) AndAlso oPositional IsNot Nothing Then
                    Dim nIndex As Integer = oStmt.Declared.IndexOf(sSlot)
                    If nIndex < oPositional.Count Then oValue = oPositional(nIndex)
                ElseIf oPositional IsNot Nothing AndAlso nNext < oPositional.Count Then
                    oValue = oPositional(nNext)
                    nNext += 1
                ElseIf sSlot IsNot Nothing Then
                    oCmd.Dispose()
                    ' The number reported here is the statement's total number of slots, including
                    ' slots that already received a value. Jet's message instead gives the number
                    ' of parameters still missing.
                    Throw CJetError.Make(3061, "Too few parameters. Expected " & CStr(oStmt.Slots.Count) & ".")
                End If
                oCmd.Parameters.Add(New SqliteParameter() With {.Value = CJetTypes.ToStore(oValue)})
            Next
            Return oCmd
        End Function

        ''' <summary>Runs a Jet statement that returns no rows; returns the rows affected.</summary>
        Public Function Execute(ByVal oBatch As CJetBatch, ByVal oNamed As IDictionary(Of String, Object), ByVal oPositional As IList(Of Object)) As Integer
            Dim nAffected As Integer = 0
            For Each oStmt As CJetStatement In oBatch.Statements
                Try
                    Select Case oStmt.Kind
                        Case enuStmtKind.SelectInto
                            nAffected = RunSelectInto(oStmt, oNamed, oPositional)
                        Case enuStmtKind.AddLink
                            AddLink(oStmt.Target, oStmt.Extra, oStmt.Sql, True)
                        Case enuStmtKind.DropLink
                            DropLink(oStmt.Target)
                        Case enuStmtKind.DropTableProps
                            DropProps(oStmt.Target, Nothing)
                        Case Else
                            Using oCmd As SqliteCommand = PrepareCommand(oStmt, oNamed, oPositional)
                                Dim n As Integer = oCmd.ExecuteNonQuery()
                                If oStmt.Counts Then nAffected = n
                            End Using
                    End Select
                Catch ex As SqliteException
                    Throw CJetError.FromSqlite(ex, oBatch.Original)
                End Try
            Next
            Return nAffected
        End Function

        ''' <summary>SELECT ... INTO: the new table takes the declared (Jet) types of the selected columns.</summary>
        Private Function RunSelectInto(ByVal oStmt As CJetStatement, ByVal oNamed As IDictionary(Of String, Object), ByVal oPositional As IList(Of Object)) As Integer
            Dim oDefs As New List(Of String)
            Using oCmd As SqliteCommand = PrepareCommand(oStmt, oNamed, oPositional)
                oCmd.CommandText = "SELECT * FROM (" & oStmt.Sql & ") LIMIT 0"
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    For i As Integer = 0 To oReader.FieldCount - 1
                        Dim sType As String = oReader.GetDataTypeName(i)
                        If String.IsNullOrEmpty(sType) Then sType = ""
                        If CJetTypes.IsText(CJetTypes.FromDeclared(sType)) Then sType &= " COLLATE NOCASE"
                        oDefs.Add(CJetSql.QuoteName(oReader.GetName(i)) & " " & sType)
                    Next
                End Using
            End Using
            ExecuteRaw("CREATE TABLE " & CJetSql.QuoteName(oStmt.Target) & " (" & String.Join(", ", oDefs.ToArray()) & ")")
            Using oCmd As SqliteCommand = PrepareCommand(oStmt, oNamed, oPositional)
                oCmd.CommandText = "INSERT INTO " & CJetSql.QuoteName(oStmt.Target) & " " & oStmt.Sql
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Opens a reader on a Jet SELECT (the batch's last statement).</summary>
        Public Function OpenReader(ByVal oBatch As CJetBatch, ByVal oNamed As IDictionary(Of String, Object), ByVal oPositional As IList(Of Object), Optional ByVal sSqlOverride As String = Nothing) As SqliteDataReader
            Dim oStmt As CJetStatement = oBatch.Statements(oBatch.Statements.Count - 1)
            If oBatch.Statements.Count > 1 OrElse oStmt.Kind <> enuStmtKind.Normal Then
                Execute(oBatch, oNamed, oPositional)
                Return Nothing
            End If
            Try
                Dim oCmd As SqliteCommand = PrepareCommand(oStmt, oNamed, oPositional)
                If sSqlOverride IsNot Nothing Then oCmd.CommandText = sSqlOverride
                Return oCmd.ExecuteReader()
            Catch ex As SqliteException
                Throw CJetError.FromSqlite(ex, oBatch.Original)
            End Try
        End Function

        ''' <summary>Translates Jet SQL; names that are no column become parameters where bFindParams (Jet's rule for
        ''' saved queries), else a missing column raises Jet's "Too few parameters".</summary>
        Public Function Translate(ByVal sSql As String, ByVal bAnsi89 As Boolean, ByVal bFindParams As Boolean, Optional ByVal bFailOnError As Boolean = True) As CJetBatch
            Dim oExtra As New List(Of String)
            Do
                Dim oBatch As CJetBatch = CJetSql.Translate(sSql, bAnsi89, Me, oExtra, bFailOnError)
                If Not bFindParams OrElse oBatch.Statements.Count <> 1 OrElse oBatch.Statements(0).Kind <> enuStmtKind.Normal Then Return oBatch
                Try
                    Using oCmd As SqliteCommand = NewCommand("EXPLAIN " & oBatch.Statements(0).Sql)
                        For Each sSlot As String In oBatch.Statements(0).Slots
                            oCmd.Parameters.Add(New SqliteParameter() With {.Value = DBNull.Value})
                        Next
                        oCmd.ExecuteNonQuery()
                    End Using
                    Return oBatch
                Catch ex As SqliteException
                    Dim oMatch As Match = Regex.Match(ex.Message, "no such column: (.+)$", RegexOptions.Multiline)
                    If Not oMatch.Success OrElse oExtra.Count > 50 Then Return oBatch
                    Dim sName As String = oMatch.Groups(1).Value.Trim()
                    If sName.Contains(".") OrElse oExtra.Contains(sName) Then Return oBatch
                    oExtra.Add(sName)
                End Try
            Loop
        End Function
    End Class

    Public Enum enuStmtKind
        Normal
        SelectInto
        AddLink
        DropLink
        DropTableProps
    End Enum

    ''' <summary>One SQLite statement made from Jet SQL, with the Jet parameter name of each '?' (Nothing when positional).</summary>
    Public Class CJetStatement
        Public Sql As String
        Public Slots As New List(Of String)
        Public Declared As New List(Of String)
        Public Kind As enuStmtKind = enuStmtKind.Normal
        Public Target As String
        Public Extra As String
        Public Counts As Boolean = True
    End Class

    ''' <summary>The statements one Jet SQL text becomes, and what is known of its shape.</summary>
    Public Class CJetBatch
        Public Original As String
        Public Statements As New List(Of CJetStatement)
        ''' <summary>PARAMETERS-declared names, then implicit ones, in order.</summary>
        Public ParamNames As New List(Of String)
        Public ParamTypes As New List(Of Integer)
        Public IsSelect As Boolean
        ''' <summary>The one table a plain SELECT reads (rows can then be updated through it).</summary>
        Public BaseTable As String
        Public IsSimple As Boolean
    End Class

End Namespace
