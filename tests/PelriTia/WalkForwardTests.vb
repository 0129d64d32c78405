Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>The walk-forward control (the Strategy Finder's host) against the main program: a symbol's bars of the open profile through the data server.</summary>
Public Class WalkForwardTests

    <Fact>
    Public Sub GetDPExGivesTheBarsOfTheOpenProfile()
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        ' The data server is global and is replaced by a fresh one for this test. The saved one is
        ' restored as the final step of cleanup.
        Dim oSavedServer As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oCallback As New COTProcessCallback
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "WalkForwardTests.log")
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        modMain.goOTProcessCallback = oCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile))
            ' Selecting the profile is only queued here. ProcessCommands runs the queue, and
            ' goProfile must be set before SaveData reads its ProfileMode.
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            ' Three daily bars in the profile's store (as File > Import > Data File keeps them)
            Dim adDate() As Date = {#12/1/2026#, #12/2/2026#, #12/3/2026#}
            Dim afC() As Single = {11, 12, 13}
            ' The count 3 is passed twice and matches the length of every array. afC is held in a
            ' variable because the bars read back are compared against it.
            oCallback.GetLoadSave("Nirvana", "").SaveData("AAA", "AAA", "AAA", enuSymbolType.Stock, "AAA", "", modMain.goProfile.ProfileMode, enuPeriodicity.Dailys, 1, True, 3, adDate, {10, 11, 12}, {12, 13, 14}, {9, 10, 11}, afC, {500, 600, 700}, {0, 0, 0}, 3)

            ' The control made by ProgID reports the profile selected through the callback, with
            ' no profile name passed to it.
            Dim oWF As IOTWalkForward = CType(CreateObject("OT2008.CCtrlWalkforward"), IOTWalkForward)
            Assert.Equal(sProfile, oWF.ProfileName)
            ' The cast to CNSDPBase gives access to NumRec and Close(i) on the returned data
            ' object.
            Dim oDP As CNSDPBase = CType(oWF.GetDPEx("AAA", "US", "", enuSymbolType.Stock, enuPeriodicity.Dailys, 1), CNSDPBase)
            Assert.Equal(3, oDP.NumRec)
            ' Close(0) through Close(2) must read 11, 12 and 13, the values in the order they were
            ' saved.
            Assert.Equal(afC, Enumerable.Range(0, 3).Select(Function(i) oDP.Close(i)).ToArray())
            oWF.FreeDataReference()
            ' The profile's back-test period floats by default.
            Assert.True(oWF.FloatingBackTestPeriod)
        Finally
            ' Selecting the profile set several globals. They are released in order: database
            ' closed, profile disposed, vote reset, then each one cleared.
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goOTProcessCallback = Nothing
            modMain.goGlobals.goIni = oSavedIni
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            ' The profile's data folder is removed with its contents only when it exists.
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            OTProcess2008.modMain.goDataServer = oSavedServer
        End Try
    End Sub

End Class
