Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>
''' The price data of a profile: File > Import > Data File on a TEST profile (CLSCSV into the data server's store,
''' as mdiMain does) keeps the bars in the profile, and they load back after the profile is opened again.
''' </summary>
Public Class PriceDataTests
    <Fact>
    Public Sub ImportedBarsOfATestProfileLoadBackAfterReopening()
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sCsv As String = IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".csv")
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedServer As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "PriceDataTests.log")
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        Dim oCallback As New COTProcessCallback
        Dim adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing
        Dim afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing, dUpdated As Date
        Try
            Assert.True(oCallback.CreateProfile(sProfile, "Stocks", "TEST"))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.True(modMain.goProfile.IsTestProfile)

            IO.File.WriteAllLines(sCsv, {"Date,Open,High,Low,Close,Volume", "2026-12-01,10,12,9,11,500", "2026-12-02,11,13,10,12,600", "2026-12-03,12,14,11,13,700"})
            Dim oCSV As New OTLoadSave2008.CLSCSV
            oCSV.Initialize(modMain.goTradePeriodMgr, Nothing, False)
            Dim nBars As Integer = oCSV.LoadData("", "", "", enuSymbolType.tySYMBOLTYPE_GENERIC, sCsv, modMain.goProfile.ProfileMode, 0, Now, enuPeriodicity.INFERRED, 0, adDate, afO, afH, afL, afC, afV, afOI, dUpdated)
            Dim sKey As String = Nothing, sSymbol As String = Nothing, sDesc As String = Nothing, nType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short
            oCSV.GetSymbolInfo(sKey, sSymbol, sDesc, nType, nPeriodicity, nCompression)
            OTProcess2008.modMain.goDataServer.goRTLoadSave.SaveData(sKey, sSymbol, sDesc, nType, sKey, "", modMain.goProfile.ProfileMode, nPeriodicity, nCompression, True, nBars, adDate, afO, afH, afL, afC, afV, afOI, nBars)

            ' A file without dates gives no bars, so nothing is saved.
            IO.File.WriteAllLines(sCsv, {"Open,High,Low,Close", "1,2,0.5,1.5"})
            Assert.Equal(0, oCSV.LoadData("", "", "", enuSymbolType.tySYMBOLTYPE_GENERIC, sCsv, modMain.goProfile.ProfileMode, 0, Now, enuPeriodicity.INFERRED, 0, adDate, afO, afH, afL, afC, afV, afOI, dUpdated))

            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Dim oStore As INSLoadSave = oCallback.GetLoadSave("Nirvana", "")
            Assert.Same(oStore, OTProcess2008.modMain.goDataServer.goRTLoadSave)
            Assert.Equal(2, oStore.LoadData(sSymbol, "US", "", enuSymbolType.Stock, "", enuProfileMode.PROFMODE_TEST, -1, #12/2/2026#, enuPeriodicity.Dailys, 1, adDate, afO, afH, afL, afC, afV, afOI, dUpdated))
            Assert.Equal({#12/1/2026#, #12/2/2026#}, adDate)
            Assert.Equal({11.0F, 12.0F}, afC)
        Finally
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goWorld = Nothing
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            IO.File.Delete(sCsv)
            OTProcess2008.modMain.goDataServer = oSavedServer
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub
End Class
