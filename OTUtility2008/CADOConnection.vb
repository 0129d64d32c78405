Option Strict Off
Option Explicit On

Imports JetOleDb

''' <summary>
''' A Jet OLE DB connection to one of the program's databases (strategies, symbol lists, brokerage)
''' with the queries the parts run on it: readers, tables, commands, adapters' updates and the
''' schema checks of a strategy's tables.
''' </summary>
Public Class CADOConnection
    Implements IDisposable

    Private moConnection As OleDbConnection
    Private ReadOnly mbOwnConnection As Boolean

    Public Sub New(ByVal sConnectionString As String)
        Me.New(sConnectionString, "")
    End Sub

    ''' <summary>A connection of its own; sPassword is the database password (Jet OLEDB:Database Password).</summary>
    Public Sub New(ByVal sConnectionString As String, ByVal sPassword As String)
        If Len(sPassword) > 0 Then sConnectionString &= ";Jet OLEDB:Database Password=" & sPassword
        moConnection = New OleDbConnection(sConnectionString)
        mbOwnConnection = True
    End Sub

    ''' <summary>Works on the caller's connection, which stays the caller's to close.</summary>
    Public Sub New(ByVal oConnection As OleDbConnection)
        moConnection = oConnection
        mbOwnConnection = False
    End Sub

#Region "Connection"

    Public ReadOnly Property Connection() As OleDbConnection
        Get
            Return moConnection
        End Get
    End Property

    Public ReadOnly Property State() As ConnectionState
        Get
            Return moConnection.State
        End Get
    End Property

    Public Sub Open()
        If moConnection.State = ConnectionState.Closed Then moConnection.Open()
    End Sub

    Public Sub Close()
        If moConnection IsNot Nothing AndAlso moConnection.State <> ConnectionState.Closed Then moConnection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moConnection Is Nothing Then Exit Sub
        If mbOwnConnection Then
            moConnection.Dispose()
        End If
        moConnection = Nothing
    End Sub

    ''' <summary>Runs oWork with the connection open, and closes it again when it was closed before.</summary>
    Private Function WithOpen(Of T)(ByVal oWork As Func(Of T)) As T
        Dim bWasClosed As Boolean = (moConnection.State = ConnectionState.Closed)
        If bWasClosed Then moConnection.Open()
        Try
            Return oWork()
        Finally
            If bWasClosed Then moConnection.Close()
        End Try
    End Function

#End Region

