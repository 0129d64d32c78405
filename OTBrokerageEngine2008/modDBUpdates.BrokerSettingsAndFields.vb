Option Strict Off
Option Explicit On

Imports System.Reflection
Imports dao
Imports OTUtility2008.modDBUtils
Imports OTBrokerageUtility2008.CDBUtils
Imports OTBrokerageUtility2008.CBinaryUtils
Imports AlbeTix.modLocalize
Imports AlbeTix.modMain

Partial Module modDBUpdates

    ''' <summary>
    ''' Fields are read in a fixed order with no tags or lengths, so this order must match the
    ''' writer exactly. One field read out of place shifts every later value. Dates are OLE
    ''' Automation doubles, quantities are 4-byte singles, and enum codes are 16-bit.
    ''' </summary>
    Private Function PositionFromBinary4M(ByVal oReader As System.IO.BinaryReader) As AlbeTix.IPosition
        '****
        'Purpose:       Deserializes a position from a binary stream.
        'Parameters:    "oReader" - the stream containing the binary.
        '****
        Dim nCount As Integer
        Dim i As Integer
        Dim udtTrans As AlbeTix.IPosition.TypePositionTransaction
        Dim oPosition As AlbeTix.IPosition

        '****
        'Get a position object
        '****
        oPosition = New OTBrokerageUtility2008.CPosition
        '****
        'Account name
        '****
        oPosition.AccountName = StringFromBinary(oReader)
        '****
        'What the position refers to
        '****
		oPosition.Symbol = StringFromBinary(oReader)
		oPosition.Country = StringFromBinary(oReader)
        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = CType(oReader.ReadInt16, AlbeTix.enuSymbolType)
        oPosition.Periodicity = CType(oReader.ReadInt16, AlbeTix.enuPeriodicity)
        oPosition.Compression = oReader.ReadInt16
        '****
        'Get the open and close dates
        '****
        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)
        '****
        'Measure what we have, pending or closeable
        '****
        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle
        '****
        'The aggregate size
        '****
        oPosition.AggregateQuantity = oPosition.CloseableQuantity + oPosition.PendingBuyQuantity - oPosition.PendingSellQuantity
        '****
        'Get whatever cost or price info we have
        '****
        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble
        '****
        'Get whatever order and P&L info we have
        '****
        oPosition.OrderPrice = oReader.ReadDouble
        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        '****
        'Current price
        '****
        oPosition.LastPrice = oReader.ReadDouble
            '****
            'Position memo
            '****
            oPosition.Memo = StringFromBinary(oReader)
            '****
            'Transaction count
            '****
            nCount = oReader.ReadInt32
            '****
            'Deserialize the transactions
            '****
            For i = 0 To nCount - 1
                '****
                'Fill in our transaction block
                '****
                udtTrans.dTransDate = Date.FromOADate(oReader.ReadDouble)
                ' Each transaction record is laid out as a date (double), action and type (Int16
                ' each), quantity (single), then price, commission and amount (doubles).
                udtTrans.nOrderAction = CType(oReader.ReadInt16, AlbeTix.IOrder.enuOrderAction)
                udtTrans.nOrderType = CType(oReader.ReadInt16, AlbeTix.IOrder.enuOrderType)
                udtTrans.fQuantity = oReader.ReadSingle
                udtTrans.dPrice = oReader.ReadDouble
                udtTrans.dCommission = oReader.ReadDouble
                udtTrans.dAmount = oReader.ReadDouble
                '****
                'Let our position know about it
                '****
                oPosition.AddTransaction(udtTrans.dTransDate, udtTrans.nOrderAction, udtTrans.nOrderType, udtTrans.fQuantity, udtTrans.dPrice, udtTrans.dCommission, udtTrans.dAmount)
            Next i
        '****
        'Return the result
        '****
		Return oPosition
    End Function

    ''' <summary>
    ''' The CREATE TABLE raises an error if Fulcrums already exists, so this step may run only
    ''' against a database stamped below 2008 PR1A.
    ''' </summary>
    Private Sub UpdateTo2008PR1A(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr 1A
        '****
        Dim sSQL As String

        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Brokerage Database Structure.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR1A"
        '****
        'Fulcrums
        '****
        sSQL = "CREATE TABLE [Fulcrums] " & _
        "([FulcrumID]                COUNTER, " & _
        " [State]                    Int NOT NULL, " & _
        " [ArmedCondition]           Int NOT NULL, " & _
        " [ATRPeriods]               Int NOT NULL, " & _
        " [Broker]                   TEXT(255) NOT NULL, " & _
        " [Symbol]                   TEXT(50) NOT NULL, " & _
        " [Country]                  TEXT(50) NOT NULL, " & _
        " [Exchange]                 TEXT(50) NOT NULL, " & _
        " [SymbolType]               Int NOT NULL, " & _
        " [Periodicity]              Int NOT NULL, " & _
        " [Compression]              Int NOT NULL, " & _
        " [AccountName]              TEXT(255) NOT NULL, " & _
        " [AlwaysActive]             BIT NOT NULL, " & _
        " [Date1]                    Date NOT NULL, " & _
        " [Date2]                    Date NOT NULL, " & _
        " [DateActivated]            Date NOT NULL, " & _
        " [DateExpired]              Date NOT NULL, " & _
        " [FulcrumCushionActive]     BIT NOT NULL, " & _
        " [FulcrumCushion]           SINGLE NOT NULL, " & _
        " [FulcrumCushionUnit]       Int NOT NULL, " & _
        " [FulcrumUpperCushionLevel] SINGLE NOT NULL, " & _
        " [FulcrumLowerCushionLevel] SINGLE NOT NULL, " & _
        " [FulcrumLevel]             SINGLE NOT NULL, " & _
        " [PeriodsActive]            Int NOT NULL, " & _
        " [PeriodsRemaining]         Int NOT NULL, " & _
        " [Price1]                   SINGLE NOT NULL, " & _
        " [Price2]                   SINGLE NOT NULL, " & _
        " [InitialQuantity]          SINGLE NOT NULL, " & _
        " [TradeCondition]           Int NOT NULL, " & _
        " [TradePlan]                TEXT(255) NOT NULL, " & _
        " [TradeRule]                Int NOT NULL, " & _
        " [TradingCushionActive]     BIT NOT NULL, " & _
        " [TradingCushion]           SINGLE NOT NULL, " & _
        " [TradingCushionUnit]       Int NOT NULL, " & _
        " [TradingUpperCushionLevel] SINGLE NOT NULL, " & _
        " [TradingLowerCushionLevel] SINGLE NOT NULL, " & _
        " [ReActivateCount]          Int NOT NULL, " & _
        "Primary Key ([FulcrumID]))"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        ' The stamp comes after the structural change. If that change throws, the stored number
        ' stays at the previous version. With no WHERE clause, every row of the Version table is
        ' updated.
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub UpdateTo2008PR2A(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr2A
        '****
        Dim udtTableDef As dao.TableDef
        Dim sSQL As String

        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Broker Settings Structure.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR2A"
        '****
        'Refresh tabledef
        '****
        oDatabase.TableDefs.Refresh()
        '****
        'Brokers
        '****
        udtTableDef = oDatabase.TableDefs("Brokers")
        ' Existing rows get Null in the new field even though it is Required. The update below
        ' fills them with 200.
        CreateDBField(udtTableDef, "MaxLeverage", DataTypeEnum.dbSingle, True)
        SetDBFieldDescription(udtTableDef.Fields("MaxLeverage"), "Maximum leverage that can be used by open positions.")
        sSQL = "Update [Brokers] Set [MaxLeverage] = 200"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub UpdateTo2008PR2B(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr2B
        '****
        Dim udtTableDef As dao.TableDef
        Dim sSQL As String

        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Fulcrums Structure.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR2B"
        '****
        'Refresh tabledef
        '****
        oDatabase.TableDefs.Refresh()
        '****
        'Fulcrums
        '****
        udtTableDef = oDatabase.TableDefs("Fulcrums")
        ' ArmedRule is required, so existing fulcrums are given rule 0 right after the field is
        ' added.
        CreateDBField(udtTableDef, "ArmedRule", DataTypeEnum.dbInteger, True)
        SetDBFieldDescription(udtTableDef.Fields("ArmedRule"), "Rule that must be met before fulcrum is armed.")
        sSQL = "Update [Fulcrums] Set [ArmedRule] = 0"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub UpdateTo2008PR2E(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr2E
        '****
        Dim oAccount As AlbeTix.IAccount
        Dim oReader As System.IO.BinaryReader
        Dim yData() As Byte
        Dim sSQL As String
        Dim oRecordset As dao.Recordset
        Dim oRS As dao.Recordset
        Dim oStream As System.IO.MemoryStream

        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Paper Accounts.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR2E"
        '****
        'Check if we have any LabMode account
        '****
        sSQL = "Select [AccountData] From [Accounts] Where [Brokerage] = 'Paper-LabMode'"
        ' Only the first Paper-LabMode row is converted. If there is none, the version is still
        ' stamped.
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
        If Not oRecordset.EOF Then
            '****
            'Get our labmode account
            '****
            oReader = ReadBinaryData(oRecordset.Fields("AccountData"))
            oAccount = AccountFromBinary(oReader)
            '****
            'Update settings
            '****
            oAccount.AccountName = "SimulationMode"
            oAccount.AccountNumber = oAccount.AccountName
            AccountToBinary(oAccount, yData)
            oStream = New System.IO.MemoryStream(yData)
            '****
            'Save it out in the new account style
            '****
            sSQL = "Select * From [Accounts]"
            ' The old Paper-LabMode row is not removed. The copy is added as a new row whose
            ' Brokerage and AccountName are both "SimulationMode".
            oRS = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
            oRS.AddNew()
            CType(oRS.Fields("Brokerage"), DAO._Field).Value = oAccount.AccountName
            CType(oRS.Fields("AccountName"), DAO._Field).Value = oAccount.AccountName
            AppendBinaryData(oStream, oRS.Fields("AccountData"))
            oRS.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
            oRS.Close()
            oRS = Nothing
        End If
        oRecordset.Close()
        oRecordset = Nothing
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub UpdateTo2008PR3D(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr3D
        '****
        Dim oINI As OTUtility2008.CIni
        Dim udtTableDef As dao.TableDef
        Dim sSQL As String

        '****
        'Get our ini file
        '****
        oINI = New OTUtility2008.CIni(BrokerageDBPath(), INITableName())
        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Broker Settings Structure.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR3D"
        '****
        'Nuke caption info
        '****
        oINI.DeleteSection("frmBrokerageSettings")
        oINI.DeleteSection("tdbBrokers_Width")
        oINI.Dispose()
        '****
        'Refresh tabledef
        '****
        oDatabase.TableDefs.Refresh()
        '****
        'Brokers
        '****
        udtTableDef = oDatabase.TableDefs("Brokers")
        ' Both text fields are required. Existing brokers are then set to 'Default', since the
        ' fields start as Null.
        CreateDBField(udtTableDef, "ForexSpotCode", DataTypeEnum.dbText, True)
        CreateDBField(udtTableDef, "ForexContributor", DataTypeEnum.dbText, True)
        SetDBFieldDescription(udtTableDef.Fields("ForexSpotCode"), "Default forex spot code for the broker.")
        SetDBFieldDescription(udtTableDef.Fields("ForexContributor"), "Default forex contributor for the broker.")
        sSQL = "Update [Brokers] Set [ForexSpotCode] = 'Default'"
        oDatabase.Execute(sSQL, Missing.Value)
        sSQL = "Update [Brokers] Set [ForexContributor] = 'Default'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    Private Sub UpdateTo2008PR3M(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        '****
        'Purpose: Updates the DB to version 2008 Pr3M
        '****
        Dim udtTableDef As dao.TableDef
        Dim sSQL As String

        '****
        'Setup process bar
        '****
        goProcess.ProcessMajor = TL("Updating Fulcrums Structure.")
        '****
        'Upgrade to this version
        '****
        sVersion = "2008 PR3M"
        '****
        'Refresh tabledef
        '****
        oDatabase.TableDefs.Refresh()
        '****
        'Fulcrums
        '****
        udtTableDef = oDatabase.TableDefs("Fulcrums")
        ' ArmWithinZone is not required, but existing fulcrums are still set to False so no row is
        ' left Null.
        CreateDBField(udtTableDef, "ArmWithinZone", DataTypeEnum.dbBoolean, False)
        SetDBFieldDescription(udtTableDef.Fields("ArmWithinZone"), "Flag that tells if to we should arm if the price is within the zone.")
        sSQL = "Update [Fulcrums] Set [ArmWithinZone] = False"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "Update [Version] Set " & _
        "[Number] = '" & OTUtility2008.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL, Missing.Value)
        '****
        'Reset process bar text
        '****
        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' The comparison ignores case. If no table matches, including when there are no tables, the
    ''' function falls through and returns False.
    ''' </summary>
    Private Function TableExists(ByVal oDB As dao.Database, ByVal sTableName As String) As Boolean
        '****
        'Purpose: Returns true if the table exists
        '****
        Dim nTable As Integer

        '****
        'Look through our tables
        '****
        For nTable = 0 To oDB.TableDefs.Count - 1
            '****
            'Is it our table?
            '****
            If StrComp(oDB.TableDefs(nTable).Name, sTableName, CompareMethod.Text) = 0 Then
                '****
                'Yes, return truth
                '****
                Return True
            End If
        Next nTable
    End Function

    ''' <summary>
    ''' A database without a Version table is treated as the 2006 baseline. Every later step then
    ''' updates this single row.
    ''' </summary>
    Private Sub AddVersionTable(ByVal oDB As dao.Database)
        '****
        'Purpose: Adds the version table to older DBs
        '****
        Dim sSQL As String

        '****
        'Build the SQL statement
        '****
        sSQL = "CREATE TABLE [Version] " & _
                    "([Number] TEXT(32) NOT NULL)"
        oDB.Execute(sSQL, Missing.Value)
        '****
        'Stamp the DB
        '****
        sSQL = "INSERT INTO [Version] ([Number]) VALUES('2006')"
        oDB.Execute(sSQL, Missing.Value)
    End Sub

    ''' <summary>
    ''' Only the first row is read. A missing row or a Null value both return "", so callers cannot
    ''' tell those two cases apart.
    ''' </summary>
    Private Function GetVersionNumber(ByVal oDatabase As dao.Database) As String
        '****
        'Purpose: Returns the version number from the version table or "" if we failed to
        '         find the version.
        '****
        Dim oRecordset As dao.Recordset
        Dim sSQL As String
        Dim sVersion As String

        '****
        'Assume failure in finding version
        '****
        sVersion = ""
        '****
        'Open up a connection to the version table
        '****
        sSQL = "Select [Number] From [Version]"
        ' This raises an error if the Version table does not exist. AddVersionTable handles older
        ' databases.
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
        '****
        'Got anything?
        '****
        If Not oRecordset.EOF Then
            If Not IsDBNull(oRecordset.Fields("Number").Value) Then
                '****
                'Return the number as a string
                '****
                sVersion = CType(oRecordset.Fields("Number").Value, String)
            End If
        End If
        '****
        'Clean up and leave
        '****
        oRecordset.Close()
        '****
        'Return our result
        '****
        Return sVersion
    End Function

    ''' <summary>
    ''' Appending fails if a field named sName already exists. The default value "" leaves the field
    ''' with no default expression.
    ''' </summary>
    Public Sub CreateDBField(ByVal oTable As dao.TableDef, ByVal sName As String, ByVal nType As dao.DataTypeEnum, ByVal bRequired As Boolean, Optional ByVal oDefaultValue As Object = "")
        '****
        'Purpose: Constructs a new DB field
        '****
        Dim oField As dao.Field

        '****
        'Create field, name and type
        '****
        oField = CType(oTable, DAO._TableDef).CreateField(sName, nType)
        CType(oField, DAO._Field).Required = bRequired
        '****
        'Require a default?
        '****
        If nType = DataTypeEnum.dbDate Then
            ' Date defaults are written in US format, so Jet parses them the same way on any
            ' locale. Non-date values are passed through unchanged.
            If IsDate(oDefaultValue) Then
                CType(oField, DAO._Field).DefaultValue = DateFormatToUS(CDate(oDefaultValue))
            Else
                CType(oField, DAO._Field).DefaultValue = oDefaultValue
            End If
        Else
            CType(oField, DAO._Field).DefaultValue = oDefaultValue
        End If
        '****
        'Append to the table
        '****
        CType(oTable, DAO._TableDef).Fields.Append(oField)
    End Sub

    ''' <summary>
    ''' A new field has no Description property until one is created. The loop first looks for an
    ''' existing one, ignoring case, and updates it in place. Appending a second property with the
    ''' same name would fail.
    ''' </summary>
    Public Sub SetDBFieldDescription(ByVal oField As dao.Field, ByVal sDescription As String)
        '****
        'Purpose: Sets the description of a DB field
        '****
        Dim oProperty As dao.Property
        Dim nProperty As Integer

        '****
        'Try to find our property
        '****
        For nProperty = 0 To CType(oField, DAO._Field).Properties.Count - 1
            '****
            'Is this property the one?
            '****
            If LCase(CType(oField, DAO._Field).Properties(nProperty).Name) = "description" Then
                '****
                'Yes, assign string
                '****
                CType(oField, DAO._Field).Properties(nProperty).Value = sDescription
                '****
                'Dump out
                '****
                Exit Sub
            End If
        Next nProperty
        '****
        'Create new property object
        '****
        oProperty = CType(oField, DAO._Field).CreateProperty("Description", DAO.DataTypeEnum.dbText, sDescription)
        '****
        'Append it to the field
        '****
        CType(oField, DAO._Field).Properties.Append(oProperty)
    End Sub

End Module
