Imports Xunit
Imports AlbeTix

''' <summary>The brokerage engine's alerts, kept in the brokerage database (as CBrokerManager.Initialize makes the manager).</summary>
Public Class AlertManagerTests

    ''' <summary>
    ''' Both databases live in a new GUID-named folder, so the test starts from empty files.
    ''' </summary>
    <Fact>
    Public Sub AlertsAreKeptMovedRemovedAndImported()
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim sPath As String = IO.Path.Combine(sFolder, "Brokerage.otd")
        Dim sOldPath As String = IO.Path.Combine(sFolder, "Portfolio.otd")
        ' Making and disposing the settings objects creates the two brokerage databases that the
        ' managers below open.
        Call New OTBrokerageEngine2008.CBrokerSettings(sPath).Dispose()
        Call New OTBrokerageEngine2008.CBrokerSettings(sOldPath).Dispose()
        ' nBand and bAbove only receive the ByRef outputs of each add. Their values are not
        ' checked.
        Dim nBand As Short, bAbove As Boolean

        Dim oAlerts As IAlertManager = New OTBrokerageEngine2008.CAlertManager(Nothing, Nothing, Nothing, sPath)
        Dim nFirst As Integer = oAlerts.AddTrendlineAlertEx("MSFT", "US", "", enuSymbolType.Stock, enuPeriodicity.Daily, 1, #1/5/2024#, #1/1/2024#, 10, #1/11/2024#, 20, 0, nBand, bAbove)
        Dim nSecond As Integer = oAlerts.AddTrendlineAlertEx("IBM", "US", "", enuSymbolType.Stock, enuPeriodicity.Daily, 1, #1/5/2024#, #1/1/2024#, 5, #1/11/2024#, 6, 0, nBand, bAbove)
        Assert.NotEqual(nFirst, nSecond)
        ' The first alert's second price moves from 20 to 30, which the read-back below expects.
        oAlerts.UpdateAlert(nFirst, #1/1/2024#, 10, #1/11/2024#, 30)
        ' The second alert (IBM) is removed, so it must not appear among the stored rows.
        oAlerts.RemoveAlert(nSecond, False)
        ' The manager is disposed before the database is reopened or read directly.
        oAlerts.Dispose()

        ' A new manager reads back what the first one kept; an older database's alerts are added under new ids.
        Dim oOld As IAlertManager = New OTBrokerageEngine2008.CAlertManager(Nothing, Nothing, Nothing, sOldPath)
        oOld.AddTrendlineAlertEx("AAPL", "US", "", enuSymbolType.Stock, enuPeriodicity.Daily, 1, #1/5/2024#, #1/1/2024#, 1, #1/11/2024#, 2, 0, nBand, bAbove)
        oOld.Dispose()
        oAlerts = New OTBrokerageEngine2008.CAlertManager(Nothing, Nothing, Nothing, sPath)
        ' The imported alert must be stored with an id other than the first alert's.
        oAlerts.ImportAlerts(sOldPath, "")
        oAlerts.Dispose()

        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)
        ' Ordered by id, the rows must be exactly MSFT, then the imported AAPL, then the end of
        ' the table.
        Dim oRS As dao.Recordset = oDB.OpenRecordset("SELECT [AlertID], [Symbol], [TrendlinePrice2], [Limit] FROM [Alerts] ORDER BY [AlertID]")
        Assert.Equal("MSFT", CStr(oRS.Fields("Symbol").Value))
        Assert.Equal(30.0F, CSng(oRS.Fields("TrendlinePrice2").Value))
        oRS.MoveNext()
        Assert.Equal("AAPL", CStr(oRS.Fields("Symbol").Value))
        Assert.NotEqual(nFirst, CInt(oRS.Fields("AlertID").Value))
        oRS.MoveNext()
        Assert.True(oRS.EOF)
        oRS.Close()
        oDB.Close()
    End Sub

End Class
