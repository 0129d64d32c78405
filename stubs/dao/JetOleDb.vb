' Stand-in for System.Data.OleDb with the Microsoft.Jet.OLEDB.4.0 provider (namespace JetOleDb): OleDbConnection,
' OleDbCommand, OleDbDataReader, OleDbDataAdapter, OleDbCommandBuilder, OleDbParameter(Collection), OleDbType,
' OleDbTransaction, OleDbException, over the Jet engine stand-in (JetEngine.CJetFile), so that
' OLE DB code sees the same files as DAO code. Mono's own OleDb throws "not implemented" on Open; a caller
' switches by changing "Imports System.Data.OleDb" to "Imports JetOleDb" (or System.Data.OleDb.X to JetOleDb.X).
Option Strict Off
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports JetEngine
Imports Mono.Data.Sqlite

Namespace JetOleDb

    ''' <summary>
    ''' Mimics System.Data.OleDb over a Jet file from JetEngine, so OLE DB callers and DAO callers
    ''' work on the same data. An OleDbConnection opens a CJetFile named by the Data Source key.
    ''' Commands turn their text, a table name or a saved query into a CJetBatch, then run it on
    ''' that file, passing parameter values in collection order after ParameterValue converts them.
    ''' The reader wraps a SqliteDataReader and converts each value by the Jet type found from the
    ''' column's declared type. Errors from Jet or SQLite are rethrown as OleDbException.
    ''' </summary>
    Public Enum OleDbType
        Empty = 0
        SmallInt = 2
        [Integer] = 3
        [Single] = 4
        [Double] = 5
        Currency = 6
        [Date] = 7
        BSTR = 8
        IDispatch = 9
        [Error] = 10
        [Boolean] = 11
        [Variant] = 12
        IUnknown = 13
        [Decimal] = 14
        TinyInt = 16
        UnsignedTinyInt = 17
        UnsignedSmallInt = 18
        UnsignedInt = 19
        BigInt = 20
        UnsignedBigInt = 21
        Filetime = 64
        Guid = 72
        Binary = 128
        [Char] = 129
        WChar = 130
        Numeric = 131
        DBDate = 133
        DBTime = 134
        DBTimeStamp = 135
        PropVariant = 138
        VarNumeric = 139
        VarChar = 200
        LongVarChar = 201
        VarWChar = 202
        LongVarWChar = 203
        VarBinary = 204
        LongVarBinary = 205
    End Enum

    ''' <summary>Jet type information as Jet OLE DB reports it.</summary>
    Friend Module modOleDbTypes
        Friend Function ClrTypeOf(ByVal nJetType As Integer) As Type
            Select Case nJetType
                Case dao.DataTypeEnum.dbBoolean : Return GetType(Boolean)
                Case dao.DataTypeEnum.dbByte : Return GetType(Byte)
                Case dao.DataTypeEnum.dbInteger : Return GetType(Short)
                Case dao.DataTypeEnum.dbLong : Return GetType(Integer)
                Case dao.DataTypeEnum.dbBigInt : Return GetType(Long)
                Case dao.DataTypeEnum.dbCurrency, dao.DataTypeEnum.dbDecimal, dao.DataTypeEnum.dbNumeric : Return GetType(Decimal)
                Case dao.DataTypeEnum.dbSingle : Return GetType(Single)
                Case dao.DataTypeEnum.dbDouble, dao.DataTypeEnum.dbFloat : Return GetType(Double)
                Case dao.DataTypeEnum.dbDate, dao.DataTypeEnum.dbTime, dao.DataTypeEnum.dbTimeStamp : Return GetType(Date)
                Case dao.DataTypeEnum.dbBinary, dao.DataTypeEnum.dbLongBinary, dao.DataTypeEnum.dbVarBinary : Return GetType(Byte())
                Case 0 : Return GetType(Object)
            End Select
            Return GetType(String)
        End Function

        Friend Function OleDbTypeOf(ByVal nJetType As Integer) As OleDbType
            Select Case nJetType
                Case dao.DataTypeEnum.dbBoolean : Return OleDbType.Boolean
                Case dao.DataTypeEnum.dbByte : Return OleDbType.UnsignedTinyInt
                Case dao.DataTypeEnum.dbInteger : Return OleDbType.SmallInt
                Case dao.DataTypeEnum.dbLong : Return OleDbType.Integer
                Case dao.DataTypeEnum.dbBigInt : Return OleDbType.BigInt
                Case dao.DataTypeEnum.dbCurrency : Return OleDbType.Currency
                Case dao.DataTypeEnum.dbDecimal, dao.DataTypeEnum.dbNumeric : Return OleDbType.Numeric
                Case dao.DataTypeEnum.dbSingle : Return OleDbType.Single
                Case dao.DataTypeEnum.dbDouble, dao.DataTypeEnum.dbFloat : Return OleDbType.Double
                Case dao.DataTypeEnum.dbDate, dao.DataTypeEnum.dbTime, dao.DataTypeEnum.dbTimeStamp : Return OleDbType.Date
                Case dao.DataTypeEnum.dbBinary, dao.DataTypeEnum.dbLongBinary, dao.DataTypeEnum.dbVarBinary : Return OleDbType.Binary
                Case dao.DataTypeEnum.dbGUID : Return OleDbType.Guid
                Case 0 : Return OleDbType.Variant
            End Select
            Return OleDbType.WChar
        End Function

        Friend Function ColumnSizeOf(ByVal nJetType As Integer, ByVal sDeclared As String) As Integer
            If nJetType = dao.DataTypeEnum.dbMemo Then Return 536870910
            If nJetType = dao.DataTypeEnum.dbLongBinary Then Return 1073741823
            Return CJetTypes.SizeOf(sDeclared, nJetType)
        End Function

        ''' <summary>A parameter value as its OleDbType asks.</summary>
        Friend Function ParameterValue(ByVal oParam As OleDbParameter) As Object
            Dim oValue As Object = oParam.Value
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return DBNull.Value
            Select Case oParam.OleDbType
                Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTimeStamp, OleDbType.DBTime
                    Return CJetTypes.ToJet(oValue, dao.DataTypeEnum.dbDate)
                Case OleDbType.Boolean
                    Return CJetTypes.ToJet(oValue, dao.DataTypeEnum.dbBoolean)
                Case OleDbType.WChar, OleDbType.VarWChar, OleDbType.LongVarWChar, OleDbType.Char, OleDbType.VarChar, OleDbType.LongVarChar, OleDbType.BSTR
                    If TypeOf oValue Is Date OrElse TypeOf oValue Is Boolean Then Return CStr(oValue)
            End Select
            Return oValue
        End Function

        Friend Function Wrap(ByVal ex As Exception) As Exception
            If TypeOf ex Is OleDbException Then Return ex
            If CJetError.IsJet(ex) OrElse TypeOf ex Is SqliteException Then
                Dim oJet As System.Runtime.InteropServices.COMException = CJetError.FromSqlite(ex, "")
                Return New OleDbException(oJet.Message, oJet.ErrorCode, ex)
            End If
            Return ex
        End Function
    End Module

    Public Class OleDbException
        Inherits DbException

        Public Sub New(ByVal sMessage As String, ByVal nErrorCode As Integer, ByVal oInner As Exception)
            MyBase.New(sMessage, oInner)
            HResult = nErrorCode
        End Sub

        Public Overrides ReadOnly Property ErrorCode As Integer
            Get
                Return HResult
            End Get
        End Property
    End Class

    Public Class OleDbConnection
        Inherits DbConnection

        Private msConnectionString As String = ""
        Private moFile As CJetFile

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            msConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return msConnectionString
            End Get
            Set(ByVal Value As String)
                msConnectionString = If(Value, "")
            End Set
        End Property

        ''' <summary>The Data Source of the connection string: the Jet file.</summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                ' Only the Data Source key is read here, and Provider and every other key are
                ' ignored. System.Data.OleDb, by contrast, refuses a connection string that names
                ' no Provider.
                Dim oBuilder As New DbConnectionStringBuilder()
                oBuilder.ConnectionString = msConnectionString
                Dim oValue As Object = Nothing
                If oBuilder.TryGetValue("Data Source", oValue) Then Return CStr(oValue)
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' This is a fixed string here, whatever file is open. System.Data.OleDb reports
                ' the version string the provider returns for the open data source.
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(moFile Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Friend ReadOnly Property File As CJetFile
            Get
                If moFile Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
                Return moFile
            End Get
        End Property

        ''' <summary>Opens the Jet file; a database password is accepted and not checked (SQLite has none).</summary>
        Public Overrides Sub Open()
            If moFile IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Try
                moFile = CJetFile.Open(DataSource, False)
            Catch ex As Exception
                Throw Wrap(ex)
            End Try
            OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
        End Sub

        Public Overrides Sub Close()
            If moFile Is Nothing Then Return
            moFile.Release()
            moFile = Nothing
            OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException("ChangeDatabase is not supported by Jet.")
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            Return CType(BeginDbTransaction(IsolationLevel.ReadCommitted), OleDbTransaction)
        End Function

        Public Shadows Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            Return CType(BeginDbTransaction(isolationLevel), OleDbTransaction)
        End Function

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            If File.Transaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open on this connection.")
            ' The isolation level is only stored for the IsolationLevel property, and the file's
            ' transaction is begun without it. System.Data.OleDb hands the level to the provider.
            File.Transaction = File.Connection.BeginTransaction()
            Return New OleDbTransaction(Me, isolationLevel)
        End Function

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

    End Class

    Public Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly moConnection As OleDbConnection
        Private ReadOnly mnLevel As IsolationLevel

        Friend Sub New(ByVal oConnection As OleDbConnection, ByVal nLevel As IsolationLevel)
            moConnection = oConnection
            mnLevel = nLevel
        End Sub

        Public Shadows ReadOnly Property Connection As OleDbConnection
            Get
                Return moConnection
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return moConnection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return mnLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Dim oFile As CJetFile = moConnection.File
            If oFile.Transaction Is Nothing Then Throw New InvalidOperationException("The transaction has already been completed.")
            oFile.Transaction.Commit()
            oFile.Transaction = Nothing
        End Sub

        Public Overrides Sub Rollback()
            Dim oFile As CJetFile = moConnection.File
            If oFile.Transaction Is Nothing Then Throw New InvalidOperationException("The transaction has already been completed.")
            oFile.Transaction.Rollback()
            oFile.Transaction = Nothing
        End Sub
    End Class

    Public Class OleDbParameter
        Inherits DbParameter

        Private mnType As OleDbType = OleDbType.VarWChar
        Private mnDbType As DbType = DbType.String
        Private msName As String = ""
        Private msSourceColumn As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            msName = name
            Me.Value = value
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
            msName = name
            OleDbType = dataType
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer)
            Me.New(name, dataType)
            Me.Size = size
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer, ByVal srcColumn As String)
            Me.New(name, dataType, size)
            msSourceColumn = srcColumn
        End Sub

        ''' <summary>
        ''' OleDbType and DbType are kept apart here: setting one never changes the other, and a
        ''' Value never replaces the default VarWChar. In System.Data.OleDb, setting either one sets
        ''' the other, and a type that was never set is inferred from Value. So here AddWithValue
        ''' with a Date keeps VarWChar, and ParameterValue passes the value on as text from CStr.
        ''' </summary>
        Public Property OleDbType As OleDbType
            Get
                Return mnType
            End Get
            Set(ByVal v As OleDbType)
                mnType = v
            End Set
        End Property

        Public Overrides Property DbType As DbType
            Get
                Return mnDbType
            End Get
            Set(ByVal v As DbType)
                mnDbType = v
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            mnDbType = DbType.String
            mnType = OleDbType.VarWChar
        End Sub

        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean

        Public Overrides Property ParameterName As String
            Get
                Return msName
            End Get
            Set(ByVal v As String)
                msName = If(v, "")
            End Set
        End Property

        Public Overrides Property Size As Integer

        Public Overrides Property SourceColumn As String
            Get
                Return msSourceColumn
            End Get
            Set(ByVal v As String)
                msSourceColumn = If(v, "")
            End Set
        End Property

        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly moList As New List(Of OleDbParameter)

        Public Overloads Function Add(ByVal value As OleDbParameter) As OleDbParameter
            moList.Add(value)
            Return value
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType))
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType, ByVal size As Integer) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType, size))
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType, ByVal size As Integer, ByVal sourceColumn As String) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType, size, sourceColumn))
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

        ''' <summary>
        ''' A Nothing argument is added here without complaint, because CType of Nothing gives
        ''' Nothing. System.Data.OleDb throws ArgumentNullException for a null parameter.
        ''' </summary>
        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            moList.Add(CType(value, OleDbParameter))
            Return moList.Count - 1
        End Function

        Default Public Shadows Property Item(ByVal index As Integer) As OleDbParameter
            Get
                Return moList(index)
            End Get
            Set(ByVal v As OleDbParameter)
                moList(index) = v
            End Set
        End Property

        Default Public Shadows Property Item(ByVal parameterName As String) As OleDbParameter
            Get
                Dim n As Integer = IndexOf(parameterName)
                If n < 0 Then Throw New IndexOutOfRangeException("An OleDbParameter with ParameterName '" & parameterName & "' is not contained by this OleDbParameterCollection.")
                Return moList(n)
            End Get
            Set(ByVal v As OleDbParameter)
                ' A name that is not present gives -1, so the list throws
                ' ArgumentOutOfRangeException here; RemoveAt and SetParameter by name do the same.
                ' System.Data.OleDb throws IndexOutOfRangeException in these cases, as the getter
                ' above does.
                moList(IndexOf(parameterName)) = v
            End Set
        End Property

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return moList
            End Get
        End Property

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each oValue As Object In values
                Add(oValue)
            Next
        End Sub

        Public Overrides Sub Clear()
            moList.Clear()
        End Sub

        Public Overloads Overrides Function Contains(ByVal value As Object) As Boolean
            Return moList.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(moList, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return moList.GetEnumerator()
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return moList(index)
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return Item(parameterName)
        End Function

        Public Overloads Overrides Function IndexOf(ByVal value As Object) As Integer
            Return moList.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return moList.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            moList.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            moList.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal index As Integer)
            moList.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal parameterName As String)
            moList.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            moList(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            moList(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub

        Friend Function Values() As List(Of Object)
            Return moList.Select(Function(p) ParameterValue(p)).ToList()
        End Function
    End Class

    Public Class OleDbCommand
        Inherits DbCommand

        Private msText As String = ""
        Private moConnection As OleDbConnection
        Private moTransaction As OleDbTransaction
        Private ReadOnly moParameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String)
            msText = cmdText
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            msText = cmdText
            moConnection = connection
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection, ByVal transaction As OleDbTransaction)
            Me.New(cmdText, connection)
            moTransaction = transaction
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return msText
            End Get
            Set(ByVal v As String)
                msText = If(v, "")
            End Set
        End Property

        ''' <summary>
        ''' This value is only stored, and nothing in this file's command execution reads it.
        ''' System.Data.OleDb passes the timeout on to the provider.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both

        Public Shadows Property Connection As OleDbConnection
            Get
                Return moConnection
            End Get
            Set(ByVal v As OleDbConnection)
                moConnection = v
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return moConnection
            End Get
            Set(ByVal v As DbConnection)
                moConnection = CType(v, OleDbConnection)
            End Set
        End Property

        Public Shadows Property Transaction As OleDbTransaction
            Get
                Return moTransaction
            End Get
            Set(ByVal v As OleDbTransaction)
                moTransaction = v
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return moTransaction
            End Get
            Set(ByVal v As DbTransaction)
                moTransaction = CType(v, OleDbTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return moParameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return moParameters
            End Get
        End Property

        Public Shadows Function CreateParameter() As OleDbParameter
            Return New OleDbParameter()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        ''' <summary>
        ''' This does nothing here. System.Data.OleDb asks the provider to stop a command that is
        ''' running.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' This does nothing here and does not even check the connection. System.Data.OleDb throws
        ''' InvalidOperationException when the command has no open connection.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>The command as Jet SQL: a table name (TableDirect) or a saved query (StoredProcedure) becomes its SELECT.</summary>
        Private Function Batch() As CJetBatch
            If moConnection Is Nothing Then Throw New InvalidOperationException("ExecuteReader: Connection property has not been initialized.")
            Dim oFile As CJetFile = moConnection.File
            Dim sSql As String = msText
            If CommandType = CommandType.TableDirect Then
                sSql = "SELECT * FROM " & CJetSql.QuoteName(msText.Trim("["c, "]"c))
            ElseIf CommandType = CommandType.StoredProcedure Then
                For Each aoQuery As Object() In oFile.QueryNames()
                    If String.Equals(CStr(aoQuery(0)), msText.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase) Then sSql = CStr(aoQuery(1))
                Next
            End If
            Return oFile.Translate(sSql, False, False)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Try
                Dim oBatch As CJetBatch = Batch()
                If oBatch.IsSelect Then
                    Using oReader As SqliteDataReader = moConnection.File.OpenReader(oBatch, Nothing, moParameters.Values())
                    End Using
                    Return -1
                End If
                Return moConnection.File.Execute(oBatch, Nothing, moParameters.Values())
            Catch ex As Exception
                Throw Wrap(ex)
            End Try
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Try
                Dim oBatch As CJetBatch = Batch()
                Dim oFile As CJetFile = moConnection.File
                If Not oBatch.IsSelect Then
                    Dim n As Integer = oFile.Execute(oBatch, Nothing, moParameters.Values())
                    Return New OleDbDataReader(Nothing, oFile, Nothing, behavior, n, Nothing)
                End If
                Return New OleDbDataReader(oFile.OpenReader(oBatch, Nothing, moParameters.Values()), oFile, oBatch.BaseTable, behavior, -1, moConnection)
            Catch ex As Exception
                Throw Wrap(ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using oReader As OleDbDataReader = ExecuteReader()
                If oReader.Read() AndAlso oReader.FieldCount > 0 Then Return oReader.GetValue(0)
                Return Nothing
            End Using
        End Function
    End Class

    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly moReader As SqliteDataReader
        Private ReadOnly moFile As CJetFile
        Private ReadOnly msBaseTable As String
        Private ReadOnly mnBehavior As CommandBehavior
        Private ReadOnly mnAffected As Integer
        Private ReadOnly moConnection As OleDbConnection
        Private ReadOnly manTypes() As Integer
        Private ReadOnly masDeclared() As String
        Private mbClosed As Boolean

        Friend Sub New(ByVal oReader As SqliteDataReader, ByVal oFile As CJetFile, ByVal sBaseTable As String, ByVal nBehavior As CommandBehavior, ByVal nAffected As Integer, ByVal oConnection As OleDbConnection)
            moReader = oReader
            moFile = oFile
            msBaseTable = sBaseTable
            mnBehavior = nBehavior
            mnAffected = nAffected
            moConnection = oConnection
            Dim nCount As Integer = If(oReader Is Nothing, 0, oReader.FieldCount)
            ReDim manTypes(nCount - 1)
            ReDim masDeclared(nCount - 1)
            For i As Integer = 0 To nCount - 1
                masDeclared(i) = If(oReader.GetDataTypeName(i), "")
                manTypes(i) = CJetTypes.FromDeclared(masDeclared(i))
            Next
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return manTypes.Length
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return moReader IsNot Nothing AndAlso moReader.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mbClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mnAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            If moReader Is Nothing OrElse mbClosed OrElse (mnBehavior And CommandBehavior.SchemaOnly) <> 0 Then Return False
            Return moReader.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return False
        End Function

        Public Overrides Sub Close()
            If mbClosed Then Return
            mbClosed = True
            If moReader IsNot Nothing Then moReader.Close()
            If (mnBehavior And CommandBehavior.CloseConnection) <> 0 AndAlso moConnection IsNot Nothing Then moConnection.Close()
        End Sub

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return moReader.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            For i As Integer = 0 To FieldCount - 1
                If String.Equals(moReader.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return "DBTYPE_" & OleDbTypeOf(manTypes(ordinal)).ToString().ToUpperInvariant()
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return ClrTypeOf(manTypes(ordinal))
        End Function

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return CJetTypes.ToJet(CJetFile.SafeGetValue(moReader, ordinal), manTypes(ordinal))
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return TypeOf GetValue(ordinal) Is DBNull
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return CBool(GetValue(ordinal))
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return CByte(GetValue(ordinal))
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim abValue As Byte() = CType(CJetTypes.ToJet(GetValue(ordinal), dao.DataTypeEnum.dbLongBinary), Byte())
            If buffer Is Nothing Then Return abValue.Length
            Dim nCount As Integer = CInt(Math.Max(0, Math.Min(length, abValue.Length - dataOffset)))
            Array.Copy(abValue, dataOffset, buffer, bufferOffset, nCount)
            Return nCount
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return CStr(GetValue(ordinal))(0)
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim sValue As String = CStr(GetValue(ordinal))
            If buffer Is Nothing Then Return sValue.Length
            Dim nCount As Integer = CInt(Math.Max(0, Math.Min(length, sValue.Length - dataOffset)))
            sValue.CopyTo(CInt(dataOffset), buffer, bufferOffset, nCount)
            Return nCount
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Return CJetTypes.ToDate(GetValue(ordinal))
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return CDec(GetValue(ordinal))
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return CDbl(GetValue(ordinal))
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return CSng(GetValue(ordinal))
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return New Guid(CStr(GetValue(ordinal)))
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return CShort(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return CInt(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return CLng(GetValue(ordinal))
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Return CStr(GetValue(ordinal))
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me, (mnBehavior And CommandBehavior.CloseConnection) <> 0)
        End Function

        ''' <summary>Column schema as Jet OLE DB gives it: Jet .NET types, sizes, keys (the primary index) and nulls.</summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Dim oSchema As New DataTable("SchemaTable")
            oSchema.Columns.Add("ColumnName", GetType(String))
            oSchema.Columns.Add("ColumnOrdinal", GetType(Integer))
            oSchema.Columns.Add("ColumnSize", GetType(Integer))
            oSchema.Columns.Add("NumericPrecision", GetType(Short))
            oSchema.Columns.Add("NumericScale", GetType(Short))
            oSchema.Columns.Add("DataType", GetType(Type))
            oSchema.Columns.Add("ProviderType", GetType(Integer))
            oSchema.Columns.Add("IsLong", GetType(Boolean))
            oSchema.Columns.Add("AllowDBNull", GetType(Boolean))
            oSchema.Columns.Add("IsReadOnly", GetType(Boolean))
            oSchema.Columns.Add("IsRowVersion", GetType(Boolean))
            oSchema.Columns.Add("IsUnique", GetType(Boolean))
            oSchema.Columns.Add("IsKey", GetType(Boolean))
            oSchema.Columns.Add("IsAutoIncrement", GetType(Boolean))
            oSchema.Columns.Add("IsAliased", GetType(Boolean))
            oSchema.Columns.Add("IsExpression", GetType(Boolean))
            oSchema.Columns.Add("BaseSchemaName", GetType(String))
            oSchema.Columns.Add("BaseCatalogName", GetType(String))
            oSchema.Columns.Add("BaseTableName", GetType(String))
            oSchema.Columns.Add("BaseColumnName", GetType(String))
            If moReader Is Nothing Then Return oSchema
            ' the table behind a plain one-table SELECT: its columns, nulls and primary index
            Dim oColumns As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
            Dim oKey As New List(Of String)
            Dim sTable As String = If(msBaseTable Is Nothing, Nothing, moFile.TableName(msBaseTable))
            If sTable IsNot Nothing Then
                For Each aoCol As Object() In moFile.Columns(sTable)
                    oColumns(CStr(aoCol(0))) = aoCol
                Next
                Dim oIndexes As List(Of Object()) = moFile.Indexes(sTable)
                Dim aoPrimary As Object() = oIndexes.FirstOrDefault(Function(i) CBool(i(2)))
                If aoPrimary IsNot Nothing Then oKey = CType(aoPrimary(4), List(Of String))
            End If
            For i As Integer = 0 To FieldCount - 1
                Dim sName As String = moReader.GetName(i)
                Dim nJet As Integer = manTypes(i)
                Dim aoCol As Object() = Nothing
                Dim bBase As Boolean = oColumns.TryGetValue(sName, aoCol)
                Dim bKey As Boolean = bBase AndAlso oKey.Contains(CStr(aoCol(0)), StringComparer.OrdinalIgnoreCase)
                ' NumericPrecision and NumericScale are always DBNull here. System.Data.OleDb
                ' fills them from the provider's column information for numeric columns.
                oSchema.Rows.Add(sName, i, ColumnSizeOf(nJet, masDeclared(i)), DBNull.Value, DBNull.Value, ClrTypeOf(nJet), CInt(OleDbTypeOf(nJet)),
                                 nJet = dao.DataTypeEnum.dbMemo OrElse nJet = dao.DataTypeEnum.dbLongBinary,
                                 Not (bBase AndAlso CBool(aoCol(2))) AndAlso Not bKey, Not bBase, False, bKey AndAlso oKey.Count = 1, bKey,
                                 masDeclared(i).StartsWith("COUNTER", StringComparison.OrdinalIgnoreCase), False, Not bBase,
                                 DBNull.Value, DBNull.Value, If(bBase, CObj(sTable), DBNull.Value), If(bBase, CObj(CStr(aoCol(0))), DBNull.Value))
            Next
            Return oSchema
        End Function
    End Class

    Public Delegate Sub OleDbRowUpdatingEventHandler(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
    Public Delegate Sub OleDbRowUpdatedEventHandler(ByVal sender As Object, ByVal e As RowUpdatedEventArgs)

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdating As OleDbRowUpdatingEventHandler
        Public Event RowUpdated As OleDbRowUpdatedEventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Me.SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            Me.SelectCommand = New OleDbCommand(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(ByVal v As OleDbCommand)
                MyBase.SelectCommand = v
            End Set
        End Property

        Public Shadows Property InsertCommand As OleDbCommand
            Get
                Return CType(MyBase.InsertCommand, OleDbCommand)
            End Get
            Set(ByVal v As OleDbCommand)
                MyBase.InsertCommand = v
            End Set
        End Property

        Public Shadows Property UpdateCommand As OleDbCommand
            Get
                Return CType(MyBase.UpdateCommand, OleDbCommand)
            End Get
            Set(ByVal v As OleDbCommand)
                MyBase.UpdateCommand = v
            End Set
        End Property

        Public Shadows Property DeleteCommand As OleDbCommand
            Get
                Return CType(MyBase.DeleteCommand, OleDbCommand)
            End Get
            Set(ByVal v As OleDbCommand)
                MyBase.DeleteCommand = v
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(ByVal value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub

        Protected Overrides Sub OnRowUpdated(ByVal value As RowUpdatedEventArgs)
            RaiseEvent RowUpdated(Me, value)
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New()
            QuotePrefix = "["
            QuoteSuffix = "]"
        End Sub

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Me.New()
            DataAdapter = adapter
        End Sub

        Public Shadows Property DataAdapter As OleDbDataAdapter
            Get
                Return CType(MyBase.DataAdapter, OleDbDataAdapter)
            End Get
            Set(ByVal v As OleDbDataAdapter)
                MyBase.DataAdapter = v
            End Set
        End Property

        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal datarow As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
            CType(parameter, OleDbParameter).OleDbType = CType(CInt(datarow("ProviderType")), OleDbType)
        End Sub

        Protected Overloads Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "p" & CStr(parameterOrdinal)
        End Function

        Protected Overloads Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "?"
        End Function

        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
            Dim oAdapter As OleDbDataAdapter = CType(adapter, OleDbDataAdapter)
            ' Called with the old adapter (to unhook) while DataAdapter still holds it, then with the new one.
            If adapter Is MyBase.DataAdapter Then
                RemoveHandler oAdapter.RowUpdating, AddressOf OnRowUpdating
            Else
                AddHandler oAdapter.RowUpdating, AddressOf OnRowUpdating
            End If
        End Sub

        Private Sub OnRowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub
    End Class

End Namespace
