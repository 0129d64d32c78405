Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTProcess2008.modMain

''' <summary>
''' The program's side of AlbeTix.IOTProcessCallback (OTUtility2008.modMain.goOTProcessCallback): the command queue
''' that the menus, toolbars and libraries fill (CmdRequest) and the main window's timers empty (ProcessCommands), the
''' symbol/analysis queue, the profiles (open, select, copy, import, delete, recent), registration and exit.
''' </summary>
Partial Public Class COTProcessCallback
    Implements IOTProcessCallback

    ''' <summary>
    ''' Only GetLoginInfo reads this section of the application INI, and each key there falls back
    ''' to the value the caller passed in.
    ''' </summary>
    Private Const INI_SECT_LOGIN As String = "Login"

    ''' <summary>A queued command (CmdRequest).</summary>
    Private Class TypeCommand
        ''' <summary>
        ''' ExecuteCommand dispatches on this id, and CmdRequest compares it (and nothing else) when
        ''' it skips a duplicate AllowOnlyOnce request.
        ''' </summary>
        Public nCmd As enuCommandId
        ''' <summary>
        ''' The command's argument, untyped. ExecuteCommand converts it per command: a profile name
        ''' for SelectProfile, an enuMode for ChangeMode, a Boolean for cmdEditStrategy and
        ''' enuReloadAllData, a symbol for the chart commands.
        ''' </summary>
        Public vtData As Object
        ''' <summary>
        ''' The flags CmdRequest checked when the command was queued.
        ''' </summary>
        Public nRequire As enuProcessRequire
    End Class

    ''' <summary>A queued symbol, analysis or data request.</summary>
    Private Class TypeSymbolItem
        ''' <summary>
        ''' One item type serves three kinds of request. QueueAnalysis sets oAnalyze,
        ''' CmdRequestAddSymbolToAnalyzeEx sets the symbol fields, and CmdRequestAddDataItem sets
        ''' nDataCommand and the data fields. Each leaves the others' fields at their defaults.
        ''' </summary>
        Public sList As String
        Public sGroup As String
        Public sSymbol As String
        Public sCountry As String
        Public sExchange As String
        Public nSymbolType As enuSymbolType
        ''' <summary>
        ''' For a chart's analysis, RunAnalysisAsNeeded gets these. For a symbol request they are
        ''' the main periodicity and compression when it came through CmdRequestAddSymbolToAnalyze.
        ''' </summary>
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
        ''' <summary>
        ''' Bit flags combined with Or. AnalyzeSymbol tests single bits:
        ''' OnlyProcessIfExistingAsChart, any of ANALYZE_COMMANDS, AnalyzeAsNeeded and
        ''' AnalyzeForceBT.
        ''' </summary>
        Public nCommand As enuSymbolCommand
        ''' <summary>
        ''' The lower value runs sooner. AddSymbolItem inserts by it, and ChangeSymbolPriority
        ''' re-sorts the queue by it.
        ''' </summary>
        Public nPriority As enuSymbolTestPriority
        Public nRequires As enuProcessRequire
        Public nTrainingPass As enuNeuralNetworkPass
        ''' <summary>
        ''' When this is set, AnalyzeSymbolItem takes this path and ignores the symbol fields.
        ''' </summary>
        Public oAnalyze As IAnalyze
        ''' <summary>
        ''' QueueAnalysis and CmdRequestAddSymbolToAnalyzeEx never set this. ExecuteSymbolItem and
        ''' ClearDataQueue treat any value other than enuNone as a data item, and AnalyzeSymbolItem
        ''' looks for enuNone to find analyses still waiting.
        ''' </summary>
        Public nDataCommand As enuCommandId
        ''' <summary>
        ''' Only CmdRequestAddDataItem fills this field and the ones below. ExecuteDataItem reads
        ''' them.
        ''' </summary>
        Public oRTData As IOTRTData
        Public dStartDate As Date
        Public dEndDate As Date
        Public nNumRecs As Integer
        Public bDeleteData As Boolean
        Public bDownloadData As Boolean
    End Class

    ''' <summary>
    ''' First in, first out: CmdRequest appends and ProcessCommands takes from index 0 until the
    ''' list is empty.
    ''' </summary>
    Private ReadOnly mcolCommands As New List(Of TypeCommand)
    ''' <summary>
    ''' Kept in priority order (lowest value first, arrival order within a priority).
    ''' ProcessCommands runs only its head item per call.
    ''' </summary>
    Private ReadOnly mcolSymbols As New List(Of TypeSymbolItem)
    ''' <summary>
    ''' The re-entry guard of ProcessCommands. OpenHotStrategyFinder clears it for the duration of
    ''' the finder's start and then puts the saved value back.
    ''' </summary>
    Private mbProcessing As Boolean
    ''' <summary>
    ''' Set by Shutdown. After that, ProcessCommands stops after the current command and CmdRequest
    ''' refuses anything without AllowDuringExiting.
    ''' </summary>
    Private mbExiting As Boolean
    ''' <summary>
    ''' Only stored and returned through ChartDays.
    ''' </summary>
    Private mnChartDays As Integer
    ''' <summary>
    ''' Setting ChartDate only stores the date. The charts get it when UpdateChartDate runs.
    ''' </summary>
    Private mdChartDate As Date
    Private mbFLVisible As Boolean
    ''' <summary>
    ''' Set by SetActiveChart, Nothing when no chart has focus.
    ''' </summary>
    Private moActiveChart As INSChart

    ''' <summary>
    ''' The shared list is made only when no earlier instance made it, so the profiles already
    ''' loaded are kept. Its comparer makes names differing only in case one key.
    ''' </summary>
    Public Sub New()
        ' The loaded profiles: CProfile keeps their short names unique, frmProfileCopy lists them.
        If goGlobals.gcolProfiles Is Nothing Then goGlobals.gcolProfiles = New SortedList(New CaseInsensitiveComparer())
    End Sub

