Imports Xunit
Imports AlbeTix

''' <summary>The brokerage database of an earlier version, brought to the latest by the steps the broker manager's start runs (modDBUpdates.UpdateDB).</summary>
Public Class DBUpdateTests

    ''' <summary>A one-step plan whose entry buys through the old "Nirvana" route, in the 2007 PR3J layout of the TradePlans table.</summary>
    Private Shared Function PlanBlob2007PR3J() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(oStream)
        ' BinaryWriter.Write(String) puts a length prefix before the characters; the assertions
        ' expect "Swing" back as the plan's TradePlanBase.
        w.Write("Swing") : w.Write(True) : w.Write(False) : w.Write(False)
        ' The date goes down as an OLE Automation Double; the 25.5 is what the assertions later
        ' read back as InitialOrderLevel.
        w.Write(#11/2/2007#.ToOADate) : w.Write(0.0R) : w.Write(0I) : w.Write(0I) : w.Write(100.0F) : w.Write(25.5R)
        w.Write(1I)
        w.Write(0.0F) : w.Write(True) : w.Write(False) : w.Write(False) : w.Write(0.0R) : w.Write(0.0R)
        w.Write(1I)
        ' The enumeration values are cast to Short so each takes two bytes.
        w.Write(CShort(ITradeCondition.enuConditionType.Enter)) : w.Write(CShort(ITradeCondition.enuVirtualType.None)) : w.Write(False)
        w.Write(False) : w.Write(False) : w.Write(False)
        ' These three texts use a single length byte followed by the characters, not
        ' BinaryWriter's own string prefix. CByte overflows past 255 characters, and the empty
        ' text writes only a zero byte. "Nirvana" is the old route that the update must turn into
        ' "Default".
        For Each sText As String In {"Nirvana", "T1", ""}
            w.Write(CByte(sText.Length)) : w.Write(sText.ToCharArray())
        Next
        w.Write(0S) : w.Write(CShort(IOrder.enuOrderAction.enuBuy)) : w.Write(CShort(IOrder.enuOrderType.enuLimit)) : w.Write(CShort(IOrder.enuTimeInForce.enuGTC))
        w.Write(14I) : w.Write(0I) : w.Write(100.0F) : w.Write(100.0F) : w.Write(0I)
        ' The first of the six Doubles is 0.5, which the converted entry reports as its
        ' LimitOffset.
        For Each dOffset As Double In {0.5, 0, 0, 0, 0, 0}
            w.Write(dOffset)
        Next
        For nShort As Integer = 1 To 10
            w.Write(0S)
        Next
        w.Write(0.0R) : w.Write(0.0R) : w.Write(0.0R) : w.Write(0.0R)
        ' Write("") adds a single zero length byte; the assertions expect the converted entry to
        ' have NextStep 2 and StopAlwaysActive True, matching the 2 and the final True written
        ' here.
        w.Write(25.0R) : w.Write(0.0R) : w.Write(0.0R) : w.Write(False) : w.Write(False) : w.Write(2I) : w.Write("") : w.Write(True)
        ' ToArray copies the whole written buffer whatever the stream's position.
        Return oStream.ToArray()
    End Function

    <Fact>
    Public Sub ADatabaseOf2007PR3JIsBroughtToTheLatestVersionAndItsPlansReadByTheEngine()
        Dim sPath As String = IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Brokerage", "Brokerage.otd")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "DBUpdateTests.log")
        OTUtility2008.modUtility.VerifyDBEngine()
        ' Every member call on this fake returns Nothing, so the update runs with no real
        ' process-status window.
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath))
        ' A file left by an earlier failed run is deleted first, because DAO's CreateDatabase
        ' fails on an existing file.
        If IO.File.Exists(sPath) Then IO.File.Delete(sPath)
        ' The connect string fixes the new database's language, code page and country.
        Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
        Try
            ' Every position and plan table starts with these same key columns, joined in front of
            ' its own data columns.
            Dim sKeys As String = "[Brokerage] TEXT(255), [AccountName] TEXT(255), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] SHORT, [Periodicity] SHORT, [Compression] SHORT, "
            oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)")
            ' The single Version row marks the database as 2007 PR3J, and the test expects
            ' UpdateDB to replace it with LATEST_DB_VERSION.
            oDB.Execute("INSERT INTO [Version] ([Number]) VALUES ('2007 PR3J')")
            oDB.Execute("CREATE TABLE [INI] ([Section] TEXT(255), [Item] TEXT(255), [Type] Int, [Description] TEXT(255), [DataBoolean] BIT, [DataDate] Date, [DataLong] Long, [DataString] MEMO, [DataSingle] SINGLE, [DataDouble] DOUBLE, [DataCurrency] CURRENCY, [DataBlob] LONGBINARY)")
            oDB.Execute("CREATE TABLE [Brokers] ([Name] TEXT(255) NOT NULL, [Broker] TEXT(255) NOT NULL, [UserID] TEXT(255), [Password] TEXT(255), [Default] BIT, [Host] TEXT(255), [Port] Long, [ClientID] Long, [Timeout] Long)")
            oDB.Execute("INSERT INTO [Brokers] ([Name], [Broker], [Default]) VALUES ('Paper', 'Paper', True)")
            oDB.Execute("CREATE TABLE [Accounts] ([Brokerage] TEXT(255), [AccountName] TEXT(255), [AccountData] LONGBINARY)")
            oDB.Execute("CREATE TABLE [OpenPositions] (" & sKeys & "[PositionData] LONGBINARY)")
            oDB.Execute("CREATE TABLE [HistoricalPositions] (" & sKeys & "[EntryDate] DATETIME, [PositionData] LONGBINARY)")
            oDB.Execute("CREATE TABLE [TradePlans] (" & sKeys & "[StartDate] DATETIME, [Active] BIT, [TradePlanData] LONGBINARY)")
            Dim oRS As dao.Recordset = oDB.OpenRecordset("TradePlans")
            ' A plan of another account on the same symbol is no double of the first and stays.
            For Each oAccount In {("Acct", #11/2/2007#), ("Other", #11/1/2007#)}
                oRS.AddNew()
                For Each oValue As KeyValuePair(Of String, Object) In New Dictionary(Of String, Object) From {{"Brokerage", "Paper"}, {"AccountName", oAccount.Item1}, {"Symbol", "MSFT"}, {"Country", "US"}, {"Exchange", ""},
                        {"SymbolType", CShort(enuSymbolType.Stock)}, {"Periodicity", CShort(enuPeriodicity.Daily)}, {"Compression", 1S}, {"StartDate", oAccount.Item2}, {"Active", True}}
                    ' Field names must match the table just created; the Short enumeration values
                    ' fit its SHORT columns.
                    oRS.Fields(oValue.Key).Value = oValue.Value
                Next
                ' The blob goes into the LONGBINARY field while the new record is still being
                ' edited, so the following Update stores it with the row.
                OTBrokerageUtility2008.CDBUtils.AppendBinaryData(New IO.MemoryStream(PlanBlob2007PR3J()), oRS.Fields("TradePlanData"))
                oRS.Update()
            Next
            oRS.Close()

            ' The fake answers GetSDKCollection with an empty SortedList and gives Nothing for
            ' every other member. The update and the plan reader below both use it.
            Dim oUtility As IOTUtility = CFake.Make(Of IOTUtility)(Function(sName, aoArgs) If(sName = "GetSDKCollection", New SortedList, Nothing))
            OTBrokerageEngine2008.modDBUpdates.UpdateDB(oDB, oUtility)

            oRS = oDB.OpenRecordset("SELECT [Number] FROM [Version]")
            Assert.Equal(OTBrokerageEngine2008.modDBUpdates.LATEST_DB_VERSION, CStr(oRS.Fields("Number").Value))
            oRS.Close()
            oRS = oDB.OpenRecordset("SELECT Count(*) FROM [TradePlans]")
            Assert.Equal(2, CInt(oRS.Fields(0).Value))
            oRS.Close()
            oRS = oDB.OpenRecordset("SELECT [TradePlanData] FROM [TradePlans] WHERE [AccountName] = 'Acct'")
            Dim oReader As IO.BinaryReader = OTBrokerageUtility2008.CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
            ' The reader is used after its recordset is closed, which works only because the
            ' reader does not depend on that recordset.
            oRS.Close()
            Dim oPlan As ITradePlan = New OTTradePlanEngine2008.CTradePlan
            oPlan.FromBinary("Acct", "MSFT", "US", "", enuSymbolType.Stock, enuPeriodicity.Daily, 1, New SortedList, oUtility, oReader)
            ' A position equal to the length means the latest reader consumed every byte of the
            ' converted blob, with nothing left over and nothing short.
            Assert.Equal(oReader.BaseStream.Length, oReader.BaseStream.Position)
            Assert.Equal("Swing", oPlan.TradePlanBase)
            Assert.Equal(25.5, oPlan.InitialOrderLevel)
            Dim oEntry As ITradeCondition = oPlan.Steps(0).Conditions(0)
            ' The old "Nirvana" route written in the blob comes back as "Default".
            Assert.Equal("Default", oEntry.OrderRoute)
            Assert.Equal(IOrder.enuOrderType.enuLimit, oEntry.OrderType)
            Assert.Equal(0.5, oEntry.LimitOffset)
            Assert.Equal(2, oEntry.NextStep)
            Assert.True(oEntry.StopAlwaysActive)
        Finally
            ' The database is closed before its file is deleted, since an open DAO database keeps
            ' the file in use.
            oDB.Close()
            IO.File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub AConditionLeftOutOfAStepIsLeftOutOfItsCount()
        Dim oStep As ITradeStep = New OTTradePlanEngine2008.CTradeStep
        Dim oNone As ITradeCondition = New OTTradePlanEngine2008.CTradeCondition
        oNone.ConditionType = ITradeCondition.enuConditionType.None
        Dim oBuy As ITradeCondition = New OTTradePlanEngine2008.CTradeCondition
        oBuy.ConditionType = ITradeCondition.enuConditionType.Enter
        ' The None condition goes in first and the Enter one second. The 2007 PR3K writer must
        ' leave the None one out of both the data and the count it writes.
        oStep.AddCondition(oNone)
        oStep.AddCondition(oBuy)
        Dim oStream As New IO.MemoryStream
        OTBrokerageEngine2008.modDBUpdates.TradeStepToBinary2007PR3K(oStep, New IO.BinaryWriter(oStream))
        ' Rewind so FromBinary starts at the first byte written.
        oStream.Position = 0
        Dim oRead As ITradeStep = New OTTradePlanEngine2008.CTradeStep
        oRead.FromBinary(New IO.BinaryReader(oStream), New SortedList, CFake.Make(Of IOTUtility)(Function(sName, aoArgs) If(sName = "GetSDKCollection", New SortedList, Nothing)))
        ' One condition read back, with the stream fully consumed, shows the written count agrees
        ' with the conditions actually written. A count of 2 would send the reader past the end.
        Assert.Equal(1, oRead.NumConditions)
        Assert.Equal(oStream.Length, oStream.Position)
    End Sub

End Class
