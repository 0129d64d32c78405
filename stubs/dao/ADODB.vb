' Stand-in for ADODB (Microsoft ActiveX Data Objects 2.x, namespace ADODB): Connection, Command, Parameter(s),
' Recordset, Field(s) and the enums, as OTCore2008's ctlChart and the files importing ADODB use them, over the Jet
' engine stand-in. A Jet connection string opens its Data Source file; any other provider (the SQL Server
' of ctlChart.SaveInMSSQLDB) is served by a local Jet file named after its Initial Catalog beside the program.
Option Strict Off
Imports System.Collections.Generic
Imports System.Data.Common
Imports JetEngine

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBSTR = 8
        adBoolean = 11
        adVariant = 12
        adDecimal = 14
        adTinyInt = 16
        adUnsignedTinyInt = 17
        adBigInt = 20
        adGUID = 72
        adBinary = 128
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

    Public Enum ParameterDirectionEnum
        adParamUnknown = 0
        adParamInput = 1
        adParamOutput = 2
        adParamInputOutput = 3
        adParamReturnValue = 4
    End Enum

    Public Enum AffectEnum
        adAffectCurrent = 1
        adAffectGroup = 2
        adAffectAll = 3
    End Enum

    Public Class Connection
        Friend moDb As dao.Database

        Public Property ConnectionString As String = ""

        Friend ReadOnly Property Database As dao.Database
            Get
                If moDb Is Nothing Then Throw CJetError.Make(3704, "Operation is not allowed when the object is closed.")
                Return moDb
            End Get
        End Property

        ''' <summary>
        ''' UserID, Password and Options are ignored in this stub, unlike ADO, which passes the
        ''' credentials to the provider and, with adAsyncConnect, opens the connection
        ''' asynchronously.
        ''' </summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Dim oBuilder As New DbConnectionStringBuilder()
            oBuilder.ConnectionString = Me.ConnectionString
            Dim oValue As Object = Nothing
            Dim sProvider As String = If(oBuilder.TryGetValue("Provider", oValue), CStr(oValue), "Microsoft.Jet.OLEDB.4.0")
            Dim sPath As String
            Dim bCreate As Boolean = False
            If sProvider.IndexOf("Jet", StringComparison.OrdinalIgnoreCase) >= 0 Then
                sPath = If(oBuilder.TryGetValue("Data Source", oValue), CStr(oValue), "")
            Else
                Dim sCatalog As String = If(oBuilder.TryGetValue("Initial Catalog", oValue), CStr(oValue), "Database")
                sPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sCatalog & ".mdb")
                bCreate = Not IO.File.Exists(sPath)
            End If
            moDb = New dao.Database(CJetFile.Open(sPath, bCreate), sPath)
        End Sub

        Public Sub Close()
            If moDb Is Nothing Then Return
            moDb.Close()
            moDb = Nothing
        End Sub
    End Class

    Public Class Parameter
        Public Property Name As String = ""
        Public Property Type As DataTypeEnum
        Public Property Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput
        Public Property Size As Integer
        Public Property Value As Object
    End Class

    Public Class Parameters
        Private ReadOnly moList As New List(Of Parameter)

        Public Sub Append(ByVal [Object] As Object)
            moList.Add(CType([Object], Parameter))
        End Sub

        Friend Function Values() As List(Of Object)
            Return moList.Select(Function(p) p.Value).ToList()
        End Function
    End Class

    Public Class Command
        Public Property ActiveConnection As Object
        Public Property CommandText As String = ""
        Public ReadOnly Property Parameters As New Parameters()

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter() With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function
    End Class

    Public Class Recordset
        Private moRs As dao.Recordset

        Private ReadOnly Property Inner As dao.Recordset
            Get
                If moRs Is Nothing Then Throw CJetError.Make(3704, "Operation is not allowed when the object is closed.")
                Return moRs
            End Get
        End Property

        ''' <summary>Source is a Command (with '?' parameters) or an SQL text or table name on the Connection ActiveConnection.</summary>
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            Dim sSql As String
            Dim oValues As List(Of Object) = Nothing
            Dim oConn As Connection
            If TypeOf Source Is Command Then
                Dim oCmd As Command = CType(Source, Command)
                oConn = CType(oCmd.ActiveConnection, Connection)
                sSql = oCmd.CommandText
                oValues = oCmd.Parameters.Values()
            Else
                oConn = CType(ActiveConnection, Connection)
                sSql = CStr(Source)
            End If
            Dim oFile As CJetFile = oConn.Database.File
            Dim sTable As String = oFile.TableName(sSql.Trim("["c, "]"c))
            If sTable IsNot Nothing Then sSql = "SELECT * FROM " & CJetSql.QuoteName(sTable)
            ' ADO's default lock is read-only
            Dim bReadOnly As Boolean = LockType = LockTypeEnum.adLockReadOnly OrElse LockType = LockTypeEnum.adLockUnspecified
            ' CursorType and Options are ignored here: every open gives a dynaset over rows read
            ' when it opens. In ADO, the default adOpenForwardOnly cursor only moves forward, and
            ' a keyset or dynamic cursor sees other users' changes.
            moRs = New dao.Recordset(oConn.Database, sSql, dao.RecordsetTypeEnum.dbOpenDynaset, If(bReadOnly, dao.RecordsetOptionEnum.dbReadOnly, 0),
                                     oFile.Translate(sSql, False, False), Nothing, oValues)
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Inner.EOF
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Inner.BOF
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Inner)
            End Get
        End Property

        ''' <summary>ADO writes a pending change on Update, UpdateBatch, AddNew and Close.</summary>
        Private Sub SavePending()
            If Inner.EditMode <> 0 Then Inner.Update()
        End Sub

        Public Sub AddNew()
            SavePending()
            Inner.AddNew()
        End Sub

        Public Sub Update()
            SavePending()
        End Sub

        Public Sub UpdateBatch(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectAll)
            SavePending()
        End Sub

        Public Sub Close()
            If moRs Is Nothing Then Return
            ' A pending edit is written on Close in this stub, unlike ADO. There, closing a
            ' Recordset during an edit in immediate update mode raises an error, and Update or
            ' CancelUpdate must come first.
            SavePending()
            moRs.Close()
            moRs = Nothing
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly moRs As dao.Recordset

        Friend Sub New(ByVal oRs As dao.Recordset)
            moRs = oRs
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return New Field(moRs, moRs.Fields(Index))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly moRs As dao.Recordset
        Private ReadOnly moField As dao.Field

        Friend Sub New(ByVal oRs As dao.Recordset, ByVal oField As dao.Field)
            moRs = oRs
            moField = oField
        End Sub

        ''' <summary>Setting a value starts an edit of the current row, as in ADO.</summary>
        Public Property Value As Object
            Get
                Return moField.Value
            End Get
            Set(ByVal v As Object)
                If moRs.EditMode = 0 Then moRs.Edit()
                moField.Value = v
            End Set
        End Property

        Public Sub AppendChunk(ByVal Data As Object)
            If moRs.EditMode = 0 Then moRs.Edit()
            moField.AppendChunk(Data)
        End Sub
    End Class

End Namespace
