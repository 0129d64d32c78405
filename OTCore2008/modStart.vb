Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils

''' <summary>
''' The program's start: the splash, the application INI, the callbacks the libraries call back through, the
''' libraries (process, data and analyze servers, voting engine, pattern engine, script IDE, toolbars, exchanges,
''' broker manager, chart templates), then the main window. modMain's Logic Flow describes what follows: the user
''' opens a profile from the File menu (or the recent profiles) and the data manager loads it.
''' </summary>
Module modStart

    ''' <summary>Folders under the program's folder that the program reads and writes (made on first start).</summary>
    Private ReadOnly masFOLDERS() As String = {PROFILE_DIR, STRATEGY_DIR, "\Database", CHARTTEMPLATE_DIR, TRADEPLANS_DIR, VBA_DIR, VBA_DIR & "\Indicators", VBA_DIR & "\Systems", VBA_DIR & "\Stops", RESULTS_DIR, "\Lists\US", "\Logs"}

    Public Sub Main()
        Dim sStack As String = String.Empty
        Dim oSplash As frmSplash = Nothing
        Dim frmMain As mdiMain

        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)

        Try
            Call CreateFolders()
            ' The error log, which every Catch of the program writes through LogError.
            InitError(AppPath() & "\Logs", GetEXEName() & ".log")

            ' The application INI: table INI of <app>\OT.otd (frmOptions reads the same), created on first start.
            goGlobals.goIni = New CIni(AppPath() & OTMDB, "INI")
            ' The charts' speed as Tools > Options saved it (installed: the vote line only).
            goGlobals.ChartSpeed = CType(goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ChartSpeed", CInt(enuChartSpeed.VoteLineOnly)), enuChartSpeed)
            goGlobals.Mode = enuMode.STARTUP_MODE

            goOTProcessCallback = New COTProcessCallback
            OTToolbars2008.modMain.goToolbarExecute = New CToolbarExecute
            OTToolbars2008.modMain.goOTCallBack = New CToolbarsInfo

            oSplash = New frmSplash
            oSplash.Initialize(goOTProcessCallback.Edition(True), GetEXEVersion())
            oSplash.Show()
            oSplash.Refresh()

            frmMain = New mdiMain
            AlbeTix.modMain.goProcess = frmMain
            frmMain.Initialize()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
            If Not oSplash Is Nothing Then oSplash.Close()
            Exit Sub
        End Try

        Call CreateLibraries()

        frmMain.FormSizeAndPositionRestore()
        frmMain.Show()
        Try
            If Not OTToolbars2008.modMain.goToolBars Is Nothing Then OTToolbars2008.modMain.goToolBars.Redraw()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        frmMain.ChartHasFocus = False
        goGlobals.Mode = enuMode.WELCOME_MODE
        oSplash.Close()
        oSplash.Dispose()

        frmMain.tmrAnimation.Enabled = True
        frmMain.tmrPeriodicTasks.Enabled = True
        frmMain.tmrProcessCmds.Enabled = True
        frmMain.tmrProcessSymbol.Enabled = True

        System.Windows.Forms.Application.Run(frmMain)
    End Sub

    ''' <summary>The libraries the main window and its menus work with; one that fails is logged and the rest still start.</summary>
    Private Sub CreateLibraries()
        Dim sStack As String = String.Empty

        Try
            goSecurity = New CSecurity
            goSecurity.Initialize()
            Dim oProcessLib As New OTProcess2008.CProcessLib
            oProcessLib.Init()
            Dim oTradePeriodMgr As New OTExchangeMgr2008.CTradePeriodMgr
            ' The exchanges, holidays and defaults kept by Edit > Exchange Info and Holiday Info.
            oTradePeriodMgr.LoadSettings(goGlobals.goIni)
            goTradePeriodMgr = oTradePeriodMgr
            OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
            OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

        Try
            goVotingEngineLib = New OTVotingEngine2008.CVotingEngineLib
            goPatternEngineLib = New OTPatternEngine2008.CPatternEngineLib
            goPatternMgr = New OTPatternEngine2008.CPatternManager
            goPatternTool = goPatternMgr
            OTProcess2008.modMain.goPatternMgr = goPatternMgr
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

        Try
            OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
            OTUtility2008.modMain.goIDE = OTVBA2008.modGlobals.goIDE
            ' The scripts' global project and user projects are built at start (the IDE recompiles only what changed).
            OTVBA2008.modGlobals.goIDE.InitCompileGlobals()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

        Try
            OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
            goBrokerManager = New OTBrokerageEngine2008.CBrokerManager
            ' The brokerage engine reports its alerts, fulcrums, orders, positions and broker events to the signal-watch control's subscribers.
            Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
            goBrokerManager.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, goSecurity.CustomerNumber)
            OTUtility2008.modMain.goAlertManager = goBrokerManager.AlertManager
            goChartTemplateMgr = New CChartTemplateMgr
            OTUtility2008.modMain.goChartTemplateMgr = goChartTemplateMgr
            CToolbarExecute.LoadPatternSettings()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

        Try
            ' The data library and the OmniScan symbol lists that the focus list shows.
            Call StartSymbolLists()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>First start: the folders the program keeps its profiles, strategies, templates, lists and logs in.</summary>
    Private Sub CreateFolders()
        For Each sFolder As String In masFOLDERS
            System.IO.Directory.CreateDirectory(AppPath() & Replace(sFolder, "\", System.IO.Path.DirectorySeparatorChar))
        Next sFolder
    End Sub

End Module
