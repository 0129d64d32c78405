' Stand-in for Microsoft DAO 3.6 (namespace dao): DBEngine, Database, Recordset, Field(s), TableDef(s),
' QueryDef(s), Parameter(s), Index(es), Property(ies) and the DAO enums, as the program calls them.
' Every Jet database file is one SQLite file, reached through JetEngine.CJetFile (shared with JetOleDb and ADODB).
Option Strict Off
Imports System.Collections.Generic

Namespace dao

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenDynamic = 16
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
        dbOpenForwardOnly = 8
    End Enum

    Public Enum RecordsetOptionEnum
        dbDenyWrite = 1
        dbDenyRead = 2
        dbReadOnly = 4
        dbAppendOnly = 8
        dbInconsistent = 16
        dbConsistent = 32
        dbSQLPassThrough = 64
        dbFailOnError = 128
        dbForwardOnly = 256
        dbSeeChanges = 512
        dbRunAsync = 1024
        dbExecDirect = 2048
    End Enum

    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbBinary = 9
        dbText = 10
        dbLongBinary = 11
        dbMemo = 12
        dbGUID = 15
        dbBigInt = 16
        dbVarBinary = 17
        dbChar = 18
        dbNumeric = 19
        dbDecimal = 20
        dbFloat = 21
        dbTime = 22
        dbTimeStamp = 23
    End Enum

    Public Enum ParameterDirectionEnum
        dbParamInput = 1
        dbParamOutput = 2
        dbParamInputOutput = 3
        dbParamReturnValue = 4
    End Enum

    Public Enum UpdateTypeEnum
        dbUpdateBatch = 4
        dbUpdateRegular = 1
        dbUpdateCurrentRecord = 2
    End Enum

    ''' <summary>The name OTBrokerageEngine2008's modDBUpdates.AccountsOrdersPositions.vb gives the update type.</summary>
    Public Enum RecordsetUpdateEnum
        dbUpdateBatch = 4
        dbUpdateRegular = 1
        dbUpdateCurrentRecord = 2
    End Enum

    Public Enum UpdateCriteriaEnum
        dbCriteriaKey = 1
        dbCriteriaModValues = 2
        dbCriteriaAllCols = 4
        dbCriteriaTimestamp = 8
        dbCriteriaDeleteInsert = 16
        dbCriteriaUpdate = 32
        dbUpdateRegular = 1
    End Enum

    Public Enum EditModeEnum
        dbEditNone = 0
        dbEditInProgress = 1
        dbEditAdd = 2
    End Enum

    Public Enum DatabaseTypeEnum
        dbVersion10 = 1
        dbEncrypt = 2
        dbDecrypt = 4
        dbVersion11 = 8
        dbVersion20 = 16
        dbVersion30 = 32
        dbVersion40 = 64
    End Enum

    Public Enum FieldAttributeEnum
        dbFixedField = 1
        dbVariableField = 2
        dbAutoIncrField = 16
        dbUpdatableField = 32
        dbSystemField = 8192
        dbHyperlinkField = 32768
        dbDescending = 1
    End Enum

    Public Enum IdleEnum
        dbFreeLocks = 1
        dbRefreshCache = 8
    End Enum

End Namespace
