Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTStrategyFinder2008

''' <summary>
''' Tools > Strategy Finder. Settings: the strategy and timeframe to search, the parameters to vary
''' (fixed value, range or true/false; Add/Edit/Delete/Clear), exhaustive or fast (genetic) search
''' and its settings, which statistics to read, the CSV output file; Load/Copy keep the settings in a
''' file of their own, the profile INI keeps the last ones. Run searches through OTStrategyFinder2008's CExperiment;
''' each candidate becomes a row of the Output grid, ranked by the chosen fitness, and a point of the
''' 2D and 3D graphs. Create Strategy saves the selected row's parameters as a new strategy.
''' </summary>
Partial Class frmStrategyFinder

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents cmbStyle As System.Windows.Forms.ComboBox
    Friend WithEvents cmd3DColor1 As System.Windows.Forms.Button
    Friend WithEvents cmd3DColor2 As System.Windows.Forms.Button
    Friend WithEvents lbl3dColor1 As System.Windows.Forms.Label
    Friend WithEvents lbl3dColor2 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmdEditSettings As System.Windows.Forms.Button
    Friend WithEvents cmdLoad As System.Windows.Forms.Button
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button

    ''' <summary>
    ''' The folder under AppPath that holds the CSV output. NewExperiment appends the trimmed output
    ''' file name to it, and Run and Open Folder create it before use.
    ''' </summary>
    Private Const SFDIR As String = "\StrategyFinder"
    ''' <summary>
    ''' One section name serves both the profile INI and the .sfs files. CSearchSettings writes its
    ''' keys into the same section, so its key names must not clash with the form's (Strategy,
    ''' OutputFile, NumParams, Param0 and so on).
    ''' </summary>
    Friend Const INI_SECT As String = "StrategyFinder"
    ''' <summary>
    ''' Names a statistics column, the first sort key of the DataView and the default output of both
    ''' graphs.
    ''' </summary>
    Friend Const COL_FITNESS As String = "Fitness"
    Friend Const COL_PARAMETERS As String = "Parameters"
    ''' <summary>
    ''' Passed as the second CIni argument when reading or writing .sfs files, where the profile INI
    ''' passes "Ini".
    ''' </summary>
    Private Const SETTINGS_TABLE As String = "StrategyFinder"

    ''' <summary>The statistics columns of the grid (also the graphs' outputs), after Iteration and Parameters.</summary>
    Private Shared ReadOnly masStatColumns() As String = {"BT NT", "BT HR", "BT PPT", "BT ROI", "BT WDD", "BT ROI / WDD", "BT Avg Win", "BT Avg Loss", "BT Avg Win / Avg Loss", "BT St Dev", _
        "FT NT", "FT HR", "FT PPT", "FT ROI", "FT WDD", "FT ROI / WDD", "FT Avg Win", "FT Avg Loss", "FT Avg Win / Avg Loss", "FT St Dev", "FT/BT Deviation", COL_FITNESS}

    ''' <summary>
    ''' Nothing when goVote is not a CStrategyManager. In that case the timeframe and strategy lists
    ''' and mcolList stay empty, and Run refuses to start.
    ''' </summary>
    Private moStrategyMgr As OTVotingEngine2008.CStrategyManager
    ''' <summary>
    ''' Created on the first Run that needs it and reused by later runs.
    ''' </summary>
    Private moOT As IOTWalkForward
    ''' <summary>
    ''' Empty when no profile database is open; the profile INI is then neither read in Initialize
    ''' nor written by Run or on closing.
    ''' </summary>
    Private msProfilePath As String = ""
    Private msProfileName As String = ""
    Private msResultsPath As String = ""
    Private mtSettings As TypeAnalyzeSettings
    ''' <summary>
    ''' Nested lists filled by GetParameterList, with a top list that compares keys
    ''' case-insensitively. The top key is a strategy name and inner keys are path parts. A leaf
    ''' (any value that is not a SortedList) is cast to enuFieldType by PickParameter.
    ''' </summary>
    Private mcolList As SortedList

    ''' <summary>
    ''' The searched parameters. Their order is shared by lstExperiment's items, the parameter
    ''' columns of the results table and the values AddResult reads from each parameter string, so
    ''' every change must keep these aligned.
    ''' </summary>
    Private mcolParams As New List(Of CParam)
    ''' <summary>
    ''' Replaced by a new instance when the Search Settings dialog is confirmed, never edited in
    ''' place, so Cancel leaves it as it was.
    ''' </summary>
    Private moSettings As New CSearchSettings
    Private mdtStatistics As DataTable
    Private mdvStatistics As DataView
    Private moGridStatistics As CGrid
    ''' <summary>
    ''' Raises Progress during a run. It is kept afterwards so Create Strategy can work on the last
    ''' run.
    ''' </summary>
    Private WithEvents moExperiment As CExperiment
    Private mbRunning As Boolean
    ''' <summary>
    ''' Read by the wait loop at the end of the Progress handler; cleared by Stop and by closing
    ''' during a run.
    ''' </summary>
    Private mbPaused As Boolean
    ''' <summary>
    ''' Set when a run starts. Progress divides the elapsed time by the number of candidates done to
    ''' estimate the time left.
    ''' </summary>
    Private mdStartTime As Date

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Escape reaches the form (frmStrategyFinder_KeyDown) from whichever control has the focus.
        Me.KeyPreview = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

#Region "Initialize"

    ''' <summary>Fills the form from the open profile (goVote's strategies, its timeframes, its INI).</summary>
    Public Sub Initialize()
        ' TryCast yields Nothing rather than throwing when goVote is of another type.
        moStrategyMgr = TryCast(OTUtility2008.modMain.goVote, OTVotingEngine2008.CStrategyManager)
        If OTUtility2008.modMain.goProfile IsNot Nothing Then msProfileName = OTUtility2008.modMain.goProfile.Name
        ' The open profile's database, as the program opened it.
        msProfilePath = If(OTUtility2008.modMain.goGlobals.gdbProfile Is Nothing, "", OTUtility2008.modMain.goGlobals.gdbProfile.Name)
        ' Without an open results database, the path is built from the profile name. For example,
        ' a profile named Demo gives AppPath\Profiles\Demo followed by RESULTS_EXT.
        If OTUtility2008.modUtility.goDBResults() IsNot Nothing Then
            msResultsPath = OTUtility2008.modUtility.goDBResults().Name
        Else
            msResultsPath = OTUtility2008.modAppUtils.AppPath & "\Profiles\" & msProfileName & OTUtility2008.modMain.RESULTS_EXT
        End If
        mtSettings = New TypeAnalyzeSettings

        cmbShape.Items.Clear()
        cmbShape.Items.AddRange(New Object() {TL("Circle"), TL("Square"), TL("Diamond"), TL("Cross")})
        cmbShape.SelectedIndex = 0
        ' Selects the fourth size entry; Draw2D turns index 3 into a marker half-width of (3 + 1)
        ' * 1.5 = 6 pixels.
        cmbSize.SelectedIndex = 3
        cmbStyle.Items.Clear()
        cmbStyle.Items.AddRange(New Object() {TL("Points"), TL("Bars")})
        cmbStyle.DropDownStyle = ComboBoxStyle.DropDownList
        cmbStyle.SelectedIndex = 0
        lbl3dColor1.BackColor = Color.Blue
        lbl3dColor2.BackColor = Color.Red
        cmbOutput.Items.Clear()
        ' Both output lists hold exactly the statistics column names, so their text can serve as a
        ' DataView column name in ColumnValues.
        cmbOutput.Items.AddRange(masStatColumns)
        cmb3DOutput.Items.Clear()
        cmb3DOutput.Items.AddRange(masStatColumns)
        cmbOutput.SelectedItem = COL_FITNESS
        cmb3DOutput.SelectedItem = COL_FITNESS

        ' Filled before LoadUI so the saved SimulationMethod index can be checked against the
        ' number of methods.
        InitPortfolioSimulation()
        If moStrategyMgr IsNot Nothing Then
            InitTimeFrames()
            InitStrategies()
            ' Built only when a strategy manager exists; PickParameter checks it for Nothing.
            mcolList = New SortedList(New CaseInsensitiveComparer)
            moStrategyMgr.GetParameterList(mcolList)
        End If

        ' Built before LoadUI fills mcolParams, so the table has only its statistics columns.
        ' Parameter columns and the graphs' parameter lists appear once Run rebuilds the table.
        InitializeDataTable()
        ' Runs after the strategy and timeframe lists are filled, because LoadUI selects a saved
        ' entry only when the list contains it.
        If msProfilePath <> "" Then LoadUI(New CIni(msProfilePath, "Ini"))

        TranslateForm()
        ' Puts the buttons and frames into their idle state and clears mbRunning.
        SetRunState(False)
        sbMainStatus.Panels(0).Text = TL("Ready.")
        sbMainStatus.Panels(1).Text = ""
        ShowPermutations()
    End Sub

    Private Sub InitStrategies()
        Dim asNames() As String = Nothing
        cmbStrategy.Items.Clear()
        ' GetStrategyNames fills the array by reference; if it comes back as Nothing, the list
        ' stays empty.
        moStrategyMgr.GetStrategyNames(asNames)
        If asNames Is Nothing Then Exit Sub
        For Each sName As String In asNames
            cmbStrategy.Items.Add(sName)
        Next
    End Sub

    Private Sub InitTimeFrames()
        Dim aePeriodicity() As enuPeriodicity = Nothing
        Dim anCompression() As Short = Nothing
        Dim i As Integer
        cmbTimeFrame.Items.Clear()
        ' Periodicities and compressions come back as parallel arrays with matching indexes.
        moStrategyMgr.PCArrays(aePeriodicity, anCompression)
        If aePeriodicity Is Nothing Then Exit Sub
        For i = 0 To UBound(aePeriodicity)
            ' Only timeframes whose period has Analyze set are offered. The description uses
            ' cpdDefault, the same kind LoadUI builds and SaveUI and NewExperiment parse back with
            ' GetTimeframe; using another kind in one of these places would stop selections from
            ' matching.
            If moStrategyMgr.Period(aePeriodicity(i), anCompression(i)).Analyze Then
                cmbTimeFrame.Items.Add(CPeriod.GetDescription(aePeriodicity(i), anCompression(i), CPeriod.enuCPeriodDescription.cpdDefault))
            End If
        Next
    End Sub

    ''' <summary>The portfolio simulation methods, whose statistics a search can read.</summary>
    Private Sub InitPortfolioSimulation()
        Dim oEquity As New OTReportingEngine2008.CEquity
        cmbPortfolioSimulation.Items.Clear()
        ' The combo index equals the method's position in SimulationMethods. NewExperiment passes
        ' that index as SimulationMethod, or -1 when the performance report is chosen.
        For Each oMethod As CSimulationMethodBase In oEquity.SimulationMethods
            cmbPortfolioSimulation.Items.Add(oMethod.Name)
        Next
        If cmbPortfolioSimulation.Items.Count > 0 Then cmbPortfolioSimulation.SelectedIndex = 0
        optPortfolioSimulation.Checked = True
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Strategy Finder")
        tabSettings.Text = TL("Settings")
        tabOutput.Text = TL("Output")
        tabGraph2D.Text = TL("2D Graph")
        tabGraph3D.Text = TL("3D Graph")
        cmdRun.Text = TL("&Run")
        cmdStop.Text = TL("&Stop")
        ' The Pause caption follows mbPaused, so translating during a pause still shows Resume.
        cmdPause.Text = IIf(mbPaused, TL("&Resume"), TL("&Pause"))
        cmdLoad.Text = TL("Load")
        cmdSaveAs.Text = TL("Copy")
        ToolTip1.SetToolTip(cmdLoad, TL("Load Strategy Finder settings from a file."))
        ToolTip1.SetToolTip(cmdSaveAs, TL("Save a copy of these settings to a file."))
        ToolTip1.SetToolTip(cmdEditSettings, TL("Fast search, ranking and constraint settings."))
    End Sub

#End Region

#Region "Settings: load and save"

    ''' <summary>
    ''' Disposes the CIni it is given in its Finally block, so each caller passes a new one. The
    ''' strategy, timeframe and simulation lists must be filled first, since saved values are
    ''' selected only if present.
    ''' </summary>
    Private Sub LoadUI(ByVal oIni As CIni)
        Dim nParams As Integer
        Dim i As Integer
        Dim oParam As CParam
        Dim sSel As String

        Try
            txtOutputFile.Text = oIni.LoadData(INI_SECT, "OutputFile", txtOutputFile.Text)
            chkAppendToFile.Checked = oIni.LoadData(INI_SECT, "AppendToFile", chkAppendToFile.Checked)
            sSel = oIni.LoadData(INI_SECT, "Strategy", "")
            ' Selecting the strategy fires cmbStrategy_SelectedIndexChanged, which drops
            ' parameters of other strategies. The parameters are therefore read only afterwards,
            ' so the handler cannot remove the ones just loaded.
            If cmbStrategy.Items.Contains(sSel) Then cmbStrategy.SelectedItem = sSel
            ' The saved periodicity and compression (daily and 1 when absent) are turned back into
            ' a description to find the matching entry. If that timeframe is not analyzed in this
            ' profile, the current selection stays.
            sSel = CPeriod.GetDescription(CType(oIni.LoadData(INI_SECT, "Periodicity", CInt(enuPeriodicity.pePeriodicity_Daily)), enuPeriodicity), _
                CShort(oIni.LoadData(INI_SECT, "Compression", 1)), CPeriod.enuCPeriodDescription.cpdDefault)
            If cmbTimeFrame.Items.Contains(sSel) Then cmbTimeFrame.SelectedItem = sSel
            If oIni.LoadData(INI_SECT, "Exhaustive", True) Then optExhaustive.Checked = True Else optGA.Checked = True
            If oIni.LoadData(INI_SECT, "PerformanceReport", False) Then optPerformanceStats.Checked = True Else optPortfolioSimulation.Checked = True
            i = oIni.LoadData(INI_SECT, "SimulationMethod", 0)
            ' An index outside the list leaves the selection unchanged; this includes -1, which
            ' SaveUI writes when nothing was selected.
            If i >= 0 And i < cmbPortfolioSimulation.Items.Count Then cmbPortfolioSimulation.SelectedIndex = i
            lbl3dColor1.BackColor = oIni.LoadData(INI_SECT, "3DColor1", lbl3dColor1.BackColor)
            lbl3dColor2.BackColor = oIni.LoadData(INI_SECT, "3DColor2", lbl3dColor2.BackColor)
            moSettings.Load(oIni, INI_SECT)

            mcolParams.Clear()
            ' Parameters are stored as Param0 to Param(NumParams - 1). Paths with fewer than three
            ' parts are skipped, matching the shortest path AddToExperiment handles: "S\1" is
            ' dropped, "S\1\Period" is kept.
            nParams = oIni.LoadData(INI_SECT, "NumParams", 0)
            For i = 0 To nParams - 1
                oParam = New CParam
                oParam.Load(oIni, INI_SECT, "Param" & i)
                If UBound(oParam.asParam) >= 2 Then mcolParams.Add(oParam)
            Next
            ' Only the list is refreshed here; callers update the permutation count themselves.
            RefreshParamList()
        Finally
            oIni.Dispose()
        End Try
    End Sub

    Private Sub SaveUI(ByVal oIni As CIni)
        Dim eCPeriodicity As enuPeriodicity
        Dim nCPCompression As Short
        Dim i As Integer

        Try
            ' The section is cleared first so nothing from an earlier save lingers, e.g. Param3
            ' and Param4 after the list shrank from five parameters to three. CSearchSettings
            ' rewrites its own keys below.
            oIni.DeleteSection(INI_SECT)
            oIni.SaveData(INI_SECT, "Strategy", cmbStrategy.Text)
            oIni.SaveData(INI_SECT, "OutputFile", txtOutputFile.Text)
            oIni.SaveData(INI_SECT, "AppendToFile", chkAppendToFile.Checked)
            ' With no timeframe selected these keys are left out, and LoadUI then falls back to
            ' daily with compression 1.
            If cmbTimeFrame.Text <> "" Then
                CPeriod.GetTimeframe(cmbTimeFrame.Text, CPeriod.enuCPeriodDescription.cpdDefault, eCPeriodicity, nCPCompression)
                oIni.SaveData(INI_SECT, "Periodicity", CInt(eCPeriodicity))
                oIni.SaveData(INI_SECT, "Compression", CInt(nCPCompression))
            End If
            oIni.SaveData(INI_SECT, "Exhaustive", optExhaustive.Checked)
            oIni.SaveData(INI_SECT, "PerformanceReport", optPerformanceStats.Checked)
            ' Writes -1 when no method is selected; LoadUI ignores an index out of range.
            oIni.SaveData(INI_SECT, "SimulationMethod", cmbPortfolioSimulation.SelectedIndex)
            oIni.SaveData(INI_SECT, "3DColor1", lbl3dColor1.BackColor)
            oIni.SaveData(INI_SECT, "3DColor2", lbl3dColor2.BackColor)
            moSettings.Save(oIni, INI_SECT)
            oIni.SaveData(INI_SECT, "NumParams", mcolParams.Count)
            For i = 0 To mcolParams.Count - 1
                mcolParams(i).Save(oIni, INI_SECT, "Param" & i)
            Next
        Finally
            oIni.Dispose()
        End Try
    End Sub

    Private Sub cmdLoad_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdLoad.Click
        Dim sStack As String = String.Empty
        Try
            OpenFileDialog1.Filter = TL("Strategy Finder settings") & " (*." & Strategyform.SF_SETTINGS_EXT & ")|*." & Strategyform.SF_SETTINGS_EXT & "|" & TL("All files") & " (*.*)|*.*"
            OpenFileDialog1.FileName = ""
            ' Loads into the form only; the profile INI takes these values on the next Run or on
            ' close. If the file's strategy is not in this profile, nothing is selected and the
            ' file's parameters stay in the list.
            If OpenFileDialog1.ShowDialog(Me) = DialogResult.OK Then
                LoadUI(New CIni(OpenFileDialog1.FileName, SETTINGS_TABLE))
                ShowPermutations()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveAs.Click
        Dim sStack As String = String.Empty
        Try
            SaveFileDialog1.Filter = TL("Strategy Finder settings") & " (*." & Strategyform.SF_SETTINGS_EXT & ")|*." & Strategyform.SF_SETTINGS_EXT
            SaveFileDialog1.DefaultExt = Strategyform.SF_SETTINGS_EXT
            ' Writes a copy only; the form keeps reading from and saving to the profile INI.
            If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then
                SaveUI(New CIni(SaveFileDialog1.FileName, SETTINGS_TABLE))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdEditSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditSettings.Click
        Dim sStack As String = String.Empty
        Dim frm As New Form
        Dim oGrid As New PropertyGrid
        Dim oOK As New Button
        Dim oCancel As New Button
        Dim oCopy As New CSearchSettings
        Dim sError As String
        Try
            ' The settings are copied through this CIni: Save from moSettings, then Load into
            ' oCopy. The grid edits only oCopy, so Cancel or closing the dialog leaves moSettings
            ' unchanged.
            Dim oIni As New CIni
            moSettings.Save(oIni, INI_SECT)
            oCopy.Load(oIni, INI_SECT)
            frm.Text = TL("Search Settings")
            frm.ClientSize = New Size(360, 380)
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            oGrid.SetBounds(8, 8, 344, 328)
            oGrid.SelectedObject = oCopy
            oOK.SetBounds(196, 346, 75, 24) : oOK.Text = TL("&OK") : oOK.DialogResult = DialogResult.OK
            oCancel.SetBounds(277, 346, 75, 24) : oCancel.Text = TL("&Cancel") : oCancel.DialogResult = DialogResult.Cancel
            frm.Controls.AddRange(New Control() {oGrid, oOK, oCancel})
            frm.AcceptButton = oOK
            frm.CancelButton = oCancel
            ' OK with invalid values shows the reason and reopens the dialog with the edits still
            ' in oCopy. Only a copy that passes Validate replaces moSettings.
            Do While frm.ShowDialog(Me) = DialogResult.OK
                sError = oCopy.Validate()
                If sError = "" Then
                    moSettings = oCopy
                    Exit Do
                End If
                MsgBox(sError, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            Loop
            frm.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdOpenFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOpenFolder.Click
        Dim sStack As String = String.Empty
        Try
            ' Created first so the folder exists to open even before any run; CreateDirectory does
            ' nothing when it already exists.
            System.IO.Directory.CreateDirectory(OTUtility2008.modAppUtils.AppPath & SFDIR)
            System.Diagnostics.Process.Start(OTUtility2008.modAppUtils.AppPath & SFDIR)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    ''' <summary>Escape stops a running search, else closes the window.</summary>
    Private Sub frmStrategyFinder_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' While a search runs, Escape acts like Stop instead of closing the window.
        If e.KeyCode <> Keys.Escape Then Exit Sub
        e.Handled = True
        If mbRunning Then
            cmdStop_Click(cmdStop, EventArgs.Empty)
        Else
            Close()
        End If
    End Sub

    Private Sub frmStrategyFinder_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Dim sStack As String = String.Empty
        Try
            ' Closing during a run is refused and turned into a stop request instead.
            If mbRunning Then
                ' The search stops after the candidate it is running; the window closes then.
                moExperiment.Stopped = True
                mbPaused = False
                e.Cancel = True
                Exit Sub
            End If
            ' The last settings go into the profile INI when the window closes outside a run.
            If msProfilePath <> "" Then SaveUI(New CIni(msProfilePath, "Ini"))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

#End Region

#Region "Parameters"

    ''' <summary>
    ''' Rebuilt from mcolParams so that list indexes equal parameter indexes.
    ''' </summary>
    Private Sub RefreshParamList()
        lstExperiment.Items.Clear()
        For Each oParam As CParam In mcolParams
            lstExperiment.Items.Add(ParamDescription(oParam))
        Next
    End Sub

    ''' <summary>
    ''' Examples: a fixed number gives "S\1\Period: 14" and a range gives "S\1\Period: 5 -&gt; 20
    ''' (5)". A searched true/false shows True/False, and a fixed one shows True or False from
    ''' fValue &lt;&gt; 0.
    ''' </summary>
    Friend Shared Function ParamDescription(ByVal oParam As CParam) As String
        Dim sPath As String = Join(oParam.asParam, "\")
        If oParam.nType = enuFieldType.TrueFalseField Then
            If oParam.fMin <> oParam.fMax Then Return sPath & ":  True/False"
            Return sPath & ": " & CStr(oParam.fValue <> 0)
        End If
        If oParam.fMin = oParam.fMax Then Return sPath & ": " & oParam.fValue
        Return sPath & ": " & oParam.fMin & " -> " & oParam.fMax & " (" & oParam.fIncrement & ")"
    End Function

    Private Sub ShowPermutations()
        ' The count is the product of NumSteps + 1 over all parameters; parameters with 3 and 1
        ' steps give 4 * 2 = 8. A Double is used so large products do not overflow. With no
        ' parameters, 0 is shown instead of the empty product 1.
        Dim fCount As Double = 1
        For Each oParam As CParam In mcolParams
            fCount *= oParam.NumSteps + 1
        Next
        sbMainStatus.Panels(2).Text = TL("Strategy Permutations: ") & IIf(mcolParams.Count = 0, 0, fCount)
    End Sub

    ''' <summary>
    ''' Adds one searchable setting to oExperiment, by the depth of its path
    ''' (strategy\id[\section[\step[\condition]]][\name1]\name2): a fixed value, a fixed true/false, or a
    ''' range (true/false searched as -1 to 0 step 1).
    ''' </summary>
    Friend Shared Sub AddToExperiment(ByVal oExperiment As CExperiment, ByVal oParam As CParam)
        Dim s() As String = oParam.asParam
        Dim bBool As Boolean = (oParam.nType = enuFieldType.TrueFalseField)
        Dim bFixed As Boolean = (oParam.fMin = oParam.fMax)
        Dim fMin As Single = oParam.fMin
        Dim fMax As Single = oParam.fMax
        Dim fInc As Single = oParam.fIncrement
        Dim fVal As Single = oParam.fValue
        Dim bVal As Boolean = (oParam.fValue <> 0)

        ' The path length, 3 to 7 parts, picks the CExperiment.Add overload; any other length adds
        ' nothing. A fixed true/false passes a Boolean and a fixed number passes fValue. A range
        ' passes min, max and increment, e.g. "S\1\Period" from 5 to 20 step 5 becomes Add("S",
        ' "1", "Period", 5, 20, 5).
        Select Case s.Length
            Case 3
                If bFixed And bBool Then
                    oExperiment.Add(s(0), s(1), s(2), bVal)
                ElseIf bFixed Then
                    oExperiment.Add(s(0), s(1), s(2), fVal)
                Else
                    oExperiment.Add(s(0), s(1), s(2), fMin, fMax, fInc)
                End If
            Case 4
                If bFixed And bBool Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), bVal)
                ElseIf bFixed Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), fVal)
                Else
                    oExperiment.Add(s(0), s(1), s(2), s(3), fMin, fMax, fInc)
                End If
            Case 5
                If bFixed And bBool Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), bVal)
                ElseIf bFixed Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), fVal)
                Else
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), fMin, fMax, fInc)
                End If
            Case 6
                If bFixed And bBool Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), bVal)
                ElseIf bFixed Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), fVal)
                Else
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), fMin, fMax, fInc)
                End If
            Case 7
                If bFixed And bBool Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), s(6), bVal)
                ElseIf bFixed Then
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), s(6), fVal)
                Else
                    oExperiment.Add(s(0), s(1), s(2), s(3), s(4), s(5), s(6), fMin, fMax, fInc)
                End If
        End Select
    End Sub

    ''' <summary>Asks for a parameter of the chosen strategy in a tree; returns its path and type.</summary>
    Private Function PickParameter(ByRef sPath As String, ByRef eType As enuFieldType) As Boolean
        Dim frm As New Form
        Dim oTree As New TreeView
        Dim oOK As New Button
        Dim oCancel As New Button
        Dim oNode As TreeNode
        Dim oItem As Object

        ' The strategy must be a key of mcolList, compared case-insensitively; otherwise there is
        ' no tree to show.
        If mcolList Is Nothing OrElse cmbStrategy.Text = "" OrElse Not mcolList.Contains(cmbStrategy.Text) Then
            MsgBox(TL("No strategy selected!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            Return False
        End If
        frm.Text = TL("Add Parameter")
        frm.ClientSize = New Size(360, 400)
        frm.StartPosition = FormStartPosition.CenterParent
        frm.FormBorderStyle = FormBorderStyle.SizableToolWindow
        oTree.SetBounds(8, 8, 344, 350)
        oTree.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        oTree.PathSeparator = "\"
        oOK.SetBounds(196, 366, 75, 24) : oOK.Text = TL("&OK") : oOK.DialogResult = DialogResult.OK
        oCancel.SetBounds(277, 366, 75, 24) : oCancel.Text = TL("&Cancel") : oCancel.DialogResult = DialogResult.Cancel
        oOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        oCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        frm.Controls.AddRange(New Control() {oTree, oOK, oCancel})
        frm.AcceptButton = oOK
        frm.CancelButton = oCancel
        ' The root node is the strategy name, so a node's FullPath starts with the same key that
        ' FindListItem looks up first in mcolList.
        oNode = oTree.Nodes.Add(cmbStrategy.Text)
        AddTreeNodes(CType(mcolList(cmbStrategy.Text), SortedList), oNode.Nodes)
        oNode.Expand()
        ' The chosen node's path, kept as it is chosen: the tree forgets its selection once the dialog closes (Mono).
        Dim sSelected As String = Nothing
        AddHandler oTree.AfterSelect, Sub(sender As Object, e As TreeViewEventArgs) sSelected = e.Node.FullPath

        Try
            ' OK on a node that is not a leaf, or whose path has fewer than three parts, shows the
            ' message and reopens the dialog. Only Cancel or a valid leaf leaves the loop.
            Do While frm.ShowDialog(Me) = DialogResult.OK
                If sSelected IsNot Nothing Then
                    sPath = sSelected
                    oItem = FindListItem(mcolList, sPath.Split("\"c))
                    If oItem IsNot Nothing AndAlso Not TypeOf oItem Is SortedList AndAlso UBound(sPath.Split("\"c)) >= 2 Then
                        ' The leaf value itself is the field's type.
                        eType = CType(oItem, enuFieldType)
                        Return True
                    End If
                End If
                MsgBox(TL("This is not a settable parameter."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            Loop
        Finally
            frm.Dispose()
        End Try
        Return False
    End Function

    Private Shared Sub AddTreeNodes(ByVal colList As SortedList, ByVal oNodes As TreeNodeCollection)
        Dim oNode As TreeNode
        ' Recurses into every nested list. SortedList keys come out in comparer order, so each
        ' level of the tree is sorted.
        For Each sKey As String In colList.Keys
            oNode = oNodes.Add(sKey)
            If TypeOf colList(sKey) Is SortedList Then AddTreeNodes(CType(colList(sKey), SortedList), oNode.Nodes)
        Next
    End Sub

    ''' <summary>The item at a path of the nested parameter lists, or Nothing.</summary>
    Friend Shared Function FindListItem(ByVal colList As SortedList, ByVal asPath() As String) As Object
        ' Starts at the top list, so asPath(0) is a strategy name. {"S", "1", "Period"} descends
        ' three times and returns what is stored under Period. A missing key, or a path that runs
        ' past a leaf, returns Nothing; an empty path returns colList itself.
        Dim oItem As Object = colList
        For Each sKey As String In asPath
            If Not TypeOf oItem Is SortedList OrElse Not CType(oItem, SortedList).Contains(sKey) Then Return Nothing
            oItem = CType(oItem, SortedList)(sKey)
        Next
        Return oItem
    End Function

    ''' <summary>Asks for the values of a parameter (OTStrategyFinder2008's dialog); False when cancelled.</summary>
    Private Function AskValues(ByVal oParam As CParam) As Boolean
        ' Writes the answer into oParam itself, which is why cmdEditParam passes a clone. On
        ' Cancel it returns before any field is changed.
        Dim oDlg As New frmParamValues
        Dim bFixed As Boolean
        Dim bValue As Boolean
        Dim fDefault, fMin, fMax, fIncrement As Single
        Dim bBool As Boolean = (oParam.nType = enuFieldType.TrueFalseField)

        Try
            ' The dialog is given the last path part as the parameter's name.
            oDlg.Initialize(oParam.asParam(UBound(oParam.asParam)), bBool)
            If oDlg.ShowDialog(Me) <> DialogResult.OK Then Return False
            If bBool Then
                oDlg.GetValues(bFixed, bValue)
                If bFixed Then
                    ' True is stored as -1 and False as 0, the same values AddResult uses for the
                    ' strings True and False.
                    oParam.fValue = IIf(bValue, -1, 0)
                    oParam.fMin = oParam.fValue
                    oParam.fMax = oParam.fValue
                    oParam.fIncrement = 1
                Else
                    ' A searched true/false becomes the range -1 to 0 with step 1, starting at -1.
                    oParam.fMin = -1
                    oParam.fMax = 0
                    oParam.fIncrement = 1
                    oParam.fValue = -1
                End If
            Else
                oDlg.GetValues(bFixed, fDefault, fMin, fMax, fIncrement)
                ' A fixed value is stored as a range of zero width, which is how ParamDescription
                ' and AddToExperiment recognise it.
                If bFixed Then
                    oParam.fValue = fDefault
                    oParam.fMin = fDefault
                    oParam.fMax = fDefault
                    oParam.fIncrement = 1
                Else
                    oParam.fMin = fMin
                    oParam.fMax = fMax
                    oParam.fIncrement = fIncrement
                    ' A range starts at its minimum.
                    oParam.fValue = fMin
                End If
            End If
            Return True
        Finally
            oDlg.Dispose()
        End Try
    End Function

    Private Sub cmdAddParam_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddParam.Click
        Dim sStack As String = String.Empty
        Dim sPath As String = ""
        Dim eType As enuFieldType
        Dim oParam As CParam
        Try
            If Not PickParameter(sPath, eType) Then Exit Sub
            oParam = New CParam
            oParam.asParam = sPath.Split("\"c)
            ' A boolean field becomes a true/false parameter; every other field type is treated as
            ' numeric.
            oParam.nType = IIf(eType = enuFieldType.otBoolean, enuFieldType.TrueFalseField, enuFieldType.NumericField)
            If AskValues(oParam) Then
                ' Added to both the list and the listbox together, so both keep the same index.
                mcolParams.Add(oParam)
                lstExperiment.Items.Add(ParamDescription(oParam))
                ShowPermutations()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdEditParam_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditParam.Click
        Dim sStack As String = String.Empty
        Dim nIndex As Integer = lstExperiment.SelectedIndex
        Dim oParam As CParam
        Try
            If nIndex < 0 Then
                MsgBox(TL("Select one variable to edit!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub
            End If
            ' Works on the object Clone returns and stores it only when the dialog is confirmed,
            ' so Cancel leaves the original untouched.
            oParam = mcolParams(nIndex).Clone
            If AskValues(oParam) Then
                mcolParams(nIndex) = oParam
                lstExperiment.Items(nIndex) = ParamDescription(oParam)
                ShowPermutations()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdDeleteParam_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDeleteParam.Click
        Dim sStack As String = String.Empty
        Dim nIndex As Integer = lstExperiment.SelectedIndex
        Try
            If nIndex < 0 Then
                MsgBox(TL("Select one variable to delete!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub
            End If
            ' Removed at the same index from both collections to keep them aligned.
            mcolParams.RemoveAt(nIndex)
            lstExperiment.Items.RemoveAt(nIndex)
            ShowPermutations()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClear.Click
        mcolParams.Clear()
        lstExperiment.Items.Clear()
        ShowPermutations()
    End Sub

    Private Sub cmbStrategy_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbStrategy.SelectedIndexChanged
        ' The parameters belong to one strategy: those of another strategy are dropped.
        mcolParams.RemoveAll(Function(p As CParam) String.Compare(p.asParam(0), cmbStrategy.Text, True) <> 0)
        RefreshParamList()
        ShowPermutations()
    End Sub

    Private Sub optOutput_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optPortfolioSimulation.CheckedChanged, optPerformanceStats.CheckedChanged
        ' The method list matters only for portfolio simulation; otherwise NewExperiment sends -1.
        cmbPortfolioSimulation.Enabled = optPortfolioSimulation.Checked
    End Sub

#End Region

#Region "Run"

    ''' <summary>
    ''' Returns True only when every check passes. The first failure found is the one reported, and
    ''' bSilent suppresses the message box. The form's own checks come first, then
    ''' CSearchSettings.Validate.
    ''' </summary>
    Private Function ValidateUI(ByVal bSilent As Boolean) As Boolean
        Dim sError As String = ""
        If cmbStrategy.SelectedIndex < 0 Then
            sError = TL("No strategy selected!")
        ElseIf cmbTimeFrame.SelectedIndex < 0 Then
            sError = TL("No timeframe selected!")
        ElseIf mcolParams.Count = 0 Then
            sError = TL("No parameters were added for Strategy Finder to search")
        ElseIf txtOutputFile.Text.Trim = "" Then
            sError = TL("No output file given!")
        Else
            sError = moSettings.Validate()
        End If
        If sError <> "" And Not bSilent Then MsgBox(sError, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
        Return sError = ""
    End Function

    ''' <summary>A CExperiment set up from the form (parameters, search, ranking, output).</summary>
    Friend Function NewExperiment() As CExperiment
        Dim oExperiment As New CExperiment
        Dim eCPeriodicity As enuPeriodicity
        Dim nCPCompression As Short

        oExperiment.Strategy = cmbStrategy.Text
        If cmbTimeFrame.Text <> "" Then
            CPeriod.GetTimeframe(cmbTimeFrame.Text, CPeriod.enuCPeriodDescription.cpdDefault, eCPeriodicity, nCPCompression)
            oExperiment.Periodicity = eCPeriodicity
            oExperiment.Compression = nCPCompression
        End If
        ' A file name "run.csv" gives AppPath\StrategyFinder\run.csv. Surrounding spaces are
        ' trimmed, just as ValidateUI trims when checking for an empty name.
        oExperiment.CSVOutputPath = OTUtility2008.modAppUtils.AppPath & SFDIR & "\" & txtOutputFile.Text.Trim
        oExperiment.AppendToFile = chkAppendToFile.Checked
        oExperiment.AllStrategies = moSettings.AllStrategies
        oExperiment.Exhaustive = optExhaustive.Checked
        oExperiment.PopulationSize = moSettings.PopulationSize
        oExperiment.Survivors = moSettings.Survivors
        oExperiment.MutationRate = moSettings.MutationRate
        oExperiment.Reinitialize = moSettings.Reinitialize
        ' The ranking measures are passed as their integer values.
        oExperiment.FitnessType = CInt(moSettings.Fitness)
        oExperiment.DeviationType = CInt(moSettings.Deviation)
        oExperiment.MinNumTrades = moSettings.MinTrades
        oExperiment.MaxDrawDown = moSettings.MaxDrawDown
        oExperiment.MaxDeviation = moSettings.MaxDeviation
        ' Passes the selected simulation method's index, or -1 for the performance report.
        oExperiment.SimulationMethod = IIf(optPortfolioSimulation.Checked, cmbPortfolioSimulation.SelectedIndex, -1)
        ' AddResult maps the values of each result's parameter string to the parameter columns in
        ' this same order.
        For Each oParam As CParam In mcolParams
            AddToExperiment(oExperiment, oParam)
        Next
        ' Called after all parameters are added; the Progress handler reads Permutations for the
        ' exhaustive time estimate.
        oExperiment.CalculateStrategyPermutations()
        Return oExperiment
    End Function

    ''' <summary>
    ''' The only place mbRunning changes. While a search runs, the settings frames, Load and Create
    ''' Strategy are disabled, so settings and parameters cannot be changed mid-search.
    ''' </summary>
    Private Sub SetRunState(ByVal bRunning As Boolean)
        mbRunning = bRunning
        cmdRun.Enabled = Not bRunning
        cmdStop.Enabled = bRunning
        cmdPause.Enabled = bRunning
        cmdCreateStrategy.Enabled = Not bRunning
        cmdLoad.Enabled = Not bRunning
        fraExperiment.Enabled = Not bRunning
        fraSearch.Enabled = Not bRunning
        fraOutputStatistics.Enabled = Not bRunning
        fraOtherSettings.Enabled = Not bRunning
    End Sub

    Private Sub cmdRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRun.Click
        Dim sStack As String = String.Empty
        Try
            Run()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            ' Resets the buttons when Run throws, including failures that occur before Run's own
            ' Finally block is entered.
            SetRunState(False)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Public Sub Run()
        ' The order matters: checks come first, then the analysis host. After that the settings
        ' are saved to the profile INI and the output folder is made. Finally the experiment and a
        ' fresh results table are built from the same parameter list.
        If Not ValidateUI(False) Then Exit Sub
        If moStrategyMgr Is Nothing Then
            MsgBox(TL("No profile with strategies is open."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            Exit Sub
        End If
        If moOT Is Nothing Then
            ' The main window's analysis host (walk-forward control), as OTCore2008's pattern tool gets it
            Try
                ' A late-bound creation. If it fails, the run is abandoned with a message and moOT
                ' stays Nothing, so the next Run tries again.
                moOT = CreateObject("OT2008.CCtrlWalkforward")
            Catch ex As Exception
                MsgBox(TL("The analysis host is not available: ") & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub
            End Try
        End If
        If msProfilePath <> "" Then SaveUI(New CIni(msProfilePath, "Ini"))
        System.IO.Directory.CreateDirectory(OTUtility2008.modAppUtils.AppPath & SFDIR)

        ' The table is rebuilt after the experiment so its parameter columns match the parameters
        ' just added; earlier results are dropped.
        moExperiment = NewExperiment()
        InitializeDataTable()
        mbPaused = False
        mdStartTime = Now
        SetRunState(True)
        sbMainStatus.Panels(0).Text = TL("Running Strategy Finder.")
        sbMainStatus.Panels(1).Text = ""
        Try
            ' The Finally block restores the idle state and shows Done once Execute returns or
            ' throws; meanwhile the form is updated from the Progress handler.
            moExperiment.Execute(moStrategyMgr, moOT, msProfileName, msResultsPath, mtSettings, enuTradeTypes.teNetProfit)
        Finally
            SetRunState(False)
            sbMainStatus.Panels(0).Text = TL("Done.")
            sbMainStatus.Panels(1).Text = ""
        End Try
    End Sub

    Private Sub cmdStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStop.Click
        ' Sets the experiment's Stopped flag; the pause loop in Progress also ends on it.
        If moExperiment IsNot Nothing Then moExperiment.Stopped = True
        mbPaused = False
        cmdPause.Text = TL("&Pause")
    End Sub

    Private Sub cmdPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPause.Click
        ' Only toggles the flag. The waiting happens in the Progress handler, after the current
        ' candidate has been added to the grid.
        mbPaused = Not mbPaused
        cmdPause.Text = IIf(mbPaused, TL("&Resume"), TL("&Pause"))
    End Sub

    Private Sub moExperiment_Progress(ByVal sDescription As String, ByVal sParam As String, ByVal oBT As CEquityStatistics, ByVal oFT As CEquityStatistics, ByVal fDeviation As Single, ByVal nIteration As Long, ByVal nGAIteration As Long) Handles moExperiment.Progress
        Dim fMinutes As Double

        ' Each candidate becomes one row, with the fitness the experiment reports as LastFitness.
        AddResult(sParam, oBT, oFT, fDeviation, nIteration, moExperiment.LastFitness)

        sbMainStatus.Panels(0).Text = TL("Strategies searched: ") & nIteration
        ' Average minutes per candidate: 10 minutes for 40 candidates gives 0.25, and Max avoids
        ' dividing by zero. An exhaustive search with 200 permutations shows (200 - 40) * 0.25 =
        ' 40 minutes remaining; a fast search shows 0.25 * 60 = 15 seconds per strategy.
        fMinutes = (Now - mdStartTime).TotalMinutes / System.Math.Max(nIteration, 1)
        If moExperiment.Exhaustive Then
            sbMainStatus.Panels(1).Text = CInt((moExperiment.Permutations - nIteration) * fMinutes) & TL(" minutes remaining.")
        Else
            sbMainStatus.Panels(0).Text &= TL("; GA Iterations: ") & nGAIteration
            sbMainStatus.Panels(1).Text = CInt(fMinutes * 60) & TL(" seconds per strategy.")
        End If
        ' The graphs redraw from the grown table, and Refresh paints now instead of waiting for
        ' the message loop.
        c1cOutput2D.Invalidate()
        c1cOutput3D.Invalidate()
        Me.Refresh()

        ' Pause: the search waits here, between two candidates, until Resume or Stop
        Do While mbPaused And Not moExperiment.Stopped
            ' DoEvents lets the Resume, Stop and Escape handlers run; the 50 ms sleep keeps the
            ' wait from spinning the processor.
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        Loop
    End Sub

#End Region

#Region "Output grid"

    ''' <summary>The results table: statistics, fitness, and one column per searched parameter.</summary>
    Private Sub InitializeDataTable()
        ' Columns: Iteration, Parameters, the statistics in masStatColumns, then one Single column
        ' per parameter in mcolParams order.
        Dim oParamCols As New List(Of String)
        mdtStatistics = New DataTable
        mdtStatistics.Columns.Add("Iteration", GetType(Integer))
        mdtStatistics.Columns.Add(COL_PARAMETERS, GetType(String))
        For Each sCol As String In masStatColumns
            mdtStatistics.Columns.Add(sCol, GetType(Single))
        Next
        cmbParam1.Items.Clear()
        cmb3DParam1.Items.Clear()
        cmb3DParam2.Items.Clear()
        For Each oParam As CParam In mcolParams
            Dim sName As String = oParam.ShortName
            ' Duplicate names get primes: two parameters named Period give Period and Period', and
            ' a parameter named Fitness becomes Fitness'. The graph lists get the same unique
            ' names, so they work as column names.
            Do While mdtStatistics.Columns.Contains(sName)
                sName &= "'"
            Loop
            mdtStatistics.Columns.Add(sName, GetType(Single))
            cmbParam1.Items.Add(sName)
            cmb3DParam1.Items.Add(sName)
            cmb3DParam2.Items.Add(sName)
        Next
        If cmbParam1.Items.Count > 0 Then cmbParam1.SelectedIndex = 0
        If cmb3DParam1.Items.Count > 0 Then cmb3DParam1.SelectedIndex = 0
        ' The 3D graph starts with two different parameters when there are at least two.
        If cmb3DParam2.Items.Count > 1 Then cmb3DParam2.SelectedIndex = 1 Else If cmb3DParam2.Items.Count > 0 Then cmb3DParam2.SelectedIndex = 0
        mdvStatistics = New DataView(mdtStatistics)
        ' Best fitness first; among equal fitness, the earlier iteration comes first.
        mdvStatistics.Sort = COL_FITNESS & " DESC, Iteration ASC"
        tdbStatistics.SetDataBinding(mdvStatistics, "", True)
        ' The grid wrapper is created once; later rebuilds only rebind the grid to the new view.
        If moGridStatistics Is Nothing Then moGridStatistics = New CGrid(tdbStatistics, CGrid.enuMultiSelect.None, True)
    End Sub

    Friend ReadOnly Property Statistics() As DataView
        Get
            Return mdvStatistics
        End Get
    End Property

    ''' <summary>Adds one candidate; the grid keeps the best fitness on top.</summary>
    Friend Sub AddResult(ByVal sParam As String, ByVal oBT As CEquityStatistics, ByVal oFT As CEquityStatistics, ByVal fDeviation As Single, ByVal nIteration As Long, ByVal fFitness As Single)
        ' Parameter values are placed by position: column 2 + 22 statistics + i. The order of
        ' mcolParams, the order of masStatColumns and the column layout of InitializeDataTable
        ' must therefore agree.
        Dim oRow As DataRow = mdtStatistics.NewRow
        Dim asValues() As String
        Dim i As Integer

        oRow("Iteration") = nIteration
        oRow(COL_PARAMETERS) = sParam
        AddStats(oRow, "BT ", oBT)
        AddStats(oRow, "FT ", oFT)
        oRow("FT/BT Deviation") = fDeviation
        oRow(COL_FITNESS) = fFitness
        ' The parameter string is split on comma plus space; "14, True, 2.5" sets three parameter
        ' columns to 14, -1 and 2.5. A non-numeric value leaves its cell null, and values beyond
        ' the parameter count are ignored.
        asValues = Split(sParam, ", ")
        For i = 0 To System.Math.Min(asValues.Length, mcolParams.Count) - 1
            Select Case asValues(i)
                Case "True" : oRow(2 + masStatColumns.Length + i) = -1
                Case "False" : oRow(2 + masStatColumns.Length + i) = 0
                Case Else : If IsNumeric(asValues(i)) Then oRow(2 + masStatColumns.Length + i) = CSng(asValues(i))
            End Select
        Next
        ' The sorted view places the new row by fitness, not at the end.
        mdtStatistics.Rows.Add(oRow)
    End Sub

    Private Shared Sub AddStats(ByVal oRow As DataRow, ByVal sPrefix As String, ByVal oStats As CEquityStatistics)
        ' A missing statistics object leaves all of that prefix's cells null, which the graphs
        ' read as NaN.
        If oStats Is Nothing Then Exit Sub
        oRow(sPrefix & "NT") = oStats.nNumberOfTrades
        ' Fractions become percentages: a ROI of 0.2 and a drawdown of 0.1 show as 20 and 10. The
        ' ROI / WDD ratio uses the raw fractions, 0.2 / 0.1 = 2, which is the same either way.
        ' With zero drawdown or zero average loss, the ratio cell stays null.
        oRow(sPrefix & "HR") = oStats.dblHR * 100
        oRow(sPrefix & "PPT") = oStats.fAvgGainPercent * 100
        oRow(sPrefix & "ROI") = oStats.fROI * 100
        oRow(sPrefix & "WDD") = oStats.fMaxDrawDownPercent * 100
        If oStats.fMaxDrawDownPercent <> 0 Then oRow(sPrefix & "ROI / WDD") = oStats.fROI / oStats.fMaxDrawDownPercent
        oRow(sPrefix & "Avg Win") = oStats.dblAvgWinDollar
        oRow(sPrefix & "Avg Loss") = oStats.dblAveLossDollar
        If oStats.dblAveLossDollar <> 0 Then oRow(sPrefix & "Avg Win / Avg Loss") = oStats.dblAvgWinDollar / oStats.dblAveLossDollar
        oRow(sPrefix & "St Dev") = oStats.fGainStandardDeviation
    End Sub

    Private Sub cmdConfigureGrid_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdConfigureGrid.Click
        Dim sStack As String = String.Empty
        Dim frm As New frmConfigureGrid
        Try
            frm.Initialize(tdbStatistics)
            If frm.ShowDialog(Me) = DialogResult.OK Then
                ' Each display column's visibility is set from the dialog's answer for its name.
                For Each oCol As C1.Win.C1TrueDBGrid.C1DisplayColumn In tdbStatistics.Splits(0).DisplayColumns
                    oCol.Visible = frm.GetValue(oCol.Name)
                Next
            End If
            frm.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub cmdCreateStrategy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCreateStrategy.Click
        Dim sStack As String = String.Empty
        Try
            ' Needs exactly one selected row and an experiment from an earlier run.
            If tdbStatistics.SelectedRows.Count <> 1 Or moExperiment Is Nothing Then
                MsgBox(TL("Select one record to create strategy for!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub
            End If
            ' The selected row index is looked up in the sorted view the grid is bound to, so it
            ' is the row the user sees. Its parameter string is passed to CreateStrategy.
            moExperiment.CreateStrategy(moStrategyMgr, CStr(mdvStatistics(tdbStatistics.SelectedRows(0))(COL_PARAMETERS)), msProfilePath, msResultsPath)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

#Region "Graphs"

    ''' <summary>
    ''' One value per row of the sorted view, with nulls as NaN. Arrays from different columns line
    ''' up by index, so a candidate's X, Y and Z share a position.
    ''' </summary>
    Private Function ColumnValues(ByVal sColumn As String) As Single()
        Dim afValues(mdvStatistics.Count - 1) As Single
        Dim i As Integer
        For i = 0 To mdvStatistics.Count - 1
            If IsDBNull(mdvStatistics(i)(sColumn)) Then afValues(i) = Single.NaN Else afValues(i) = CSng(mdvStatistics(i)(sColumn))
        Next
        Return afValues
    End Function

    ''' <summary>
    ''' NaN values are skipped. With no values, or only NaN, the range is 0 to 1. A single value is
    ''' widened by 1 on each side (all 5 gives 4 to 6), so callers never divide by zero.
    ''' </summary>
    Private Shared Sub Range(ByVal afValues() As Single, ByRef fMin As Single, ByRef fMax As Single)
        fMin = Single.MaxValue
        fMax = Single.MinValue
        For Each f As Single In afValues
            If Not Single.IsNaN(f) Then
                fMin = System.Math.Min(fMin, f)
                fMax = System.Math.Max(fMax, f)
            End If
        Next
        If fMin > fMax Then fMin = 0 : fMax = 1
        If fMin = fMax Then fMin -= 1 : fMax += 1
    End Sub

    ''' <summary>
    ''' fSize is the half-width; index 0, or no selection, draws a circle.
    ''' </summary>
    Private Sub DrawMarker(ByVal g As Graphics, ByVal oBrush As Brush, ByVal x As Single, ByVal y As Single, ByVal fSize As Single)
        Select Case cmbShape.SelectedIndex
            Case 1 : g.FillRectangle(oBrush, x - fSize, y - fSize, 2 * fSize, 2 * fSize)
            Case 2 : g.FillPolygon(oBrush, New PointF() {New PointF(x, y - fSize), New PointF(x + fSize, y), New PointF(x, y + fSize), New PointF(x - fSize, y)})
            Case 3
                Using oPen As New Pen(oBrush, 2)
                    g.DrawLine(oPen, x - fSize, y - fSize, x + fSize, y + fSize)
                    g.DrawLine(oPen, x - fSize, y + fSize, x + fSize, y - fSize)
                End Using
            Case Else : g.FillEllipse(oBrush, x - fSize, y - fSize, 2 * fSize, 2 * fSize)
        End Select
    End Sub

    ''' <summary>Output against one parameter: a point per candidate, and the average per parameter value.</summary>
    Friend Sub Draw2D(ByVal g As Graphics, ByVal oBounds As Rectangle)
        ' The plot leaves 50 pixels on the left for the Y labels and 30 below for the X label; Max
        ' keeps it at least 1 pixel wide and high.
        Dim oPlot As New Rectangle(oBounds.Left + 50, oBounds.Top + 10, System.Math.Max(oBounds.Width - 60, 1), System.Math.Max(oBounds.Height - 40, 1))
        Dim afX(), afY() As Single
        Dim fXMin, fXMax, fYMin, fYMax As Single
        Dim i As Integer
        Dim colAvg As New SortedList(Of Single, Single())
        Dim aoPoints As New List(Of PointF)
        Dim fSize As Single = (cmbSize.SelectedIndex + 1) * 1.5!

        g.DrawRectangle(Pens.Black, oPlot)
        If mdvStatistics Is Nothing OrElse cmbParam1.Text = "" OrElse cmbOutput.Text = "" Then Exit Sub
        afX = ColumnValues(cmbParam1.Text)
        afY = ColumnValues(cmbOutput.Text)
        Range(afX, fXMin, fXMax)
        Range(afY, fYMin, fYMax)
        g.DrawString(cmbParam1.Text & ": " & fXMin & " - " & fXMax, Me.Font, Brushes.Black, oPlot.Left, oPlot.Bottom + 4)
        g.DrawString(fYMax.ToString("0.##"), Me.Font, Brushes.Black, oBounds.Left, oPlot.Top)
        g.DrawString(fYMin.ToString("0.##"), Me.Font, Brushes.Black, oBounds.Left, oPlot.Bottom - 12)
        For i = 0 To afX.Length - 1
            If Single.IsNaN(afX(i)) Or Single.IsNaN(afY(i)) Then Continue For
            ' A linear mapping with Y flipped: with X from 5 to 20 and a plot 300 wide, X = 10
            ' lands 100 pixels from the left edge.
            DrawMarker(g, Brushes.Blue, oPlot.Left + (afX(i) - fXMin) / (fXMax - fXMin) * oPlot.Width, oPlot.Bottom - (afY(i) - fYMin) / (fYMax - fYMin) * oPlot.Height, fSize)
            ' The output's sum and count are collected per parameter value for the average line.
            If Not colAvg.ContainsKey(afX(i)) Then colAvg.Add(afX(i), New Single() {0, 0})
            colAvg(afX(i))(0) += afY(i)
            colAvg(afX(i))(1) += 1
        Next
        ' DrawLines needs at least two points, hence more than one distinct parameter value; the
        ' SortedList orders them left to right.
        If chkDisplayAvg.Checked AndAlso colAvg.Count > 1 Then
            For Each oPair As KeyValuePair(Of Single, Single()) In colAvg
                aoPoints.Add(New PointF(oPlot.Left + (oPair.Key - fXMin) / (fXMax - fXMin) * oPlot.Width, oPlot.Bottom - (oPair.Value(0) / oPair.Value(1) - fYMin) / (fYMax - fYMin) * oPlot.Height))
            Next
            g.DrawLines(Pens.Red, aoPoints.ToArray)
        End If
    End Sub

    ''' <summary>Output over two parameters, turned by the scroll bars (rotation, elevation), coloured from colour 1 (low) to 2 (high).</summary>
    Friend Sub Draw3D(ByVal g As Graphics, ByVal oBounds As Rectangle)
        Dim afX(), afY(), afZ() As Single
        Dim fXMin, fXMax, fYMin, fYMax, fZMin, fZMax As Single
        ' The scroll bar values are degrees and are converted to radians.
        Dim fRot As Double = hscRotate.Value * System.Math.PI / 180
        Dim fElev As Double = vscZAxis.Value * System.Math.PI / 180
        ' The normalised cube spans -1 to 1, so a side is 2 * fScale pixels, e.g. 200 for an area
        ' 320 pixels high.
        Dim fScale As Single = System.Math.Min(oBounds.Width, oBounds.Height) / 3.2!
        Dim oCenter As New PointF(oBounds.Left + oBounds.Width / 2.0!, oBounds.Top + oBounds.Height / 2.0!)
        Dim i As Integer
        Dim c1 As Color = lbl3dColor1.BackColor
        Dim c2 As Color = lbl3dColor2.BackColor
        Dim t As Single

        ' Turns the cube by fRot about the vertical axis, then tilts it by fElev; the minus is
        ' there because screen Y grows downward. At rotation and elevation 0, a point maps to
        ' (centre X + fScale * x, centre Y - fScale * z), so the y axis is seen edge-on.
        Dim Project As Func(Of Single, Single, Single, PointF) = _
            Function(x As Single, y As Single, z As Single) New PointF( _
                oCenter.X + fScale * CSng(x * System.Math.Cos(fRot) - y * System.Math.Sin(fRot)), _
                oCenter.Y - fScale * CSng(z * System.Math.Cos(fElev) - (x * System.Math.Sin(fRot) + y * System.Math.Cos(fRot)) * System.Math.Sin(fElev)))

        ' The base square and the vertical axis
        g.DrawPolygon(Pens.Gray, New PointF() {Project(-1, -1, -1), Project(1, -1, -1), Project(1, 1, -1), Project(-1, 1, -1)})
        g.DrawLine(Pens.Gray, Project(-1, -1, -1), Project(-1, -1, 1))
        If mdvStatistics Is Nothing OrElse cmb3DParam1.Text = "" OrElse cmb3DParam2.Text = "" OrElse cmb3DOutput.Text = "" Then Exit Sub
        afX = ColumnValues(cmb3DParam1.Text)
        afY = ColumnValues(cmb3DParam2.Text)
        afZ = ColumnValues(cmb3DOutput.Text)
        Range(afX, fXMin, fXMax)
        Range(afY, fYMin, fYMax)
        Range(afZ, fZMin, fZMax)
        g.DrawString(cmb3DParam1.Text, Me.Font, Brushes.Black, Project(1, -1, -1))
        g.DrawString(cmb3DParam2.Text, Me.Font, Brushes.Black, Project(-1, 1, -1))
        g.DrawString(cmb3DOutput.Text, Me.Font, Brushes.Black, Project(-1, -1, 1))
        For i = 0 To afX.Length - 1
            If Single.IsNaN(afX(i)) Or Single.IsNaN(afY(i)) Or Single.IsNaN(afZ(i)) Then Continue For
            ' Each value is scaled into -1 to 1 from its column's range.
            Dim x As Single = 2 * (afX(i) - fXMin) / (fXMax - fXMin) - 1
            Dim y As Single = 2 * (afY(i) - fYMin) / (fYMax - fYMin) - 1
            Dim z As Single = 2 * (afZ(i) - fZMin) / (fZMax - fZMin) - 1
            ' t runs from 0 at the lowest output to 1 at the highest. Channels are converted with
            ' CInt before subtracting, so a smaller colour-2 channel gives a negative step instead
            ' of a Byte overflow. Blue to red at t = 0.5 gives (128, 0, 128).
            t = (z + 1) / 2
            Using oBrush As New SolidBrush(Color.FromArgb(CInt(c1.R + (CInt(c2.R) - c1.R) * t), CInt(c1.G + (CInt(c2.G) - c1.G) * t), CInt(c1.B + (CInt(c2.B) - c1.B) * t)))
                ' The Bars style draws a line from the base (z = -1) up to the point.
                If cmbStyle.SelectedIndex = 1 Then
                    Using oPen As New Pen(oBrush, 3)
                        g.DrawLine(oPen, Project(x, y, -1), Project(x, y, z))
                    End Using
                Else
                    Dim p As PointF = Project(x, y, z)
                    g.FillEllipse(oBrush, p.X - 3, p.Y - 3, 6, 6)
                End If
            End Using
        Next
    End Sub

    Private Sub c1cOutput2D_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles c1cOutput2D.Paint
        ' Screen and print use the same drawing code, only with different bounds.
        Draw2D(e.Graphics, c1cOutput2D.ClientRectangle)
    End Sub

    Private Sub c1cOutput3D_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles c1cOutput3D.Paint
        Draw3D(e.Graphics, c1cOutput3D.ClientRectangle)
    End Sub

    Private Sub Graph2DSettings_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cmbParam1.SelectedIndexChanged, cmbOutput.SelectedIndexChanged, cmbShape.SelectedIndexChanged, cmbSize.SelectedIndexChanged, chkDisplayAvg.CheckedChanged
        c1cOutput2D.Invalidate()
    End Sub

    Private Sub Graph3DSettings_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cmb3DParam1.SelectedIndexChanged, cmb3DParam2.SelectedIndexChanged, cmb3DOutput.SelectedIndexChanged, cmbStyle.SelectedIndexChanged, hscRotate.ValueChanged, vscZAxis.ValueChanged
        c1cOutput3D.Invalidate()
    End Sub

    Private Sub cmd3DColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd3DColor1.Click, cmd3DColor2.Click
        ' One handler serves both buttons. The label's BackColor is where the colour is kept, and
        ' SaveUI stores it from there.
        Dim lblColor As Label = IIf(sender Is cmd3DColor1, lbl3dColor1, lbl3dColor2)
        ColorDialog1.Color = lblColor.BackColor
        If ColorDialog1.ShowDialog(Me) = DialogResult.OK Then
            lblColor.BackColor = ColorDialog1.Color
            c1cOutput3D.Invalidate()
        End If
    End Sub

    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrint.Click
        Dim sStack As String = String.Empty
        ' SourceControl is the control the context menu was opened on. The 3D graph prints with
        ' Draw3D and anything else with Draw2D, within the page margins.
        Dim oSource As Control = ContextMenuStrip1.SourceControl
        Dim oDoc As New System.Drawing.Printing.PrintDocument
        Dim oDlg As New PrintDialog
        Try
            AddHandler oDoc.PrintPage, Sub(s As Object, pe As System.Drawing.Printing.PrintPageEventArgs)
                                           If oSource Is c1cOutput3D Then Draw3D(pe.Graphics, pe.MarginBounds) Else Draw2D(pe.Graphics, pe.MarginBounds)
                                       End Sub
            oDlg.Document = oDoc
            If oDlg.ShowDialog(Me) = DialogResult.OK Then oDoc.Print()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

End Class
