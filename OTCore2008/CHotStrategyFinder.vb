Option Compare Text
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTProcess2008
Imports OTReportingEngine2008
Imports dao
Imports O2CORE = OTCore2008.modCore
Imports C1.Win.C1TrueDBGrid
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM under these class and interface GUIDs. COM clients bind to them, so changing
''' either breaks existing registrations.
''' </summary>
<ComClass("22EB48CA-0373-4874-A430-DD30CA79425B", "2D88B26F-B028-47e4-883F-A540EC90D104")> _
Public Class CHotStrategyFinder

    Private Const STRATEGY_FINDER_PROFILE_NAME As String = "StrategyFinder"
    Private Const PROFILE_EXT As String = ".otp"
    Private Const STRATEGY_FINDER_RESULTS_TABLE As String = "StrategyFinderResults"
    Private Const INI_SECTION_SETTINGS As String = "Strategy Finder Settings"    ' For StrategyFinder.ini (settings)
    Private Const INI_SECTION_FINDER_STRATEGIES As String = "Strategy Finder Strategies"    ' For StrategyFinder.ini (strategies selected)
    Private Const INI_SECT_TASK_LIST As String = "To Do List"
    Private Const INI_SECT_STRATEGIES As String = "Strategies"
    Private Const INI_SECT_HSF_STRATEGIES As String = "Hot Strategy Finder Strategies" ' For OptionTools.ini
    Private Const INI_SECT_GENERAL As String = "General"
    Private Const INI_ITEM_BEST_STRATEGY As String = "Best Strategy"
    Private Const INI_ITEM_ANALYZE_ALL_LISTS As String = "AnalyzeAllLists"
    Private Const INI_ITEM_RUN_LISTS As String = "Run Lists"
    Private Const INI_ITEM_TEST_PERIOD As String = "Test Period"
    Private Const INI_ITEM_TRADES_TO_EVALUATE As String = "Trades To Evaluate"
    Private Const INI_ITEM_TEST_BINS As String = "Test Bins"
    Private Const INI_ITEM_PERIODICITY As String = "Periodicity"
    Private Const INI_ITEM_COMPRESSION As String = "Compression"
    Private Const INI_ITEM_RANK_BY As String = "Rank By"
    Private Const INI_ITEM_PLOT_TOP As String = "Plot Top"
    Private Const INI_ITEM_STRATEGY_EXIT As String = "Strategy Exit"
    Private Const INI_ITEM_STRATEGY_OPTIMIZATION As String = "Strategy Optimization"
    Private Const INI_ITEM_STRATEGIES_COUNT As String = "Strategies Count"
    Private Const INI_ITEM_STRATEGY As String = "Strategy_"
    Private Const NUM_STAT_FIELDS As Integer = 8
    Private Const PROGRESS_MIN As Integer = 0
    ''' <summary>
    ''' The sum of four stages that each run from 0 to 100 (load, analysis, calculation, ranking),
    ''' so a full run reaches 400.
    ''' </summary>
    Private Const PROGRESS_MAX As Integer = 400
    Private Const PROGRESS_UPDATE_INTERVAL As Integer = 1000
    Private Const FULL_RUN As Short = 2  ' Run strategies regardless of output file presence or file data
    Private Const CHUNK_SIZE As Integer = 16384   ' BLOB chunking size

    Private msProfilesPath As String ' Directory
    Private msBaseProfile As String ' Profile name with no extension
    Private msBaseProfileINI As String ' Path plus profile name with INI extension
    Private matStrategies() As TypeStrategyRecord
    Private masStatFields() As String
    Private maoPeriods() As CPeriod
    Private mtSettings As TypeHotStrategyFinderSettings
    Private mtRunResults As TypeHotStrategyFinderRunResults
    Private moSignalWatch As IOTSignalWatch
    Private moUtility As CUtility
    Private moStrategyFinderChart As IOTGraph
    Private mnLoadProgress As Integer
    Private mnAnalysisProgress As Integer
    Private mnCalculationProgress As Integer
    Private mnRankProgress As Integer

    Private WithEvents moStrategyFinderUI As frmHotStrategyFinder
    Private WithEvents moProgress As frmProgress

    ''' <summary>
    ''' Stored results are discarded only when the settings compare as different. Strategy
    ''' selections are written on every OK, even if nothing else changed.
    ''' </summary>
    Private Sub moStrategyFinderUI_EditSettings() Handles moStrategyFinderUI.EditSettings

        Dim sError As String = String.Empty
        Dim bStrategies() As Boolean

        Try

            Dim frmSettings As New frmHotStrategyFinderSettings
            Dim tNewSettings As TypeHotStrategyFinderSettings
            Dim dtStrategies As DataTable
            Dim tResult As DialogResult

            ' Fills bStrategies from the "Hot Strategy Finder Strategies" section. With no
            ' strategies it stays Nothing when passed to the form.
            LoadStrategySelections(matStrategies, bStrategies)

            ' Show the settings form.
            frmSettings.Initialize(matStrategies, bStrategies, masStatFields, maoPeriods, mtSettings, goGlobals.goIni)
            tResult = frmSettings.ShowDialog()

            If (tResult = DialogResult.OK) Then

                ' Get settings from form.
                frmSettings.GetValues(tNewSettings, dtStrategies)

                ' Update settings and run results.
                If (mtSettings.CompareTo(tNewSettings) <> 0) Then
                    mtSettings = tNewSettings
                    ' Take care of any housekeeping needed before signaling results list needs to be filled again
                    SaveSettings(mtSettings)
                    ' Results from the old settings no longer match the bins or the strategy list.
                    ' The table row is deleted, and fresh results holding only test-period dates
                    ' go to the UI.
                    ClearResults()
                    GetFreshResults(mtRunResults)
                    moStrategyFinderUI.UpdateSettings(mtSettings, mtRunResults)
                End If
                ' Save strategy selections.
                SaveStrategySelections(dtStrategies)
            End If
            frmSettings.Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            ' Only exceptions for which FilterNativeException returns True reach this handler; any
            ' other propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbNewLine & _
                Constants.vbNewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & Constants.vbNewLine & sError, True)
        End Try
    End Sub
    ''' <summary>
    ''' By the time an exception is logged here, goMouse.Done in RunAnalysis's Finally has already
    ''' run.
    ''' </summary>
    Private Sub moStrategyFinderUI_RunAnalysis() Handles moStrategyFinderUI.RunAnalysis
        Dim sError As String = String.Empty
        Try
            RunAnalysis()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbNewLine & _
                Constants.vbNewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & Constants.vbNewLine & sError, True)
        End Try
    End Sub
    ''' <summary>
    ''' Disposing and dropping the reference here means closing the form from Hide or RunAnalysis
    ''' also clears moProgress, and UpdateProgress then skips it.
    ''' </summary>
    Private Sub moProgress_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles moProgress.FormClosed
        Dim sError As String = String.Empty
        Try
            moProgress.Dispose()
            moProgress = Nothing
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbNewLine & _
                    Constants.vbNewLine & "NATIVE EXCEPTION INFO/STACK:" _
                    & Constants.vbNewLine & sError, True)
        End Try
    End Sub

    ' The interface between OTCore and Option Tools starts here.
    Public Function Initialize(ByVal sProfilePath As String, ByVal sProfile As String, ByVal oSignalWatch As IOTSignalWatch, ByVal oUtility As CUtility, ByRef oChart As IOTGraph, ByRef anSettings() As Byte, ByVal omdiMain As INSGenericCallback, ByVal hWndmdiMain As IntPtr, ByVal nX As Integer, ByVal nY As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByRef nStrategyFinderHandle As IntPtr) As Boolean

        Dim sError As String = String.Empty

        Try

            ' Every early exit returns False, the Boolean default; only the full sequence reaches
            ' Return True.
            If govote Is Nothing Then Exit Function

            ' Keep these values for reference.
            msProfilesPath = sProfilePath & "\"
            msBaseProfile = sProfile
            ' The finder settings are kept in the user's own profile, while the run itself uses
            ' the StrategyFinder.otp copy.
            msBaseProfileINI = msProfilesPath & msBaseProfile & PROFILE_EXT

            ' Original backup of current profile.
            If CreateNewStrategyFinderProfile(sProfile) = False Then
                MsgBox(TL("Could not create Hot Strategy Finder profile!  Please try again."), MsgBoxStyle.Information + MsgBoxStyle.OKOnly, TL("Hot Strategy Finder Startup Error"))
                Exit Function
            End If

            ' Make sure we have at least one strategy.
            If goVote.GetStrategiesInfo(matStrategies) <= 0 Then
                MsgBox(TL("No strategies could be found, please ensure you have at least (%1) strategy before entering " & _
                    "Hot Strategy Finder mode.", 1), MsgBoxStyle.Information + MsgBoxStyle.OKOnly, TL("Hot Strategy Finder Startup Error"))
                Exit Function
            End If

            ' Pretwiddle enable flags.
            DisableAllStrategies(matStrategies, msProfilesPath & "StrategyFinder.otp")

            ' Adjust the profile appropriately so that only OUR list will run.
            If oSignalWatch.OpenProfile(STRATEGY_FINDER_PROFILE_NAME, True) = False Then
                MsgBox(TL("Could not open the Hot Strategy Finder profile!"), MsgBoxStyle.Information + MsgBoxStyle.OKOnly, TL("Hot Strategy Finder Startup Error"))
                Exit Function
            End If

            ' At least one period is required because maoPeriods(0) supplies the default
            ' periodicity and compression in LoadSettings.
            If goVote.NumPeriods <= 0 Then
                MsgBox(TL("You must have one TimeFrame enabled to vote before entering Hot Strategy Finder mode."), MsgBoxStyle.Information + MsgBoxStyle.OKOnly, TL("Hot Strategy Finder Startup Error"))
                Exit Function
            End If

            ' Turn on reporting.
            goProfile.EnableDataForReports = True
            goProfile.LoadTestSettings()

            ' Make a list to present these periods in the settings UI.
            ReDim maoPeriods(goVote.NumPeriods - 1)
            ' Must be filled before LoadSettings, which reads maoPeriods(0) for its defaults.
            For nCount As Integer = 0 To goVote.NumPeriods - 1
                maoPeriods(nCount) = goVote.Period(nCount)
            Next

            moSignalWatch = oSignalWatch
            moUtility = oUtility
            ' The chart must be stored before LoadResults, because GetFreshResults reads its data
            ' source for the test-period dates.
            moStrategyFinderChart = oChart

            SetupStatFields(masStatFields)

            LoadSettings(mtSettings)

            LoadResults(mtRunResults)
            ' Runs after LoadResults, so stored results with a different strategy or bin count are
            ' discarded before the UI shows them.
            EnsureResults()

            ' We have to transfer control back to OT as a child form so the user can select different
            ' settings if he wants to and then click Run to run the new strategy.

            moStrategyFinderUI = New frmHotStrategyFinder()
            moStrategyFinderUI.Initialize(mtSettings, mtRunResults, moStrategyFinderChart, omdiMain, anSettings, goGlobals.goIni)
            ' Parented to the main MDI window by handle; the caller positions and sizes it later
            ' through Move and Size.
            MakeChildWindow(moStrategyFinderUI, (hWndmdiMain))
            ShowTitleBar(moStrategyFinderUI, False)

            moStrategyFinderUI.Location = New System.Drawing.Point(nX, nY)
            moStrategyFinderUI.Size = New System.Drawing.Size(nWidth, nHeight)
            moStrategyFinderUI.Show()
            nStrategyFinderHandle = moStrategyFinderUI.Handle
            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Values are read from the form before Terminate and Close. Results are saved on every call,
    ''' but the profile changes only when the UI reports bSettings.
    ''' </summary>
    Public Sub Hide()

        Dim sError As String = String.Empty
        Dim bSettings As Boolean
        Dim tNewResults As TypeHotStrategyFinderRunResults

        Try

            ' Closing raises FormClosed, which disposes the progress form and clears moProgress.
            If Not moProgress Is Nothing Then
                moProgress.Close()
            End If


            ' A second call after teardown returns here.
            If moStrategyFinderUI Is Nothing Then Return

            moStrategyFinderUI.Hide()
            moStrategyFinderUI.GetValues(bSettings, tNewResults)
            moStrategyFinderUI.Terminate(goGlobals.goIni)

            moStrategyFinderUI.Close()
            moStrategyFinderUI.Dispose()
            moStrategyFinderUI = Nothing

            ' UpdateProfile rewrites the profile's Strategies section from abPlot.
            If bSettings = True Then
                ' Possible updates to bin, sort, plot top and sort.
                UpdateProfile(tNewResults)
            End If

            SaveResults(tNewResults)


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    Public Sub Move(ByVal nX As Integer, ByVal nY As Integer)

        Dim sError As String = String.Empty
        Try
            moStrategyFinderUI.Location = New System.Drawing.Point(nX, nY)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub
    Public Sub Size(ByVal nWidth As Integer, ByVal nHeight As Integer)
        Dim sError As String = String.Empty
        Try
            moStrategyFinderUI.Size = New System.Drawing.Size(nWidth, nHeight)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub
    Public Sub Invalidate()
        Dim sError As String = String.Empty
        Try
            moStrategyFinderUI.InvalidatePicBox()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub
    Public Sub UpdateAnalysisProgress(ByVal nSymbol As Integer, ByVal nNumSymbols As Integer)

        Dim sError As String = String.Empty

        Try

            ' A zero total would divide by zero.
            If nNumSymbols <= 0 Then Return
            If nSymbol < 0 Then Return

            ' The quotient is a Double, and Option Strict Off rounds it into the Integer: symbol 1
            ' of 3 gives 33.33, stored as 33.
            mnAnalysisProgress = nSymbol / nNumSymbols * 100
            UpdateProgress()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ' Returns the name of the StrategyFinder profile.
    Public ReadOnly Property ProfileName() As String
        Get
            Dim sError As String = String.Empty
            Try
                Return STRATEGY_FINDER_PROFILE_NAME
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ' Run the analysis.
    Private Sub RunAnalysis()

        Dim dMarketDate As Date
        Dim nStrategy As Integer
        Dim hWnd As IWindowInfo
        Dim oPeriod As CPeriod
        Dim tRunResults As TypeHotStrategyFinderRunResults

        ' Checked before the Try, so no busy cursor or progress form exists when it exits.
        If mtSettings.nNumStrategiesToTest <= 0 Then
            MsgBox(TL("You do not have any strategies selected to test.") & vbNewLine & TL("Please go into the Hot Strategy Finder settings and enable at least (%1) strategy to test.", 1), MsgBoxStyle.Information + MsgBoxStyle.OKOnly, TL("Hot Strategy Finder Startup Error"))
            Exit Sub
        End If

        Try

            goMouse.Busy()

            ' Reset progress.
            mnLoadProgress = 0
            mnAnalysisProgress = 0
            mnCalculationProgress = 0
            mnRankProgress = 0

            ' Any leftover progress form is closed first; its FormClosed handler clears moProgress
            ' before a new one is made.
            If Not moProgress Is Nothing Then
                moProgress.Close()
            End If

            ' Show progress form in modeless mode.
            moSignalWatch.MainWindowDetails(hWnd)
            moProgress = New frmProgress()
            moProgress.Initialize(PROGRESS_MIN, PROGRESS_MAX, New System.IntPtr(hWnd.Handle), TL("Hot Strategy Finder Progress"))
            moProgress.Message = TL("Please wait while strategy finder analysis completes.")
            moProgress.Show()
            moProgress.Refresh()

            mnLoadProgress = 10
            UpdateProgress()

            moUtility.SetDBResults(Nothing)
            moUtility.DeleteResults(STRATEGY_FINDER_PROFILE_NAME)
            moUtility.InitializeResults(STRATEGY_FINDER_PROFILE_NAME)

            mnLoadProgress = 30
            UpdateProgress()

            ' Adjust the profile appropriately so that only OUR list will run.
            goProfileIni.SaveData(INI_SECT_TASK_LIST, INI_ITEM_ANALYZE_ALL_LISTS, mtSettings.nList = FULL_RUN) 'Analyze all lists

            ' Pretwiddle enable flags.
            DisableAllStrategies(matStrategies, msProfilesPath & "StrategyFinder.otp")

            ' Only the selected strategies are switched on, after all were set False above, so the
            ' reload picks up exactly these.
            For nStrategy = 0 To mtSettings.nNumStrategiesToTest - 1
                goProfileIni.SaveData(INI_SECT_STRATEGIES, mtSettings.asStrategiesToTest(nStrategy), True)
            Next

            mnLoadProgress = 50
            UpdateProgress()

            ' goMouse.Reset clears the busy cursor, so Busy is set again after the strategies are
            ' reloaded.
            goMouse.Reset()
            goVote.Reset()
            goVotingEngineLib.ForceGC()

            goVote.LoadStrategies(msProfilesPath & "StrategyFinder.otp", goProfile.ProfileMode, Nothing, False)

            goOTProcessCallback.UpdateAllStrategyTables()

            goMouse.Busy()

            mnLoadProgress = 90
            UpdateProgress()

            'Determine when to run the analysis
            oPeriod = New CPeriod(mtSettings.nPeriodicity, mtSettings.nCompression)
            ' Just make sure analysis is enabled for the TimeFrame we will run (do it programatically - should never be more than 1 TF selected).
            oPeriod.Analyze = True
            oPeriod.AnalyzeStrategies = True
            ' Replaces every period with the single chosen one, so only that timeframe is tested.
            goVote.ClearPeriods()
            goVote.AddPeriod(oPeriod)

            ' Calculate the market date for the default trade period.
            dMarketDate = moSignalWatch.GetMarketDate(goTradePeriodMgr.DefaultTP(mtSettings.nPeriodicity, mtSettings.nCompression))

            mnLoadProgress = 100
            UpdateProgress()

            ' Start and end are the same market date. FULL_RUN forces the run regardless of
            ' existing output.
            goOTProcessCallback.RunTestsAndSignals(True, True, dMarketDate, dMarketDate, FULL_RUN, False, enuNeuralNetworkPass.NONE, False, False, False)

            ' Reads the trades produced by the run above, so it must follow RunTestsAndSignals.
            CalculateResults(tRunResults)
            SaveResults(tRunResults)
            moStrategyFinderUI.DisplayResults(tRunResults, Nothing)

            moProgress.Message = TL("Analysis has completed.")
            moProgress.UpdateProgress(PROGRESS_MAX)

        Finally

            ' Runs on success and on exception, so the busy cursor is always released.
            goMouse.Done()

        End Try
    End Sub

    ''' <summary>
    ''' Replaces Profiles\StrategyFinder.otp with a copy of the named profile. Returns False for a
    ''' Nothing or empty name, or when the old copy could not be deleted.
    ''' </summary>
    Private Function CreateNewStrategyFinderProfile(ByVal sProfileToCopy As String) As Boolean
        Dim sPath As String = AppPath() & "\Profiles\"

        If sProfileToCopy IsNot Nothing Then
            If (sProfileToCopy.Length > 0) Then
                ' Trash existing StrategyFinder.ldb
                If Len(Dir(sPath & "StrategyFinder.ldb")) > 0 Then Kill(sPath & "StrategyFinder.ldb")

                ' Delete existing StrategyFinder.otp
                If Len(Dir(sPath & "StrategyFinder.otp")) > 0 Then Kill(sPath & "StrategyFinder.otp")

                ' The .ldb lock file is removed first. If the .otp still exists after Kill, it
                ' cannot be replaced.
                If Len(Dir(sPath & "StrategyFinder.otp")) > 0 Then
                    Return False
                End If

                ' Copy user profile to StrategyFinder.otp
                FileCopy(sPath & sProfileToCopy & PROFILE_EXT, sPath & "StrategyFinder.otp")

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Defaults: run-lists option 1, both test periods, all trade types, 5 bins, the first voting
    ''' period, rank by PPT*NT, plot top 4.
    ''' </summary>
    Private Sub LoadSettings(ByRef tSettings As TypeHotStrategyFinderSettings)
        Dim nCount As Integer
        Dim oIni As CIni

        ' Load INI file from StrategyFinder (not disabled) profile with saved settings.
        oIni = New CIni(msBaseProfileINI, "INI")

        ' Read in parameters from INI file for run
        tSettings.nList = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_RUN_LISTS, 1), enuListRunOptions)
        tSettings.nTestPeriod = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_TEST_PERIOD, CInt(enuSimulationPeriod.BOTH)), enuSimulationPeriod)
        tSettings.nTradeType = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_TRADES_TO_EVALUATE, CInt(enuTradeTypes.TT_ALL)), enuTradeTypes)
        tSettings.nNumBins = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_TEST_BINS, 5)
        tSettings.nPeriodicity = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_PERIODICITY, CInt(maoPeriods(0).Periodicity)), enuPeriodicity)
        tSettings.nCompression = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_COMPRESSION, maoPeriods(0).Compression)
        tSettings.sRankBy = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_RANK_BY, "PPT*NT")
        tSettings.nPlotTop = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_PLOT_TOP, 4)
        tSettings.nStrategyExitType = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_STRATEGY_EXIT, 0), enuStrategyExitType)
        tSettings.nStrategyOptimizationType = CType(oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_STRATEGY_OPTIMIZATION, 0), enuStrategyOptimizationType)
        ' Get the number of strategies that have been saved.
        tSettings.nNumStrategiesToTest = oIni.LoadData(INI_SECTION_FINDER_STRATEGIES, INI_ITEM_STRATEGIES_COUNT, 0)
        ' A stored count of zero means no saved selection. The fallback collects the strategies
        ' enabled in the profile's Strategies section.
        If tSettings.nNumStrategiesToTest > 0 Then
            ' Grab list of (strategies selected).
            ReDim tSettings.asStrategiesToTest(tSettings.nNumStrategiesToTest - 1)
            For nCount = 0 To tSettings.nNumStrategiesToTest - 1
                tSettings.asStrategiesToTest(nCount) = oIni.LoadData(INI_SECTION_FINDER_STRATEGIES, INI_ITEM_STRATEGY & nCount, "")
            Next
        Else
            ' If no saved ones then create an array with all enabled strategies saved in otp.
            ' This is the OptionTools ini.
            For nCount = 0 To matStrategies.Length - 1
                If oIni.LoadData(INI_SECT_STRATEGIES, matStrategies(nCount).sName, False) Then
                    ' Grows one slot per enabled strategy. If none is enabled, the array stays
                    ' Nothing and the count stays 0.
                    ReDim Preserve tSettings.asStrategiesToTest(tSettings.nNumStrategiesToTest)
                    tSettings.asStrategiesToTest(tSettings.nNumStrategiesToTest) = matStrategies(nCount).sName
                    tSettings.nNumStrategiesToTest = tSettings.nNumStrategiesToTest + 1
                End If
            Next
        End If

        ' Writing the defaults creates the section, so this runs only on the first load for a
        ' profile and removes stale results with it.
        If Not oIni.IsExistSection(INI_SECTION_SETTINGS) Then
            ' If no Hot Strategy Finder settings section exists then clear results table and
            ' save sensible defaults to profile ini.
            ClearResults()
            SaveSettings(tSettings)
        End If

        oIni.Dispose()
    End Sub
    Private Sub SaveSettings(ByVal tSettings As TypeHotStrategyFinderSettings)
        Dim nCount As Integer
        Dim oIni As CIni

        oIni = New CIni(msBaseProfileINI, "INI")

        ' Write settings.
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_RUN_LISTS, tSettings.nList)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_TEST_PERIOD, tSettings.nTestPeriod)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_TRADES_TO_EVALUATE, tSettings.nTradeType)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_TEST_BINS, tSettings.nNumBins)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_PERIODICITY, tSettings.nPeriodicity)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_COMPRESSION, tSettings.nCompression)

        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_RANK_BY, tSettings.sRankBy)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_PLOT_TOP, tSettings.nPlotTop)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_STRATEGY_EXIT, tSettings.nStrategyExitType)
        oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_STRATEGY_OPTIMIZATION, tSettings.nStrategyOptimizationType)
        ' Write selection of strategies to test to ini.
        oIni.DeleteSection(INI_SECTION_FINDER_STRATEGIES)
        ' The section was deleted first, so entries from a longer earlier list do not survive past
        ' the new count.
        oIni.SaveData(INI_SECTION_FINDER_STRATEGIES, INI_ITEM_STRATEGIES_COUNT, tSettings.nNumStrategiesToTest)
        For nCount = 0 To tSettings.nNumStrategiesToTest - 1
            oIni.SaveData(INI_SECTION_FINDER_STRATEGIES, INI_ITEM_STRATEGY & nCount, tSettings.asStrategiesToTest(nCount))
        Next

        oIni.Dispose()
    End Sub
    ''' <summary>
    ''' Each code must match a Case in RankResults. Option Compare Text makes that match
    ''' case-insensitive.
    ''' </summary>
    Private Sub SetupStatFields(ByRef asRankFields() As String)

        ReDim asRankFields(NUM_STAT_FIELDS - 1)
        asRankFields(0) = "PPT*NT"
        asRankFields(1) = "NT"
        asRankFields(2) = "NL"
        asRankFields(3) = "NS"
        asRankFields(4) = "HR"
        asRankFields(5) = "APR"
        asRankFields(6) = "PPT"
        asRankFields(7) = "P%"

    End Sub
    ''' <summary>
    ''' Computes stats per date bin and over all bins for each selected strategy, then ranks them.
    ''' Bin 0 holds the newest dates.
    ''' </summary>
    Private Sub CalculateResults(ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim adsTrades() As COrders.COrderData
        Dim adsSortedTrades() As COrders.COrderData
        Dim nBin As Integer
        Dim nStrategy As Integer
        Dim oBin As CNSDPBase

        oBin = CType(moStrategyFinderChart, INSChart).DPEx(mtSettings.nPeriodicity, mtSettings.nCompression)

        GetTestPeriodDates(oBin, tRunResults)
        CreateDates(oBin, tRunResults)

        ' When no dates or bins could be made, atResults stays empty and RankResults is not
        ' reached.
        If tRunResults.adDate Is Nothing Then Exit Sub

        tRunResults.atBins = CreateBins(tRunResults.adDate)

        If tRunResults.atBins Is Nothing Then
            Exit Sub
        End If

        ReDim tRunResults.atResults(mtSettings.nNumStrategiesToTest - 1)
        ReDim tRunResults.abPlot(mtSettings.nNumStrategiesToTest - 1)

        ' Filled by RankResults with each bin's highest and lowest ranking value.
        ReDim tRunResults.afBinMinValues(mtSettings.nNumBins - 1)
        ReDim tRunResults.afBinMaxValues(mtSettings.nNumBins - 1)

        Dim oOrders As New COrders()

        ' Strategy finder has the capacity to run multiple strategies. So here we loop thru the strategies
        ' selected for this run and calculate the stats for each bin; they are ranked at the end.

        ' Turn off filter in COrders. This forces COrders to use the unmodified optimizer table for data.
        oOrders.BTFilterDisabled = True

        For nStrategy = 0 To mtSettings.nNumStrategiesToTest - 1

            ReDim tRunResults.atResults(nStrategy).atBinStats(mtSettings.nNumBins - 1)

            tRunResults.atResults(nStrategy).sStrategy = mtSettings.asStrategiesToTest(nStrategy)

            ' We need to get the strategy database and buffer it for each iteration thru the strategies.
            If nStrategy = 0 Then
                ' The first strategy opens the database; later ones switch tables on the same
                ' COrders object.
                oOrders.InitializeDB(mtSettings.asStrategiesToTest(nStrategy))
            Else
                oOrders.ChangeOrdersTable(mtSettings.asStrategiesToTest(nStrategy))
            End If
            ' Get the trades for this strategy.
            oOrders.LoadOrders(mtSettings.nPeriodicity, mtSettings.nCompression)

            ' With no orders, this strategy's bin stats stay zero, but the cumulative stats below
            ' are still computed.
            If Not oOrders.OrderData Is Nothing Then

                ' FilterOrderData works from the current OrderData, which is replaced for each
                ' bin. The full set is kept here and restored after every bin.
                Dim adsUnfilteredOrderData() As COrders.COrderData
                ' Backup all orders for resetting at end of processing for this strategy.
                adsUnfilteredOrderData = oOrders.OrderData.Clone

                For nBin = 0 To tRunResults.atBins.Length - 1

                    ' WE NEED TO USE THE ORDERS TABLE FROM THE OPTIMIZER DB. ALL TRADES FOR THIS STRATEGY ARE HERE.
                    adsSortedTrades = oOrders.FilterOrderData(tRunResults.atBins(nBin).dDateBegin, tRunResults.atBins(nBin).dDateEnd, mtSettings.nTradeType)
                    ' Basically set the order data to those filtered by the dates and trade type selected.
                    oOrders.OrderData = adsSortedTrades

                    ' Now we calculate the stats from these filtered orders using the present order data chosen for this bin.
                    tRunResults.atResults(nStrategy).atBinStats(nBin).nNT = oOrders.NumberofTrades(, False, enuTradeTypes.TT_ALL)
                    tRunResults.atResults(nStrategy).atBinStats(nBin).nNL = oOrders.NumberofTrades(, False, enuTradeTypes.TT_LONG)
                    tRunResults.atResults(nStrategy).atBinStats(nBin).nNS = oOrders.NumberofTrades(, False, enuTradeTypes.TT_SHORT)
                    tRunResults.atResults(nStrategy).atBinStats(nBin).fHR = CSng(Math.Round(oOrders.AverageHitRate(, False, enuTradeTypes.TT_ALL), 2))
                    tRunResults.atResults(nStrategy).atBinStats(nBin).fAPR = CSng(Math.Round(oOrders.AverageAPROffProfitPct(, False, enuTradeTypes.TT_ALL), 2))
                    tRunResults.atResults(nStrategy).atBinStats(nBin).fPPT = CSng(Math.Round(oOrders.AverageNetProfit(, False, enuTradeTypes.TT_ALL), 2))
                    tRunResults.atResults(nStrategy).atBinStats(nBin).fPPercent = CSng(Math.Round(oOrders.AverageNetProfitPct(, False, enuTradeTypes.TT_ALL), 2))
                    ' Profit per trade times trade count, e.g. 12.5 × 8 trades = 100.
                    tRunResults.atResults(nStrategy).atBinStats(nBin).fPPTNT = CSng(Math.Round(tRunResults.atResults(nStrategy).atBinStats(nBin).fPPT * _
                        tRunResults.atResults(nStrategy).atBinStats(nBin).nNT, 2))

                    ' After saving bin stats reset the order data table with the original untouched order data.
                    oOrders.OrderData = adsUnfilteredOrderData
                Next
            End If

            ' Calculates strategy completed over entire test period when done with the last bin.
            adsTrades = oOrders.FilterOrderData(tRunResults.atBins(tRunResults.atBins.Length - 1).dDateBegin, tRunResults.atBins(0).dDateEnd, mtSettings.nTradeType)
            ' The range above runs from the start of the last bin (the oldest) to the end of bin 0
            ' (the newest), covering every bin.
            oOrders.OrderData = adsTrades

            tRunResults.atResults(nStrategy).tCumulativeStats.nNT = oOrders.NumberofTrades(, False, enuTradeTypes.TT_ALL)
            tRunResults.atResults(nStrategy).tCumulativeStats.nNL = oOrders.NumberofTrades(, False, enuTradeTypes.TT_LONG)
            tRunResults.atResults(nStrategy).tCumulativeStats.nNS = oOrders.NumberofTrades(, False, enuTradeTypes.TT_SHORT)
            tRunResults.atResults(nStrategy).tCumulativeStats.fHR = CSng(Math.Round(oOrders.AverageHitRate(, False, enuTradeTypes.TT_ALL), 2))
            tRunResults.atResults(nStrategy).tCumulativeStats.fAPR = CSng(Math.Round(oOrders.AverageAPROffProfitPct(, False, enuTradeTypes.TT_ALL), 2))
            tRunResults.atResults(nStrategy).tCumulativeStats.fPPT = CSng(Math.Round(oOrders.AverageNetProfit(, False, enuTradeTypes.TT_ALL), 2))
            tRunResults.atResults(nStrategy).tCumulativeStats.fPPercent = CSng(Math.Round(oOrders.AverageNetProfitPct(, False, enuTradeTypes.TT_ALL), 2))
            tRunResults.atResults(nStrategy).tCumulativeStats.fPPTNT = CSng(Math.Round((tRunResults.atResults(nStrategy).tCumulativeStats.fPPT * _
                                                                                        tRunResults.atResults(nStrategy).tCumulativeStats.nNT), 2))

            ' Same rounding as the analysis progress: 2 of 3 strategies gives 66.67, stored as 67.
            mnCalculationProgress = (nStrategy + 1) / mtSettings.nNumStrategiesToTest * 100
            UpdateProgress()

        Next

        oOrders.Dispose()

        RankResults(tRunResults)

    End Sub
    ''' <summary>
    ''' Ranks every strategy within each bin by the chosen stat, averages each strategy's ranks over
    ''' the bins, and orders strategies by that average; lower is better.
    ''' </summary>
    Private Sub RankResults(ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim dt As DataTable
        Dim dt2 As DataTable
        Dim dr As DataRow
        Dim dv As DataView
        Dim dv2 As DataView
        Dim dc(1) As DataColumn
        Dim nCount As Integer
        Dim nCount2 As Integer
        Dim fKey As Single
        Dim fSortp As Single
        Dim fSortpSum As Single
        Dim fSortpAvg As Single
        Dim nIndex As Integer
        Dim nBin As Integer
        Dim nStrategy As Integer
        Dim nRank As Integer

        If tRunResults.atResults Is Nothing Then Exit Sub

        ' Create a data table to be used temporarily to rank the result sets.
        dt = New DataTable()
        dt.Columns.Add("Index", System.Type.GetType("System.Int32"))
        dt.Columns.Add("Bin", System.Type.GetType("System.Int32"))
        dt.Columns.Add("BinValue", System.Type.GetType("System.Single"))
        dt.Columns.Add("Rank", System.Type.GetType("System.Single"))

        ' The columns taking part in the primary key are Index and Bin.
        dc(0) = dt.Columns("Index")
        dc(1) = dt.Columns("Bin")
        ' Index and Bin together make each row unique: one row per strategy per bin.
        dt.PrimaryKey = dc

        ' Create a data table to be used temporarily to rank the result sets.
        dt2 = New DataTable()
        dt2.Columns.Add("Index", System.Type.GetType("System.Int32"))
        dt2.Columns.Add("Rank", System.Type.GetType("System.Single"))
        dt2.Columns.Add("RankAvg", System.Type.GetType("System.Single"))

        dc = New DataColumn(0) {}
        ' Each entry in this data table is based on strategy index name.
        dc(0) = dt2.Columns("Index")
        dt2.PrimaryKey = dc

        For nStrategy = 0 To mtSettings.nNumStrategiesToTest - 1
            ' We redim the values array for each strategy.
            ReDim tRunResults.atResults(nStrategy).afBinStatValues(mtSettings.nNumBins - 1)
            For nBin = 0 To mtSettings.nNumBins - 1
                dr = dt.NewRow()
                dr.Item("Index") = nStrategy
                dr.Item("Bin") = nBin
                ' From selection on which stat to rank - the largest will get rank 1.
                Select Case mtSettings.sRankBy
                    Case "PPT*NT"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).fPPTNT
                    Case "NT"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).nNT
                    Case "NL"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).nNL
                    Case "NS"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).nNS
                    Case "HR"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).fHR
                    Case "APR"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).fAPR
                    Case "PPT"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).fPPT
                    Case "P%"
                        fSortp = tRunResults.atResults(nStrategy).atBinStats(nBin).fPPercent
                End Select

                ' Add strategy stat value for this strategy (indexed by strategy count #) and bin# (index).
                dr.Item("BinValue") = fSortp
                dr.Item("Rank") = 0
                dt.Rows.Add(dr)

                ' Bin stat value for strategy n and bin m.
                tRunResults.atResults(nStrategy).afBinStatValues(nBin) = fSortp
            Next
        Next

        mnRankProgress = 30
        UpdateProgress()

        ' Create view to sort by BinStatValue (descending order). This is how we rank the BinStatValue within each
        ' bin through all strategies.
        dv = New DataView(dt)
        dv.Sort = "[Bin] Asc, [BinValue] Desc"
        For nCount = 0 To mtSettings.nNumBins - 1
            ' Filter on Bin.
            dv.RowFilter = "[Bin] = " & nCount
            For nCount2 = 0 To dv.Count - 1
                ' Values within 0.0001 count as equal and share the rank of the first of them; the
                ' next distinct value takes its position. For 50, 30, 30, 10 the ranks are 1, 2,
                ' 2, 4.
                If nCount2 = 0 Or Math.Abs(fKey - CSng(dv(nCount2).Item("BinValue"))) > 0.0001F Then
                    ' The highest value receives Rank 1. If two or more values are equal, they receive the same rank.
                    dv(nCount2).Item("Rank") = nCount2 + 1
                    fKey = CSng(dv(nCount2).Item("BinValue"))
                    nRank = nCount2 + 1
                Else
                    ' Equal values share the rank of the first of them.
                    dv(nCount2).Item("Rank") = nRank
                End If

                If nCount2 = 0 Then
                    nIndex = dv(nCount2).Item("Index")
                ElseIf nCount2 = dv.Count - 1 Then
                    nIndex = dv(nCount2).Item("Index")
                End If

                ' The view is sorted descending, so the first row holds the bin's maximum and the
                ' last row its minimum.
                If nCount2 = 0 Then
                    ' This is really kludgey but oh well.
                    tRunResults.afBinMaxValues(nCount) = dv(nCount2).Item("BinValue")
                End If
                If nCount2 = dv.Count - 1 Then
                    ' This is really kludgey too
                    tRunResults.afBinMinValues(nCount) = dv(nCount2).Item("BinValue")
                End If
            Next
        Next

        mnRankProgress = 50
        UpdateProgress()

        ' Let's average out the rankings for all bins for each strategy.
        ' Create a data table to average out the ranks for all the bins for each strategy.
        For nStrategy = 0 To mtSettings.nNumStrategiesToTest - 1
            ' Filter on Strategy.
            dv.RowFilter = "[Index] = " & nStrategy
            ' Sums one strategy's ranks across its bins; fSortpSum is reset after each strategy.
            For nCount2 = 0 To dv.Count - 1
                ' Sum up all the ranks for the total bins.
                fSortpSum = fSortpSum + CSng(dv(nCount2).Item("Rank"))
            Next
            ' Now perform the average for each strategy.
            fSortpAvg = fSortpSum / mtSettings.nNumBins
            ' Ranks 1, 2, 1, 3, 1 over 5 bins average 1.6.
            dr = dt2.NewRow
            dr.Item("Index") = nStrategy
            dr.Item("RankAvg") = fSortpAvg
            dr.Item("Rank") = 0
            dt2.Rows.Add(dr)
            fSortpSum = 0
        Next

        mnRankProgress = 80
        UpdateProgress()

        ' Create view to sort by Rank Average (ascending order). This is the (final) ranking of all the strategies.
        dv2 = New DataView(dt2)
        ' Equal averages keep whatever order the view gives them.
        dv2.Sort = "[RankAvg] Asc"
        For nCount2 = 0 To dv2.Count - 1
            ' Rank of the strategy.
            nIndex = dv2(nCount2).Item("Index")
            ' The final rank is the 1-based position in ascending average order.
            tRunResults.atResults(nIndex).nRank = nCount2 + 1

            ' Only the first nPlotTop strategies are flagged; a value of 0 flags none.
            If nCount2 <= mtSettings.nPlotTop - 1 Then
                tRunResults.abPlot(nIndex) = True
            End If
        Next

        mnRankProgress = 100
        UpdateProgress()


    End Sub
    ''' <summary>
    ''' The forward test always starts on the back-test end date.
    ''' </summary>
    Private Sub GetTestPeriodDates(ByVal oDP As CNSDPBase, ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim dEndDate As Date
        Dim dStartDate As Date
        Dim dFTEndDate As Date
        Dim oTP As INSTradePeriodPC
        Dim tAS As TypeAnalyzeSettings

        tAS = New TypeAnalyzeSettings()
        moSignalWatch.GetAnalyzeSettings(mtSettings.nPeriodicity, mtSettings.nCompression, tAS)

        oTP = oDP.TradePeriod(mtSettings.nPeriodicity, mtSettings.nCompression)

        ' Check if backtesting period is floating. If floating then we should retrieve a rolling forward
        ' duration for the backtest period start and end dates.

        If tAS.bFloatingBacktest Then

            ' Get the rolled forward floating backtest end date.
            dEndDate = tAS.dBTEndDate
            ' Adjust the rolled floating dates start and end dates with the backtest period. This ensures that the graphs shows proper start and end dates
            ' for the rolling forward of the floating dates.
            dStartDate = oTP.DateBarsAfter(dEndDate, -(tAS.nLenBT - 1))
            ' The start is nLenBT − 1 bars before the end, so the back test spans nLenBT bars
            ' including the end; with 100 bars it starts 99 bars back. The forward test ends
            ' nLenFT bars after.
            dFTEndDate = oTP.DateBarsAfter(dEndDate, tAS.nLenFT)

        Else
            ' These dates were fixed.
            dStartDate = tAS.dBTFixedStartDate
            dEndDate = tAS.dBTFixedEndDate
            ' With fixed dates, the forward test runs up to the current time.
            dFTEndDate = Now
        End If

        tRunResults.dBTStartDate = dStartDate
        tRunResults.dBTEndDate = dEndDate
        tRunResults.dFTStartDate = dEndDate
        tRunResults.dFTEndDate = dFTEndDate

    End Sub
    ''' <summary>
    ''' Lists every trade date from start to stop, inclusive, for the chosen test period.
    ''' </summary>
    Private Sub CreateDates(ByVal oDP As CNSDPBase, ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim oTP As INSTradePeriodPC
        Dim dDate As Date
        Dim dStartDate As Date
        Dim dStopDate As Date
        Dim dRealStartDate As Date
        Dim dRealStopDate As Date
        Dim nNumDates As Integer
        Dim nCount As Integer

        If oDP Is Nothing Then Exit Sub

        goProcess.ProcessMajor = TL("Creating date range for strategy finder report.")

        Select Case mtSettings.nTestPeriod
            Case enuSimulationPeriod.SPIBACKTEST
                ' If BT then the bins are determined for the backtest period uptill the FT start date.
                dStartDate = tRunResults.dBTStartDate
                dStopDate = tRunResults.dBTEndDate
            Case enuSimulationPeriod.SPIFORWARDTEST
                ' If FT then we go from the backtest end date uptill the last day of the FT.
                dStartDate = tRunResults.dBTEndDate
                dStopDate = tRunResults.dFTEndDate
            Case enuSimulationPeriod.BOTH
                dStartDate = tRunResults.dBTStartDate
                dStopDate = tRunResults.dFTEndDate
        End Select

        oTP = oDP.TradePeriod(mtSettings.nPeriodicity, mtSettings.nCompression)
        oTP.GetDateBounds(dRealStartDate, dRealStopDate)

        ' A date outside the data is replaced by the first or last available date.
        If oTP.IsValidDate(dStartDate) = False Then
            dStartDate = dRealStartDate
        End If

        If oTP.IsValidDate(dStopDate) = False Then
            dStopDate = dRealStopDate
        End If

        ' Both ends are snapped to bar dates, so the bar count and the NextTradeDate steps line
        ' up.
        dStartDate = oTP.MakeTradeDate(dStartDate)
        dStopDate = oTP.MakeTradeDate(dStopDate)

        ' Both ends are counted: bars 10 apart give 11 dates.
        nNumDates = oTP.NumTradeBarsBetween(dStartDate, dStopDate) + 1

        ' adDate stays Nothing, which makes CalculateResults exit.
        If nNumDates <= 0 Then
            Exit Sub
        End If

        ReDim tRunResults.adDate(nNumDates - 1)

        dDate = dStartDate
        tRunResults.adDate(nCount) = dDate
        nCount = 1

        Do While dDate < dStopDate
            dDate = oTP.NextTradeDate(dDate)
            tRunResults.adDate(nCount) = dDate
            nCount = nCount + 1
        Loop

        goProcess.ProcessMajor = TL("Done.")

    End Sub
    ''' <summary>
    ''' Works back from the newest date, so bin 0 is the most recent. Adjacent bins share their
    ''' boundary date.
    ''' </summary>
    Private Function CreateBins(ByVal adDate() As Date) As TypeHotStrategyFinderBin()

        Dim tBins() As TypeHotStrategyFinderBin
        Dim nNumDatesPerBin As Integer
        Dim nBin As Integer
        Dim nCount2 As Integer
        Dim nUpperDate As Integer
        Dim nDatesInBin As Integer

        ' Integer division: 250 dates in 5 bins gives 50 per bin. Fewer dates than bins gives 0,
        ' and Nothing is returned.
        nNumDatesPerBin = adDate.Length \ mtSettings.nNumBins

        If nNumDatesPerBin > 0 Then

            ReDim tBins(mtSettings.nNumBins - 1)

            nUpperDate = adDate.Length - 1

            ' Starts one past the last index; that first pass only counts and never reads adDate.
            For nCount2 = adDate.Length To 0 Step -1
                If nDatesInBin >= nNumDatesPerBin Or nCount2 = 0 Then

                    tBins(nBin).dDateBegin = adDate(nCount2)
                    ' With 10 dates in 5 bins the index ranges are 8–9, 6–8, 4–6, 2–4 and 0–2.
                    ' With 11 dates, adDate(0) is left outside every bin once the last bin is
                    ' filled.
                    tBins(nBin).dDateEnd = adDate(nUpperDate)

                    nUpperDate = nCount2
                    nDatesInBin = 0
                    nBin = nBin + 1

                End If

                nDatesInBin = nDatesInBin + 1


                ' Stops as soon as all bins exist.
                If nBin >= mtSettings.nNumBins Then Exit For


            Next

        End If

        Return tBins

    End Function
    ''' <summary>
    ''' The table holds a single row, edited if present and added otherwise, with all results in one
    ''' binary field.
    ''' </summary>
    ''' <summary>The results database keeps the finder's results in a table of its own (made when it is missing: the results database is made empty).</summary>
    Private Sub EnsureResultsTable()
        If Not DAOTableExists(goDBResults(), STRATEGY_FINDER_RESULTS_TABLE) Then goDBResults().Execute("CREATE TABLE [" & STRATEGY_FINDER_RESULTS_TABLE & "] ([ResultsData] LONGBINARY)")
    End Sub

    Private Sub SaveResults(ByVal tRunResults As TypeHotStrategyFinderRunResults)

        Dim oRec As Recordset
        Dim sSQL As String

        EnsureResultsTable()
        sSQL = "Select * From [" & SQLFixup(STRATEGY_FINDER_RESULTS_TABLE) & "]"
        oRec = goDBResults.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        If oRec.EOF Then
            oRec.AddNew()
        Else
            oRec.Edit()
        End If

        SaveResultsDataToBinary(tRunResults, oRec.Fields("ResultsData"))

        oRec.Update()
        oRec.Close()

    End Sub
    Private Sub SaveResultsDataToBinary(ByVal tRunResults As TypeHotStrategyFinderRunResults, ByVal oField As DAO.Field)

        Dim oMemStream As IO.MemoryStream
        Dim oBinWriter As IO.BinaryWriter
        Dim btBuffer As Byte()
        Dim nChunk As Integer

        nChunk = CHUNK_SIZE
        oMemStream = New IO.MemoryStream()
        oBinWriter = New IO.BinaryWriter(oMemStream)

        tRunResults.ToBinary(oBinWriter)
        oMemStream.Position = 0
        ' Cleared first because AppendChunk appends to whatever the field already holds.
        oField.Value = Nothing

        Do While oMemStream.Position < oMemStream.Length

            ' Bound check.
            If (oMemStream.Position + nChunk > oMemStream.Length) Then
                nChunk = oMemStream.Length - oMemStream.Position
            End If

            ReDim btBuffer(nChunk - 1)
            oMemStream.Read(btBuffer, 0, nChunk)
            oField.AppendChunk(btBuffer)

        Loop

        oMemStream.Close()

    End Sub
    Private Sub ClearResults()

        Dim sSQL As String

        ' Don't bother clearing if db is unattached.
        If goDBResults() Is Nothing Then Exit Sub

        EnsureResultsTable()
        sSQL = "Delete From [" & SQLFixup(STRATEGY_FINDER_RESULTS_TABLE) & "]"
        goDBResults.Execute(sSQL)

    End Sub
    Private Sub LoadResults(ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim oRec As Recordset
        Dim sSQL As String

        ' Don't bother loading if db is unattached.
        If goDBResults() Is Nothing Then Exit Sub

        EnsureResultsTable()
        sSQL = "Select * From [" & SQLFixup(STRATEGY_FINDER_RESULTS_TABLE) & "]"
        oRec = goDBResults().OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        If oRec.EOF = False Then
            ' With no row, the else branch builds results holding only test-period dates.
            GetResultsData(oRec.Fields("ResultsData"), tRunResults)
        Else
            GetFreshResults(tRunResults)
        End If

        oRec.Close()

    End Sub
    Private Sub GetResultsData(ByVal oDataField As DAO.Field, ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim btData() As Byte = Nothing
        Dim oMemStream As IO.MemoryStream
        Dim oBinReader As IO.BinaryReader
        Dim nSize As Integer

        ' A Null or empty field also yields fresh results instead of a read.
        If IsDBNull(oDataField.Value) Or oDataField.Value Is Nothing Then
            GetFreshResults(tRunResults)
            Exit Sub
        End If

        nSize = oDataField.FieldSize
        ' The whole field is read as one chunk of FieldSize bytes.
        btData = oDataField.GetChunk(0, nSize)

        oMemStream = New IO.MemoryStream(btData)
        oBinReader = New IO.BinaryReader(oMemStream)

        ' Must read in the same order ToBinary wrote.
        tRunResults.FromBinary(oBinReader)
        oBinReader.Close()

    End Sub
    Private Sub GetFreshResults(ByRef tRunResults As TypeHotStrategyFinderRunResults)

        Dim oBin As CNSDPBase

        ' Only the test-period dates are set; atResults and atBins stay empty.
        tRunResults = New TypeHotStrategyFinderRunResults()
        oBin = CType(moStrategyFinderChart, INSChart).DPEx(mtSettings.nPeriodicity, mtSettings.nCompression)
        GetTestPeriodDates(oBin, tRunResults)

    End Sub
    Private Sub UpdateProfile(ByVal tRunResults As TypeHotStrategyFinderRunResults)

        ' Update profile with the following:
        '    "Strategies" section - the strategies to plot are set True, all others are removed.
        '    "General" section - Best Strategy is cleared.

        Dim nStrategy As Integer
        Dim oIni As CIni

        If tRunResults.abPlot Is Nothing Then Exit Sub

        oIni = New CIni(msBaseProfileINI, "INI")

        ' Deleting the section leaves only the plotted strategies present, each set True.
        oIni.DeleteSection(INI_SECT_STRATEGIES)

        ' WE NEED TO GRAB THE PLOT TOP STRATEGIES HERE. THESE ARE PLOTTED THROUGH THE
        ' SIGNALWATCH CONTROL AFTER STRATEGY FINDER AND LIST SORT RUN
        For nStrategy = 0 To mtSettings.nNumStrategiesToTest - 1
            If tRunResults.abPlot(nStrategy) = True Then
                oIni.SaveData(INI_SECT_STRATEGIES, tRunResults.atResults(nStrategy).sStrategy, True)
            End If
        Next

        oIni.SaveData(INI_SECT_GENERAL, INI_ITEM_BEST_STRATEGY, "")
        oIni.Dispose()

    End Sub
    Private Sub UpdateProgress()

        Dim nProgress As Integer

        ' Four stages of 0–100 each, matching PROGRESS_MAX of 400.
        nProgress = mnLoadProgress + mnAnalysisProgress + mnCalculationProgress + mnRankProgress

        If Not moProgress Is Nothing Then
            moProgress.UpdateProgress(nProgress)
        End If

    End Sub
    ''' <summary>
    ''' Reads from a section separate from Strategies, so these picks survive UpdateProfile
    ''' rewriting Strategies. Strategies missing from it load as False; a Nothing or empty list
    ''' leaves abStrategySelected unchanged.
    ''' </summary>
    Private Sub LoadStrategySelections(ByVal atStrategyInfo() As TypeStrategyRecord, ByRef abStrategySelected() As Boolean)

        Dim oIni As CIni
        Dim nStrategy As Integer

        If atStrategyInfo Is Nothing Then
            Exit Sub
        End If

        If atStrategyInfo.Length <= 0 Then
            Exit Sub
        End If

        oIni = New CIni(msBaseProfileINI, "INI")

        ' Redimension our passed in strategy selected array.
        ReDim abStrategySelected(atStrategyInfo.Length - 1)

        For nStrategy = 0 To atStrategyInfo.Length - 1
            ' Load Strategy selection (in strategy finder only selected strategies).
            abStrategySelected(nStrategy) = CType(oIni.LoadData(INI_SECT_HSF_STRATEGIES, atStrategyInfo(nStrategy).sName, False), Boolean)
        Next

        oIni.Dispose()

    End Sub
    Private Sub SaveStrategySelections(ByVal dtStrategies As DataTable)

        Dim oIni As CIni
        Dim nCount As Integer

        If dtStrategies Is Nothing Then
            Exit Sub
        End If

        If dtStrategies.Rows.Count <= 0 Then
            Exit Sub
        End If

        oIni = New CIni(msBaseProfileINI, "INI")

        For nCount = 0 To dtStrategies.Rows.Count - 1
            ' Rows need a "Strategy" name and a Boolean "Test" column; an empty table writes
            ' nothing.
            oIni.SaveData(INI_SECT_HSF_STRATEGIES, CType(dtStrategies.Rows(nCount).Item("Strategy"), String), CType(dtStrategies.Rows(nCount).Item("Test"), Boolean))
        Next

        oIni.Dispose()
    End Sub

    ' Disable all strategies in the given profile.
    Private Sub DisableAllStrategies(ByVal atStrategyInfo() As TypeStrategyRecord, ByVal sProfile As String)

        Dim oIni As CIni
        Dim nStrategy As Integer

        ' Every strategy is written False rather than removed, so RunAnalysis can switch on just
        ' the selected ones.
        oIni = New CIni(sProfile, "INI")
        ' Deselect all strategies.
        For nStrategy = 0 To matStrategies.Length - 1
            oIni.SaveData(INI_SECT_STRATEGIES, matStrategies(nStrategy).sName, False)
        Next
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Stored results are kept only when their strategy and bin counts match the settings; either
    ''' mismatch clears the table.
    ''' </summary>
    Private Sub EnsureResults()

        ' Ensure that the strategies are the correct number - delete all results if they are not.
        If (Not mtRunResults.atResults Is Nothing) Then
            If mtSettings.nNumStrategiesToTest <> mtRunResults.atResults.Length Then
                ClearResults()
                GetFreshResults(mtRunResults)
                Exit Sub
            End If
        End If

        ' Ensure that the bins are the correct number - delete all results if they are not.
        If (Not mtRunResults.atBins Is Nothing) Then
            If mtSettings.nNumBins <> mtRunResults.atBins.Length Then
                ClearResults()
                GetFreshResults(mtRunResults)
                Exit Sub
            End If
        End If
    End Sub

End Class
