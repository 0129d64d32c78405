' Runs a post-training sensitivity analysis on either the long or the short neural network and
' lets the user gray out, and then remove, inputs whose score range fails three thresholds.
' Initialize stores the inputs and networks, loads saved settings and builds the threshold rows.
' Analyze All and Update first validate the sample count, then load samples through
' InitSampleData, then let DisplayStats fill the per-input minimum and maximum score arrays.
' ApplyParameters passes the inputs that GetInputListByParams rejects to the editor. mbShowLong
' selects which side every method reads and writes, and the reset flags stop analysis of a side
' that is unavailable or deleted.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports AlbeTix.modMain
Imports OTUtility2008
Imports OTUtility2008.modDBUtils

#End Region


''' <summary>
''' Overrides TranslateForm and InitializeNSComponents from frmBase; all persistent settings go
''' through CIni under the section below.
''' </summary>
Friend Class frmBlockScoreAnalysis
    Inherits AlbeTix.frmBase

#Region "Constants"

    ''' <summary>
    ''' Ini section holding NumSamples, ShowLong, LowScore, HighScore and DeltaScore for this form.
    ''' </summary>
    Private Const SECTION As String = "NNAnalysis"

#End Region

#Region "Member Variables"

#Region "Save/Load"

    ''' <summary>
    ''' Identifies the ini data and the network data; passed to CIni, the data set calls and
    ''' DeleteNetwork together with msPath.
    ''' </summary>
    Private msUniqueID As String
    Private msPath As String

#End Region

#Region "Inputs"

    ''' <summary>
    ''' Collection of TypeInput, addressed by 1-based position; replaced with the editor's values
    ''' after inputs are removed.
    ''' </summary>
    Private mcolInputs As Collection
    ''' <summary>
    ''' Score arrays are sized Count + 1 so index n matches collection position n, leaving index 0
    ''' unused; DisplayStats fills them and a network reset sets them to Nothing.
    ''' </summary>
    Private mafLongMinScore() As Single
    Private mafLongMaxScore() As Single
    Private mafShortMinScore() As Single
    Private mafShortMaxScore() As Single

#End Region

#Region "Samples"

    ''' <summary>
    ''' Rows are samples and columns are network inputs, in the order of the inputs that belong to
    ''' that side.
    ''' </summary>
    Private mafSamplesLong(,) As Single
    Private mafSamplesShort(,) As Single
    Private mafTargetLong() As Single
    Private mafTargetShort() As Single

    ''' <summary>
    ''' Whether each network was supplied to Initialize; a False side is also marked reset there.
    ''' </summary>
    Private mbLong As Boolean
    Private mbShort As Boolean

#End Region

#Region "NN Variables"

    ''' <summary>
    ''' Only assigned when the matching side is available, so the other field stays Nothing.
    ''' </summary>
    Private moLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    Private moShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork

    ''' <summary>
    ''' Number of usable samples after loading and resizing; DisplayStats runs over exactly this
    ''' many rows.
    ''' </summary>
    Private mnLongSamples As Integer
    Private mnShortSamples As Integer

    ''' <summary>
    ''' Set by Analyze All for the shown side; until then GetInputListByParams returns Nothing and
    ''' nothing is grayed out.
    ''' </summary>
    Private mbLongAnalyzed As Boolean
    Private mbShortAnalyzed As Boolean

    ''' <summary>
    ''' True when a side was never available or its network was deleted; InitSampleData and
    ''' DisplayStats refuse to run for it.
    ''' </summary>
    Private mbLongReset As Boolean
    Private mbShortReset As Boolean

    ''' <summary>
    ''' The side currently shown; every method picks arrays, networks and flags through this value.
    ''' </summary>
    Private mbShowLong As Boolean

#End Region

#Region "Universe Variables"

    ''' <summary>
    ''' Set once sample data has been loaded, so that switching sides only redraws plots after that
    ''' point.
    ''' </summary>
    Private mbInitialized As Boolean
    Private msVBABaseName As String
    Private mbPercentFitness As Boolean
#End Region

#Region "Plot Controls"

    ''' <summary>
    ''' Built in New rather than by the designer, and sized in InitializeNSComponents against
    ''' placeholder labels.
    ''' </summary>
    Private ctlCurvePlot1 As OTUtility2008.ctlCurvePlot
    Private ctlHistoPlot1 As OTUtility2008.ctlHistogramPlot

#End Region

#Region "UserEditor"

    Private WithEvents ctlAIEditor1 As ctlAIEditor

#End Region

#Region "Parameter Arrays"

    ''' <summary>
    ''' Parallel arrays with one entry per threshold row (minimum, maximum, range); each control's
    ''' Tag holds its row index.
    ''' </summary>
    Private maoName() As System.Windows.Forms.Label
    Private maoValueRange() As System.Windows.Forms.ScrollBar
    Private maoRangeEdit() As System.Windows.Forms.TextBox
    Private manRangeParam() As Integer

#End Region

