Imports Xunit
Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>The pilot IDE's event path: the main program's notification becomes a queued call of the script's routine.</summary>
Public Class PilotIDETests

    ''' <summary>
    ''' Empty handler; the test counts queued calls and never runs them.
    ''' </summary>
    Private Shared Sub OnSignal(ByVal oSymbol As SymbolObject, ByVal oSignal As SignalObject)
    End Sub

    <Fact>
    Public Sub VoteOfTheMainProgramQueuesTheSubscribedScriptRoutine()
        ' The notifier puts its calls onto this queue, and Count shows how many are waiting.
        Dim oQueue As New OmniPilot2008.CScriptQueue
        Dim oNotify As New OmniPilot2008.CNotify(oQueue)
        Dim oAnalyze As INSAnalyzeNotify = oNotify
        ' With no subscriber, a vote notification queues nothing.
        oAnalyze.NotifyVote("MSFT", "US", "NASDAQ", enuSymbolType.Stock, enuPeriodicity.enuPeriodDaily, 1, "Default", "S1", 1, 2, 0, 0, 1, 0)
        Assert.Equal(0, oQueue.Count)
        oNotify.SubscribeOnSignal(True, AddressOf OnSignal)
        ' After SubscribeOnSignal, the same vote queues one call.
        oAnalyze.NotifyVote("MSFT", "US", "NASDAQ", enuSymbolType.Stock, enuPeriodicity.enuPeriodDaily, 1, "Default", "S1", 1, 2, 0, 0, 1, 0)
        Assert.Equal(1, oQueue.Count)
        ' Unsubscribing also removes the call that was already waiting.
        oNotify.UnsubscribeEvents()
        Assert.Equal(0, oQueue.Count)
        oQueue.Dispose()
    End Sub

    <Fact>
    Public Sub PilotScriptOpensAPaperAccountAndUpdatesThePortfolioOfTheMainProgram()
        ' The main program as its start joins it: its command queue, and the brokerage engine reporting to the signal-watch control.
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "PilotIDETests.log")
        Dim oCallback As New OTCore2008.COTProcessCallback
        OTUtility2008.modMain.goOTProcessCallback = oCallback
        Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
        ' Deleting the brokerage database first makes the manager start from an empty one.
        IO.File.Delete(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath)
        Dim oManager As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        OTUtility2008.modMain.goBrokerManager = oManager
        ' The signal-watch control fills all seven interface arguments; a CDPMgr fills the other
        ' slot.
        oManager.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, 0)
        OTUtility2008.modMain.goGlobals.Mode = enuMode.WELCOME_MODE
        Dim sFile As String = OTUtility2008.modAppUtils.AppPath() & "\VBA\OmniPilot\PilotAccount.txt"
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        ' The script begins with the IDE's pilot directive. Its Main starts the program, adds a
        ' paper account with 20000 cash and asks for a portfolio update.
        IO.File.WriteAllText(sFile, OTVBA2008.CIDE.GetScriptDirective(enumVBAScriptType.enuOmniPilot) & vbCrLf &
            "Sub Main()" & vbCrLf & "    StartOT()" & vbCrLf & "    Broker.AddAccount(""Pilot"", 20000)" & vbCrLf & "    ToDoList.UpdatePortfolio()" & vbCrLf & "End Sub" & vbCrLf)
        Dim frmIDE As New OmniPilot2008.frmMain
        Try
            frmIDE.Show()
            ' Once RunScript has run Main, the account exists under broker Paper with its full
            ' cash.
            Assert.True(OmniPilot2008.modMain.goIDE.RunScript(sFile, "Main"))
            Dim oBrokerage As INSBrokerage = DirectCast(oManager, INSBrokerage)
            Assert.Equal(20000.0, oBrokerage.Account("Paper", "Pilot").CurrentCash)
            ' The script only requested the update. Processing the callback's commands carries it
            ' out and stamps today's date.
            oCallback.ProcessCommands(True, False)
            Assert.Equal(Date.Today, oManager.PortfolioDateUpdated)
        Finally
            ' Finally resets the globals, so that later tests find STARTUP_MODE and no broker
            ' manager or callback.
            frmIDE.Close()
            IO.File.Delete(sFile)
            oManager.Shutdown()
            OTUtility2008.modMain.goBrokerManager = Nothing
            OTUtility2008.modMain.goOTProcessCallback = Nothing
            OTUtility2008.modMain.goGlobals.Mode = enuMode.STARTUP_MODE
        End Try
    End Sub

End Class
