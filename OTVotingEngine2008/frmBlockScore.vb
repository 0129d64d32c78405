' Displays and edits the scoring settings of a long and a short neural network, with their stored
' descriptions and certainty curves. Initialize copies the caller's settings into the form's
' fields and fills the symbol, date and individual lists from the trained networks in the Jet
' database at msPath. Each change of selection refreshes the information labels, the curves and
' the Analyze button. The Settings and Analyze buttons open child forms and copy the values they
' return back into the same fields. GetValues hands every setting back to the caller. When an
' add-parameter delegate is given, the form only shows values, and clicking a control registers
' that control as a parameter.
Option Strict Off
Option Explicit On

Imports System.IO

Imports AlbeTix
Imports OTUtility2008
Imports OTGeneticAlgorithmSolver2008
Imports OTNeuralNetworkSolver2008
Imports OTNeuralNetworkSolver2008.CNeuralNetwork
Imports OTEditor2008

Friend Class frmBlockScore
    Inherits AlbeTix.frmBase
#Region "Variable Declarations"
    ''' <summary>
    ''' Curve plot control, laid out from its placeholder label in InitializeNSComponents and
    ''' redrawn by DisplayCurves.
    ''' </summary>
    Private ctlCurvePlot1 As New OTUtility2008.ctlCurvePlot

    Private msPath As String
    Private msUniqueID As String
    Private msVBABaseName As String
    Private mdsData As DataSet
    Private mdtSystemParams As DataTable
    ''' <summary>
    ''' Input collection shared with the AI editor and the settings and analysis forms, which may
    ''' replace it through their GetValues calls.
    ''' </summary>
    Private mcolInputs As Collection
    Private moStopNBar As AlbeTix.CStopBase
    Private moStopNPP As AlbeTix.CStopBase
    Private mnTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType
    Private mbRetrain As Boolean
    Private mbCollect As Boolean
    ''' <summary>
    ''' Reset flags that only ever go from False to True: each child form's NNReset is ORed in, and
    ''' the NNResetLong and NNResetShort properties expose the result.
    ''' </summary>
    Private mbNNResetLong As Boolean
    Private mbNNResetShort As Boolean
    Private mbShowLong As Boolean
    Private moLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    Private moShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork

    Private msSymbol As String
    Private mdDate As Date
    ''' <summary>
    ''' Zero-based individual index, while lstIndividual shows it one-based.
    ''' </summary>
    Private mnIndividual As Integer

    Private mbExtraTargets As Boolean
    Private mfParameter As Single
    Private msVBATargetLong As String
    Private msVBATargetShort As String
    ''' <summary>
    ''' False while Initialize fills the lists, so the selection-change handlers that the filling
    ''' fires return at once.
    ''' </summary>
    Private mbInitialized As Boolean
    Private mbTargetCutoff As Boolean
    Private mnClusterMethod As CBlockScoring.enuClusterMethod
    ''' <summary>
    ''' When not Nothing the form works in parameter-picking mode: buttons are relabelled, the
    ''' filter lists snap back to their stored values, and MouseUp on a field registers it as a
    ''' parameter.
    ''' </summary>
    Private mdelAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    Friend ctlAIEditor1 As New ctlAIEditor

#End Region

