Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>Strategies and analysis from the main program's side: the profile's strategy manager, Edit > Strategy and the analysis queue.</summary>
Public Class StrategyTests

    ''' <summary>The main window's place (goMainWindow) when no main window is open.</summary>
    Private Class NoWindow
        Implements IWindowInfo
        Public ReadOnly Property Handle As Integer Implements IWindowInfo.Handle
        Public ReadOnly Property Left As Integer Implements IWindowInfo.Left
        Public ReadOnly Property Top As Integer Implements IWindowInfo.Top
        Public ReadOnly Property Width As Integer Implements IWindowInfo.Width
        Public ReadOnly Property Height As Integer Implements IWindowInfo.Height
    End Class

    ''' <summary>What the program's start makes and opening a profile needs: the trade periods, the main window's place, the voting engine's licence flags (all off) and its list of plug-in blocks (none here).</summary>
    Friend Shared Sub StartObjects()
        If modMain.goTradePeriodMgr Is Nothing Then modMain.goTradePeriodMgr = New OTExchangeMgr2008.CTradePeriodMgr
        If modMain.goMainWindow Is Nothing Then modMain.goMainWindow = New NoWindow
        If OTVotingEngine2008.modMain.goSecurity Is Nothing Then OTVotingEngine2008.modMain.goSecurity = New OTVotingEngine2008.CSecurity
        If OTVotingEngine2008.modSDK.gcolAllStrategyBlocksPath Is Nothing Then OTVotingEngine2008.modSDK.gcolAllStrategyBlocksPath = New SortedList(Of String, String)
    End Sub

    ''' <summary>Makes and opens a new profile through the callback, runs the test, then closes and deletes it.</summary>
    Friend Shared Sub WithProfile(ByVal oTest As Action(Of COTProcessCallback, String))
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "StrategyTests.log")
        StartObjects()
        Dim oCallback As New COTProcessCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            oTest(oCallback, sProfile)
        Finally
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

    <Fact>
    Public Sub OpeningAProfileLoadsItsStrategyManager()
        WithProfile(Sub(oCallback, sProfile)
                        Dim oVote As OTVotingEngine2008.CStrategyManager = Assert.IsType(Of OTVotingEngine2008.CStrategyManager)(modMain.goVote)
                        ' A new profile's data periods: daily and weekly, both analyzed (written back to its PeriodSettings table).
                        Assert.Equal(2, oVote.NumPeriods)
                        Assert.True(oVote.Period(enuPeriodicity.Dailys, 1).Analyze)
                        Assert.NotNull(oVote.Period(enuPeriodicity.weeklys, 1))
                        Dim asNames() As String = Nothing
                        Assert.Equal(0, oVote.GetStrategyNames(asNames))
                        ' The focus-list columns the analysis reads: none configured in a new profile.
                        Assert.Equal(0, modMain.goProfile.GetIndicatorColumns(asNames, Nothing))
                        ' What Debug > Strategy Modified reads.
                        Assert.True(oVote.SettingsDate <= Now)
                    End Sub)
    End Sub

    <Fact>
    Public Sub EditStrategyShowsTheStrategyManagerThenTheFlowchartOfANewStrategy()
        WithProfile(Sub(oCallback, sProfile)
                        Dim asShown As New List(Of String)
                        ' Each dialog is noted and cancelled once it shows.
                        Using oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
                            AddHandler oTimer.Tick, Sub()
                                                        For Each oForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                                            If oForm.Modal Then
                                                                asShown.Add(oForm.GetType().Name)
                                                                oForm.DialogResult = System.Windows.Forms.DialogResult.Cancel
                                                            End If
                                                        Next
                                                    End Sub
                            oTimer.Start()
                            oCallback.CmdRequest(enuCommandId.cmdEditStrategy, True, enuProcessRequire.None)
                            oCallback.ProcessCommands(True, False)
                        End Using
                        Assert.Equal({"frmStrategyManager", "frmStrategyMain"}, asShown.ToArray())
                        ' The profile had no strategy: a new one named after it is loaded and enabled.
                        Dim asNames() As String = Nothing
                        Assert.Equal(1, modMain.goVote.GetStrategyNames(asNames))
                        Assert.Equal(sProfile, asNames(0))
                        Assert.True(modMain.goVote.IsStrategyEnabled(sProfile))
                        IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Strategies", sProfile & ".ots"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub QueuedSymbolsAreAnalyzedIntoTheFocusListTable()
        Dim oSavedServer As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedData As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        Try
            WithProfile(Sub(oCallback, sProfile)
                            modMain.goOTProcessCallback = oCallback
                            For Each sSymbol As String In {"AAA", "BBB"}
                                oCallback.CmdRequestAddSymbolToAnalyze("", "", sSymbol, "US", "", enuSymbolType.Stock, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
                            Next
                            ' One symbol of the queue at a time.
                            oCallback.ProcessCommands(False, True)
                            Assert.Equal(1, oCallback.ProcessSymbolCmdCount())
                            oCallback.ProcessCommands(False, True)
                            Assert.Equal(0, oCallback.ProcessSymbolCmdCount())
                            ' Each analyzed symbol has its row in the FocusList table, with the signal fields of the profile's timeframes.
                            Dim rs As dao.Recordset = modMain.goGlobals.gdbProfile.OpenRecordset("SELECT * FROM FocusList ORDER BY Symbol", dao.RecordsetTypeEnum.dbOpenSnapshot)
                            Dim asRows As New List(Of String)
                            Do While Not rs.EOF
                                asRows.Add(CStr(rs.Fields("Symbol").Value) & "|" & CStr(rs.Fields("Country").Value))
                                rs.MoveNext()
                            Loop
                            Assert.Equal({"AAA|US", "BBB|US"}, asRows.ToArray())
                            Assert.True(DAOFieldExists(modMain.goGlobals.gdbProfile.TableDefs("FocusList"), CPeriod.FieldPrefix(enuPeriodicity.Dailys, 1) & "SIG"))
                            rs.Close()
                        End Sub)
        Finally
            OTProcess2008.modMain.goAnalyzeServer = oSavedServer
            OTProcess2008.modMain.goDataServer = oSavedData
            modMain.goOTProcessCallback = oSavedCallback
        End Try
    End Sub

    ''' <summary>Edit > Strategy's vote settings: 'Use reinforcing signals' keeps what OK left it at, ticked or not, when the profile is opened again.</summary>
    <Fact>
    Public Sub TheReinforcingSignalsChoiceIsKeptWhenTheProfileIsOpenedAgain()
        WithProfile(Sub(oCallback, sProfile)
                        Dim abShown As New List(Of Boolean)
                        Using oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
                            ' Each time: the box as shown, then OK; the first OK leaves it as shown, the second unticks it.
                            AddHandler oTimer.Tick, Sub()
                                                        For Each oDialog As OTVotingEngine2008.frmStrategyManager In System.Windows.Forms.Application.OpenForms.OfType(Of OTVotingEngine2008.frmStrategyManager)().ToList()
                                                            abShown.Add(oDialog.chkUseReinforcingSignals.Checked)
                                                            If abShown.Count = 2 Then oDialog.chkUseReinforcingSignals.Checked = False
                                                            oDialog.DialogResult = System.Windows.Forms.DialogResult.OK
                                                        Next
                                                    End Sub
                            oTimer.Start()
                            For nOpen As Integer = 1 To 3
                                DirectCast(modMain.goVote, OTVotingEngine2008.CStrategyManager).EditSettings(sProfile, "")
                                oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
                                oCallback.ProcessCommands(True, False)
                            Next
                        End Using
                        Assert.Equal({True, True, False}, abShown.ToArray())
                    End Sub)
    End Sub
End Class
