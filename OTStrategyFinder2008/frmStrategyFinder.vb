' Provides a Windows form where a user builds a parameter-search experiment for a selected
' strategy, runs it, watches per-candidate statistics and turns a chosen result back into a
' strategy. Initialize must be called first: it stores the strategy manager, walk-forward object,
' profile and results paths, fills the drop-downs, loads saved settings from the profile ini,
' builds the statistics table bound to the grid, and builds the parameter tree from the manager's
' nested parameter list. Picking tree leaves in cmdAddParam_Click adds fixed values or ranges to
' the current CExperiment and mirrors each one in the experiment list box, so list box positions
' and experiment entries stay aligned for deletion. Run copies the form settings into that
' experiment and executes it, and each Progress event appends one statistics row and updates the
' time estimate in the status bar. Settings are written back to the ini on Run and on closing.
Imports OTUtility2008
Imports AlbeTix
Imports OTVotingEngine2008
Imports OTReportingEngine2008

Partial Friend Class frmStrategyFinder

    ''' <summary>
    ''' Subfolder of the application path that receives the CSV output; it carries its own leading
    ''' backslash, so it is appended straight to AppPath, and Run creates it when it is absent.
    ''' </summary>
    Private Const SFDIR As String = "\StrategyFinder"

    '*****************************************************************************
    ' Data
    '*****************************************************************************
    Private moStrategyMgr As CStrategyBlockBase
    ''' <summary>
    ''' Walk-forward object handed unchanged to each experiment's Execute call in Run.
    ''' </summary>
    Private moOT As AlbeTix.IOTWalkForward
    ''' <summary>
    ''' Profile location; LoadUI and SaveUI open the ini there, and cmdCreateStrategy_Click passes
    ''' it to CreateStrategy.
    ''' </summary>
    Private msProfilePath As String
    Private msProfileName As String 'name of the profile for which the IBSs are being created
    ''' <summary>
    ''' Passed both to Execute in Run and to CreateStrategy, so runs and created strategies use the
    ''' same results location.
    ''' </summary>
    Private msResultsPath As String
    ''' <summary>
    ''' Analysis settings captured in Initialize and forwarded unchanged to every Execute call.
    ''' </summary>
    Private mtSettings As AlbeTix.TypeAnalyzeSettings
    ''' <summary>
    ''' Experiments keyed by string; NewExperiment adds its experiment under key "1" and is only
    ''' called right after this list is replaced by a new one, so it holds exactly one entry, the
    ''' same object as moExperiment.
    ''' </summary>
    Private mcolExperiments As SortedList 'list of experiments
    ''' <summary>
    ''' Nested SortedLists keyed by parameter names: an entry whose value is another SortedList is a
    ''' branch, any other value is a leaf holding the parameter's enuFieldType, which
    ''' cmdAddParam_Click reads back by walking the same keys as the tree path.
    ''' </summary>
    Private mcolList As SortedList 'property list (used to setup the Parameters tree)

    ''' <summary>
    ''' View over mdtStatistics that the grid is bound to; Experiment_Progress adds rows through it,
    ''' and cmdCreateStrategy_Click indexes it with the grid's selected row number, so grid row
    ''' numbers and view positions must refer to the same rows.
    ''' </summary>
    Private mdvStatistics As DataView
    Private mdtStatistics As DataTable
    Private WithEvents moGridStatistics As CGrid

    ''' <summary>
    ''' The experiment that parameter additions, deletions, the stop flag and the Run settings all
    ''' go to; NewExperiment replaces it.
    ''' </summary>
    Private moExperiment As CExperiment

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Saving happens only when the silent validation passes, so a form with bad input closes
    ''' without a message box and without overwriting the stored settings; exceptions are logged and
    ''' the close is not cancelled.
    ''' </summary>
    Private Sub frmStrategyFinder_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try

            If ValidateUI(True) Then
                SaveUI()
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Try

            'close the form
            Close()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRun.Click
        Try

            'generate strategies
            Run()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validates with messages enabled, saves settings, copies the form's search settings into
    ''' moExperiment, ensures the output folder exists, clears the stop flag, disables Run and
    ''' Create Strategy while each experiment executes, and re-enables them afterwards. If
    ''' validation fails nothing is saved or copied.
    ''' </summary>
    Public Sub Run()

        If Not ValidateUI(False) Then Exit Sub
        SaveUI()

        ' Only the current experiment receives these settings; the timeframe is not copied here,
        ' so it stays as it was when NewExperiment created the experiment.
        moExperiment.Strategy = cmbStrategy.Text
        ' With the default file name from LoadUI this becomes AppPath followed by
        ' \StrategyFinder\SF_test.csv; spaces around the typed name are trimmed.
        moExperiment.CSVOutputPath = OTUtility2008.modAppUtils.AppPath & SFDIR & "\" & txtOutputFile.Text.Trim
        moExperiment.AppendToFile = chkAppendToFile.Checked
        moExperiment.AllStrategies = optAllStrategies.Checked
        moExperiment.Exhaustive = optExhaustive.Checked
        ' ValidateUI has already confirmed population, survivors, mutation and reinitialize are
        ' numeric; CInt rounds fractional entries, sending a tie to the even integer, so 10.5
        ' becomes 10.
        moExperiment.PopulationSize = CInt(txtPopSize.Text)
        moExperiment.Survivors = CInt(txtNumSurvivors.Text)
        moExperiment.MutationRate = CInt(txtMutation.Text)
        ' Fitness and deviation types are passed as drop-down positions, so the item order set in
        ' Initialize defines the codes: index 0 is ROI / WDD through index 5 for Avg Win / Avg
        ' Loss.
        moExperiment.FitnessType = cmbFitness.SelectedIndex
        moExperiment.MinNumTrades = CInt(txtMinTrades.Text)
        moExperiment.MaxDrawDown = CSng(txtMaxDrawDown.Text)
        moExperiment.MaxDeviation = CSng(txtMaxDeviation.Text)
        moExperiment.Reinitialize = CInt(txtReinitialize.Text)

        moExperiment.DeviationType = cmbDeviation.SelectedIndex

        'make sure the output dir exists
        If Len(Dir(OTUtility2008.modAppUtils.AppPath & SFDIR, FileAttribute.Directory)) = 0 Then
            MkDir(OTUtility2008.modAppUtils.AppPath & SFDIR)
        End If

        ' Cleared before starting so that a Stop press from an earlier run does not end this one;
        ' cmdStop_Click sets it again.
        moExperiment.Stopped = False

        'disable run button and strategies drop-down
        cmdRun.Enabled = False
        cmdCreateStrategy.Enabled = False
        sbMainStatus.Panels(0).Text = TL("Running Strategy Finder.")
        sbMainStatus.Panels(1).Text = TL("")

        Dim oExperiment As CExperiment

        'loop through all experiments
        For Each oExperiment In mcolExperiments.Values
            ' The handler is attached per experiment and removed after Execute returns, so
            ' repeated runs never stack subscriptions that would add each progress row more than
            ' once.
            AddHandler oExperiment.Progress, AddressOf Experiment_Progress

            'execute the experiment
            oExperiment.Execute(CType(moStrategyMgr, OTVotingEngine2008.CStrategyManager), moOT, msProfileName, msResultsPath, mtSettings, AlbeTix.enuTradeTypes.teNetProfit)
            RemoveHandler oExperiment.Progress, AddressOf Experiment_Progress
        Next oExperiment

        'enable run button and strategies drop-down
        cmdRun.Enabled = True
        cmdCreateStrategy.Enabled = True
        sbMainStatus.Panels(0).Text = TL("Done.")
        sbMainStatus.Panels(1).Text = TL("")
    End Sub

    ''' <summary>
    ''' Sets the stop flag on the current experiment only; Run resets it to False at the start of
    ''' each run.
    ''' </summary>
    Private Sub cmdStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        Try

            moExperiment.Stopped = True
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        Try

            'clear all existent experiments
            mcolExperiments = New SortedList
            ' The list was just replaced, so adding the new experiment under key "1" cannot
            ' collide with an existing key, which SortedList.Add would reject with an exception.
            NewExperiment()
            lstExperiment.Items.Clear()
            ' Recomputed after each change to the parameter set; here it reflects the fresh
            ' experiment with no parameters added.
            sbMainStatus.Panels(2).Text = "Strategy Permutations: " & moExperiment.CalculateStrategyPermutations
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmdDeleteParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteParam.Click
        Try

            'delete selected variable
            If lstExperiment.SelectedIndices.Count = 1 Then
                Dim nIndex As Integer
                ' The list box index is used as the experiment entry index, which holds because
                ' cmdAddParam_Click adds exactly one list box line for each Add call on the
                ' experiment, in the same order, and Clear empties both together.
                nIndex = lstExperiment.SelectedIndex

                'delete experiment entry
                moExperiment.Delete(nIndex)

                'remove listbox entry
                lstExperiment.Items.RemoveAt(nIndex)
            Else
                MsgBox(TL("Select one variable to delete!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the selected tree leaf into an experiment entry: the node path is split into keys, the
    ''' keys are walked through mcolList to confirm a leaf and read its field type, a dialog
    ''' collects either one value or a range, and the Add overload is chosen by the number of keys.
    ''' Paths of 3 to 7 keys are accepted.
    ''' </summary>
    Private Sub cmdAddParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddParam.Click
        Try

            Dim oParamDlg As frmParamValues
            Dim sPath As String
            Dim sName() As String
            Dim bExist As Boolean
            Dim bBoolean As Boolean
            Dim eType As enuFieldType
            Dim val1, val2, val3, val4 As Single

            oParamDlg = New frmParamValues

            If TreeView1.SelectedNode Is Nothing Then Exit Sub

            ' TreeView1.PathSeparator is set to a backslash in Initialize, so FullPath joins node
            ' texts with the same character split on here; a leaf three levels deep such as A\B\C
            ' gives sName with UBound 2.
            sPath = TreeView1.SelectedNode.FullPath
            sName = sPath.Split("\".ToCharArray)
            'make sure there are 2 sublevels selected
            If UBound(sName) < 2 Then
                MsgBox(TL("This is not a settable parameter."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub

            Else
                bExist = False
                ' Each case walks one more nested SortedList; a path deeper than seven keys
                ' matches no case, leaves bExist False and is rejected below.
                Select Case UBound(sName)
                    Case 2
                        ' A node whose stored value is itself a SortedList is a branch, not a
                        ' parameter, so only leaves set bExist.
                        bExist = Not TypeOf CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)) Is SortedList
                        If bExist Then
                            eType = DirectCast(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), enuFieldType)
                        End If
                    Case 3
                        bExist = Not TypeOf CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)) Is SortedList
                        If bExist Then
                            eType = DirectCast(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), enuFieldType)
                        End If
                    Case 4
                        bExist = Not TypeOf CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)) Is SortedList
                        If bExist Then
                            eType = DirectCast(CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)), enuFieldType)
                        End If
                    Case 5
                        bExist = Not TypeOf CType(CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)), SortedList)(sName(5)) Is SortedList
                        If bExist Then
                            eType = DirectCast(CType(CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)), SortedList)(sName(5)), enuFieldType)
                        End If
                    Case 6
                        bExist = Not TypeOf CType(CType(CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)), SortedList)(sName(5)), SortedList)(sName(6)) Is SortedList
                        If bExist Then
                            eType = DirectCast(CType(CType(CType(CType(CType(CType(mcolList(sName(0)), SortedList)(sName(1)), SortedList)(sName(2)), SortedList)(sName(3)), SortedList)(sName(4)), SortedList)(sName(5)), SortedList)(sName(6)), enuFieldType)
                        End If
                End Select
            End If

            If Not bExist Then
                MsgBox(TL("This is not a settable parameter."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
                Exit Sub
            End If

            ' The dialog gets the last key as the displayed name and is told whether to offer a
            ' boolean or a numeric entry.
            oParamDlg.Initialize(sName(sName.Length - 1), (eType = enuFieldType.otBoolean))

            If oParamDlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                If (eType = enuFieldType.otBoolean) Then
                    'boolean value
                    oParamDlg.GetValues(bExist, bBoolean)
                    ' After GetValues, bExist no longer means the leaf exists: True selects a
                    ' single fixed value, False the set of values to test.
                    If bExist Then
                        Select Case sName.Length
                            Case 3
                                moExperiment.Add(sName(0), sName(1), sName(2), bBoolean)
                            Case 4
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), bBoolean)
                            Case 5
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), bBoolean)
                            Case 6
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), bBoolean)
                            Case 7
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), sName(6), bBoolean)
                        End Select
                        lstExperiment.Items.Add(sPath & ": " & bBoolean)
                    Else
                        'add a default value of true so that we can also verify False
                        Select Case sName.Length
                            ' A boolean set is passed as three numbers in the same positions as a
                            ' numeric range below, where the list box shows them as first ->
                            ' second (third); -1 and 0 are the numeric values of True and False in
                            ' Visual Basic.
                            Case 3
                                moExperiment.Add(sName(0), sName(1), sName(2), -1.0F, 0.0F, 1.0F)
                            Case 4
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), -1.0F, 0.0F, 1.0F)
                            Case 5
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), -1.0F, 0.0F, 1.0F)
                            Case 6
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), -1.0F, 0.0F, 1.0F)
                            Case 7
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), sName(6), -1.0F, 0.0F, 1.0F)
                        End Select
                        lstExperiment.Items.Add(sPath & ":  True/False")
                    End If
                Else
                    'numeric range
                    oParamDlg.GetValues(bExist, val1, val4, val3, val2)
                    ' The single value comes back first, then the three range values in the order
                    ' they are passed to Add; only the variable names val4, val3, val2 run
                    ' backwards.
                    If bExist Then
                        Select Case sName.Length
                            Case 3
                                moExperiment.Add(sName(0), sName(1), sName(2), val1)
                            Case 4
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), val1)
                            Case 5
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), val1)
                            Case 6
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), val1)
                            Case 7
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), sName(6), val1)
                        End Select
                        lstExperiment.Items.Add(sPath & ": " & val1)
                    Else
                        'add a range of values
                        Select Case sName.Length
                            Case 3
                                moExperiment.Add(sName(0), sName(1), sName(2), val4, val3, val2)
                            Case 4
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), val4, val3, val2)
                            Case 5
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), val4, val3, val2)
                            Case 6
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), val4, val3, val2)
                            Case 7
                                moExperiment.Add(sName(0), sName(1), sName(2), sName(3), sName(4), sName(5), sName(6), val4, val3, val2)
                        End Select
                        ' For example a range returned as 5, 20, 5 is listed as "path: 5 -> 20
                        ' (5)".
                        lstExperiment.Items.Add(sPath & ": " & val4 & " -> " & val3 & " (" & val2 & ")")
                    End If
                End If
            End If
            ' ShowDialog leaves a modal form undisposed after it closes, so it is disposed here
            ' once the values have been read.
            oParamDlg.Dispose()
            ' Recomputed even when the dialog was cancelled.
            sbMainStatus.Panels(2).Text = "Strategy Permutations: " & moExperiment.CalculateStrategyPermutations
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub cmbStrategy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStrategy.Click
        Try
            ' Keeps the current-strategy option's caption equal to the strategy picked in the
            ' drop-down.
            optCurrentStrategy.Text = cmbStrategy.Text
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles each experiment Progress event: appends one statistics row, records the clock at
    ''' iteration 1, derives minutes per strategy from the gap to iteration 2, and shows either the
    ''' remaining time (exhaustive search) or seconds per strategy (GA search) in the status bar. BT
    ''' and FT prefix the two statistics sets the event supplies.
    ''' </summary>
    Public Sub Experiment_Progress(ByVal sDescription As String, ByVal sParam As String, ByVal tBTEquityStatistics As AlbeTix.CEquityStatistics, ByVal tFTEquityStatistics As AlbeTix.CEquityStatistics, ByVal fDeviation As Single, ByVal nIteration As Long, ByVal nGAIteration As Long)

        Dim nEstMinutes As Integer
        Dim nSeconds As Integer
        Dim oRow As DataRowView
        ' Static locals keep the iteration-1 clock readings and the per-strategy time across calls
        ' and across runs; they are overwritten whenever iterations 1 and 2 arrive again.
        Static nHr As Integer
        Static nMin As Integer
        Static nSec As Integer
        Static nMilSec As Integer
        Static mfMinPerStrat As Single

        'add statistics to table
        oRow = mdvStatistics.AddNew()
        ' Column names are looked up by string and must match InitializeDataTables exactly, or
        ' Item throws.
        oRow.Item("Iteration") = nIteration
        oRow.Item("Parameters") = sParam
        oRow.Item("BT NT") = tBTEquityStatistics.nNumberOfTrades
        ' Fractions are stored as percentages: a hit rate of 0.55 is shown as 55.
        oRow.Item("BT HR") = tBTEquityStatistics.dblHR * 100
        oRow.Item("BT PPT") = tBTEquityStatistics.fAvgGainPercent * 100
        oRow.Item("BT ROI") = tBTEquityStatistics.fROI * 100
        oRow.Item("BT WDD") = tBTEquityStatistics.fMaxDrawDownPercent * 100
        ' With zero draw-down the ratio cell is left unset and stays null; the ratio uses the raw
        ' fractions, so ROI 0.2 over draw-down 0.1 gives 2, and the Avg Loss ratios below follow
        ' the same zero rule.
        If tBTEquityStatistics.fMaxDrawDownPercent <> 0 Then
            oRow.Item("BT ROI / WDD") = tBTEquityStatistics.fROI / tBTEquityStatistics.fMaxDrawDownPercent
        End If
        oRow.Item("BT Avg Win") = tBTEquityStatistics.dblAvgWinDollar
        oRow.Item("BT Avg Loss") = tBTEquityStatistics.dblAveLossDollar
        If tBTEquityStatistics.dblAveLossDollar <> 0 Then
            oRow.Item("BT Avg Win / Avg Loss") = tBTEquityStatistics.dblAvgWinDollar / tBTEquityStatistics.dblAveLossDollar
        End If
        oRow.Item("BT St Dev") = tBTEquityStatistics.fGainStandardDeviation

        oRow.Item("FT NT") = tFTEquityStatistics.nNumberOfTrades
        oRow.Item("FT HR") = tFTEquityStatistics.dblHR * 100
        oRow.Item("FT PPT") = tFTEquityStatistics.fAvgGainPercent * 100
        oRow.Item("FT ROI") = tFTEquityStatistics.fROI * 100
        oRow.Item("FT WDD") = tFTEquityStatistics.fMaxDrawDownPercent * 100
        If tFTEquityStatistics.fMaxDrawDownPercent <> 0 Then
            oRow.Item("FT ROI / WDD") = tFTEquityStatistics.fROI / tFTEquityStatistics.fMaxDrawDownPercent
        End If
        oRow.Item("FT Avg Win") = tFTEquityStatistics.dblAvgWinDollar
        oRow.Item("FT Avg Loss") = tFTEquityStatistics.dblAveLossDollar
        If tFTEquityStatistics.dblAveLossDollar <> 0 Then
            oRow.Item("FT Avg Win / Avg Loss") = tFTEquityStatistics.dblAvgWinDollar / tFTEquityStatistics.dblAveLossDollar
        End If
        oRow.Item("FT St Dev") = tFTEquityStatistics.fGainStandardDeviation
        oRow.Item("FT/BT Deviation") = fDeviation
        ' EndEdit commits the new row from the view into mdtStatistics, which makes it appear in
        ' the bound grid.
        oRow.EndEdit()

        'determine time per strategy
        If nIteration = 1 Then
            ' Start time of the first candidate, kept as separate clock fields.
            nHr = Date.Now.Hour
            nMin = Date.Now.Minute
            nSec = Date.Now.Second
            nMilSec = Date.Now.Millisecond
        End If
        If nIteration = 2 Then
            ' Minutes between iteration 1 and iteration 2 assembled field by field; for example
            ' 10:15:30.500 then 10:15:32.000 gives 0 + 0 + 2/60 - 500/60000 = 0.025 minutes, or
            ' 1.5 seconds per strategy. Only this one interval is measured and used for every
            ' later estimate.
            mfMinPerStrat = CSng(((Date.Now.Hour - nHr) * 60) + (Date.Now.Minute - nMin) + ((Date.Now.Second - nSec) / 60) + ((Date.Now.Millisecond - nMilSec) / 60000))
        End If

        sbMainStatus.Panels(0).Text = TL("Strategies seached: " & nIteration)
        If moExperiment.Exhaustive Then
            If nIteration > 1 Then
                ' Remaining time is the untried permutations times the measured minutes; with 1000
                ' permutations, iteration 10 and 0.025 minutes that is 990 × 0.025 = 24.75, which
                ' CInt rounds to 25.
                nEstMinutes = CInt(((moExperiment.Permutations - nIteration) * mfMinPerStrat))
                sbMainStatus.Panels(1).Text = TL(CStr(nEstMinutes) & " minute" & CStr(IIf(nEstMinutes <> 1, "s", "")) & " remaining.")
            End If
        Else
            sbMainStatus.Panels(0).Text = sbMainStatus.Panels(0).Text & TL("; GA Iterations: " & nGAIteration)

            If nIteration > 1 Then
                ' In GA mode no total is estimated; 0.025 minutes gives CInt(1.5) = 2 seconds,
                ' since CInt rounds halves to the even integer.
                nSeconds = CInt(mfMinPerStrat * 60)
                sbMainStatus.Panels(1).Text = TL(CStr(nSeconds) & " second" & CStr(IIf(nSeconds <> 1, "s", "")) & " per strategy.")
            End If
        End If

        ' Refresh repaints the form immediately, so the new row and status text show while Execute
        ' is still running.
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Both search-mode option buttons share this handler; the GA settings frame is usable only
    ''' while GA is selected.
    ''' </summary>
    Private Sub optSearch_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optExhaustive.CheckedChanged, optGA.CheckedChanged
        Try
            fraGASettings.Enabled = optGA.Checked
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a strategy from exactly one selected result row by passing that row's Parameters
    ''' text, recorded from the Progress event during the run, back to the experiment's
    ''' CreateStrategy.
    ''' </summary>
    Private Sub cmdCreateStrategy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCreateStrategy.Click
        Try

            Dim oRow As DataRowView
            Dim sParameters As String

            If tdbStatistics.SelectedRows.Count = 1 Then

                oRow = mdvStatistics(tdbStatistics.SelectedRows(0))
                sParameters = CStr(oRow.Item("Parameters"))

                'create a new strategy with the indicated parameters
                moExperiment.CreateStrategy(CType(moStrategyMgr, OTVotingEngine2008.CStrategyManager), sParameters, msProfilePath, msResultsPath)

            Else
                MsgBox(TL("Select one record to create strategy for!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before the form is used; inside it the paths are stored before LoadUI reads
    ''' the ini, combo items exist before LoadUI assigns their indexes, and the data table exists
    ''' before it is bound. The manager is cast to CStrategyManager here and in later calls, which
    ''' throws if it is another CStrategyBlockBase type.
    ''' </summary>
    Public Sub Initialize(ByVal oStrategyMgr As AlbeTix.CStrategyBlockBase, ByVal oOT As AlbeTix.IOTWalkForward, ByVal sProfilePath As String, ByVal sProfileName As String, ByVal sResultsPath As String, ByVal tSettings As AlbeTix.TypeAnalyzeSettings)

        'save refs
        moStrategyMgr = oStrategyMgr
        moOT = oOT
        msProfilePath = sProfilePath
        msProfileName = sProfileName
        msResultsPath = sResultsPath
        ' Replaced by a new list further down before NewExperiment adds to it.
        mcolExperiments = New SortedList(New System.Collections.CaseInsensitiveComparer)
        mtSettings = tSettings

        'initialize the drop-down lists
        cmbFitness.Items.Clear()
        ' Position in this list is the FitnessType code sent by Run and the Fitness value saved in
        ' the ini; cmbDeviation uses the same order for DeviationType.
        cmbFitness.Items.Add("ROI / WDD")
        cmbFitness.Items.Add("ROI")
        cmbFitness.Items.Add("PPT")
        cmbFitness.Items.Add("HR")
        cmbFitness.Items.Add("Avg Win")
        cmbFitness.Items.Add("Avg Win / Avg Loss")

        cmbDeviation.Items.Clear()
        cmbDeviation.Items.Add("ROI / WDD")
        cmbDeviation.Items.Add("ROI")
        cmbDeviation.Items.Add("PPT")
        cmbDeviation.Items.Add("HR")
        cmbDeviation.Items.Add("Avg Win")
        cmbDeviation.Items.Add("Avg Win / Avg Loss")

        ' Timeframes and strategy names are filled before LoadUI sets the text of those
        ' drop-downs.
        InitTimeFrames(CType(moStrategyMgr, OTVotingEngine2008.CStrategyManager))
        InitStrategies(CType(moStrategyMgr, OTVotingEngine2008.CStrategyManager))

        'setup the form with data from the ini file
        LoadUI()

        'initialize the data table that will show the statistics
        InitializeDataTables()

        'bind the data table to the grid
        BindDataTables()

        'setup the parameter list
        mcolList = New SortedList
        ' The manager fills mcolList with the nested parameter structure that both the tree and
        ' cmdAddParam_Click rely on.
        moStrategyMgr.GetParameterList(mcolList)
        ' cmdAddParam_Click splits FullPath on this same character.
        TreeView1.PathSeparator = "\"

        'setup the treeview (call recursive function)
        InitTreeView(mcolList, TreeView1.Nodes())

        'create the first experiment
        mcolExperiments = New SortedList
        ' NewExperiment reads the strategy, output file and timeframe from the controls, so it
        ' must follow LoadUI.
        NewExperiment()

        'translate the form
        TranslateForm()

        sbMainStatus.Panels(0).Text = TL("Ready.")
        sbMainStatus.Panels(1).Text = TL("")

    End Sub

    ''' <summary>
    ''' Columns added here are the ones Experiment_Progress fills by name; a renamed or missing
    ''' column makes that handler fail when the row is filled.
    ''' </summary>
    Private Sub InitializeDataTables()

        'initializes the data tables that are used to save statistics for each iteration

        'add columns to the data table
        mdtStatistics = New DataTable
        ' Trade counts are Int16 columns, so they hold values only up to 32767; a search can run
        ' more candidates than that, so the iteration is an Int32.
        mdtStatistics.Columns.Add("Iteration", Type.GetType("System.Int32"))
        ' Holds the parameter text each candidate was run with; cmdCreateStrategy_Click reads it
        ' back to build that candidate as a strategy.
        mdtStatistics.Columns.Add("Parameters", Type.GetType("System.String"))
        mdtStatistics.Columns.Add("BT NT", Type.GetType("System.Int16"))
        mdtStatistics.Columns.Add("BT HR", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT PPT", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT ROI", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT WDD", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT ROI / WDD", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT Avg Win", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT Avg Loss", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT Avg Win / Avg Loss", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("BT St Dev", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT NT", Type.GetType("System.Int16"))
        mdtStatistics.Columns.Add("FT HR", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT PPT", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT ROI", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT WDD", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT ROI / WDD", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT Avg Win", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT Avg Loss", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT Avg Win / Avg Loss", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT St Dev", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("FT/BT Deviation", Type.GetType("System.Single"))

        'create grid layout obj
        moGridStatistics = New CGrid(tdbStatistics, CGrid.enuMultiSelect.None, True)

        'allow multi row selection
        tdbStatistics.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.Simple
        ' Whole rows can be selected, but cmdCreateStrategy_Click acts only when exactly one is
        ' selected.
        tdbStatistics.AllowRowSelect = True

    End Sub

    ''' <summary>
    ''' Must run after InitializeDataTables, since the view wraps the table created there; the grid
    ''' shows the view rather than the table.
    ''' </summary>
    Private Sub BindDataTables()
        mdvStatistics = New DataView(mdtStatistics)
        tdbStatistics.SetDataBinding(mdvStatistics, "", True)
    End Sub

    ''' <summary>
    ''' Fills the controls from the StrategyFinder section of the profile ini, each key with a
    ''' fallback default such as population 50, survivors 5, mutation 10 and reinitialize 1000;
    ''' SaveUI writes back the same keys.
    ''' </summary>
    Private Sub LoadUI()
        Dim oIni As CIni
        Dim eCPeriodicity As AlbeTix.enuPeriodicity
        Dim nCPCompression As Short

        oIni = New CIni(msProfilePath, "Ini")
        txtOutputFile.Text = oIni.LoadData("StrategyFinder", "OutputFile", "SF_test.csv")
        cmbStrategy.Text = oIni.LoadData("StrategyFinder", "Strategy", "Default")
        ' The timeframe is stored as a periodicity code plus compression, defaulting to daily with
        ' compression 1, and turned back into the description text the drop-down displays.
        eCPeriodicity = CType(oIni.LoadData("StrategyFinder", "Periodicity", CInt(enuPeriodicity.pePeriodicity_Daily)), AlbeTix.enuPeriodicity)
        nCPCompression = CShort(oIni.LoadData("StrategyFinder", "Compression", 1))
        cmbTimeFrame.Text = CPeriod.GetDescription(eCPeriodicity, nCPCompression, CPeriod.enuCPeriodDescription.cpdDefault)
        ' The stored value chooses between the two search options; exhaustive is the default.
        If oIni.LoadData("StrategyFinder", "Exhaustive", True) Then
            optExhaustive.Checked = True
        Else
            optGA.Checked = True
        End If
        txtPopSize.Text = CStr(oIni.LoadData("StrategyFinder", "Population", 50))
        txtNumSurvivors.Text = CStr(oIni.LoadData("StrategyFinder", "Survivors", 5))
        txtMutation.Text = CStr(oIni.LoadData("StrategyFinder", "Mutation", 10))
        ' Index assignments rely on Initialize having filled the six items first; a stored index
        ' outside -1 to 5 makes the combo box throw.
        cmbFitness.SelectedIndex = oIni.LoadData("StrategyFinder", "Fitness", 0)
        txtMinTrades.Text = CStr(oIni.LoadData("StrategyFinder", "MinTrades", 1))
        txtMaxDrawDown.Text = CStr(CSng(oIni.LoadData("StrategyFinder", "MaxDrawDown", 100)))
        txtMaxDeviation.Text = CStr(CSng(oIni.LoadData("StrategyFinder", "MaxDeviation", 100)))
        txtReinitialize.Text = CStr(oIni.LoadData("StrategyFinder", "Reinitialize", 1000))
        cmbDeviation.SelectedIndex = oIni.LoadData("StrategyFinder", "DeviationFunction", 0)
        optAllStrategies.Checked = oIni.LoadData("StrategyFinder", "AllStrategies", False)
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the form settings under the same keys LoadUI reads; the CInt and CSng conversions
    ''' throw on non-numeric text, and both callers call it only after ValidateUI returns True.
    ''' </summary>
    Private Sub SaveUI()
        Dim eCPeriodicity As AlbeTix.enuPeriodicity
        Dim nCPCompression As Short
        Dim oIni As CIni
        oIni = New CIni(msProfilePath, "Ini")
        oIni.SaveData("StrategyFinder", "Strategy", cmbStrategy.Text)
        oIni.SaveData("StrategyFinder", "OutputFile", txtOutputFile.Text)
        ' Converts the selected timeframe description back to periodicity and compression, the
        ' inverse of the GetDescription call in LoadUI.
        CPeriod.GetTimeframe(cmbTimeFrame.Text, CPeriod.enuCPeriodDescription.cpdDefault, eCPeriodicity, nCPCompression)
        oIni.SaveData("StrategyFinder", "Periodicity", CInt(eCPeriodicity))
        oIni.SaveData("StrategyFinder", "Compression", CInt(nCPCompression))
        oIni.SaveData("StrategyFinder", "Exhaustive", optExhaustive.Checked)
        oIni.SaveData("StrategyFinder", "Population", CInt(txtPopSize.Text))
        oIni.SaveData("StrategyFinder", "Survivors", CInt(txtNumSurvivors.Text))
        oIni.SaveData("StrategyFinder", "Mutation", CInt(txtMutation.Text))
        oIni.SaveData("StrategyFinder", "Fitness", cmbFitness.SelectedIndex)
        oIni.SaveData("StrategyFinder", "MinTrades", CInt(txtMinTrades.Text))
        oIni.SaveData("StrategyFinder", "MaxDrawDown", CSng(txtMaxDrawDown.Text))
        oIni.SaveData("StrategyFinder", "MaxDeviation", CSng(txtMaxDeviation.Text))
        oIni.SaveData("StrategyFinder", "Reinitialize", CInt(txtReinitialize.Text))
        oIni.SaveData("StrategyFinder", "DeviationFunction", cmbDeviation.SelectedIndex)
        oIni.SaveData("StrategyFinder", "AllStrategies", optAllStrategies.Checked)
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a fresh experiment from the selected strategy, output path and timeframe and
    ''' registers it under key "1"; callers replace mcolExperiments first, since adding a second "1"
    ''' throws.
    ''' </summary>
    Private Sub NewExperiment()
        'creates a new experiment
        moExperiment = New CExperiment
        moExperiment.Strategy = cmbStrategy.Text
        moExperiment.CSVOutputPath = OTUtility2008.modAppUtils.AppPath & SFDIR & "\" & txtOutputFile.Text.Trim
        Dim eCPeriodicity As AlbeTix.enuPeriodicity
        Dim nCPCompression As Short
        ' The timeframe reaches the experiment only here, so a timeframe picked later applies only
        ' once Initialize or Clear creates a new experiment.
        CPeriod.GetTimeframe(cmbTimeFrame.Text, CPeriod.enuCPeriodDescription.cpdDefault, eCPeriodicity, nCPCompression)
        moExperiment.Periodicity = eCPeriodicity
        moExperiment.Compression = nCPCompression

        mcolExperiments.Add("1", moExperiment)
    End Sub

    ''' <summary>
    ''' Mirrors the nested parameter lists into tree nodes, one node per key in sorted key order,
    ''' recursing into any value that is itself a SortedList; other values become leaves, so each
    ''' node's path matches a key chain in mcolList.
    ''' </summary>
    Private Sub InitTreeView(ByVal colList As SortedList, ByVal oNodes As System.Windows.Forms.TreeNodeCollection)

        'initialize the tree view

        Dim oNode As New TreeNode
        Dim key As String

        'loop through all entries
        For Each key In colList.Keys
            oNode = oNodes.Add(key)
            If TypeOf colList(key) Is SortedList Then
                InitTreeView(CType(colList(key), SortedList), oNode.Nodes)
            End If
        Next key

    End Sub

    ''' <summary>
    ''' Replaces the strategy drop-down items with the names returned by the manager, in the
    ''' returned order.
    ''' </summary>
    Public Sub InitStrategies(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager)

        'fills drop down list with active strategies
        Dim astrNames() As String
        Dim lIndex As Integer

        oStrategyMgr.GetStrategyNames(astrNames)

        'initialize available strategies
        cmbStrategy.Items.Clear()
        For lIndex = 0 To UBound(astrNames)
            cmbStrategy.Items.Add(astrNames(lIndex))
        Next lIndex
    End Sub

    ''' <summary>
    ''' Lists each timeframe the manager reports whose period has Analyze set, skipping the others.
    ''' </summary>
    Public Sub InitTimeFrames(ByVal oStrategyMgr As OTVotingEngine2008.CStrategyManager)

        'fills drop down list of available timeframes
        Dim aePeriodicity() As enuPeriodicity
        Dim anCompression() As Short
        Dim oCPeriod As CPeriod
        Dim lIndex As Integer

        ' The two arrays are parallel: index i pairs a periodicity with its compression.
        oStrategyMgr.PCArrays(aePeriodicity, anCompression)

        cmbTimeFrame.Items.Clear()
        For lIndex = 0 To UBound(aePeriodicity)
            oCPeriod = oStrategyMgr.Period(aePeriodicity(lIndex), anCompression(lIndex))
            If oCPeriod.Analyze Then
                cmbTimeFrame.Items.Add(CPeriod.GetDescription(aePeriodicity(lIndex), anCompression(lIndex)))
            End If
        Next lIndex
    End Sub

    Private Sub TranslateForm()
        Me.Text = "Strategy Finder"
    End Sub

    ''' <summary>
    ''' Checks the genetic-search and strategy inputs in a fixed order and stops at the first
    ''' failure, showing its message unless bSilent is set; an early Exit Function leaves the result
    ''' at the Boolean default False, and only reaching the end returns True.
    ''' </summary>
    Private Function ValidateUI(ByVal bSilent As Boolean) As Boolean

        Dim nVal As Integer

        'validate mutation rate

        If Not (IsNumeric((txtMutation.Text))) Then
            If Not bSilent Then
                MsgBox(TL("The 'Mutation Rate' value needs to be a numeric value!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        ' CInt rounds rather than truncates, so 100.4 passes as 100 and 100.6 fails as 101.
        nVal = CInt(txtMutation.Text)
        ' The rate is a percentage, accepted from 0 to 100 inclusive.
        If nVal < 0 Or nVal > 100 Then
            If Not bSilent Then
                MsgBox(TL("The 'Mutation Rate' value needs to be between 0% and 100%."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        'validate strategy selection
        If cmbStrategy.SelectedIndex < 0 Then
            If Not bSilent Then
                MsgBox("No strategy selected!", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Invalid strategy")
            End If
            Exit Function
        End If

        'validate population size
        If Not (IsNumeric((txtPopSize.Text))) Then
            If Not bSilent Then
                MsgBox(TL("The 'Population Size' value needs to be a numeric value!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If
        nVal = CInt(txtPopSize.Text)
        If nVal < 1 Then
            If Not bSilent Then
                MsgBox(TL("The 'Population Size' value needs to be a positive value."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        'validate number of survivors
        If Not (IsNumeric((txtNumSurvivors.Text))) Then
            If Not bSilent Then
                MsgBox(TL("The 'Number of Survivors' value needs to be a numeric value!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If
        nVal = CInt(txtNumSurvivors.Text)
        If nVal < 1 Then
            If Not bSilent Then
                MsgBox(TL("The 'Number of Survivors' value needs to be a positive value."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        ' Survivors must be strictly fewer than the population: 5 of 50 passes, 50 of 50 fails.
        If CInt(txtNumSurvivors.Text) >= CInt(txtPopSize.Text) Then
            If Not bSilent Then
                MsgBox(TL("The 'Number of Survivors' needs to be smaller than the 'Population Size'."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        'validate number iterations before reinitialization
        If Not (IsNumeric((txtReinitialize.Text))) Then
            If Not bSilent Then
                MsgBox(TL("The 'Number of iterations before reinitalization' value needs to be a numeric value!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If
        nVal = CInt(txtReinitialize.Text)
        If nVal < 1 Then
            If Not bSilent Then
                MsgBox(TL("The 'Number of iterations before reinitalization' value needs to be a positive value."), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Strategy Finder"))
            End If
            Exit Function
        End If

        ValidateUI = True

    End Function

End Class