#Region "Queries"

    ''' <summary>A reader on the open connection.</summary>
    Public Function GetDataReader(ByVal sSQL As String) As OleDbDataReader
        Using oCommand As New OleDbCommand(sSQL, moConnection)
            Return oCommand.ExecuteReader()
        End Using
    End Function

    ''' <summary>A reader; the connection is opened first when closed (and closes with the reader then).</summary>
    Public Function GetDataReaderEx(ByVal sSQL As String) As OleDbDataReader
        Using oCommand As New OleDbCommand(sSQL, moConnection)
            If moConnection.State = ConnectionState.Closed Then
                moConnection.Open()
                Return oCommand.ExecuteReader(CommandBehavior.CloseConnection)
            End If
            Return oCommand.ExecuteReader()
        End Using
    End Function

    ''' <summary>The rows of sSQL as a table named sTableName.</summary>
    Public Function GetDataTable(ByVal sSQL As String, ByVal sTableName As String) As DataTable
        Dim oTable As New DataTable(sTableName)
        Using oAdapter As New OleDbDataAdapter(sSQL, moConnection)
            oAdapter.Fill(oTable)
        End Using
        Return oTable
    End Function

    Public Function ExecuteNonQuery(ByVal sSQL As String) As Integer
        Return WithOpen(Function()
                            Using oCommand As New OleDbCommand(sSQL, moConnection)
                                Return oCommand.ExecuteNonQuery()
                            End Using
                        End Function)
    End Function

    Public Function ExecuteScalar(ByVal sSQL As String) As Object
        Return WithOpen(Function()
                            Using oCommand As New OleDbCommand(sSQL, moConnection)
                                Return oCommand.ExecuteScalar()
                            End Using
                        End Function)
    End Function

    ''' <summary>Writes the added, changed and deleted rows of oTable to the table that sSelectSQL reads.</summary>
    Public Function Update(ByVal oTable As DataTable, ByVal sSelectSQL As String) As Integer
        Using oAdapter As New OleDbDataAdapter(sSelectSQL, moConnection)
            Using oBuilder As New OleDbCommandBuilder(oAdapter)
                oBuilder.QuotePrefix = "["
                oBuilder.QuoteSuffix = "]"
                Return oAdapter.Update(oTable)
            End Using
        End Using
    End Function

    ''' <summary>Copies table sSourceTable of the database file sSourcePath into a new table sNewTable of this database.</summary>
    Public Sub CopyTable(ByVal sSourcePath As String, ByVal sSourceTable As String, ByVal sNewTable As String)
        ExecuteNonQuery("SELECT * INTO [" & sNewTable & "] FROM [" & sSourceTable & "] IN '" & Replace(sSourcePath, "'", "''") & "'")
    End Sub

#End Region

#Region "Schema"

    ''' <summary>The columns of sTable (name, .NET type, size, key, nulls), or Nothing when there is no such table.</summary>
    Private Function ColumnSchema(ByVal sTable As String) As DataTable
        Return WithOpen(Function()
                            Try
                                Using oCommand As New OleDbCommand("SELECT * FROM [" & sTable & "] WHERE 1=0", moConnection)
                                    Using oReader As OleDbDataReader = oCommand.ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)
                                        Return oReader.GetSchemaTable()
                                    End Using
                                End Using
                            Catch ex As OleDbException
                                Return Nothing
                            End Try
                        End Function)
    End Function

    Private Function ColumnRow(ByVal oSchema As DataTable, ByVal sField As String) As DataRow
        If oSchema Is Nothing Then Return Nothing
        For Each oRow As DataRow In oSchema.Rows
            If String.Equals(CStr(oRow("ColumnName")), sField, StringComparison.OrdinalIgnoreCase) Then Return oRow
        Next
        Return Nothing
    End Function

    ''' <summary>The number of the database's own tables (Jet's MSys tables left out).</summary>
    Public Function NumTables() As Integer
        Dim oDB As dao.Database = goDBEngine.OpenDatabase(moConnection.DataSource)
        Try
            Dim nCount As Integer
            For Each oTable As dao.TableDef In oDB.TableDefs
                If Not oTable.Name.StartsWith("MSys", StringComparison.OrdinalIgnoreCase) Then nCount += 1
            Next
            Return nCount
        Finally
            oDB.Close()
        End Try
    End Function

    Public Function TableExists(ByVal sTable As String) As Boolean
        Return ColumnSchema(sTable) IsNot Nothing
    End Function

    Public Function FieldExists(ByVal sTable As String, ByVal sField As String) As Boolean
        Return ColumnRow(ColumnSchema(sTable), sField) IsNot Nothing
    End Function

    ''' <summary>True when sTable has exactly nNumFields columns.</summary>
    Public Function NumFieldCheck(ByVal sTable As String, ByVal nNumFields As Integer) As Boolean
        Dim oSchema As DataTable = ColumnSchema(sTable)
        Return oSchema IsNot Nothing AndAlso oSchema.Rows.Count = nNumFields
    End Function

    ''' <summary>True when the primary key of sTable is made of exactly the columns asFields.</summary>
    Public Function PrimaryKeyCheck(ByVal sTable As String, ByVal ParamArray asFields() As String) As Boolean
        Dim oSchema As DataTable = ColumnSchema(sTable)
        If oSchema Is Nothing Then Return False
        Dim nKeys As Integer = 0
        For Each oRow As DataRow In oSchema.Rows
            If Not IsDBNull(oRow("IsKey")) AndAlso CBool(oRow("IsKey")) Then
                nKeys += 1
                If Array.FindIndex(asFields, Function(s) String.Equals(s, CStr(oRow("ColumnName")), StringComparison.OrdinalIgnoreCase)) < 0 Then Return False
            End If
        Next
        Return nKeys = asFields.Length
    End Function

    ''' <summary>
    ''' True when sTable has column sField; with bCheckType its type is nType, with bCheckSize its
    ''' size is nSize, and when bAllowNull is given its nulls rule is that.
    ''' </summary>
    Public Function FieldTypeCheck(ByVal sTable As String, ByVal sField As String, ByVal nType As OleDbType, ByVal nSize As Integer, ByVal bCheckType As Boolean, ByVal bCheckSize As Boolean, ByVal bAllowNull As Object) As Boolean
        Dim oRow As DataRow = ColumnRow(ColumnSchema(sTable), sField)
        If oRow Is Nothing Then Return False
        If bCheckType AndAlso Not CType(oRow("DataType"), Type).Equals(ClrType(nType)) Then Return False
        If bCheckSize AndAlso CInt(oRow("ColumnSize")) <> nSize Then Return False
        If bAllowNull IsNot Nothing AndAlso Not IsDBNull(oRow("AllowDBNull")) AndAlso CBool(oRow("AllowDBNull")) <> CBool(bAllowNull) Then Return False
        Return True
    End Function

    Private Shared Function ClrType(ByVal nType As OleDbType) As Type
        Select Case nType
            Case OleDbType.Boolean : Return GetType(Boolean)
            Case OleDbType.UnsignedTinyInt, OleDbType.TinyInt : Return GetType(Byte)
            Case OleDbType.SmallInt : Return GetType(Short)
            Case OleDbType.Integer : Return GetType(Integer)
            Case OleDbType.BigInt : Return GetType(Long)
            Case OleDbType.Single : Return GetType(Single)
            Case OleDbType.Double : Return GetType(Double)
            Case OleDbType.Currency, OleDbType.Decimal, OleDbType.Numeric : Return GetType(Decimal)
            Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTimeStamp : Return GetType(Date)
            Case OleDbType.Guid : Return GetType(Guid)
            Case OleDbType.Binary, OleDbType.VarBinary, OleDbType.LongVarBinary : Return GetType(Byte())
            Case Else : Return GetType(String)
        End Select
    End Function

#End Region

#Region "Tables in memory"

    ''' <summary>A copy of oTable whose rows are all new, so that Update inserts every one.</summary>
    Public Shared Function CopyAdd(ByVal oTable As DataTable) As DataTable
        Dim oCopy As DataTable = oTable.Clone()
        For Each oRow As DataRow In oTable.Rows
            If oRow.RowState <> DataRowState.Deleted Then oCopy.Rows.Add(oRow.ItemArray)
        Next
        Return oCopy
    End Function

    ''' <summary>A data set holding both tables, related parent column to child column under sRelation.</summary>
    Public Shared Function ConnectTables(ByVal sRelation As String, ByVal oParent As DataTable, ByVal sParentColumn As String, ByVal oChild As DataTable, ByVal sChildColumn As String) As DataSet
        Dim oSet As New DataSet
        If oParent.DataSet IsNot Nothing Then oParent.DataSet.Tables.Remove(oParent)
        If oChild.DataSet IsNot Nothing Then oChild.DataSet.Tables.Remove(oChild)
        oSet.Tables.Add(oParent)
        oSet.Tables.Add(oChild)
        oSet.Relations.Add(sRelation, oParent.Columns(sParentColumn), oChild.Columns(sChildColumn))
        Return oSet
    End Function

#End Region

End Class