#Region "Commands"

    ''' <summary>Runs one queued command. The command ids stand under two names each (enuCommandId's and the menus').</summary>
    Private Sub ExecuteCommand(ByVal nCmd As enuCommandId, ByVal vtData As Object)
        ' Ids not listed here go to ExecuteOtherCommand, which throws for an unknown id.
        ' ProcessCommands wraps each command in its own Try, so such an exception reaches its
        ' handler there.
        Select Case nCmd
            Case enuCommandId.enuExit, enuCommandId.PROC_SHUTDOWN
                Call Shutdown()
            Case enuCommandId.enuNewProfile, enuCommandId.cidNewStrategy
                Call NewProfile()
            Case enuCommandId.enuOpenProfile, enuCommandId.cidOpenStrategy
                Call OpenProfile()
            Case enuCommandId.enuSelectProfile, enuCommandId.cmdUpdateCurrentSetup
                ' A Nothing or empty name stops at SelectProfile's length check.
                Call SelectProfile(CStr(vtData))
            Case enuCommandId.enuCopyProfile, enuCommandId.cidCopyStrategy
                Call CopyProfile()
            Case enuCommandId.enuImportProfile, enuCommandId.cidImportStrategy
                Call ImportProfile()
            Case enuCommandId.enuModeChange, enuCommandId.enuModeChangeProgramatically, enuCommandId.SetModeCommandId, enuCommandId.cmdMeasureMode
                ' vtData must hold an enuMode value, or the CType fails.
                Call ChangeMode(CType(vtData, enuMode))
            Case enuCommandId.enuProfile_EditStrategy
                Call EditStrategy(True)
            Case enuCommandId.enuViewTODOList
                Call EditStrategy(False)
            Case enuCommandId.cmdEditStrategy
                ' True opens the strategy's flowchart. False runs the To Do list path of
                ' EditStrategy.
                Call EditStrategy(CBool(vtData))
            Case enuCommandId.enuMDI_ViewDataSettings, enuCommandId.cmdEdDataSettings
                Call EditDataSettings()
            Case enuCommandId.enuMDI_ViewBrokerageSettings, enuCommandId.cmdEdBrokerage
                Call EditBrokerageSettings()
            Case enuCommandId.enuMDI_PrintReports, enuCommandId.cmdReportPrint
                Call PrintReports()
            Case Else
                Call ExecuteOtherCommand(nCmd, vtData)
        End Select
    End Sub

    ''' <summary>Exit: charts and the portfolio simulation closed, the window's place kept, the servers stopped, then the program ends.</summary>
    Private Sub Shutdown()
        Dim sStack As String = String.Empty
        ' Set first, so commands queued by the windows that close below are refused by CmdRequest
        ' unless they allow exiting.
        mbExiting = True
        ' Pending commands and the symbol, analysis and data items are dropped, not run.
        mcolCommands.Clear()
        mcolSymbols.Clear()
        Try
            goGlobals.gbExit = True
            If Not gmdiMain Is Nothing Then gmdiMain.SaveFormPosition()
            ' Charts and the simulation close before the analyze and data servers they use are
            ' terminated.
            Call CloseAllCharts()
            Call ClosePortfolioSimulation()
            If Not goAnalyzeServer Is Nothing Then goAnalyzeServer.Terminate()
            If Not goDataServer Is Nothing Then goDataServer.Terminate()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        Finally
            ' In Finally, so the program still ends when a step above throws.
            System.Windows.Forms.Application.Exit()
        End Try
    End Sub

    ''' <summary>Queues a symbol item behind those of the same or a more urgent priority (the lower value: charts first).</summary>
    Private Sub AddSymbolItem(ByVal oItem As TypeSymbolItem)
        ' The first item whose value is strictly greater is the insertion point, so the new item
        ' goes behind every item of equal value. Example: with values 1, 1, 3 queued and a new 1,
        ' FindIndex gives 2, and the queue becomes 1, 1, new 1, 3. With no greater value the item
        ' is appended.
        Dim nIndex As Integer = mcolSymbols.FindIndex(Function(oQueued As TypeSymbolItem) oQueued.nPriority > oItem.nPriority)
        If nIndex < 0 Then
            mcolSymbols.Add(oItem)
        Else
            mcolSymbols.Insert(nIndex, oItem)
        End If
    End Sub

    ''' <summary>Analyzes a symbol or loads its data (the analyze and data servers' job).</summary>
    Private Sub ExecuteSymbolItem(ByVal oItem As TypeSymbolItem)
        ' Data items go to the data path. Everything else (chart analyses and symbol requests)
        ' goes to AnalyzeSymbolItem.
        If oItem.nDataCommand <> enuCommandId.enuNone Then
            Call ExecuteDataItem(oItem)
        Else
            Call AnalyzeSymbolItem(oItem)
        End If
    End Sub

    ''' <summary>
    ''' The second half of the dispatch begun in ExecuteCommand. An id found in neither throws
    ''' NotImplementedException.
    ''' </summary>
    Private Sub ExecuteOtherCommand(ByVal nCmd As enuCommandId, ByVal vtData As Object)
        Select Case nCmd
            Case enuCommandId.enuUpdatePortfolio
                Call goBrokerManager.UpdatePortfolio()
            Case enuCommandId.enuReloadAllData
                ' Only a Boolean True downloads everything first. Nothing or any other value just
                ' reloads the charts.
                If TypeOf vtData Is Boolean AndAlso CBool(vtData) Then Call DownloadAllData()
                ' True reloads every chart, whatever the symbol argument.
                Call ChartBookReload(True, "")
            Case enuCommandId.enuCloseProfile
                Call CloseProfile()
            Case enuCommandId.enuFL_SetQuickChart
                Call OpenChart(CStr(vtData))
            Case enuCommandId.enuSymbolReloadData
                ' vtData is the symbol. Only charts whose symbol matches it (case ignored) reload.
                Call ChartBookReload(False, CStr(vtData))
            Case enuCommandId.enuRunPortfolioSimulation
                Call RunPortfolioSimulation()
            Case Else
                Throw New NotImplementedException()
        End Select
    End Sub

#End Region

#Region "Profiles"

    Private Function ProfileFolder() As String
        ' Concatenated as given: PROFILE_DIR supplies whatever separator the folder needs.
        Return AppPath() & PROFILE_DIR
    End Function

    Private Function ProfilePath(ByVal sProfile As String) As String
        ' A profile's file is the folder, a backslash, the name and PROFILE_EXTENSION. Every
        ' method here finds a profile by name this way, never by a full path.
        Return ProfileFolder() & "\" & sProfile & PROFILE_EXTENSION
    End Function

    ''' <summary>Creates a new profile (its database, strategy and settings) and opens it.</summary>
    Private Sub NewProfile()
        Dim sProfile As String = "", sType As String = "", sMode As String = ""
        Using oDialog As New frmProfileNew
            ' Cancelling the dialog leaves everything as it was.
            If Not oDialog.DisplayForm(sProfile, sType, sMode) Then Exit Sub
        End Using
        If Len(sProfile) = 0 Then Exit Sub
        ' A name over MAX_PROFILE_LEN or with a character invalid in file names (path separators
        ' among them) is refused. This keeps the file directly in the Profiles folder.
        If Len(sProfile) > MAX_PROFILE_LEN OrElse sProfile.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MsgBox(TL("The name %1 is not a valid profile name.", sProfile), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' An existing profile is never overwritten from here.
        If System.IO.File.Exists(ProfilePath(sProfile)) Then
            MsgBox(TL("The profile %1 already exists.", sProfile), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The licence decides which types and modes a profile may have.
        If Not goSecurity.AuthorizedProfile(CType(Array.IndexOf(frmProfileNew.PROFILE_TYPES, sType), enuProfileType), CType(Array.IndexOf(frmProfileNew.PROFILE_MODES, sMode), enuProfileMode)) Then
            MsgBox(TL("This copy is not licensed for %1 %2 profiles.", sMode, sType), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The new profile is opened only when its file was written. SelectProfile also puts it
        ' first in the recent profiles.
        If CreateProfile(sProfile, sType, sMode) Then Call SelectProfile(sProfile)
    End Sub

    ''' <summary>Makes the profile's database (.otp) with the settings CProfile reads: its type (Stocks, Futures, Funds) and mode (EOD, RT, TEST).</summary>
    Public Function CreateProfile(ByVal sProfile As String, Optional ByVal sType As String = "Stocks", Optional ByVal sMode As String = "EOD") As Boolean
        Dim sStack As String = String.Empty
        Try
            ' CreateDirectory does nothing when the folder exists.
            System.IO.Directory.CreateDirectory(ProfileFolder())
            ' CIni creates the database and its Ini table when the file is missing.
            Dim oIni As New CIni(ProfilePath(sProfile), "Ini")
            ' The three settings CProfile reads: type, mode, and a description that starts as the
            ' profile's name.
            oIni.SaveData(PROFILE_SECT_DESC, PROFILE_ITEM_TYPE, sType)
            oIni.SaveData(PROFILE_SECT_DESC, PROFILE_ITEM_MODE, sMode)
            oIni.SaveData(PROFILE_SECT_DESC, PROFILE_ITEM_DESC, sProfile)
            oIni.Dispose()
            Return True
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
        ' Reached only when the exception filter took the exception and it was logged.
        Return False
    End Function

    ''' <summary>Makes sProfile the open profile (goProfile, goProfileIni, gdbProfile) and opens its symbol lists.</summary>
    Private Sub LoadProfile(ByVal sProfile As String)
        Dim sStack As String = String.Empty
        ' The database and the profile's settings load first: a file that is not a profile leaves the open profile (or none) as it was.
        Dim oDB As dao.Database = goDBEngine.OpenDatabase(ProfilePath(sProfile))
        Dim oProfile As New CProfile
        Dim oIni As CIni
        Try
            oProfile.Name = sProfile
            ' The file as it stands in the Profiles folder.
            oIni = New CIni(ProfilePath(sProfile), "Ini")
            oProfile.SetProfileIni(oIni)
            Dim bRT As Boolean = oProfile.IsRTProfile ' the first setting read loads them all
        Catch
            ' The half-made profile and its database are released, and the exception rethrown.
            ' CloseProfile below is never reached, so the open profile stays open.
            oProfile.Dispose()
            oDB.Close()
            Throw
        End Try
        ' The old profile closes only after the new one proved readable.
        Call CloseProfile()
        goProfile = oProfile
        goProfileIni = oIni
        ' CloseProfile removed the old entry, and Item assignment adds or replaces the entry under
        ' this name.
        goGlobals.gcolProfiles.Item(sProfile) = goProfile
        goGlobals.gdbProfile = oDB
        Call OpenProfileData(sProfile)
        ' The symbol lists keep the profile's lists in its database (logged and skipped on failure).
        Call LoadStrategyManager(sProfile)
        Try
            If Not DordaZa.modMain.goSymbolListManager Is Nothing Then DordaZa.modMain.goSymbolListManager.InitializeProfile(ProfilePath(sProfile))
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        If Not gmdiMain Is Nothing AndAlso Not gmdiMain.IsDisposed Then gmdiMain.Text = PRODUCT & " - " & sProfile
        Call FLRefresh()
        ' Nothing clears the focus list's date of signals, which RunTestsAndSignals sets.
        If FocusListMade() Then mfrmFocusList.SetDateOfSignals(Nothing)
    End Sub

    ''' <summary>Closes the open profile's database and settings.</summary>
    Private Sub CloseProfile()
        ' Order matters: the profile's data and the symbol lists let go before the database they
        ' use is closed.
        Call CloseProfileData()
        If Not DordaZa.modMain.goSymbolListManager Is Nothing Then DordaZa.modMain.goSymbolListManager.TerminateProfile()
        If Not goGlobals.gdbProfile Is Nothing Then goGlobals.gdbProfile.Close()
        goGlobals.gdbProfile = Nothing
        If Not goProfile Is Nothing Then
            ' Removed from the shared list before Dispose. Clearing the globals makes later calls
            ' see no profile, and AnalyzeSymbol and the strategy methods then exit early.
            goGlobals.gcolProfiles.Remove(goProfile.Name)
            goProfile.Dispose()
        End If
        goProfile = Nothing
        goProfileIni = Nothing
    End Sub

    ''' <summary>File > Open: the user picks a profile of the Profiles folder.</summary>
    Private Sub OpenProfile()
        Dim sProfile As String
        Using oDialog As New System.Windows.Forms.OpenFileDialog
            oDialog.Title = TL("Open Profile")
            oDialog.InitialDirectory = ProfileFolder()
            oDialog.Filter = TL("Profiles") & " (*" & PROFILE_EXTENSION & ")|*" & PROFILE_EXTENSION
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            ' Only the file name is kept. A file picked outside the Profiles folder is looked up
            ' under the same name inside it.
            sProfile = System.IO.Path.GetFileNameWithoutExtension(oDialog.FileName)
        End Using
        Call SelectProfile(sProfile)
    End Sub

    ''' <summary>Opens the profile and puts it first in the recent profiles.</summary>
    Private Sub SelectProfile(ByVal sProfile As String)
        If Len(sProfile) = 0 Then Exit Sub
        If Not System.IO.File.Exists(ProfilePath(sProfile)) Then
            MsgBox(TL("The profile %1 does not exist.", sProfile), MsgBoxStyle.Exclamation)
            ' A recent entry whose file is gone is dropped, so the list does not keep offering it.
            Call RemoveRecentProfile(sProfile)
            Exit Sub
        End If
        ' When LoadProfile throws, the profile is not added to the recent list.
        Call LoadProfile(sProfile)
        Call AddRecentProfile(sProfile)
    End Sub

    ''' <summary>File > Copy: frmProfileCopy names the source and the new profile, whose file is a copy of the source's.</summary>
    Private Sub CopyProfile()
        Dim sSource As String = ""
        Dim sDestination As String = ""
        ' The dialog starts from the open profile, if any.
        If Not goProfile Is Nothing Then sSource = goProfile.Name
        Using oCopy As New frmProfileCopy
            If Not oCopy.DisplayForm(sSource, sDestination) Then Exit Sub
        End Using
        If Len(sSource) = 0 OrElse Len(sDestination) = 0 Then Exit Sub
        If System.IO.File.Exists(ProfilePath(sDestination)) Then
            MsgBox(TL("The profile %1 already exists.", sDestination), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Without overwrite: the existence check above is the only guard. The copy is neither
        ' opened nor added to the recent profiles.
        System.IO.File.Copy(ProfilePath(sSource), ProfilePath(sDestination))
    End Sub

    ''' <summary>File > Import > Profile: a profile file from elsewhere is copied into the Profiles folder.</summary>
    Private Sub ImportProfile()
        Dim sPath As String
        Dim sTarget As String
        Using oDialog As New System.Windows.Forms.OpenFileDialog
            oDialog.Title = TL("Import Profile")
            oDialog.Filter = TL("Profiles") & " (*" & PROFILE_EXTENSION & ")|*" & PROFILE_EXTENSION
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            sPath = oDialog.FileName
        End Using
        ' Checked with messages shown, and the import stops on the first failing check.
        If Not ValidProfileToImport(sPath, True) Then Exit Sub
        ' The imported file keeps its name, so the profile's name is the file's name.
        sTarget = ProfilePath(System.IO.Path.GetFileNameWithoutExtension(sPath))
        If System.IO.File.Exists(sTarget) Then
            If MsgBox(TL("The profile %1 exists. Replace it?", System.IO.Path.GetFileNameWithoutExtension(sPath)), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        End If
        System.IO.Directory.CreateDirectory(ProfileFolder())
        ' Overwrite is True because the user has already agreed to replace an existing profile.
        System.IO.File.Copy(sPath, sTarget, True)
    End Sub

    ''' <summary>Puts sProfile first in the INI's recent profiles (MRU1..MRUn), without repeats.</summary>
    Private Sub AddRecentProfile(ByVal sProfile As String)
        Dim asProfiles As List(Of String) = RecentProfiles()
        ' Case-insensitive removal, then insertion at the head. Example: A, B, C with b selected
        ' gives b, A, C. When the list is full, insertion makes one more than NUMRECENTPROFILES,
        ' and SaveRecentProfiles writes only the first ones, so the oldest drops.
        asProfiles.RemoveAll(Function(s As String) StrComp(s, sProfile, CompareMethod.Text) = 0)
        asProfiles.Insert(0, sProfile)
        Call SaveRecentProfiles(asProfiles)
    End Sub

    Private Sub RemoveRecentProfile(ByVal sProfile As String)
        Dim asProfiles As List(Of String) = RecentProfiles()
        asProfiles.RemoveAll(Function(s As String) StrComp(s, sProfile, CompareMethod.Text) = 0)
        Call SaveRecentProfiles(asProfiles)
    End Sub

    ''' <summary>
    ''' Empty slots are skipped, so gaps in the INI close up when the list is saved again.
    ''' </summary>
    Private Function RecentProfiles() As List(Of String)
        Dim asProfiles As New List(Of String)
        Dim sProfile As String
        For nIndex As Integer = 1 To NUMRECENTPROFILES
            sProfile = goGlobals.goIni.LoadData(INI_SECT_PROFILES, INI_ITEM_MRU_ & CStr(nIndex), "")
            If Len(sProfile) > 0 Then asProfiles.Add(sProfile)
        Next nIndex
        Return asProfiles
    End Function

    Private Sub SaveRecentProfiles(ByVal asProfiles As List(Of String))
        ' Every slot is written. Slots past the list's end get an empty string, which clears
        ' entries that were removed.
        For nIndex As Integer = 1 To NUMRECENTPROFILES
            goGlobals.goIni.SaveData(INI_SECT_PROFILES, INI_ITEM_MRU_ & CStr(nIndex), If(nIndex <= asProfiles.Count, asProfiles(nIndex - 1), ""))
        Next nIndex
    End Sub

#End Region

    ''' <summary>The chart window that shows oChart, or Nothing.</summary>
    Private Function ChartForm(ByVal oChart As INSChart) As frmChart
        ' The match is by reference (Is), so only the window holding this very chart object is
        ' found.
        If gmdiMain Is Nothing OrElse oChart Is Nothing Then Return Nothing
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso DirectCast(oChild, frmChart).Chart Is oChart Then Return DirectCast(oChild, frmChart)
        Next oChild
        Return Nothing
    End Function

#Region "IOTProcessCallback"

    ''' <summary>
    ''' Commands are drained completely, but each call runs at most one symbol item, so the timers
    ''' that call this pace the analysis one item per call.
    ''' </summary>
    Public Sub ProcessCommands(ByVal bProcessCommands As Boolean, ByVal bProcessSymbols As Boolean) Implements IOTProcessCallback.ProcessCommands
        Dim oCmd As TypeCommand
        Dim oItem As TypeSymbolItem
        Dim sStack As String = String.Empty

        ' A command may start a dialog that pumps messages (and so the timers): no re-entry.
        If mbProcessing Then Exit Sub
        ' Reset in Finally, including the early exit after shutdown, so a failure cannot leave the
        ' queues blocked.
        mbProcessing = True
        Try
            If bProcessCommands Then
                Do While mcolCommands.Count > 0
                    oCmd = mcolCommands(0)
                    ' Removed before it runs: a failing command is not retried, and commands it
                    ' queues run later in this same loop.
                    mcolCommands.RemoveAt(0)
                    Try
                        Call ExecuteCommand(oCmd.nCmd, oCmd.vtData)
                    Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
                        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
                    End Try
                    ' After Shutdown the rest of the queue was cleared, and nothing more runs.
                    If mbExiting Then Exit Sub
                Loop
            End If
            If bProcessSymbols AndAlso mcolSymbols.Count > 0 Then
                oItem = mcolSymbols(0)
                ' Removed before it runs, so AnalyzeSymbolItem's check for remaining analyses sees
                ' the queue without this item.
                mcolSymbols.RemoveAt(0)
                Call ExecuteSymbolItem(oItem)
            End If
        Finally
            mbProcessing = False
        End Try
    End Sub

    Public Sub QueueAnalysis(ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTProcessCallback.QueueAnalysis
        Dim oItem As New TypeSymbolItem
        oItem.oAnalyze = oAnalyze
        oItem.nPeriodicity = nPeriodicity
        oItem.nCompression = nCompression
        ' The priority comes from the symbol's current signal and whether a chart holds it. The
        ' symbol fields stay empty, so AnalyzeSymbolItem goes by oAnalyze.
        oItem.nPriority = DetermineAnalysisPriority(oAnalyze)
        Call AddSymbolItem(oItem)
    End Sub

    Public Sub CmdRequest(ByVal nCmd As enuCommandId, ByVal vtData As Object, ByVal nRequire As enuProcessRequire) Implements IOTProcessCallback.CmdRequest
        Dim oCmd As TypeCommand
        ' A command that may run only once is not queued again while it waits.
        If (nRequire And enuProcessRequire.AllowOnlyOnce) <> 0 Then
            ' Only waiting commands are compared, by id alone and not by vtData. A command that is
            ' running has already been removed from the list, so it can be queued again while it
            ' runs.
            For Each oCmd In mcolCommands
                If oCmd.nCmd = nCmd Then Exit Sub
            Next oCmd
        End If
        ' After shutdown began only commands that allow it are taken.
        If mbExiting AndAlso (nRequire And enuProcessRequire.AllowDuringExiting) = 0 Then Exit Sub
        oCmd = New TypeCommand
        oCmd.nCmd = nCmd
        oCmd.vtData = vtData
        oCmd.nRequire = nRequire
        mcolCommands.Add(oCmd)
    End Sub

    Public Sub CmdRequestAddSymbolToAnalyze(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass) Implements IOTProcessCallback.CmdRequestAddSymbolToAnalyze
        ' Symbol requests without a timeframe take the program's main periodicity and compression.
        Call CmdRequestAddSymbolToAnalyzeEx(sList, sGroup, sSymbol, sCountry, sExchange, nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression, nCommand, nPriority, nRequires, nTrainingPass)
    End Sub

    ''' <summary>
    ''' No duplicate check: the same symbol queued twice is analyzed twice.
    ''' </summary>
    Public Sub CmdRequestAddSymbolToAnalyzeEx(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass) Implements IOTProcessCallback.CmdRequestAddSymbolToAnalyzeEx
        Dim oItem As New TypeSymbolItem
        oItem.sList = sList
        oItem.sGroup = sGroup
        oItem.sSymbol = sSymbol
        oItem.sCountry = sCountry
        oItem.sExchange = sExchange
        oItem.nSymbolType = nSymbolType
        oItem.nPeriodicity = nPeriodicity
        oItem.nCompression = nCompression
        oItem.nCommand = nCommand
        oItem.nPriority = nPriority
        oItem.nRequires = nRequires
        oItem.nTrainingPass = nTrainingPass
        Call AddSymbolItem(oItem)
    End Sub

    Public Sub CmdRequestAddDataItem(ByVal nCommand As enuCommandId, ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nNumRecs As Integer, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal bDeleteData As Boolean, ByVal bDownloadData As Boolean) Implements IOTProcessCallback.CmdRequestAddDataItem
        Dim oItem As New TypeSymbolItem
        ' A data item carries no symbol fields of its own; the data object holds the symbol.
        oItem.nDataCommand = nCommand
        oItem.oRTData = oRTData
        oItem.nPeriodicity = nPeriodicity
        oItem.nCompression = nCompression
        oItem.dStartDate = dStartDate
        oItem.dEndDate = dEndDate
        oItem.nNumRecs = nNumRecs
        oItem.nPriority = nPriority
        oItem.nRequires = nRequires
        oItem.bDeleteData = bDeleteData
        oItem.bDownloadData = bDownloadData
        Call AddSymbolItem(oItem)
    End Sub

    Public Sub ManageTemplates() Implements IOTProcessCallback.ManageTemplates
        ' The default template, edited in the database at AppPath() & OTMDB, for the current mode.
        goChartTemplateMgr.EditTemplate(goChartTemplateMgr.DefaultTemplateObj, AppPath() & OTMDB, CChartTemplateMgr.enuTemplateCategory.enuDefault, goGlobals.Mode)
    End Sub

    Public Sub CloseAllCharts() Implements IOTProcessCallback.CloseAllCharts
        If gmdiMain Is Nothing Then Exit Sub
        ' MdiChildren returns an array of the children, so closing forms inside the loop does not
        ' disturb it.
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart Then oChild.Close()
        Next oChild
        ' Afterwards no chart is active, and the main window is told no chart has focus.
        gfrmActiveChart = Nothing
        gmdiMain.ChartHasFocus = False
    End Sub

    Public Sub ShowRegistration() Implements IOTProcessCallback.ShowRegistration
        ' No licence server answers here, so the copy stays unregistered: the prompt says so and registers nothing.
        MsgBox(TL("This copy of %1 is not registered." & vbNewLine & "Registration needs the licence server, which cannot be reached.", Edition(False)), MsgBoxStyle.Information, TL("Registration"))
    End Sub

    Public Function Edition(ByVal bMainProductOnly As Boolean) As String Implements IOTProcessCallback.Edition
        ' True gives the product name alone. False adds the display version, as the registration
        ' message uses it.
        If bMainProductOnly Then Return PRODUCT
        Return PRODUCT & " " & goGlobals.DISPLAY_VER
    End Function

    Public Sub UpdateChartDate() Implements IOTProcessCallback.UpdateChartDate
        If gmdiMain Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            ' Every chart window gets the same stored date. Set ChartDate first, then call this.
            If TypeOf oChild Is frmChart Then DirectCast(oChild, frmChart).ChartDate = mdChartDate
        Next oChild
    End Sub

    Public Property ChartDays() As Integer Implements IOTProcessCallback.ChartDays
        Get
            ' Only stored and returned here.
            Return mnChartDays
        End Get
        Set(ByVal Value As Integer)
            mnChartDays = Value
        End Set
    End Property

    Public Property ChartDate() As Date Implements IOTProcessCallback.ChartDate
        Get
            Return mdChartDate
        End Get
        Set(ByVal Value As Date)
            mdChartDate = Value
        End Set
    End Property

    Public Sub ShowDeleteProfile() Implements IOTProcessCallback.ShowDeleteProfile
        Dim sProfile As String
        Using oDialog As New System.Windows.Forms.OpenFileDialog
            oDialog.Title = TL("Delete Profile")
            oDialog.InitialDirectory = ProfileFolder()
            oDialog.Filter = TL("Profiles") & " (*" & PROFILE_EXTENSION & ")|*" & PROFILE_EXTENSION
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            sProfile = System.IO.Path.GetFileNameWithoutExtension(oDialog.FileName)
        End Using
        ' The open profile is not deleted under the program.
        If Not goProfile Is Nothing AndAlso StrComp(goProfile.Name, sProfile, CompareMethod.Text) = 0 Then
            MsgBox(TL("The profile %1 is open and cannot be deleted.", sProfile), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If MsgBox(TL("Delete the profile %1?", sProfile), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        ' The profile is deleted by its name alone, then removed from the recent profiles.
        CProfile.DeleteProfile(sProfile)
        Call RemoveRecentProfile(sProfile)
    End Sub

    Public Function ValidProfileToImport(ByVal sPath As String, ByVal bAlertUI As Boolean) As Boolean Implements IOTProcessCallback.ValidProfileToImport
        Dim sReason As String = ""
        ' The checks run in order, and only the first failure is reported. Example: a missing file
        ' reports that it does not exist, and the extension is never checked.
        If Len(sPath) = 0 OrElse Not System.IO.File.Exists(sPath) Then
            sReason = TL("The file %1 does not exist.", sPath)
        ElseIf StrComp(System.IO.Path.GetExtension(sPath), PROFILE_EXTENSION, CompareMethod.Text) <> 0 Then
            sReason = TL("The file %1 is not a profile.", sPath)
        ElseIf New System.IO.FileInfo(sPath).Length = 0 Then
            sReason = TL("The profile %1 is empty.", sPath)
        End If
        If Len(sReason) > 0 AndAlso bAlertUI Then MsgBox(sReason, MsgBoxStyle.Exclamation, TL("Import"))
        Return (Len(sReason) = 0)
    End Function

    Public Sub ChartBookReload(ByVal bAllCharts As Boolean, ByVal sSpecificSymbol As String) Implements IOTProcessCallback.ChartBookReload
        If gmdiMain Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart Then
                ' With bAllCharts True the symbol is ignored. Otherwise it is compared
                ' case-insensitively.
                If bAllCharts OrElse StrComp(DirectCast(oChild, frmChart).Symbol, sSpecificSymbol, CompareMethod.Text) = 0 Then DirectCast(oChild, frmChart).ReLoad()
            End If
        Next oChild
    End Sub

    Public Function ProcessSymbolCmdCount() As Integer Implements IOTProcessCallback.ProcessSymbolCmdCount
        ' Counts analysis and data items alike.
        Return mcolSymbols.Count
    End Function


    Public Sub GetLoginInfo(ByRef sService As String, ByRef sUserName As String, ByRef sPassword As String, ByRef sProgID As String, ByRef sDatafeedName As String, ByRef sHostName As String, ByRef nTimeout As Short) Implements IOTProcessCallback.GetLoginInfo
        ' The last login is kept in the application INI (section Login); the password is not kept.
        sService = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "Service", sService)
        sUserName = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "UserName", sUserName)
        sProgID = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "ProgID", sProgID)
        sDatafeedName = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "DatafeedName", sDatafeedName)
        sHostName = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "HostName", sHostName)
        nTimeout = goGlobals.goIni.LoadData(INI_SECT_LOGIN, "Timeout", nTimeout)
    End Sub

    Public Sub ClearDataQueue() Implements IOTProcessCallback.ClearDataQueue
        ' Only data items go; queued analyses keep their places and order.
        mcolSymbols.RemoveAll(Function(oItem As TypeSymbolItem) oItem.nDataCommand <> enuCommandId.enuNone)
    End Sub


    Public Sub SetActiveChart(ByVal oChart As INSChart) Implements IOTProcessCallback.SetActiveChart
        moActiveChart = oChart
        ' Nothing clears the main window's chart focus.
        If Not gmdiMain Is Nothing Then gmdiMain.ChartHasFocus = (oChart IsNot Nothing)
    End Sub

    Public Sub ChangeSymbolPriority(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nTestPriority As enuSymbolTestPriority) Implements IOTProcessCallback.ChangeSymbolPriority
        ' Every queued item with the same symbol, country, exchange (case ignored) and type gets
        ' the new priority.
        For Each oItem As TypeSymbolItem In mcolSymbols
            If StrComp(oItem.sSymbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(oItem.sCountry, sCountry, CompareMethod.Text) = 0 _
               AndAlso StrComp(oItem.sExchange, sExchange, CompareMethod.Text) = 0 AndAlso oItem.nSymbolType = nSymbolType Then
                oItem.nPriority = nTestPriority
            End If
        Next oItem
        ' The most urgent priority (the lowest value, charts) first; items of equal priority keep their order.
        Dim aoSorted As List(Of TypeSymbolItem) = mcolSymbols.OrderBy(Function(oItem As TypeSymbolItem) CInt(oItem.nPriority)).ToList()
        ' The field is ReadOnly, so the sorted items are copied back into the same list rather
        ' than replacing it.
        mcolSymbols.Clear()
        mcolSymbols.AddRange(aoSorted)
    End Sub

    Public Sub ChartControlMaximize(ByVal oChartMaximized As INSChart) Implements IOTProcessCallback.ChartControlMaximize
        ' A chart without a window of its own is ignored.
        Dim oForm As frmChart = ChartForm(oChartMaximized)
        If Not oForm Is Nothing Then oForm.WindowState = System.Windows.Forms.FormWindowState.Maximized
    End Sub

    Public Sub ChartControlRestore(ByVal oChart As INSChart) Implements IOTProcessCallback.ChartControlRestore
        Dim oForm As frmChart = ChartForm(oChart)
        If Not oForm Is Nothing Then oForm.WindowState = System.Windows.Forms.FormWindowState.Normal
    End Sub

    Public Sub ChartControlMinimize(ByVal oChart As INSChart) Implements IOTProcessCallback.ChartControlMinimize
        Dim oForm As frmChart = ChartForm(oChart)
        If Not oForm Is Nothing Then oForm.WindowState = System.Windows.Forms.FormWindowState.Minimized
    End Sub

    Public Sub ChartControlClose(ByVal oChart As INSChart) Implements IOTProcessCallback.ChartControlClose
        ' Closing the form closes the chart, the same way CloseAllCharts does.
        Dim oForm As frmChart = ChartForm(oChart)
        If Not oForm Is Nothing Then oForm.Close()
    End Sub

#End Region

End Class
