Imports Xunit
Imports OTBrokerageEngine2008

''' <summary>The brokerage database is created at the latest schema when the program finds none.</summary>
Public Class BrokerageDatabaseTests

    <Fact>
    Public Sub MissingDatabaseIsCreatedAtTheLatestSchema()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Brokerage", "Brokerage.otd")
        Dim asNames() As String = Nothing
        Dim oSettings As New CBrokerSettings(sPath)
        Assert.Equal(0, oSettings.GetNames(asNames))
        oSettings.Dispose()

        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        Dim rs As dao.Recordset = oDB.OpenRecordset("SELECT [Number] FROM [Version]")
        Assert.Equal("2008 PR3M", CStr(rs.Fields("Number").Value))
        rs.Close()
        For Each sTable As String In New String() {"OpenOrders", "OpenPositions", "Accounts", "LastNums", "Fulcrums", "TradePlans", "INI"}
            Assert.NotNull(oDB.TableDefs(sTable))
        Next
        Assert.NotNull(oDB.TableDefs("Brokers").Fields("ForexContributor"))
        oDB.Close()
    End Sub

End Class
