Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports modMain = OTUtility2008.modMain

''' <summary>The Mode menu's command: entering Lab and Game starts the brokerage's lab and game sessions on their paper brokers, leaving one ends it.</summary>
Public Class ModeTests
    ''' <summary>
    ''' The test walks Lab, then Game, then Real through one broker manager, so each step's
    ''' assertions rest on the state the step before left behind.
    ''' </summary>
    <Fact>
    Public Sub LabAndGameModesRunTheirPaperSessions()
        ' Every call on this fake process status returns Nothing, so code that reports progress
        ' through the global gets no real window.
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ModeTests.log")
        Dim oCallback As New COTProcessCallback
        ' Published through the global, so code that reaches the callback through modMain works
        ' with this instance.
        modMain.goOTProcessCallback = oCallback
        modMain.goMainWindow = CFake.Make(Of IWindowInfo)(Function(s, a) Nothing)
        ' One signal watch object fills all six watch arguments of Initialize below.
        Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
        ' Removing the brokerage database first gives the lab and game accounts a fresh start; the
        ' 10000 cash checks rely on it.
        IO.File.Delete(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath)
        Dim oManager As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        modMain.goBrokerManager = oManager
        oManager.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, 0)
        Try
            ' CmdRequest only queues the command, and ProcessCommands works the queue; without the
            ' second call Mode would still hold the old value.
            oCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.LAB_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.Equal(enuMode.LAB_MODE, modMain.goGlobals.Mode)
            ' The lab broker is kept so that, after the switch to Game, it can be checked
            ' disconnected.
            Dim oLab As IBrokerClient = oManager.DefaultBroker
            Assert.True(oLab.Connected)
            Assert.Equal(10000.0, oLab.AccountCollection.Account(OTBrokerageUtility2008.CAccountData.LabModeAccountName).CurrentCash)

            oCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.GAME_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.Equal(enuMode.GAME_MODE, modMain.goGlobals.Mode)
            ' Entering Game ends the lab session, and DefaultBroker now gives the game broker
            ' instead.
            Assert.False(oLab.Connected)
            Assert.True(oManager.DefaultBroker.Connected)
            Dim oGame As IBrokerClient = oManager.DefaultBroker
            Assert.Equal(10000.0, oGame.AccountCollection.Account(OTBrokerageUtility2008.CAccountData.GameModeAccountName).CurrentCash)

            oCallback.CmdRequest(enuCommandId.cmdMeasureMode, enuMode.REAL_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.Equal(enuMode.REAL_MODE, modMain.goGlobals.Mode)
            ' Leaving for Real ends the game session as well.
            Assert.False(oGame.Connected)
        Finally
            ' Runs even when an assertion fails; the globals and Mode go back to their start
            ' values so other tests see no broker manager.
            oManager.Shutdown()
            modMain.goBrokerManager = Nothing
            modMain.goOTProcessCallback = Nothing
            modMain.goMainWindow = Nothing
            modMain.goGlobals.Mode = enuMode.STARTUP_MODE
        End Try
    End Sub
End Class