#Region "Misc"

    ''' <summary>
    ''' Count stored after the last load; InitSampleData reloads only when it differs from the
    ''' requested sample count.
    ''' </summary>
    Private mnLastLongSamples As Integer
    Private mnLastShortSamples As Integer
    Private msSymbol As String

    ''' <summary>
    ''' Date range handed to GetDataSetSize and GetDataSet for both sides.
    ''' </summary>
    Private mdStartDate As Date
    Private mdEndDate As Date

#End Region

#End Region

#Region "Form Events"

    ''' <summary>
    ''' The code-built controls are constructed before InitializeComponent so the fields already
    ''' hold instances once the designer code runs.
    ''' </summary>
    Public Sub New()

        ctlCurvePlot1 = New OTUtility2008.ctlCurvePlot()
        ctlHistoPlot1 = New OTUtility2008.ctlHistogramPlot()
        ctlAIEditor1 = New ctlAIEditor()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Must run before the form is shown; it fixes the side flags, sizes the score arrays to Count
    ''' + 1 and builds the editor and threshold rows.
    ''' </summary>
    Public Sub Initialize(ByVal colInputs As Collection, ByVal sPath As String, ByVal sUniqueID As String, ByVal sVBABaseName As String, ByVal bLong As Boolean, ByVal bShort As Boolean, ByVal oLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal oShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal bShowLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nIndividual As Integer)

        msPath = sPath
        msUniqueID = sUniqueID
        msVBABaseName = sVBABaseName
        mbShowLong = bShowLong

        mbLong = bLong
        mbShort = bShort

        mcolInputs = colInputs
        msSymbol = sSymbol

        mdStartDate = dStartDate
        mdEndDate = dEndDate

        ReDim mafLongMinScore(colInputs.Count)
        ReDim mafLongMaxScore(colInputs.Count)
        ReDim mafShortMinScore(colInputs.Count)
        ReDim mafShortMaxScore(colInputs.Count)

        If mbLong Then moLongNN = oLongNN
        If mbShort Then moShortNN = oShortNN

        ' NumSamples defaults to 1000, and the saved ShowLong value overrides the bShowLong
        ' argument.
        With New CIni(msPath, msUniqueID)
            txtNumSamples.Text = .LoadData(SECTION, "NumSamples", 1000)
            mbShowLong = .LoadData(SECTION, "ShowLong", bShowLong)
            .Dispose()
        End With

        ' Each Checked assignment fires optShowLongs_CheckedChanged, which makes mbShowLong match
        ' optLongs and reinitializes the editor; mbInitialized is still False here, so nothing is
        ' plotted.
        optLongs.Checked = mbShowLong
        optShorts.Checked = Not mbShowLong
        ' A missing side forces the other one: with bLong True, bShort False and a saved ShowLong
        ' of False, optLongs becomes checked, mbShowLong turns True and mbShortReset is set.
        If mbShort = False Then
            optLongs.Checked = True
            mbShortReset = True
        End If

        If mbLong = False Then
            optShorts.Checked = True
            mbLongReset = True
        End If

        ' The editor gets the reset flag of the side now shown, so a deleted or missing network is
        ' presented as reset.
        ctlAIEditor1.Initialize(colInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, False, True, mbShowLong, IIf(mbShowLong, mbLongReset, mbShortReset), Nothing)
        ctlAIEditor1.EnableCopyPaste = False

        ' Setting the plot list's index to 0 fires cmbPlot_SelectedIndexChanged, which disables
        ' Update and draws the histogram from the freshly sized score arrays.
        InitPlotList()
        InitScrolls()

        ' The title suffixes are taken from the long network's flags, or the short one's when
        ' there is no long network. The arguments are read, as the fields stay Nothing for a
        ' side that is not available.
        Dim oTitleNN As OTNeuralNetworkSolver2008.CNeuralNetwork = If(mbLong, oLongNN, oShortNN)
        ' For example, a non-global, clustered network with nIndividual 0 gets " - Symbol: X -
        ' Individual: 1" appended to the caption.
        If oTitleNN.Global = False Then
            Me.Text = Me.Text & " - Symbol: " & sSymbol
        End If

        If oTitleNN.Cluster = True Then
            Me.Text = Me.Text & " - Individual: " & CStr(nIndividual + 1)
        End If

        If oTitleNN.Dynamic = True Then
            Me.Text = Me.Text & " - End Date: " & dEndDate
        End If

    End Sub

    ''' <summary>
    ''' Builds one label, text box and scroll bar per threshold and lays them out in fraParameters;
    ''' saved values default to 40, 60 and 20.
    ''' </summary>
    Private Sub InitScrolls()

        Dim asParamName(2) As String
        Dim anParamValue(2) As Integer

        Dim nHeight As Integer
        Dim nTop As Integer
        Dim i As Integer
        Dim nWidth As Integer

        asParamName(0) = "Minimum Score <"
        asParamName(1) = "Maximum Score >"
        asParamName(2) = "Score Range >"

        With New CIni(msPath, msUniqueID)
            anParamValue(0) = .LoadData(SECTION, "LowScore", 40)
            anParamValue(1) = .LoadData(SECTION, "HighScore", 60)
            anParamValue(2) = .LoadData(SECTION, "DeltaScore", 20)
            .Dispose()
        End With

        ' ReDim to -1 gives empty arrays whose UBound is -1, so the first ReDim Preserve below
        ' creates index 0.
        ReDim maoName(-1)
        ReDim maoValueRange(-1)
        ReDim maoRangeEdit(-1)
        ReDim manRangeParam(-1)

        For i = 0 To UBound(asParamName)
            ReDim Preserve maoName(UBound(maoName) + 1)
            maoName(UBound(maoName)) = New Label()
            maoName(UBound(maoName)).Text = asParamName(i)
            maoName(UBound(maoName)).Parent = Me.fraParameters

            ReDim Preserve maoRangeEdit(UBound(maoRangeEdit) + 1)
            maoRangeEdit(UBound(maoRangeEdit)) = New TextBox()
            With maoRangeEdit(UBound(maoRangeEdit))
                .Parent = Me.fraParameters
                ' The Tag carries the row index, which both handlers use to find the partner
                ' control.
                .Tag = UBound(maoRangeEdit)
                .Text = anParamValue(i)
                AddHandler .Leave, AddressOf ParamEditValue_Leave
            End With

            ReDim Preserve maoValueRange(UBound(maoValueRange) + 1)
            maoValueRange(UBound(maoValueRange)) = New HScrollBar()
            With maoValueRange(UBound(maoValueRange))
                .SmallChange = 1
                .LargeChange = 1
                .Minimum = 0
                .Maximum = 100
                .Tag = UBound(maoValueRange)
                .Parent = Me.fraParameters
                ' The value is set before ValueChanged is hooked, so loading a saved value does
                ' not run ApplyParameters; it must lie within 0 to 100.
                .Value = anParamValue(i)
                AddHandler .ValueChanged, AddressOf ParamValue_Changed
            End With

            ReDim Preserve manRangeParam(UBound(manRangeParam) + 1)
            manRangeParam(UBound(manRangeParam)) = i
        Next i

        ' Labels are 140 wide at x 10 and text boxes 35 wide at x 150, and the scroll bar starts
        ' at 185; for a 400-wide frame nWidth is 240 and the bar is 205 wide, ending at 390.
        nWidth = fraParameters.Width - 140 - 20
        nHeight = 20
        nTop = 15

        For i = 0 To UBound(maoName)
            maoName(i).Left = 10
            maoName(i).Top = nTop + 5
            maoName(i).Height = 15
            maoName(i).Width = 140
            maoName(i).Show()

            maoValueRange(i).Left = 185
            maoValueRange(i).Top = nTop
            maoValueRange(i).Height = 20
            maoValueRange(i).Width = nWidth - 35
            maoValueRange(i).Show()

            maoRangeEdit(i).Left = 150
            maoRangeEdit(i).Top = nTop
            maoRangeEdit(i).Height = 20
            maoRangeEdit(i).Width = 35
            maoRangeEdit(i).Show()

            nHeight = 20
            ' Rows sit 25 apart at tops 15, 40 and 65; nTop ends at 90, giving a frame height of
            ' 95, and the form is resized to the frame's bottom edge.
            nTop = nTop + (nHeight + 5)
        Next i

        fraParameters.Visible = True
        fraParameters.Height = nTop + 5
        nHeight = fraParameters.Top + fraParameters.Height
        Me.Height = nHeight

    End Sub

    ''' <summary>
    ''' Loads, rescales and resizes samples for the shown side only; it returns False after a
    ''' message when that side is reset, otherwise True.
    ''' </summary>
    Private Function InitSampleData(ByVal nNumSamples As Integer) As Boolean

        Dim nSize As Integer

        goMouse.Busy()

        If mbShowLong Then
            If mbLongReset Then
                mnLongSamples = 0
                MsgBox(TL("There is no Long Network to analyze."), MsgBoxStyle.Exclamation, "NN Post-Training Analysis")
                goMouse.Done()
                Return False
            End If

            ' Skips the load when the cached count equals the request, so repeated analyses reuse
            ' the arrays.
            If mnLastLongSamples <> nNumSamples Then
                nSize = moLongNN.GetDataSetSize(msUniqueID, True, msSymbol, mdStartDate, mdEndDate)
                ReDim mafSamplesLong(nSize - 1, moLongNN.Inputs - 1)
                ReDim mafTargetLong(nSize - 1)
                sbMainStatus.Panels(0).Text = TL("Getting Data Samples for " & "Long" & " Network.")
                ' The sample count is the value GetDataSet returns minus one.
                mnLongSamples = moLongNN.GetDataSet(msUniqueID, moLongNN.Inputs, mafSamplesLong, mafTargetLong, True, msSymbol, mdStartDate, mdEndDate) - 1
                'don't count user tracks, because shorts won't see them
                moLongNN.Longs = mnLongSamples
                ' Rescaling reads and writes the same arrays, so the raw samples are replaced in
                ' place.
                moLongNN.RescaleDataSet(moLongNN.Inputs, mafSamplesLong, mafTargetLong, mafSamplesLong, mafTargetLong, mnLongSamples, GetSignalTypes(mcolInputs), True)
                If mbShowLong Then
                    'resize the net appropriately (cycle through the first n samples)
                    sbMainStatus.Panels(0).Text = TL("Resizing Data Set for " & "Long" & " Network.")
                    ' The count becomes whatever ResizeDataSet returns for the requested
                    ' nNumSamples.
                    mnLongSamples = moLongNN.ResizeDataSet(moLongNN.Inputs, mafSamplesLong, mafTargetLong, mafSamplesLong, mafTargetLong, mnLongSamples, nNumSamples)
                End If
                mnLastLongSamples = mnLongSamples
            End If
        Else
            If mbShortReset Then
                mnShortSamples = 0
                MsgBox(TL("There is no Short Network to analyze."), MsgBoxStyle.Exclamation, "NN Post-Training Analysis")
                goMouse.Done()
                Return False
            End If

            ' Same sequence as the long branch, but against the short network with the long flag
            ' passed as False.
            If mnLastShortSamples <> nNumSamples Then
                nSize = moShortNN.GetDataSetSize(msUniqueID, False, msSymbol, mdStartDate, mdEndDate)
                ReDim mafSamplesShort(nSize - 1, moShortNN.Inputs - 1)
                ReDim mafTargetShort(nSize - 1)
                sbMainStatus.Panels(0).Text = TL("Getting Data Samples for " & "Short" & " Network.")
                mnShortSamples = moShortNN.GetDataSet(msUniqueID, moShortNN.Inputs, mafSamplesShort, mafTargetShort, False, msSymbol, mdStartDate, mdEndDate) - 1
                'don't count user tracks, because longs won't see them
                moShortNN.Shorts = mnShortSamples
                moShortNN.RescaleDataSet(moShortNN.Inputs, mafSamplesShort, mafTargetShort, mafSamplesShort, mafTargetShort, mnShortSamples, GetSignalTypes(mcolInputs), True)
                If mbShowLong = False Then
                    'resize the net appropriately (cycle through the first n samples)
                    sbMainStatus.Panels(0).Text = TL("Resizing Data Set for " & "Short" & " Network.")

                    mnShortSamples = moShortNN.ResizeDataSet(moShortNN.Inputs, mafSamplesShort, mafTargetShort, mafSamplesShort, mafTargetShort, mnShortSamples, nNumSamples)
                End If
                mnLastShortSamples = mnShortSamples
            End If
        End If

        sbMainStatus.Panels(0).Text = TL("Ready.")

        ' Marks data as loaded even when the cached arrays were reused.
        mbInitialized = True

        goMouse.Done()

        Return True

    End Function

    ''' <summary>
    ''' Index 0 is the score-range histogram and index 1 the single-input curve; ShowPlot and
    ''' cmdUpdate rely on these positions.
    ''' </summary>
    Private Sub InitPlotList()

        cmbPlot.Items.Clear()
        cmbPlot.Items.Add(TL("Network Range"))
        cmbPlot.Items.Add(TL("Input Sensitivity"))
        cmbPlot.SelectedIndex = 0

    End Sub

    Protected Overrides Sub TranslateForm()

        cmdClose.Text = TL("&Close")

        ToolTip1.SetToolTip(cmdClose, TL("Close the NN Post-Training Analyzer."))
        ToolTip1.SetToolTip(cmbPlot, TL("Choose which plot to display."))

    End Sub

    ''' <summary>
    ''' Sizes the controls built in New to the placeholder labels laid out in the designer.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

        Call ctlCurvePlot1.SetControlSize(lblctlCurvePlot1)
        Call ctlHistoPlot1.SetControlSize(lblctlHistoPlot1)

        Call ctlAIEditor1.SetControlSize(lblctlAIEditor)

    End Sub

#End Region

#Region "Form Control Events"

    ''' <summary>
    ''' Copies the scroll bar value into the partner text box, which GetInputListByParams reads, and
    ''' then regrays inputs.
    ''' </summary>
    Private Sub ParamValue_Changed(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim sLastError As String = String.Empty

        Try
            If TypeOf sender Is HScrollBar Then
                With CType(sender, HScrollBar)
                    Dim nIndex As Integer = .Tag
                    Dim nParamIndex As Integer = manRangeParam(nIndex)
                    Dim nValue As Single = .Value

                    maoRangeEdit(nIndex).Text = Format(nValue, "0")
                    maoRangeEdit(nIndex).Refresh()
                End With
            End If

            Call ApplyParameters()
        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Validates the typed threshold, moves the partner scroll bar to it and regrays inputs;
    ''' non-numeric text only shows a message.
    ''' </summary>
    Private Sub ParamEditValue_Leave(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim sLastError As String = String.Empty

        Try
            Dim asParamName(2) As String

            asParamName(0) = "Minimum Score"
            asParamName(1) = "Maximum Score"
            asParamName(2) = "Score Range"

            Dim vNewVal As Single
            Dim nIndex As Integer
            Dim nParamIndex As Integer
            Dim nValue As Integer
            Dim sValue As String

            ' Only the range text boxes are given this handler.
            nIndex = CType(sender, TextBox).Tag
            nParamIndex = manRangeParam(nIndex)
            sValue = CType(sender, TextBox).Text

            If IsNumeric(sValue) = False Then
                MsgBox(TL("Please enter a valid number for '%1'.", asParamName(nParamIndex)), MsgBoxStyle.Exclamation, "NN Post-Training Analysis")

                Exit Sub
            Else
                vNewVal = Single.Parse(sValue)
            End If

            ' The handler is detached so setting the scroll bar does not rewrite the text box; it
            ' is clamped to 0..100 while the text keeps what was typed, e.g. 150.
            RemoveHandler maoValueRange(nIndex).ValueChanged, AddressOf ParamValue_Changed
            ' CInt rounds to the nearest integer, so 45.6 becomes 46.
            nValue = CInt(vNewVal)
            If (nValue < maoValueRange(nIndex).Minimum) Then
                maoValueRange(nIndex).Value = maoValueRange(nIndex).Minimum
            ElseIf (nValue > maoValueRange(nIndex).Maximum) Then
                maoValueRange(nIndex).Value = maoValueRange(nIndex).Maximum
            Else
                maoValueRange(nIndex).Value = nValue
            End If
            AddHandler maoValueRange(nIndex).ValueChanged, AddressOf ParamValue_Changed

            ApplyParameters()
        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Closing first validates the sample count; an invalid count keeps the form open and saves
    ''' nothing.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Dim sLastError As String = String.Empty

        Try
            Dim nNumSamples As Integer


            If ValidateNumSamples(nNumSamples) = False Then Exit Sub

            With New CIni(msPath, msUniqueID)
                .SaveData(SECTION, "ShowLong", mbShowLong)
                .SaveData(SECTION, "NumSamples", nNumSamples)
                ' Each threshold is saved only if its text is numeric, so a bad entry keeps the
                ' previously saved value.
                If IsNumeric(maoRangeEdit(0).Text) Then .SaveData(SECTION, "LowScore", NumericToUS(CType(maoRangeEdit(0).Text, Integer)))
                If IsNumeric(maoRangeEdit(1).Text) Then .SaveData(SECTION, "HighScore", NumericToUS(CType(maoRangeEdit(1).Text, Integer)))
                If IsNumeric(maoRangeEdit(2).Text) Then .SaveData(SECTION, "DeltaScore", NumericToUS(CType(maoRangeEdit(2).Text, Integer)))
                .Dispose()
            End With

            Me.Close()
        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Both radio buttons raise this event on every switch; the early exit makes the second of the
    ''' pair do nothing.
    ''' </summary>
    Private Sub optShowLongs_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optLongs.CheckedChanged, optShorts.CheckedChanged

        Dim sLastError As String = String.Empty

        Try
            If mbShowLong = optLongs.Checked Then Exit Sub

            mbShowLong = optLongs.Checked

            ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, False, True, mbShowLong, IIf(mbShowLong, mbLongReset, mbShortReset), Nothing)
            ' Copy and paste in the editor is only enabled once both networks are reset.
            ctlAIEditor1.EnableCopyPaste = mbLongReset And mbShortReset

            ' After data is loaded, the thresholds are reapplied to the new side's scores and the
            ' view returns to the histogram.
            If mbInitialized Then
                ApplyParameters()
                cmbPlot.SelectedIndex = 0
                ShowPlot()
            End If

        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    Private Sub cmbPlot_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPlot.SelectedIndexChanged

        Dim sLastError As String = String.Empty

        Try

            ' Update only makes sense for the single-input curve, so it is enabled only at index
            ' 1.
            cmdUpdate.Enabled = cmbPlot.SelectedIndex = 1

            ShowPlot()

        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Needs exactly one selected row; it loads data if required, draws the curve for the first
    ''' selected input and regrays inputs.
    ''' </summary>
    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click

        Dim sLastError As String = String.Empty

        Try
            Dim nInputs() As Integer
            Dim nNumSamples As Integer

            If ctlAIEditor1.tdbAIEditor.SelectedRows.Count = 1 Then
                If ValidateNumSamples(nNumSamples) = False Then Exit Sub
                If InitSampleData(nNumSamples) = True Then
                    nInputs = ctlAIEditor1.GetSelection()
                    DisplayStats(nInputs(0), True)
                    ApplyParameters()
                End If
            Else
                MsgBox(TL("Select one input to analyze!"), MsgBoxStyle.Exclamation, TL("NN Post-Training Analysis"))
            End If
        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the shown side's score arrays, which may be Nothing after a reset, then scores
    ''' every input of that side without plotting.
    ''' </summary>
    Private Sub cmdAnalyzeAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnalyzeAll.Click

        Dim sLastError As String = String.Empty
        Dim nNumSamples As Integer

        Try
            If ValidateNumSamples(nNumSamples) = False Then Exit Sub

            If InitSampleData(nNumSamples) = True Then
                If mbShowLong Then
                    ReDim mafLongMinScore(mcolInputs.Count)
                    ReDim mafLongMaxScore(mcolInputs.Count)
                Else
                    ReDim mafShortMinScore(mcolInputs.Count)
                    ReDim mafShortMaxScore(mcolInputs.Count)
                End If

                Dim typInput As TypeInput
                For nIndex As Integer = 1 To mcolInputs.Count
                    typInput = mcolInputs(nIndex)

                    ' Long analysis skips short-only inputs and short analysis skips long-only
                    ' inputs; the collection position is what DisplayStats receives.
                    If IIf(mbShowLong, typInput.nSignal <> enuSignalType.enuShort, typInput.nSignal <> enuSignalType.enuLong) = False Then Continue For

                    Call DisplayStats(nIndex, False)
                Next
                ' Setting the analyzed flag is what lets GetInputListByParams start flagging
                ' inputs.
                If mbShowLong Then
                    mbLongAnalyzed = True
                Else
                    mbShortAnalyzed = True
                End If
                ApplyParameters()
                ShowPlot()

            End If
        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only checks the entry, so an invalid count is reported as soon as the box loses focus.
    ''' </summary>
    Private Sub txtNumSamples_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumSamples.Leave

        Dim sLastError As String = String.Empty

        Try
            Dim nNumSamples As Integer

            If ValidateNumSamples(nNumSamples) = False Then Exit Sub

        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

#Region "AIEditor"

    Private Sub ctlAIEditor1_SelectedInputChanged() Handles ctlAIEditor1.SelectedInputChanged

        Dim sLastError As String = String.Empty

        Try

        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Removes inputs and resets the shown network after confirmation, choosing the list from the
    ''' selection or from the thresholds.
    ''' </summary>
    Private Sub ctlAIEditor1_RemoveListOfInputs() Handles ctlAIEditor1.RemoveListOfInputs

        Dim sLastError As String = String.Empty

        Try
            Dim anBadInputs() As Integer
            Dim i As Integer
            Dim n As Integer
            Dim nResponse As MsgBoxResult
            Dim sMessage As String = Nothing

            'remove all inputs that now fail the cutoff criterion

            If IIf(mbShowLong, mbLongReset, mbShortReset) Then
                ' A side that is already reset has no network to delete, so the selected inputs
                ' are removed without asking.
                RemoveInputList(ctlAIEditor1.GetSelection())
                Exit Sub
            End If

            ' Before analysis the editor selection is the removal list; the message joins it with
            ' commas, e.g. {3, 7} gives "inputs: 3, 7".
            If IIf(mbShowLong, mbLongAnalyzed = False, mbShortAnalyzed = False) Then
                anBadInputs = ctlAIEditor1.GetSelection()

                If anBadInputs Is Nothing OrElse anBadInputs.Length = 0 Then
                    sMessage = TL("Post-Training Analysis was not yet run on the %1 Network." & vbNewLine & "Are you sure you want to reset the Network without removing any Inputs?", IIf(mbShowLong, "Long", "Short"))
                Else
                    n = anBadInputs.Length
                    For i = 0 To n - 1
                        sMessage &= anBadInputs(i) & ", "
                    Next

                    If sMessage.EndsWith(", ") Then
                        sMessage = sMessage.Substring(0, sMessage.Length - 2)
                    End If

                    sMessage = TL("Post-Training Analysis was not yet run on the %1 Network." & vbNewLine & "Are you sure you want to reset the Network and remove the following input" & IIf(n > 1, "s: ", ": ") & sMessage & "?", IIf(mbShowLong, "Long", "Short"))
                End If
            Else
                ' GetInputListByParams returns Nothing, never an empty array, when no input fails,
                ' which is why only Nothing is tested.
                anBadInputs = GetInputListByParams()

                If anBadInputs Is Nothing Then
                    sMessage = TL("Are you sure you want to reset the %1 Network without removing any Inputs?", IIf(mbShowLong, "Long", "Short"))
                Else
                    n = anBadInputs.Length
                    For i = 0 To n - 1
                        sMessage &= anBadInputs(i) & ", "
                    Next

                    If sMessage.EndsWith(", ") Then
                        sMessage = sMessage.Substring(0, sMessage.Length - 2)
                    End If

                    sMessage = TL("You are about to remove the following input" & IIf(n > 1, "s: ", ": ") & sMessage & ", and reset the %1 Network." & vbNewLine & "Do you want to proceed?", IIf(mbShowLong, "Long", "Short"))
                End If
            End If

            nResponse = MsgBox(sMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, TL("NN Post-Training Analysis"))

            ' Deleting the network forces this side into the reset state and drops its scores, so
            ' it cannot be analyzed again in this form.
            If nResponse = MsgBoxResult.Yes Then
                If mbShowLong Then
                    Call OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteNetwork(msPath, msUniqueID, True, False)
                    mbLongReset = True

                    mafLongMinScore = Nothing
                    mafLongMaxScore = Nothing
                    mbLongAnalyzed = False
                Else
                    Call OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteNetwork(msPath, msUniqueID, False, False)
                    mbShortReset = True
                    mafShortMinScore = Nothing
                    mafShortMaxScore = Nothing
                    mbShortAnalyzed = False
                End If

                RemoveInputList(anBadInputs)
                ShowPlot()
            End If

        Catch exOTNativeException As Exception When FilterNativeException(IntPtr.Zero, sLastError)
            LogError(exOTNativeException, Err.Number, Err.Description, exOTNativeException.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sLastError, True)
        End Try

    End Sub

#End Region

#End Region

#Region "Functions"

    ''' <summary>
    ''' For each sample row, fixes the analyzed input at that row's value, runs the network over
    ''' every row and averages the outputs into a 0-100 score; n samples cost n squared network
    ''' runs.
    ''' </summary>
    Private Sub DisplayStats(ByVal nInput As Integer, ByVal bPlot As Boolean)

        Dim afNNInputs() As Single
        Dim afScores() As Single
        Dim afSamples(,) As Single
        Dim afNNOutput() As Single
        Dim afInputValue() As Single
        Dim adMeans() As Single
        Dim adStDev() As Single
        Dim aiStats() As Single
        Dim i As Integer
        Dim j As Integer
        Dim nSample As Integer
        Dim nNumSamples As Integer
        Dim nSampleI As Integer
        Dim typInput As TypeInput
        Dim oNN As OTNeuralNetworkSolver2008.CNeuralNetwork

        ' A reset side has no network or data, so nothing is computed or plotted.
        If IIf(mbShowLong, mbLongReset, mbShortReset) Then Exit Sub

        goMouse.Busy()

        nNumSamples = IIf(mbShowLong, mnLongSamples, mnShortSamples)
        oNN = CType(IIf(mbShowLong, moLongNN, moShortNN), OTNeuralNetworkSolver2008.CNeuralNetwork)
        afSamples = IIf(mbShowLong, mafSamplesLong, mafSamplesShort)

        ReDim afNNInputs(0 To oNN.Inputs - 1)
        ReDim afScores(0 To nNumSamples - 1)
        ReDim afNNOutput(0 To nNumSamples - 1)
        ReDim afInputValue(0 To nNumSamples - 1)
        ReDim adMeans(0 To nNumSamples - 1)
        ReDim adStDev(0 To nNumSamples - 1)

        'get scores from data table
        If mbShowLong Then
            ' Seeded with 100 and 0 so that any score inside the 0-100 range narrows them.
            mafLongMinScore(nInput) = 100
            mafLongMaxScore(nInput) = 0
        Else
            mafShortMinScore(nInput) = 100
            mafShortMaxScore(nInput) = 0
        End If
        For nSample = 0 To nNumSamples - 1

            goProcess.DoEvents(True)
            sbMainStatus.Panels(0).Text = TL("Analyzing Data Samples for %1 Network: %2 of %3. Input: %4.", IIf(mbShowLong, "Long", "Short"), nSample + 1, nNumSamples, nInput)
            ' Row j supplies every input except the analyzed one, which always comes from row
            ' nSample.
            For j = 0 To nNumSamples - 1
                i = 0

                ' i counts only inputs belonging to this side, so it is the network column while
                ' nIndex is the collection position.
                For nIndex As Integer = 1 To mcolInputs.Count
                    typInput = mcolInputs(nIndex)

                    If IIf(mbShowLong, typInput.nSignal <> enuSignalType.enuShort, typInput.nSignal <> enuSignalType.enuLong) = False Then Continue For

                    nSampleI = IIf(nIndex = nInput, nSample, j)
                    afNNInputs(i) = afSamples(nSampleI, i)
                    i = i + 1
                Next

                afNNOutput(j) = oNN.RunNetwork(afNNInputs)
                afScores(nSample) += afNNOutput(j)
            Next

            ' Mean output scaled to percent: outputs summing to 450 over 1000 rows give 45.
            afScores(nSample) = afScores(nSample) / nNumSamples * 100

            If mbShowLong Then
                If afScores(nSample) < mafLongMinScore(nInput) Then mafLongMinScore(nInput) = afScores(nSample)
                If afScores(nSample) > mafLongMaxScore(nInput) Then mafLongMaxScore(nInput) = afScores(nSample)
            Else
                If afScores(nSample) < mafShortMinScore(nInput) Then mafShortMinScore(nInput) = afScores(nSample)
                If afScores(nSample) > mafShortMaxScore(nInput) Then mafShortMaxScore(nInput) = afScores(nSample)
            End If

            'calculate standard deviations
            For j = 0 To nNumSamples - 1
                ' Population deviation of the scaled outputs around the score, then halved; a
                ' deviation of 10 stores 5, and a score of 45 gives an afInputValue of 40.
                adStDev(nSample) += CSng((afNNOutput(j) * 100 - afScores(nSample)) ^ 2)
            Next
            adStDev(nSample) = CSng((adStDev(nSample) / nNumSamples) ^ 0.5) / 2

            ' adMeans receives the analyzed input's value for this row, converted back from its
            ' rescaled column GetNetworkIndex(nInput) - 1.
            adMeans(nSample) = oNN.InvRescale(afSamples(nSample, GetNetworkIndex(nInput) - 1), GetNetworkIndex(nInput) - 1)

            afInputValue(nSample) = afScores(nSample) - adStDev(nSample)
        Next

        'Order the values from lowest to highest (the long way)
        aiStats = afScores
        ' Exchange sort ascending by input value, carrying scores and afInputValue along so the
        ' curve is drawn left to right.
        For i = 0 To nNumSamples - 1
            For j = 0 To nNumSamples - 1
                If j > i Then
                    If adMeans(i) > adMeans(j) Then
                        Dim tmp As Double = aiStats(j)
                        aiStats(j) = aiStats(i)
                        aiStats(i) = CSng(tmp)
                        tmp = afInputValue(j)
                        afInputValue(j) = afInputValue(i)
                        afInputValue(i) = CSng(tmp)
                        tmp = adMeans(j)
                        adMeans(j) = adMeans(i)
                        adMeans(i) = CSng(tmp)
                    End If
                End If
            Next
        Next

        sbMainStatus.Panels(0).Text = TL("Done.")

        ' The long side fills the first series of the curve plot and the short side the second,
        ' with zero samples passed for the unused series.
        If bPlot Then
            If mbShowLong Then
                ctlCurvePlot1.Initialize(TL("Avg Score (Input " & nInput & ")"), "", TL("Input Range"), 99, mnLongSamples, adMeans, afInputValue, aiStats, 0, Nothing, Nothing, True)
            Else
                ctlCurvePlot1.Initialize(TL("Avg Score (Input " & nInput & ")"), "", TL("Input Range"), 99, 0, adMeans, Nothing, Nothing, mnShortSamples, afInputValue, aiStats, True)
            End If

            ctlCurvePlot1.Refresh()
        End If

        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Index 0 shows the min/max histogram for the shown side; index 1 recomputes the curve for a
    ''' single selected input before showing it.
    ''' </summary>
    Private Sub ShowPlot()

        Select Case cmbPlot.SelectedIndex

            Case 0
                ctlCurvePlot1.Hide()
                ctlHistoPlot1.Show()

                If mbShowLong Then
                    ctlHistoPlot1.Initialize(TL("Score Range"), "", TL("Inputs"), mafLongMinScore, mafLongMaxScore, True, False, 0, False, False, 100, 100, True)
                Else
                    ctlHistoPlot1.Initialize(TL("Score Range"), "", TL("Inputs"), mafShortMinScore, mafShortMaxScore, False, False, 0, False, False, 100, 100, True)
                End If

                ctlHistoPlot1.Refresh()

            Case 1
                Dim nInputs() As Integer

                ' Without exactly one selection the curve plot keeps whatever it drew last.
                If ctlAIEditor1.tdbAIEditor.SelectedRows.Count = 1 Then
                    nInputs = ctlAIEditor1.GetSelection()
                    DisplayStats(nInputs(0), True)
                End If

                ctlHistoPlot1.Hide()
                ctlCurvePlot1.Show()

            Case Else
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' GrayOutInputs receives Nothing whenever the side is not analyzed or a threshold is not
    ''' numeric.
    ''' </summary>
    Private Sub ApplyParameters()

        Dim anInputs() As Integer

        anInputs = GetInputListByParams()
        'create input list based on parameter settings
        'and apply to currently selected network

        ctlAIEditor1.GrayOutInputs(anInputs)

    End Sub

    ''' <summary>
    ''' Returns the collection positions whose score range fails: a minimum above Minimum Score, a
    ''' maximum below Maximum Score, or a span below Score Range.
    ''' </summary>
    Private Function GetInputListByParams() As Integer()

        Dim i As Integer
        Dim nValue As Integer
        Dim nListItem As Integer
        Dim sValue As String
        Dim anBadInputs() As Integer = Nothing
        Dim anMaxScore() As Single
        Dim anMinScore() As Single


        'get thresholds from edit boxes
        If IIf(mbShowLong, mbLongAnalyzed = False, mbShortAnalyzed = False) Then
            Return Nothing
        Else
            'X Min (low score)
            sValue = maoRangeEdit(0).Text
            If IsNumeric(sValue) = False Then
                Return Nothing
            Else
                Dim nMin As Integer = CInt(sValue)

                'max. range (high score)
                sValue = maoRangeEdit(1).Text
                If IsNumeric(sValue) = False Then
                    Return Nothing
                Else
                    Dim nMax As Integer = CInt(sValue)

                    'delta range (high score - low score)
                    sValue = maoRangeEdit(2).Text
                    If IsNumeric(sValue) = False Then
                        Return Nothing
                    Else
                        Dim nDelta As Integer = CInt(sValue)

                        anMinScore = IIf(mbShowLong, mafLongMinScore, mafShortMinScore)
                        anMaxScore = IIf(mbShowLong, mafLongMaxScore, mafShortMaxScore)

                        For i = 1 To mcolInputs.Count
                            nValue = i
                            Dim typInput As TypeInput = mcolInputs(nValue)

                            If IIf(mbShowLong, typInput.nSignal <> enuSignalType.enuShort, typInput.nSignal <> enuSignalType.enuLong) = False Then Continue For

                            ' With 40, 60 and 20, an input scoring 35-65 is kept, while 42-70
                            ' fails because its minimum never drops under 40.
                            If anMinScore(i) > nMin Then
                            ElseIf anMaxScore(i) < nMax Then
                            ElseIf (anMaxScore(i) - anMinScore(i)) < nDelta Then
                            Else
                                Continue For
                            End If

                            ' The list grows one slot per failure, so it stays Nothing when every
                            ' input passes.
                            ReDim Preserve anBadInputs(nListItem)
                            anBadInputs(nListItem) = nValue
                            nListItem += 1
                        Next
                    End If
                End If
            End If
        End If

        GetInputListByParams = anBadInputs

    End Function

    ''' <summary>
    ''' Maps an input number to a 1-based position among the side's inputs; callers subtract 1 for
    ''' the column.
    ''' </summary>
    Private Function GetNetworkIndex(ByVal nIndex As Integer) As Integer

        Dim typInput As TypeInput
        Dim nCount As Integer

        ' With long-side inputs numbered 1 and 3 and a short one numbered 2, asking for 3 counts
        ' inputs 1 and 3 and returns 2.
        For nInput As Integer = 1 To mcolInputs.Count
            typInput = mcolInputs(nInput)

            If IIf(mbShowLong, typInput.nSignal <> enuSignalType.enuShort, typInput.nSignal <> enuSignalType.enuLong) Then
                If typInput.nNumber > nIndex Then
                    GetNetworkIndex = nCount
                    Exit Function
                End If

                nCount += 1
            End If

            ' If no input reaches nIndex the loop ends and the Integer default 0 is returned.
            If typInput.nNumber >= nIndex Then
                GetNetworkIndex = nCount
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns True and sets nNumSamples only for a positive numeric entry; Exit Function leaves
    ''' the default False.
    ''' </summary>
    Private Function ValidateNumSamples(ByRef nNumSamples As Integer) As Boolean

        Dim sCaption As String = TL("NN Post-Training Analysis")

        If txtNumSamples.Text.Length = 0 Then nNumSamples = 100000

        If IsNumeric(txtNumSamples.Text) = False OrElse CType(txtNumSamples.Text, Single) <= 0 Then
            MsgBox(TL("The 'Number of Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, sCaption)
            Exit Function
        Else
            ' CInt rounds halves to even, so "2.5" becomes 2.
            nNumSamples = CInt(txtNumSamples.Text)
        End If

        Return True

    End Function

#Region "Input Removal"

    ''' <summary>
    ''' Removing inputs changes collection positions, so mcolInputs is reread from the editor and
    ''' the editor rebuilt from it.
    ''' </summary>
    Private Sub RemoveInputList(ByVal anInputList() As Integer)
        'remove specific inputs, update plots and editor

        ctlAIEditor1.RemoveInputs(anInputList, mbShowLong)

        ctlAIEditor1.GetValues(mcolInputs)

        ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, False, True, mbShowLong, IIf(mbShowLong, mbLongReset, mbShortReset), Nothing)
        ctlAIEditor1.EnableCopyPaste = mbLongReset And mbShortReset

    End Sub

#End Region

    ''' <summary>
    ''' Lets the caller read back the inputs as edited, including any removals.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection)

        Call ctlAIEditor1.GetValues(colInputs)

    End Sub

    ''' <summary>
    ''' Default property, indexed by side, that reports whether that network was unavailable or
    ''' deleted.
    ''' </summary>
    Default Friend ReadOnly Property NNReset(ByVal bLong As Boolean) As Boolean
        Get
            If bLong Then
                Return mbLongReset
            End If
            Return mbShortReset
        End Get
    End Property
#End Region

End Class
