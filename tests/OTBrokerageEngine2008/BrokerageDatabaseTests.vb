Imports Xunit
Imports OTBrokerageEngine2008

''' <summary>The brokerage database is created at the latest schema when the program finds none.</summary>
Public Class BrokerageDatabaseTests

    <Fact>
    Public Sub MissingDatabaseIsCreatedAtTheLatestSchema()
        ' The GUID folder and its Brokerage subfolder do not exist before the test, so the path
        ' and the file both have to be created.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Brokerage", "Brokerage.otd")
        Dim asNames() As String = Nothing
        Dim oSettings As New CBrokerSettings(sPath)
        ' A new database holds no brokers, so GetNames returns 0.
        Assert.Equal(0, oSettings.GetNames(asNames))
        oSettings.Dispose()

        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Dim rs As dao.Recordset = oDB.OpenRecordset("SELECT [Number] FROM [Version]")
        ' The Version table's single value must equal the schema name that the creation writes.
        Assert.Equal("2008 PR3M", CStr(rs.Fields("Number").Value))
        rs.Close()
        ' Each listed table, and the ForexContributor column of Brokers, must exist in the new
        ' file.
        For Each sTable As String In New String() {"OpenOrders", "OpenPositions", "Accounts", "LastNums", "Fulcrums", "TradePlans", "INI"}
            Assert.NotNull(oDB.TableDefs(sTable))
        Next
        Assert.NotNull(oDB.TableDefs("Brokers").Fields("ForexContributor"))

        ' A paper order placed through the paper client lands in the new database's OpenOrders.
        Dim oBars As New CTestBars
        ' One bar is enough, because the order is only placed and never filled.
        oBars.SetBars({{10, 11, 9, 10}})
        ' The client writes straight into the new database, so OpenOrders must already have the
        ' layout the client uses.
        Dim oClient As AlbeTix.IBrokerClient = New MelneRex.CPaperClient(oBars.DataManager(), Nothing, Nothing, Nothing, oDB, "Paper", AlbeTix.enuMode.LiveUpdateMode)
        Dim sError As String = ""
        Assert.True(oClient.AddAccount("Acct", "A1", 10000, Nothing, 0.5, True, sError), sError)
        Assert.True(oClient.PlaceOrder(New AlbeTix.IBrokerClient.TypePlaceOrderDetails With {.sSymbol = "ABC", .sAccountName = "Acct",
            .nOrderAction = AlbeTix.IOrder.enuOrderAction.enuBuy, .nOrderType = AlbeTix.IOrder.enuOrderType.enuMarket,
            .nOrderTIF = AlbeTix.IOrder.enuTimeInForce.enuGTC, .fQuantity = 100}, ""))
        rs = oDB.OpenRecordset("SELECT [Brokerage], [AccountName], [Symbol] FROM [OpenOrders]")
        Assert.False(rs.EOF)
        ' The three columns are joined into one string so a single assertion checks them all.
        Assert.Equal("Paper|Acct|ABC", rs.Fields("Brokerage").Value & "|" & rs.Fields("AccountName").Value & "|" & rs.Fields("Symbol").Value)
        rs.Close()
        oDB.Close()
    End Sub

    <Fact>
    Public Sub FailedSaveOfTheBrokersKeepsTheStoredBrokers()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Brokerage", "Brokerage.otd")
        Dim oSettings As New CBrokerSettings(sPath)
        Dim nFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' LoadBrokers returns the stored brokers as a table, and SaveBrokers writes such a table
        ' back.
        Dim dt As DataTable = DirectCast(GetType(CBrokerSettings).GetMethod("LoadBrokers", nFlags).Invoke(oSettings, Nothing), DataTable)
        ' The values follow the table's column order, and the user ID sits in the third column.
        dt.Rows.Add("IB", "Interactive Brokers", "user", "pass", False)
        GetType(CBrokerSettings).GetMethod("SaveBrokers", nFlags).Invoke(oSettings, New Object() {dt})

        ' The broker's user ID cleared in the dialog is refused by the table; the stored broker stays as it was.
        dt.Rows(0)("UserID") = DBNull.Value
        ' The exception thrown inside SaveBrokers reaches the test wrapped in a
        ' TargetInvocationException by Invoke.
        Assert.Throws(Of Reflection.TargetInvocationException)(Sub() GetType(CBrokerSettings).GetMethod("SaveBrokers", nFlags).Invoke(oSettings, New Object() {dt}))
        Dim asNames() As String = Nothing
        ' After the failed save exactly one broker remains, the IB entry saved earlier.
        Assert.Equal(1, oSettings.GetNames(asNames))
        Assert.Equal("IB", asNames(0))
        oSettings.Dispose()
    End Sub

End Class
