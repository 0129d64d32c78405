Option Explicit On

Imports AlbeTix
Imports dao

''' <summary>
''' The stored fulcrums: rows of the Fulcrums table of Brokerage.otd (columns as OTBrokerageEngine2008 modDBUpdates
''' creates them, with ArmedRule and ArmWithinZone). Used by CFulcrumManager.
''' </summary>
Friend Class CFulcrumData
    Implements IDisposable

    ''' <summary>
    ''' The table name is used for the existence check in the constructor and for the dynaset opened
    ''' by AddFulcrum. The SQL strings in the other methods spell [Fulcrums] out, so renaming the
    ''' table means changing those strings as well.
    ''' </summary>
    Private Const TABLE_FULCRUMS As String = "Fulcrums"
    ''' <summary>
    ''' One DAO database stays open for the object's whole life. Every method below works through
    ''' it, and Dispose closes it. Each method assumes it is still open, so none may be called after
    ''' Dispose.
    ''' </summary>
    Private moDB As Database

    ''' <summary>
    ''' The database is opened outside any Try. A bad path or a locked file throws to the caller,
    ''' unlike the methods below, which log the error and return False.
    ''' </summary>
    Friend Sub New(ByVal sBrokerageDBPath As String)
        moDB = New DBEngine().OpenDatabase(sBrokerageDBPath)
        ' The table is created only when it is missing. An existing table is used as it stands, so
        ' its columns must already match the ones that ToRecord and FromRecord name.
        If Not OTBrokerageUtility2008.CDBUtils.TableExists(moDB, TABLE_FULCRUMS) Then CreateTable()
    End Sub

    ''' <summary>
    ''' FulcrumID is a COUNTER, so Jet numbers new rows itself. Every other column is NOT NULL, so
    ''' ToRecord must set each of them before Update. A column added here without a matching line in
    ''' ToRecord would make AddFulcrum fail.
    ''' </summary>
    Private Sub CreateTable()
        moDB.Execute("CREATE TABLE [Fulcrums] ([FulcrumID] COUNTER, " & _
            " [State] Int NOT NULL, " & _
            " [ArmedCondition] Int NOT NULL, " & _
            " [ATRPeriods] Int NOT NULL, " & _
            " [Broker] TEXT(255) NOT NULL, " & _
            " [Symbol] TEXT(50) NOT NULL, " & _
            " [Country] TEXT(50) NOT NULL, " & _
            " [Exchange] TEXT(50) NOT NULL, " & _
            " [SymbolType] Int NOT NULL, " & _
            " [Periodicity] Int NOT NULL, " & _
            " [Compression] Int NOT NULL, " & _
            " [AccountName] TEXT(255) NOT NULL, " & _
            " [AlwaysActive] BIT NOT NULL, " & _
            " [Date1] Date NOT NULL, " & _
            " [Date2] Date NOT NULL, " & _
            " [DateActivated] Date NOT NULL, " & _
            " [DateExpired] Date NOT NULL, " & _
            " [FulcrumCushionActive] BIT NOT NULL, " & _
            " [FulcrumCushion] SINGLE NOT NULL, " & _
            " [FulcrumCushionUnit] Int NOT NULL, " & _
            " [FulcrumUpperCushionLevel] SINGLE NOT NULL, " & _
            " [FulcrumLowerCushionLevel] SINGLE NOT NULL, " & _
            " [FulcrumLevel] SINGLE NOT NULL, " & _
            " [PeriodsActive] Int NOT NULL, " & _
            " [PeriodsRemaining] Int NOT NULL, " & _
            " [Price1] SINGLE NOT NULL, " & _
            " [Price2] SINGLE NOT NULL, " & _
            " [InitialQuantity] SINGLE NOT NULL, " & _
            " [TradeCondition] Int NOT NULL, " & _
            " [TradePlan] TEXT(255) NOT NULL, " & _
            " [TradeRule] Int NOT NULL, " & _
            " [TradingCushionActive] BIT NOT NULL, " & _
            " [TradingCushion] SINGLE NOT NULL, " & _
            " [TradingCushionUnit] Int NOT NULL, " & _
            " [TradingUpperCushionLevel] SINGLE NOT NULL, " & _
            " [TradingLowerCushionLevel] SINGLE NOT NULL, " & _
            " [ReActivateCount] Int NOT NULL, " & _
            " [ArmedRule] Int NOT NULL, " & _
            " [ArmWithinZone] BIT NOT NULL, " & _
            "Primary Key ([FulcrumID]))")
        ' DAO does not add a table created by a DDL Execute to the cached TableDefs collection.
        ' The refresh makes later lookups through TableDefs see the new table.
        moDB.TableDefs.Refresh()
    End Sub

    ''' <summary>
    ''' Builds a temporary, unnamed QueryDef, which is not saved in the database. The values fill
    ''' its parameters by position, in the order of the PARAMETERS clause. For example, "PARAMETERS
    ''' pBroker Text(255)" with one value sets Parameters(0) to that value.
    ''' </summary>
    Private Function OpenQuery(ByVal sSQL As String, ByVal ParamArray aoValues() As Object) As QueryDef
        Dim oQD As QueryDef = moDB.CreateQueryDef("", sSQL)
        For nIndex As Integer = 0 To aoValues.Length - 1
            oQD.Parameters(nIndex).Value = aoValues(nIndex)
        Next
        Return oQD
    End Function

    ''' <summary>Reads the broker's fulcrums, oldest first. False when the table cannot be read.</summary>
    Friend Function LoadFulcrums(ByVal sBroker As String, ByRef colFulcrums As ArrayList) As Boolean
        ' colFulcrums is replaced before the query runs. On failure the caller gets False together
        ' with whatever rows were added before the error.
        Try
            colFulcrums = New ArrayList
            ' The broker name is passed as a parameter, not spliced into the SQL, so quotes in a
            ' broker name cannot break the statement. ORDER BY FulcrumID gives insertion order,
            ' because the counter grows.
            Dim oQD As QueryDef = OpenQuery("PARAMETERS pBroker Text(255); SELECT * FROM [Fulcrums] WHERE [Broker] = pBroker ORDER BY [FulcrumID]", sBroker)
            ' A snapshot is read-only, which is all a load needs.
            Dim oRS As Recordset = oQD.OpenRecordset(RecordsetTypeEnum.dbOpenSnapshot)
            Do While Not oRS.EOF
                Dim oFulcrum As IFulcrum = New CFulcrum
                ' FromRecord does not read FulcrumID, so the ID is copied here, before the other
                ' fields.
                oFulcrum.FulcrumID = CInt(oRS.Fields("FulcrumID").Value)
                FromRecord(oRS, oFulcrum)
                colFulcrums.Add(oFulcrum)
                oRS.MoveNext()
            Loop
            oRS.Close()
            Return True
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>Stores a new fulcrum and gives it the ID the table assigned.</summary>
    Friend Function AddFulcrum(ByVal oFulcrum As IFulcrum) As Boolean
        Try
            ' A dynaset on the whole table is opened only to append one row with AddNew.
            Dim oRS As Recordset = moDB.OpenRecordset(TABLE_FULCRUMS, RecordsetTypeEnum.dbOpenDynaset)
            oRS.AddNew()
            ' ToRecord leaves FulcrumID alone, and the COUNTER column fills it in when Update
            ' runs.
            ToRecord(oRS, oFulcrum)
            oRS.Update()
            oRS.Close()
            ' The new row's ID is taken as the highest ID in the table, which holds as long as the
            ' counter only grows. For example, with rows 1 to 7 present, the added row becomes 8
            ' and MAX returns 8.
            oRS = moDB.OpenRecordset("SELECT MAX([FulcrumID]) AS [LastID] FROM [Fulcrums]", RecordsetTypeEnum.dbOpenSnapshot)
            oFulcrum.FulcrumID = CInt(oRS.Fields("LastID").Value)
            oRS.Close()
            Return True
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    Friend Function UpdateFulcrum(ByVal oFulcrum As IFulcrum) As Boolean
        Try
            ' The row is found by the fulcrum's own ID. A fulcrum whose ID matches no row leaves
            ' EOF true, and nothing is written.
            Dim oQD As QueryDef = OpenQuery("PARAMETERS pID Long; SELECT * FROM [Fulcrums] WHERE [FulcrumID] = pID", oFulcrum.FulcrumID)
            Dim oRS As Recordset = oQD.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
            Dim bFound As Boolean = Not oRS.EOF
            If bFound Then
                ' Edit must come before the field writes, and Update commits them. Without Edit,
                ' assigning to the fields of a dynaset row throws.
                oRS.Edit()
                ToRecord(oRS, oFulcrum)
                oRS.Update()
            End If
            oRS.Close()
            ' False means no row had this ID. A database error also gives False, but through the
            ' Catch.
            Return bFound
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    Friend Function RemoveFulcrum(ByVal nFulcrumID As Integer) As Boolean
        Try
            ' A DELETE that matches no row does not fail, so this returns True even for an unknown
            ' ID.
            OpenQuery("PARAMETERS pID Long; DELETE FROM [Fulcrums] WHERE [FulcrumID] = pID", nFulcrumID).Execute()
            Return True
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>Removes every fulcrum of the broker.</summary>
    Friend Function RemoveFulcrums(ByVal sBroker As String) As Boolean
        Try
            ' Deletes every row whose Broker equals the name given. An empty result is still
            ' success.
            OpenQuery("PARAMETERS pBroker Text(255); DELETE FROM [Fulcrums] WHERE [Broker] = pBroker", sBroker).Execute()
            Return True
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every column except FulcrumID. Enum and counter values are stored through CInt,
    ''' because the table keeps them as Int. The field names here must match CreateTable and
    ''' FromRecord exactly.
    ''' </summary>
    Private Shared Sub ToRecord(ByVal oRS As Recordset, ByVal oFulcrum As IFulcrum)
        With oFulcrum
            oRS.Fields("State").Value = CInt(.State)
            oRS.Fields("ArmedCondition").Value = CInt(.ArmedCondition)
            oRS.Fields("ATRPeriods").Value = CInt(.ATRPeriods)
            oRS.Fields("Broker").Value = (.Broker)
            oRS.Fields("Symbol").Value = (.Symbol)
            oRS.Fields("Country").Value = (.Country)
            oRS.Fields("Exchange").Value = (.Exchange)
            oRS.Fields("SymbolType").Value = CInt(.SymbolType)
            oRS.Fields("Periodicity").Value = CInt(.Periodicity)
            oRS.Fields("Compression").Value = CInt(.Compression)
            oRS.Fields("AccountName").Value = (.AccountName)
            oRS.Fields("AlwaysActive").Value = (.AlwaysActive)
            oRS.Fields("Date1").Value = (.Date1)
            oRS.Fields("Date2").Value = (.Date2)
            oRS.Fields("DateActivated").Value = (.DateActivated)
            oRS.Fields("DateExpired").Value = (.DateExpired)
            oRS.Fields("FulcrumCushionActive").Value = (.FulcrumCushionActive)
            oRS.Fields("FulcrumCushion").Value = (.FulcrumCushion)
            oRS.Fields("FulcrumCushionUnit").Value = CInt(.FulcrumCushionUnit)
            oRS.Fields("FulcrumUpperCushionLevel").Value = (.FulcrumUpperCushionLevel)
            oRS.Fields("FulcrumLowerCushionLevel").Value = (.FulcrumLowerCushionLevel)
            oRS.Fields("FulcrumLevel").Value = (.FulcrumLevel)
            oRS.Fields("PeriodsActive").Value = CInt(.PeriodsActive)
            oRS.Fields("PeriodsRemaining").Value = CInt(.PeriodsRemaining)
            oRS.Fields("Price1").Value = (.Price1)
            oRS.Fields("Price2").Value = (.Price2)
            oRS.Fields("InitialQuantity").Value = (.InitialQuantity)
            oRS.Fields("TradeCondition").Value = CInt(.TradeCondition)
            oRS.Fields("TradePlan").Value = (.TradePlan)
            oRS.Fields("TradeRule").Value = CInt(.TradeRule)
            oRS.Fields("TradingCushionActive").Value = (.TradingCushionActive)
            oRS.Fields("TradingCushion").Value = (.TradingCushion)
            oRS.Fields("TradingCushionUnit").Value = CInt(.TradingCushionUnit)
            oRS.Fields("TradingUpperCushionLevel").Value = (.TradingUpperCushionLevel)
            oRS.Fields("TradingLowerCushionLevel").Value = (.TradingLowerCushionLevel)
            oRS.Fields("ReActivateCount").Value = CInt(.ReActivateCount)
            oRS.Fields("ArmedRule").Value = CInt(.ArmedRule)
            oRS.Fields("ArmWithinZone").Value = (.ArmWithinZone)
        End With
    End Sub

    ''' <summary>
    ''' This is the mirror of ToRecord and is used only by LoadFulcrums. The NOT NULL columns mean
    ''' rows written through ToRecord hold no DBNull for these conversions. Compression alone is
    ''' read with CShort.
    ''' </summary>
    Private Shared Sub FromRecord(ByVal oRS As Recordset, ByVal oFulcrum As IFulcrum)
        With oFulcrum
            .State = CInt(oRS.Fields("State").Value)
            .ArmedCondition = CInt(oRS.Fields("ArmedCondition").Value)
            .ATRPeriods = CInt(oRS.Fields("ATRPeriods").Value)
            .Broker = CStr(oRS.Fields("Broker").Value)
            .Symbol = CStr(oRS.Fields("Symbol").Value)
            .Country = CStr(oRS.Fields("Country").Value)
            .Exchange = CStr(oRS.Fields("Exchange").Value)
            .SymbolType = CInt(oRS.Fields("SymbolType").Value)
            .Periodicity = CInt(oRS.Fields("Periodicity").Value)
            .Compression = CShort(oRS.Fields("Compression").Value)
            .AccountName = CStr(oRS.Fields("AccountName").Value)
            .AlwaysActive = CBool(oRS.Fields("AlwaysActive").Value)
            .Date1 = CDate(oRS.Fields("Date1").Value)
            .Date2 = CDate(oRS.Fields("Date2").Value)
            .DateActivated = CDate(oRS.Fields("DateActivated").Value)
            .DateExpired = CDate(oRS.Fields("DateExpired").Value)
            .FulcrumCushionActive = CBool(oRS.Fields("FulcrumCushionActive").Value)
            .FulcrumCushion = CSng(oRS.Fields("FulcrumCushion").Value)
            .FulcrumCushionUnit = CInt(oRS.Fields("FulcrumCushionUnit").Value)
            .FulcrumUpperCushionLevel = CSng(oRS.Fields("FulcrumUpperCushionLevel").Value)
            .FulcrumLowerCushionLevel = CSng(oRS.Fields("FulcrumLowerCushionLevel").Value)
            .FulcrumLevel = CSng(oRS.Fields("FulcrumLevel").Value)
            .PeriodsActive = CInt(oRS.Fields("PeriodsActive").Value)
            .PeriodsRemaining = CInt(oRS.Fields("PeriodsRemaining").Value)
            .Price1 = CSng(oRS.Fields("Price1").Value)
            .Price2 = CSng(oRS.Fields("Price2").Value)
            .InitialQuantity = CSng(oRS.Fields("InitialQuantity").Value)
            .TradeCondition = CInt(oRS.Fields("TradeCondition").Value)
            .TradePlan = CStr(oRS.Fields("TradePlan").Value)
            .TradeRule = CInt(oRS.Fields("TradeRule").Value)
            .TradingCushionActive = CBool(oRS.Fields("TradingCushionActive").Value)
            .TradingCushion = CSng(oRS.Fields("TradingCushion").Value)
            .TradingCushionUnit = CInt(oRS.Fields("TradingCushionUnit").Value)
            .TradingUpperCushionLevel = CSng(oRS.Fields("TradingUpperCushionLevel").Value)
            .TradingLowerCushionLevel = CSng(oRS.Fields("TradingLowerCushionLevel").Value)
            .ReActivateCount = CInt(oRS.Fields("ReActivateCount").Value)
            .ArmedRule = CInt(oRS.Fields("ArmedRule").Value)
            .ArmWithinZone = CBool(oRS.Fields("ArmWithinZone").Value)
        End With
    End Sub

    ''' <summary>
    ''' The field is cleared after Close, so a second Dispose does nothing instead of closing twice.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moDB IsNot Nothing Then
            moDB.Close()
            moDB = Nothing
        End If
    End Sub

End Class