#Region "Windows Code"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Normal Code"

    ''' <summary>
    ''' Lays out each hosted control from its placeholder label.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

        ctlCurvePlot1.SetControlSize(lblctlCurvePlot1)

        ctlAIEditor1.SetControlSize(lblctlAIEditor)

    End Sub
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("NN Score")

        Me.fraFilter.Text = TL("Filter")

        Me.fraNNInfo.Text = TL("NN Information")

        Me.fraFitnessResults.Text = TL("Certainty Results")

        Me.lblCutoff.Text = TL("Use signals with score ≥")

        ' In parameter-picking mode OK becomes Close, and Cancel and Analyze are hidden, so the
        ' form can only be dismissed.
        If mdelAddParam Is Nothing Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
            cmdAnalyze.Visible = False
        End If

        cmdEditSettings.Text = TL("&Settings")

        Me.ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel any changes made."))
        Me.ToolTip1.SetToolTip(Me.cmdEditSettings, TL("Edit the settings of the Neural Network."))

    End Sub
    Private Sub cmdDeleteLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteLog.Click

        Dim sBaseName As String
        Dim sNativeError As String = String.Empty

        Try

            ' The log files sit next to the database and are named after it plus the unique ID:
            ' for folder\sys.mdb and ID 42 the base is folder\sys_42, giving sys_42-L.txt and
            ' sys_42-S.txt.
            sBaseName = IO.Path.GetDirectoryName(msPath) & "\" & IO.Path.GetFileNameWithoutExtension(msPath) & "_" & msUniqueID

            If FileExists(sBaseName & "-L.txt") Then
                File.Delete(sBaseName & "-L.txt")
            End If

            If FileExists(sBaseName & "-S.txt") Then
                File.Delete(sBaseName & "-S.txt")
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sNativeError As String = String.Empty

        Try

            ' In parameter-picking mode nothing was edited, so the form closes with Cancel and the
            ' caller should not read values back.
            If Not mdelAddParam Is Nothing Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
                Exit Sub
            End If

            ' OK is only returned after ValidateInput accepts the cutoff and ignore-samples
            ' fields; otherwise the form stays open with the message shown.
            If ValidateInput() = True Then

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeError As String = String.Empty

        Try

            Me.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Opens the settings form on the current values and, if it returns OK, takes the changed
    ''' settings back and rebuilds everything shown from them.
    ''' </summary>
    Private Sub cmdEditSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditSettings.Click

        Dim ofrmBlockScoring As frmBlockScoring

        Dim sNativeError As String = String.Empty

        Try

            ofrmBlockScoring = New frmBlockScoring

            ' The base name, extra-targets flag and delegate go into the settings form but are not
            ' returned by its GetValues, so they stay as Initialize set them.
            ofrmBlockScoring.Initialize(msPath, _
                                        msUniqueID, _
                                        mcolInputs, _
                                        moStopNBar, _
                                        moStopNPP, _
                                        mnTargetType, _
                                        mbRetrain, _
                                        mbShowLong, _
                                        moLongNN, _
                                        moShortNN, _
                                        msVBABaseName, _
                                        mbExtraTargets, _
                                        mfParameter, _
                                        msVBATargetLong, _
                                        msVBATargetShort, _
                                        mbCollect, _
                                        mdelAddParam)

            If ofrmBlockScoring.ShowDialog = Windows.Forms.DialogResult.OK Then
                Call ofrmBlockScoring.GetValues(mcolInputs, _
                                                moStopNBar, _
                                                moStopNPP, _
                                                mnTargetType, _
                                                mbRetrain, _
                                                mbShowLong, _
                                                moLongNN, _
                                                moShortNN, _
                                                mfParameter, _
                                                msVBATargetLong, _
                                                msVBATargetShort, _
                                                mbCollect)

                ' The editor is rebuilt because the settings form may have replaced the input
                ' collection.
                ctlAIEditor1.Initialize(mcolInputs, _
                               IO.Path.GetFileNameWithoutExtension(msPath), _
                               msVBABaseName & "Input", _
                                True, _
                                False, _
                                False, _
                                True, _
                                False, _
                                Nothing)
                ' The lists are only refilled when there are inputs, which matches the rule in
                ' Initialize.
                If mcolInputs.Count > 0 Then
                    InitSymbols(msSymbol)
                    InitDates(mdDate)
                    InitIndividuals(mnIndividual)
                End If

                DisplayNNInfo(msSymbol, mdDate, mnIndividual)
                DisplayCurves(msSymbol, mdDate, mnIndividual)
                EnablePostTrainingAnalisis()
            End If

            ' Read whether or not the dialog returned OK, so a reset done inside the settings form
            ' is kept even after Cancel.
            mbNNResetLong = mbNNResetLong Or ofrmBlockScoring.NNReset
            mbNNResetShort = mbNNResetShort Or ofrmBlockScoring.NNReset

            ofrmBlockScoring.Dispose()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Loads fresh copies of both trained networks for the current symbol, date and individual and
    ''' opens the analysis form on them, then refreshes the display with whatever that form changed.
    ''' </summary>
    Private Sub cmdAnalyze_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAnalyze.Click

        Dim dTrainedDate As Date
        Dim oCalc As CBlockScoring
        Dim ofrmBlockScoreAnalysis As frmBlockScoreAnalysis
        Dim oINI As OTUtility2008.CIni
        Dim oLongNNNew As CNeuralNetwork
        Dim oShortNNNew As CNeuralNetwork
        Dim oConn As CADOConnection
        Dim bLongExists As Boolean
        Dim bShortExists As Boolean
        Dim bLongExistLong As Boolean
        Dim bShortExistShort As Boolean

        Dim sNativeError As String = String.Empty

        Try

            ' Default trained date, used unchanged unless the long network is dynamic.
            dTrainedDate = #1/1/1970#
            oCalc = New CBlockScoring
            oLongNNNew = New CNeuralNetwork
            oShortNNNew = New CNeuralNetwork

            ' Jet connection to the database at msPath, opened only for the existence check and
            ' closed straight after.
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            Call oLongNNNew.CheckNetworkExistance(oConn, msUniqueID, bShortExists, bLongExists, bShortExistShort, bLongExistLong)
            oConn.Close()
            oConn.Dispose()

            ' Both networks read their settings from the same INI object, keyed by path and unique
            ' ID; the Boolean passed to LoadINISettings and LoadNetwork selects the long (True) or
            ' short (False) side.
            oINI = New OTUtility2008.CIni(msPath, msUniqueID)

            oLongNNNew.Path = msPath
            Call oCalc.LoadINISettings(oLongNNNew, oINI, True)
            ' The flag names are swapped throughout, as CheckNetworkExistance above fills them:
            ' bShortExists holds the long side and bLongExists the short side.
            bShortExists = oLongNNNew.LoadNetwork(True, msUniqueID, msSymbol, mdDate, mnIndividual)

            oShortNNNew.Path = msPath
            Call oCalc.LoadINISettings(oShortNNNew, oINI, False)
            bLongExists = oShortNNNew.LoadNetwork(False, msUniqueID, msSymbol, mdDate, mnIndividual)

            oINI.Dispose()
            oINI = Nothing

            ' The LoadNetwork results have replaced the two flags from the existence check, so the
            ' form is skipped only when neither network could be loaded; the other two flags still
            ' hold the check's results.
            If (bShortExists Or bLongExists) = False Then Exit Sub


            ' For a dynamic network the trained date is the selected date less BarsPriorTo days,
            ' so with BarsPriorTo of 30 it lies 30 days before the selected date.
            If moLongNN.Dynamic = True Then
                dTrainedDate = CDate(mdDate).Subtract(TimeSpan.FromDays(moLongNN.BarsPriorTo))
            End If

            ofrmBlockScoreAnalysis = New frmBlockScoreAnalysis
            Call ofrmBlockScoreAnalysis.Initialize(mcolInputs, _
                                                   msPath, _
                                                   msUniqueID, _
                                                   msVBABaseName, _
                                                   (bShortExists And bShortExistShort), _
                                                   (bLongExists And bLongExistLong), _
                                                   oLongNNNew, _
                                                   oShortNNNew, _
                                                   (bShortExists And bShortExistShort), _
                                                   msSymbol, _
                                                   dTrainedDate, _
                                                   mdDate, _
                                                   mnIndividual)

            ' The input collection is taken back whatever way the dialog was closed.
            Call ofrmBlockScoreAnalysis.ShowDialog()
            Call ofrmBlockScoreAnalysis.GetValues(mcolInputs)

            Call ofrmBlockScoreAnalysis.Dispose()

            ' Each side's reset flag from the analysis form is ORed into the sticky flags.
            mbNNResetLong = mbNNResetLong Or ofrmBlockScoreAnalysis.NNReset(True)
            mbNNResetShort = mbNNResetShort Or ofrmBlockScoreAnalysis.NNReset(False)
            ' Rebuilt because the analysis form may have changed the inputs.
            ctlAIEditor1.Initialize(mcolInputs, _
                                    IO.Path.GetFileNameWithoutExtension(msPath), _
                                    msVBABaseName & "Input", _
                                     True, _
                                     False, _
                                     False, _
                                     True, _
                                     False, _
                                     Nothing)

            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    Private Sub lstSymbol_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSymbol.SelectedIndexChanged

        Dim sNativeError As String = String.Empty

        Try

            ' Ignores selections made while Initialize fills the list.
            If mbInitialized = False Then Exit Sub

            msSymbol = lstSymbol.SelectedItem
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    Private Sub lstDate_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDate.SelectedIndexChanged

        Dim sNativeError As String = String.Empty

        Try

            If mbInitialized = False Then Exit Sub

            ' The list holds Date.ToString text, which is turned back into a Date by the implicit
            ' conversion that Option Strict Off allows.
            mdDate = lstDate.SelectedItem
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    Private Sub lstIndividual_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstIndividual.SelectedIndexChanged

        Dim sNativeError As String = String.Empty

        Try

            If mbInitialized = False Then Exit Sub

            ' Converts the one-based display text back to the stored zero-based index: choosing
            ' "3" stores 2.
            mnIndividual = CInt(lstIndividual.SelectedItem) - 1
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    Private Sub txtCutoff_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtCutoff.MouseUp

        Dim sNativeError As String = String.Empty

        Try

            ' Only in parameter-picking mode does clicking the field register it as a parameter.
            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' The first two entries stay Nothing and only the parameter name is filled; the cutoff
            ' is registered as a double with all three numeric arguments zero.
            Dim sParams() As String = {Nothing, Nothing, "Cutoff"}
            mdelAddParam.Invoke(sParams, enuFieldType.enuDouble, False, 0.0F, 0.0F, 0.0F)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Same registration as the cutoff field, but as a long, under the name "Ingore Samples".
    ''' </summary>
    Private Sub txtIgnore_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtIgnore.MouseUp

        Dim sNativeError As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            Dim sParams() As String = {Nothing, Nothing, "Ingore Samples"}
            mdelAddParam.Invoke(sParams, enuFieldType.enuLong, False, 0.0F, 0.0F, 0.0F)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' In parameter-picking mode any change is undone by putting back the stored cluster method, so
    ''' the list cannot be edited.
    ''' </summary>
    Private Sub lstClusterMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstClusterMethod.SelectedIndexChanged

        Dim sNativeError As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' Setting the same index again does not change the selection, so this assignment does
            ' not fire the handler a second time.
            lstClusterMethod.SelectedIndex = mnClusterMethod

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Locks the filter type in parameter-picking mode, as the cluster list handler does.
    ''' </summary>
    Private Sub lstFilterType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFilterType.SelectedIndexChanged

        Dim sNativeError As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            lstFilterType.SelectedIndex = IIf(mbTargetCutoff = True, 1, 0)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the cluster method as a long parameter when clicked in parameter-picking mode.
    ''' </summary>
    Private Sub lstClusterMethod_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstClusterMethod.MouseUp

        Dim sNativeError As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            Dim sParams() As String = {Nothing, Nothing, "Cluster Method"}
            mdelAddParam.Invoke(sParams, enuFieldType.enuLong, False, 0.0F, 0.0F, 0.0F)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the filter type as a long parameter when clicked in parameter-picking mode.
    ''' </summary>
    Private Sub lstFilterType_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstFilterType.MouseUp

        Dim sNativeError As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                Exit Sub
            End If

            Dim sParams() As String = {Nothing, Nothing, "Filter Type"}
            mdelAddParam.Invoke(sParams, enuFieldType.enuLong, False, 0.0F, 0.0F, 0.0F)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeError, True)

        End Try

    End Sub

    ''' <summary>
    ''' Must run before the form is shown. It copies the caller's settings into fields, fills the
    ''' editor and lists, and shows the info and curves for the chosen selection; the cutoff, ignore
    ''' count and tick multiplier are kept only in their text boxes.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, _
                          ByVal sUniqueID As String, _
                          ByVal colInputs As Collection, _
                          ByVal oStopNBar As AlbeTix.CStopBase, _
                          ByVal oStopNPP As AlbeTix.CStopBase, _
                          ByVal nTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType, _
                          ByVal bRetrain As Boolean, _
                          ByVal fCutoff As Single, _
                          ByVal bShowLong As Boolean, _
                          ByVal oLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
                          ByVal oShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
                          ByVal sVBABaseName As String, _
                          ByVal sSelectedSymbol As String, _
                          ByVal dSelectedDate As Date, _
                          ByVal nSelectedIndividual As Integer, _
                          ByVal nIgnoreSamples As Integer, _
                          ByVal bLogScore As Boolean, _
                          ByVal bExtraTargets As Boolean, _
                          ByVal fParameter As Single, _
                          ByVal sVBATargetLong As String, _
                          ByVal sVBATargetShort As String, _
                          ByVal bCollect As Boolean, _
                          ByVal bTargetCutoff As Boolean, _
                          ByVal fTickMultiplier As Single, _
                          ByVal nClusterMethod As CBlockScoring.enuClusterMethod, _
                          ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' Stored first so the later steps in this method can test for parameter-picking mode.
        mdelAddParam = delAddParam

        ' Keeps the list handlers inactive while the selections are set below.
        mbInitialized = False

        msPath = sPath
        msUniqueID = sUniqueID
        mcolInputs = colInputs
        moStopNBar = oStopNBar
        moStopNPP = oStopNPP
        mnTargetType = nTargetType
        mbRetrain = bRetrain
        mbShowLong = bShowLong
        moLongNN = oLongNN
        moShortNN = oShortNN
        msVBABaseName = sVBABaseName

        ' Cleared selections; the Init methods below only set them when trained networks are
        ' found, so otherwise the display is built for an empty symbol, the default date and
        ' individual 0.
        msSymbol = Nothing
        mdDate = Nothing
        mnIndividual = Nothing

        mbExtraTargets = bExtraTargets
        mfParameter = fParameter
        msVBATargetLong = sVBATargetLong
        msVBATargetShort = sVBATargetShort
        mbCollect = bCollect
        mbTargetCutoff = bTargetCutoff
        mnClusterMethod = nClusterMethod

        ' The hand cursor marks the controls that register a parameter when clicked.
        If Not mdelAddParam Is Nothing Then
            cmdEditSettings.Cursor = Cursors.Hand
            lstClusterMethod.Cursor = Cursors.Hand
            lstFilterType.Cursor = Cursors.Hand
            txtCutoff.Cursor = Cursors.Hand
            txtIgnore.Cursor = Cursors.Hand
        End If

        ' The tick multiplier is always hidden here, yet its text is still set and read back by
        ' GetValues and ValidateInput.
        lblTickMultiplier.Visible = False
        txtTickMultiplier.Visible = False

        ' Implicit Integer-to-String conversion, allowed by Option Strict Off.
        txtIgnore.Text = nIgnoreSamples

        ctlAIEditor1.Initialize(colInputs, _
                                  IO.Path.GetFileNameWithoutExtension(msPath), _
                                  msVBABaseName & "Input", _
                                   True, _
                                   False, _
                                   False, _
                                   True, _
                                   False, _
                                   Nothing)

        txtCutoff.Text = fCutoff.ToString
        txtTickMultiplier.Text = fTickMultiplier.ToString()

        cmdDeleteLog.Visible = bLogScore

        Call InitClusterMethod(nClusterMethod)

        Call InitFilterType(bTargetCutoff)

        ' With no inputs the lists are not filled and their frames keep whatever enabled state
        ' they had.
        If colInputs.Count > 0 Then
            Call InitSymbols(sSelectedSymbol)
            Call InitDates(dSelectedDate)
            Call InitIndividuals(nSelectedIndividual)
        End If

        ' Runs before mbInitialized is set, so the list handlers never duplicate this first
        ' refresh.
        Call DisplayNNInfo(msSymbol, mdDate, mnIndividual)

        Call DisplayCurves(msSymbol, mdDate, mnIndividual)

        mbInitialized = True

        EnablePostTrainingAnalisis()

        ' Done last so it overrides the frames that the Init methods enabled; in parameter-picking
        ' mode the selection cannot change.
        If Not mdelAddParam Is Nothing Then
            fraDynamic.Enabled = False
            fraIndividual.Enabled = False
            fraSymbol.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Index 0 is Score and index 1 is Target; GetValues and ValidateInput read the same mapping.
    ''' </summary>
    Private Sub InitFilterType(ByVal bTargetCutoff As Boolean)

        lstFilterType.Items.Clear()
        lstFilterType.Items.Add("Score")
        lstFilterType.Items.Add("Target")

        lstFilterType.SelectedIndex = IIf(bTargetCutoff = True, 1, 0)

    End Sub

    ''' <summary>
    ''' The enum value is used directly as the list index, so it must lie within 0 to 2 and follow
    ''' the Average, Minimum, Maximum order.
    ''' </summary>
    Private Sub InitClusterMethod(ByVal nClusterMethod As CBlockScoring.enuClusterMethod)

        lstClusterMethod.Items.Clear()
        lstClusterMethod.Items.Add("Average")
        lstClusterMethod.Items.Add("Minimum")
        lstClusterMethod.Items.Add("Maximum")

        lstClusterMethod.SelectedIndex = nClusterMethod
        ' A cluster method only applies to clustered networks, so the list is disabled otherwise.
        lstClusterMethod.Enabled = moLongNN.Cluster

    End Sub

    ''' <summary>
    ''' Fills the symbol list from the trained networks; this is only done for networks that are not
    ''' global, as a global network has no per-symbol list.
    ''' </summary>
    Private Sub InitSymbols(ByVal sSelectedSymbol As String)

        Dim sSymbols() As String
        Dim sSymbol As String
        Dim dDates() As Date
        Dim nIndividuals() As Integer
        Dim oConn As CADOConnection

        ' Disabled up front so every early exit or empty result leaves the frame disabled.
        fraSymbol.Enabled = False

        ' A network without a path has nothing stored to list, so the list keeps its old items.
        If moLongNN.Path Is Nothing Then Exit Sub

        If moLongNN.Global = False Then
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            lstSymbol.Items.Clear()

            ' The same query serves symbols, dates and individuals; the network type argument
            ' picks which array matters, and the other two are ignored.
            If moLongNN.GetTrainedNets(oConn, _
                                            msUniqueID, _
                                            CNeuralNetwork.enuNetworkType.enuNetwork, _
                                            sSymbols, _
                                            dDates, _
                                            nIndividuals) = True Then

                ' The selection is only taken when the query succeeds; if the symbol is not among
                ' the items, SelectedItem stays unset and Analyze stays disabled.
                msSymbol = sSelectedSymbol
                If Not sSymbols Is Nothing Then
                    fraSymbol.Enabled = True
                    For Each sSymbol In sSymbols
                        lstSymbol.Items.Add(sSymbol)
                    Next sSymbol
                End If

                lstSymbol.SelectedItem = msSymbol

            End If

            oConn.Close()
            oConn.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Fills the date list for dynamic networks, with the same early exits and frame handling as
    ''' InitSymbols.
    ''' </summary>
    Private Sub InitDates(ByVal dSelectedDate As Date)

        Dim dDates() As Date
        Dim dDate As Date
        Dim sSymbols() As String
        Dim nIndividuals() As Integer
        Dim oConn As CADOConnection

        fraDynamic.Enabled = False

        If moLongNN.Path Is Nothing Then Exit Sub

        If moLongNN.Dynamic = True Then
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            lstDate.Items.Clear()

            If moLongNN.GetTrainedNets(oConn, _
                                            msUniqueID, _
                                            CNeuralNetwork.enuNetworkType.enuDynamic, _
                                            sSymbols, _
                                            dDates, _
                                            nIndividuals) = True Then

                ' Items are stored as text, so the selection is matched through the same ToString
                ' form.
                mdDate = dSelectedDate
                If Not dDates Is Nothing Then
                    fraDynamic.Enabled = True
                    For Each dDate In dDates
                        lstDate.Items.Add(dDate.ToString)
                    Next dDate
                End If

                lstDate.SelectedItem = mdDate.ToString

            End If

            oConn.Close()
            oConn.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Fills the individual list for clustered networks, with the same early exits and frame
    ''' handling as InitSymbols.
    ''' </summary>
    Private Sub InitIndividuals(ByVal nSelectedIndividual As Integer)

        Dim nIndividuals() As Integer
        Dim nIndividual As Integer
        Dim sSymbols() As String
        Dim dDates() As Date
        Dim oConn As CADOConnection

        fraIndividual.Enabled = False

        If moLongNN.Path Is Nothing Then Exit Sub

        If moLongNN.Cluster = True Then
            oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            lstIndividual.Items.Clear()

            If moLongNN.GetTrainedNets(oConn, _
                                            msUniqueID, _
                                            CNeuralNetwork.enuNetworkType.enuCluster, _
                                            sSymbols, _
                                            dDates, _
                                            nIndividuals) = True Then

                mnIndividual = nSelectedIndividual
                If Not nIndividuals Is Nothing Then
                    ' Sorted so the list is in ascending order, whatever order the query returned.
                    Array.Sort(nIndividuals)
                    fraIndividual.Enabled = True
                    For Each nIndividual In nIndividuals
                        ' Shown one-based: stored individuals 0, 1 and 2 appear as "1", "2" and
                        ' "3".
                        lstIndividual.Items.Add((nIndividual + 1).ToString)
                    Next nIndividual
                    lstIndividual.SelectedItem = (nSelectedIndividual + 1).ToString
                End If

            End If

            oConn.Close()
            oConn.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Copies the form's state back to the caller through ByRef arguments; the cutoff and
    ''' ignore-samples arguments keep the caller's value when their box is blank.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection, _
                         ByRef oStopNBar As AlbeTix.CStopBase, _
                         ByRef oStopNPP As AlbeTix.CStopBase, _
                         ByRef nTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType, _
                         ByRef bRetrain As Boolean, _
                         ByRef fCutOff As Single, _
                         ByRef bShowLong As Boolean, _
                         ByRef oLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
                         ByRef oShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
                         ByRef sSelectedSymbol As String, _
                         ByRef nIgnoreSamples As Integer, _
                         ByRef sVBATargetLong As String, _
                         ByRef sVBATargetShort As String, _
                         ByRef bCollect As Boolean, _
                         ByRef bTargetCutoff As Boolean, _
                         ByRef fTickMultiplier As Single, _
                         Optional ByRef dSelectedDate As Date = #1/1/1970#, _
                         Optional ByRef nSelectedIndividual As Integer = -1, _
                         Optional ByRef nClusterMethod As CBlockScoring.enuClusterMethod = Nothing)

        colInputs = mcolInputs
        oStopNBar = moStopNBar
        oStopNPP = moStopNPP
        nTargetType = mnTargetType
        bRetrain = mbRetrain
        ' Converted from text under Option Strict Off. An empty box leaves the passed value.
        If Len(Trim(txtCutoff.Text)) > 0 Then fCutOff = txtCutoff.Text
        bShowLong = mbShowLong
        oLongNN = moLongNN
        oShortNN = moShortNN
        sSelectedSymbol = msSymbol
        ' Converted from text like the cutoff; a blank box keeps the passed value.
        If Len(Trim(txtIgnore.Text)) > 0 Then nIgnoreSamples = txtIgnore.Text
        sVBATargetLong = msVBATargetLong
        sVBATargetShort = msVBATargetShort
        bCollect = mbCollect
        ' True only when the Target entry is selected.
        bTargetCutoff = (lstFilterType.SelectedIndex = 1)
        ' Not guarded like the other boxes, so the text must convert to Single; ValidateInput only
        ' checks it for a Target cutoff with extra targets.
        fTickMultiplier = CSng(txtTickMultiplier.Text)

        ' The date and individual are always overwritten, with values cleared by Initialize when
        ' no trained networks were listed.
        dSelectedDate = mdDate
        nSelectedIndividual = mnIndividual
        ' For networks that are not clustered the caller's cluster method is left as passed.
        If moLongNN.Cluster = True Then
            nClusterMethod = lstClusterMethod.SelectedIndex
        End If

    End Sub

    ''' <summary>
    ''' Enables Analyze only when a trained network exists on at least one side and every list that
    ''' applies has a selection.
    ''' </summary>
    Private Sub EnablePostTrainingAnalisis()

        Dim oNN As CNeuralNetwork
        Dim bShortExists As Boolean
        Dim bShortExistsShort As Boolean
        Dim bLongExists As Boolean
        Dim bLongExistsLong As Boolean
        Dim oConn As CADOConnection

        oNN = New CNeuralNetwork
        oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()

        Call oNN.CheckNetworkExistance(oConn, msUniqueID, bShortExists, bLongExists, bShortExistsShort, bLongExistsLong)

        oConn.Close()
        oConn.Dispose()
        ' The symbol list counts only for networks that are not global, the date list only for
        ' dynamic ones and the individual list only for clustered ones; for a global network with
        ' no date or individual lists this reduces to the existence test.
        cmdAnalyze.Enabled = (((bShortExists And bShortExistsShort) Or (bLongExists And bLongExistsLong)) And _
                              CBool(IIf(moLongNN.Global = True, True, lstSymbol.SelectedIndex <> -1)) And _
                              CBool(IIf(moLongNN.Dynamic = True, lstDate.SelectedIndex <> -1, True)) And _
                              CBool(IIf(moLongNN.Cluster = True, lstIndividual.SelectedIndex <> -1, True)))

    End Sub

    ''' <summary>
    ''' Shows the stored description of both networks for the given selection.
    ''' </summary>
    Private Sub DisplayNNInfo(ByVal sSymbol As String, _
                              ByVal dDate As Date, _
                              ByVal nIndividual As Integer)

        Dim bShortExists As Boolean
        Dim bLongExists As Boolean
        Dim sShortInfo As String
        Dim sLongInfo As String

        ' Called on the long network but fills both existence flags and both texts, given both
        ' network objects.
        moLongNN.GetNetworkInfo(msPath, msUniqueID, sSymbol, dDate, nIndividual, bLongExists, bShortExists, sLongInfo, sShortInfo, moLongNN, moShortNN)

        lblInformationLong.Text = sLongInfo
        lblInformationShort.Text = sShortInfo

    End Sub

    ''' <summary>
    ''' Returns True only when every filled field passes; any failure shows a message and returns
    ''' the default False. Blank fields are not checked.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        If Len(Trim(txtCutoff.Text)) > 0 Then
            If IsNumeric(Trim(txtCutoff.Text)) = False Then
                MsgBox(TL("The filter cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)

                Exit Function
            Else

                ' A Target cutoff is not range-checked; only with extra targets must the tick
                ' multiplier be numeric and not zero.
                If lstFilterType.SelectedIndex = 1 Then
                    If mbExtraTargets = True Then
                        If IsNumeric(Trim(txtTickMultiplier.Text)) = False Then
                            MsgBox(TL("The tick multiplier value needs to be a numeric value!"), MsgBoxStyle.Exclamation)

                            Exit Function
                        Else
                            If CSng(Trim(txtTickMultiplier.Text)) = 0 Then
                                MsgBox(TL("The tick multiplier cannot be zero!"), MsgBoxStyle.Exclamation)

                                Exit Function
                            End If
                        End If
                    End If
                Else
                    ' CInt rounds half to even, so "100.4" and "100.5" both become 100 and pass,
                    ' while "100.6" becomes 101 and fails.
                    Dim num As Integer = CInt(Trim(txtCutoff.Text))
                    If num < 0 Or num > 100 Then
                        MsgBox(TL("The score cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)

                        Exit Function
                    End If
                End If
            End If
        End If

        ' The ignore-samples count must round to a whole number from 0 to 49.
        If Len(Trim(txtIgnore.Text)) > 0 Then
            If IsNumeric(Trim(txtIgnore.Text)) = False Then
                MsgBox(TL("The sample validation value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            Else
                Dim num As Integer = CInt(Trim(txtIgnore.Text))
                If num < 0 Or num > 49 Then
                    MsgBox(TL("The sample validation value needs to be between 0 and 49!"), MsgBoxStyle.Exclamation)
                    Exit Function
                End If
            End If
        End If

        ValidateInput = True

    End Function

    ''' <summary>
    ''' Plots certainty per epoch for the training and test runs of the selected network.
    ''' </summary>
    Private Sub DisplayCurves(ByVal sSymbol As String, _
                              ByVal dDate As Date, _
                              ByVal nIndividual As Integer)

        Dim nTrainEpochs As Integer
        Dim fTrainCertaintys() As Single
        Dim nTestEpochs As Integer
        Dim fTestCertaintys() As Single

        ' The certainty data is read through the long network, using its Global flag, for the
        ' given symbol, date and individual.
        moLongNN.GetCertainty(msPath, msUniqueID, moLongNN.Global, sSymbol, dDate, nIndividual, nTrainEpochs, fTrainCertaintys, nTestEpochs, fTestCertaintys)
        ctlCurvePlot1.Initialize(TL("Certainty"), "", TL("Epochs"), 99, nTrainEpochs, Nothing, Nothing, fTrainCertaintys, nTestEpochs, Nothing, fTestCertaintys, False)
        ctlCurvePlot1.Refresh()

    End Sub

    ''' <summary>
    ''' True once either child form reported a reset of the long network; it never returns to False.
    ''' </summary>
    Friend ReadOnly Property NNResetLong() As Boolean
        Get
            NNResetLong = mbNNResetLong
        End Get
    End Property
    Friend ReadOnly Property NNResetShort() As Boolean
        Get
            NNResetShort = mbNNResetShort
        End Get
    End Property


#End Region

End Class
