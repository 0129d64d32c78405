Imports Xunit
Imports AlbeTix

''' <summary>The pilot language's brokerage (INSBrokerage) is the main program's broker manager and its paper broker.</summary>
Public Class BrokerageInterfaceTests

    <Fact>
    Public Sub PaperAccountIsAddedReadResetAndDeletedThroughTheBrokerage()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Brokerage", "Brokerage.otd")
        ' Creating and disposing the settings object leaves a brokerage database at sPath, which
        ' the next line opens. The GUID folder gives each run its own file.
        Call New OTBrokerageEngine2008.CBrokerSettings(sPath).Dispose()
        Dim oDB As dao.Database = OTUtility2008.goDBEngine.OpenDatabase(sPath)

        ' The manager as the program makes it, with the paper client its Initialize registers.
        Dim oManager As New OTBrokerageEngine2008.CBrokerManager
        ' The paper client gets the same database the settings made. It is registered by hand
        ' because the manager's Initialize is not called here.
        DirectCast(oManager, IBrokerManager).BrokerClients.AddClient("Paper", New MelneRex.CPaperClient(Nothing, Nothing, Nothing, Nothing, oDB, "", enuMode.LiveUpdateMode))
        ' TryCast gives Nothing instead of throwing, so a manager without INSBrokerage fails the
        ' NotNull assertion below.
        Dim oBrokerage As INSBrokerage = TryCast(oManager, INSBrokerage)
        Assert.NotNull(oBrokerage)

        Dim sError As String = ""
        Dim asNames() As String = Nothing
        ' sError is the assertion message, so a failed add reports the brokerage's own reason.
        Assert.True(oBrokerage.AddAccount("Paper", "Pilot", "P1", 25000, Nothing, 0.5, True, sError), sError)
        Assert.Equal(1, oBrokerage.AccountNames("Paper", asNames))
        Assert.Equal("Pilot", asNames(0))
        Assert.Equal("Pilot", oBrokerage.DefaultAccount("Paper"))
        Assert.Equal(25000.0, oBrokerage.Account("Paper", "Pilot").CurrentCash)

        oBrokerage.Account("Paper", "Pilot").CurrentCash = 100
        ' Reset puts current cash back to the 25000 the account was added with, undoing the 100
        ' set just above.
        Assert.True(oBrokerage.ResetAccount("Paper", "Pilot", sError), sError)
        Assert.Equal(25000.0, oBrokerage.Account("Paper", "Pilot").CurrentCash)

        Assert.True(oBrokerage.DeleteAccount("Paper", "Pilot", sError), sError)
        Assert.Equal(0, oBrokerage.AccountNames("Paper", asNames))
        Assert.Null(oBrokerage.Account("Paper", "Pilot"))
        ' A second delete of the same account fails, and its error text names the account.
        Assert.False(oBrokerage.DeleteAccount("Paper", "Pilot", sError))
        Assert.Contains("Pilot", sError)

        ' The client is disposed before the database it was given is closed.
        DirectCast(oManager, IBrokerManager).BrokerClients.Client("Paper").Dispose()
        oDB.Close()
    End Sub

End Class
