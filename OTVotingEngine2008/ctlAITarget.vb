' A settings control for how an AI strategy measures its training target or fitness. It covers the
' target kind (N-bars, next pivot point or strategy exits), the bar count, the pivot term, a
' calculation picked from a list, an optional numeric parameter, and long and short formula text.
' Initialize must run first: it stores the project and script base name, fills the lists, copies
' state from two stop objects into the controls and clears the dirty flag. ValidateInput checks
' the text fields and compiles formulas, and GetValues then writes the controls back into the same
' stop objects and ByRef outputs. When a parameter delegate is supplied, mouse-ups on the inputs
' report the field through it and formula editing is locked.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports AlbeTix.CStrategyBlockBase
Imports AlbeTix.enuVBACompileProject
Imports AlbeTix.enumVBAScriptType
Imports OTVBA2008.CIDE

Friend Class ctlAITarget
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' When True the frame and label read as a fitness function, the third item reads "Hit Rate",
    ''' and the five extra calculation items are never added.
    ''' </summary>
    Private mbGA As Boolean
    ''' <summary>
    ''' Set by every input handler, cleared as the last step of Initialize, and exposed through
    ''' Dirty.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' Adds the extra calculation items (only when mbGA is False) and controls whether the
    ''' parameter box can show and whether ValidateInput checks it.
    ''' </summary>
    Private mbExtraTargets As Boolean
    ''' <summary>
    ''' Project that formula scripts are saved into and compiled with.
    ''' </summary>
    Private msProject As String
    ''' <summary>
    ''' Script names are this base name plus "Long" or "Short", so the two formulas never overwrite
    ''' each other.
    ''' </summary>
    Private msVBABaseName As String
    ''' <summary>
    ''' Non-Nothing puts the control in parameter-pick mode: hand cursors, locked formula fields,
    ''' and MouseUp handlers that report fields instead of editing formulas.
    ''' </summary>
    Private mdelAddParam As DelegateAddStrategyFinderParameter

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Runs each caption and tooltip through TL; the frame and calculation label are set in
    ''' Initialize instead because they depend on mbGA.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        optTermLong.Text = TL("Long")
        optTermMedium.Text = TL("Medium")
        optTermShort.Text = TL("Short")
        lblTarget.Text = TL("Target:")
        lblNumbars.Text = TL("Number of Bars:")

        ToolTip1.SetToolTip(cmbTarget, TL("Select the target to use when training the neural network."))
        ToolTip1.SetToolTip(txtNumBars, TL("Enter the number of bars to calculate target over."))
        ToolTip1.SetToolTip(optTermShort, TL("Use short term next pivot points for target calculations."))
        ToolTip1.SetToolTip(optTermMedium, TL("Use medium term next pivot points for target calculations."))
        ToolTip1.SetToolTip(optTermLong, TL("Use long term next pivot points for target calculations."))
    End Sub


    ''' <summary>
    ''' Loads all controls from the caller's objects; every control change made here fires the
    ''' change handlers, which is why mbDirty is reset at the end.
    ''' </summary>
    Friend Sub Initialize(ByVal sProject As String, _
                                ByVal sVBABaseName As String, _
                                ByVal oStopNBar As AlbeTix.CStopBase, _
                                ByVal oStopNPP As AlbeTix.CStopBase, _
                                ByVal nTargetType As Integer, _
                                ByVal bGA As Boolean, _
                                ByVal bExtraTargets As Boolean, _
                                ByVal fParameter As Single, _
                                ByVal sVBATargetLong As String, _
                                ByVal sVBATargetShort As String, _
                                ByVal delAddParam As DelegateAddStrategyFinderParameter)

        mdelAddParam = delAddParam
        msProject = sProject
        msVBABaseName = sVBABaseName
        mbGA = bGA
        mbExtraTargets = bExtraTargets

        fraTarget.Text = CType(IIf(mbGA, "Fitness Function", "Target Measurement"), String)
        lblPerformance.Text = CType(IIf(mbGA, "Fitness:", "Calculation:"), String)

        ' Puts the term panel on top of the bar-count panel, so the two share one spot;
        ' cmbTarget_SelectedValueChanged shows at most one of them.
        panTerm.Location = New Point(panNumberBars.Location.X, panNumberBars.Location.Y)

        ' Item order is the contract for nType: indexes 0 to 6 are fixed, with 6 meaning formula,
        ' and 7 to 11 are the extra items (7 Range, 8 Net Range, 9 Range Sign Changes, 10
        ' Direction Changes, 11 Hurst Exponent).
        cmbFitness.Items.Clear()
        cmbFitness.Items.Add(TL("Profit per Trade"))
        cmbFitness.Items.Add(TL("APR"))
        cmbFitness.Items.Add(TL(CType(IIf(mbGA, "Hit Rate", "Direction"), String)))
        cmbFitness.Items.Add(TL("Signal to Noise Ratio"))
        cmbFitness.Items.Add(TL("Profit vs. Excursion"))
        cmbFitness.Items.Add(TL("Signal vs. Wilders Risk"))
        cmbFitness.Items.Add(TL("OmniLanguage Formula"))

        If mbGA = False And bExtraTargets Then
            cmbFitness.Items.Add(TL("Range"))
            cmbFitness.Items.Add(TL("Net Range"))
            cmbFitness.Items.Add(TL("Range Sign Changes"))
            cmbFitness.Items.Add(TL("Direction Changes"))
            cmbFitness.Items.Add(TL("Hurst Exponent"))
        End If

        cmbTarget.Items.Clear()
        cmbTarget.Items.Add(TL("N-bars"))
        cmbTarget.Items.Add(TL("Next Pivot Point"))
        cmbTarget.Items.Add(TL("Strategy's Exits"))

        ' Select Case True takes the first case that is True, so if both stops are enabled N-bars
        ' wins; neither enabled selects Strategy's Exits.
        Select Case True
            Case oStopNBar.Enabled
                cmbTarget.SelectedIndex = 0
            Case oStopNPP.Enabled
                cmbTarget.SelectedIndex = 1
            Case Else
                cmbTarget.SelectedIndex = 2
        End Select

        ' The bar count is read only when the stop has at least one parameter; otherwise the text
        ' box keeps its current text.
        If oStopNBar.NumParameters >= 1 Then
            txtNumBars.Text = oStopNBar.ParameterValue(0).ToString()
        End If

        ' A Term other than these three leaves the option buttons as they were.
        Select Case oStopNPP.Term
            Case enuTerm.short
                optTermShort.Checked = True
            Case enuTerm.Medium
                optTermMedium.Checked = True
            Case enuTerm.Long
                optTermLong.Checked = True
        End Select

        ' nTargetType must be a valid index for the list just built; for example 7 with mbGA True
        ' is past the seven items, and ComboBox throws ArgumentOutOfRangeException.
        cmbFitness.SelectedIndex = nTargetType

        txtParameter.Text = CStr(fParameter)
        ' The parameter box appears only for Range, Net Range and Hurst Exponent, and only when
        ' extra targets are on; e.g. nTargetType 9 hides it.
        txtParameter.Visible = mbExtraTargets AndAlso ((nTargetType = 7) _
                Or (nTargetType = 8) _
                Or (nTargetType = 11))

        txtVBATargetLong.Text = sVBATargetLong
        txtVBATargetShort.Text = sVBATargetShort
        ' Formula text boxes and their edit buttons are live only for the formula item (index 6).
        txtVBATargetLong.Enabled = nTargetType = 6
        cmdLongFormula.Enabled = nTargetType = 6

        txtVBATargetShort.Enabled = nTargetType = 6
        cmdShortFormula.Enabled = nTargetType = 6

        ' In parameter-pick mode the hand cursor marks the pickable inputs, and the formula
        ' controls are forced off whatever the calculation is.
        If delAddParam IsNot Nothing Then
            cmbFitness.Cursor = Cursors.Hand
            cmbTarget.Cursor = Cursors.Hand
            txtNumBars.Cursor = Cursors.Hand
            optTermLong.Cursor = Cursors.Hand
            optTermMedium.Cursor = Cursors.Hand
            optTermShort.Cursor = Cursors.Hand

            cmdLongFormula.Enabled = False
            cmdShortFormula.Enabled = False
            txtVBATargetLong.Enabled = False
            txtVBATargetShort.Enabled = False
        End If

        ' Clears the flag that the programmatic selections above set through the handlers, so
        ' Dirty only reflects user edits.
        mbDirty = False
    End Sub

    ''' <summary>
    ''' The stop objects are changed in place; only nType, fParameter and the two formula strings
    ''' are actually replaced through ByRef.
    ''' </summary>
    Friend Sub GetValues(ByRef oStopNBar As AlbeTix.CStopBase, _
                            ByRef oStopNPP As AlbeTix.CStopBase, _
                            ByRef nType As Integer, _
                            ByRef fParameter As Single, _
                            ByRef sVBATargetLong As String, _
                            ByRef sVBATargetShort As String)
        ' Target index 2 (Strategy's Exits) disables both stops.
        oStopNBar.Enabled = (cmbTarget.SelectedIndex = 0)
        If oStopNBar.NumParameters >= 1 Then
            ' CSng throws InvalidCastException on non-numeric text; ValidateInput checks this
            ' field.
            oStopNBar.ParameterValue(0) = CSng(txtNumBars.Text)
        End If
        oStopNPP.Enabled = (cmbTarget.SelectedIndex = 1)

        ' If no term option is checked, Term keeps its previous value.
        Select Case True
            Case optTermShort.Checked
                oStopNPP.Term = enuTerm.short
            Case optTermMedium.Checked
                oStopNPP.Term = enuTerm.Medium
            Case optTermLong.Checked
                oStopNPP.Term = enuTerm.Long
        End Select

        nType = cmbFitness.SelectedIndex
        ' Converted whether or not the parameter box is visible.
        fParameter = CSng(txtParameter.Text)

        sVBATargetLong = txtVBATargetLong.Text
        sVBATargetShort = txtVBATargetShort.Text
    End Sub

    ''' <summary>
    ''' Returns False at the first failed check after showing a message, so the user sees one
    ''' problem at a time.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        ' CInt rounds, so "0.4" becomes 0 and fails, while "1.5" rounds to 2 and passes; a value
        ' beyond Integer range makes CInt throw OverflowException.
        If Not (IsNumeric(txtNumBars.Text)) OrElse CInt(txtNumBars.Text) < 1 Then
            MsgBox(TL("The 'Number of Bars' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, TL("AI"))
            Return False
        End If

        Dim nBars As Integer = CInt(txtNumBars.Text)

        If nBars < 1 Then
            MsgBox(TL("The 'Number of Bars' value needs to be positive!"), MsgBoxStyle.Exclamation, TL("AI"))
            Return False
        End If

        ' For the formula item both formulas are saved and compiled, long first; a failure in the
        ' long one stops before the short one is tried.
        If cmbFitness.SelectedIndex = 6 Then
            If Not ValidateVBAFormula(True) Then
                Return False
            End If

            If Not ValidateVBAFormula(False) Then
                Return False
            End If
        End If

        ' The parameter text is checked only in extra-target mode, even when the box is hidden.
        If mbExtraTargets Then
            If Not (IsNumeric(txtParameter.Text)) Then
                MsgBox(TL("The 'Target Parameter' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("AI"))
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves the formula as a TargetFormula script and compiles the project to test it. For
    ''' example, a body "a + b" is stored as "Return a + b" under the base name plus "Long".
    ''' </summary>
    Private Function ValidateVBAFormula(ByVal bLong As Boolean) As Boolean
        Dim sFormulaName As String = CStr(IIf(bLong, "Long", "Short"))
        '
        Dim sFormulaBody As String
        If bLong Then
            sFormulaBody = txtVBATargetLong.Text
        Else
            sFormulaBody = txtVBATargetShort.Text
        End If

        '
        ' Save the specified script
        '
        Dim sScript As String = "Return " + sFormulaBody
        Dim sFullName As String = SaveScript(enumVBAScriptType.TargetFormula, _
                msProject, msVBABaseName + sFormulaName, sScript, True)

        '
        'Compile and validate VBA code here
        '
        Dim sCompileError As String
        ' Compiles the strategy project for msProject; errors come back only through
        ' sCompileError, and any non-blank text counts as failure.
        OTVBA2008.CIDE.GetInstance().Compile(PROJECT_STRATEGY, msProject, False, False, False, True, Nothing, sCompileError)

        If (sCompileError IsNot Nothing AndAlso sCompileError.Trim().Length > 0) Then
            Dim errorMessage() As VBAErrorMsg = GetFailedFileVBAErrorMsg(sCompileError)


            ' Failed scripts are deleted before the message is shown, so a bad formula is not left
            ' saved in the project.
            DeleteFailedScripts(errorMessage, enumVBAScriptType.TargetFormula, msProject)
            Dim errmsg As String = ConvertErrorMsgIntoString(errorMessage, False, True, "AI")
            ' The joined error text is passed to TL to fill the %1 placeholder, with line breaks
            ' around it.
            MsgBox(TL("The " + sFormulaName + " target has compiling errors: %1", vbCrLf + errmsg + vbCrLf), _
                 MsgBoxStyle.Exclamation, TL("Compile error"))

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Opens the formula builder on the current text. On OK it writes the result back to the text
    ''' box, which sets the dirty flag through TextChanged, then saves and compiles the same way as
    ''' ValidateVBAFormula. On cancel nothing is saved.
    ''' </summary>
    Private Sub EditFormula(ByVal bLong As Boolean)
        Dim frmF As New OTVBA2008.frmFormulaBuilder
        Dim sCompileError As String
        Dim sFullName As String
        Dim sErrMsg As String
        Dim sFormulaName As String = CStr(IIf(bLong, "Long", "Short"))

        frmF.Initialize(TL("Add " + sFormulaName + "Target Measurement"), Editor.Enums.UserType.Trader)
        frmF.ShowSaveToLibraryButton = False
        frmF.ShowSymbolButton = False

        If bLong Then
            frmF.FormulaText = txtVBATargetLong.Text
        Else
            frmF.FormulaText = txtVBATargetShort.Text
        End If

        ' On a compile error the new text stays in the text box; only the saved script is removed.
        If frmF.ShowDialog() = Windows.Forms.DialogResult.OK Then
            '
            ' Save the specified script
            '
            If bLong Then
                txtVBATargetLong.Text = frmF.FormulaText
                sFullName = SaveScript(enumVBAScriptType.TargetFormula, _
                        msProject, msVBABaseName + sFormulaName, "Return " + txtVBATargetLong.Text, True)
            Else
                txtVBATargetShort.Text = frmF.FormulaText
                sFullName = SaveScript(enumVBAScriptType.TargetFormula, _
                        msProject, msVBABaseName + sFormulaName, "Return " + txtVBATargetShort.Text, True)
            End If

            '
            'Compile and validate VBA code here
            '
            OTVBA2008.CIDE.GetInstance().Compile(PROJECT_STRATEGY, msProject, False, False, False, True, Nothing, sCompileError)

            If (sCompileError IsNot Nothing AndAlso sCompileError.Trim().Length > 0) Then
                Dim errorMessage() As VBAErrorMsg = GetFailedFileVBAErrorMsg(sCompileError)

                DeleteFailedScripts(errorMessage, enumVBAScriptType.TargetFormula, msProject)
                sErrMsg = ConvertErrorMsgIntoString(errorMessage, False, True, "AI")
                MsgBox(TL("The target has compiling errors: %1", vbCrLf + sErrMsg + vbCrLf), _
                        MsgBoxStyle.Exclamation, TL("Compile error"))
            End If
        End If

        ' A form shown with ShowDialog is not disposed when it closes, so it is released here.
        frmF.Dispose()
    End Sub

    ''' <summary>
    ''' Shared handler for inputs whose only side effect is marking the control changed. The Catch
    ''' filter decides which exceptions are caught and logged with the native info; any others pass
    ''' up to the caller. Every handler below uses the same pattern.
    ''' </summary>
    Private Sub DirtyEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFitness.SelectedValueChanged, optTermLong.CheckedChanged, optTermMedium.CheckedChanged, optTermShort.CheckedChanged, txtVBATargetLong.TextChanged, txtVBATargetShort.TextChanged
        Dim sNativeInfo As String = String.Empty
        Try
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any key press marks the control dirty, even one that leaves the text unchanged.
    ''' </summary>
    Private Sub txtNumBars_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumBars.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Index 0 shows the bar-count panel, 1 shows the term panel, and 2 shows neither.
    ''' </summary>
    Private Sub cmbTarget_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTarget.SelectedValueChanged
        Dim sNativeInfo As String = String.Empty
        Try
            panNumberBars.Visible = cmbTarget.SelectedIndex = 0
            panTerm.Visible = cmbTarget.SelectedIndex = 1
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmbFitness_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFitness.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' In parameter-pick mode this handler does nothing, so visibility keeps the state
            ' Initialize set; DirtyEvent still marks the change through SelectedValueChanged.
            If mdelAddParam IsNot Nothing Then Return

            txtParameter.Visible = mbExtraTargets AndAlso ((cmbFitness.SelectedIndex = 7) _
                    Or (cmbFitness.SelectedIndex = 8) _
                    Or (cmbFitness.SelectedIndex = 11))

            txtVBATargetLong.Enabled = cmbFitness.SelectedIndex = 6
            cmdLongFormula.Enabled = cmbFitness.SelectedIndex = 6

            txtVBATargetShort.Enabled = cmbFitness.SelectedIndex = 6
            cmdShortFormula.Enabled = cmbFitness.SelectedIndex = 6
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdLongFormula_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLongFormula.Click
        Dim sNativeInfo As String = String.Empty
        Try
            EditFormula(True)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdShortFormula_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdShortFormula.Click
        Dim sNativeInfo As String = String.Empty
        Try
            EditFormula(False)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' In parameter-pick mode a click on the calculation list reports it through the delegate as a
    ''' combo field; outside that mode it does nothing.
    ''' </summary>
    Private Sub cmbFitness_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbFitness.MouseUp
        Dim delAddParam As DelegateAddStrategyFinderParameter
        Dim sNativeInfo As String = String.Empty
        Try
            delAddParam = mdelAddParam
            If delAddParam Is Nothing Then Return

            ' Three key slots; only the last, the field name, is filled, and the first two stay
            ' Nothing.
            Dim sKeyValues(2) As String

            sKeyValues(0) = Nothing
            sKeyValues(1) = Nothing
            sKeyValues(2) = "Target Calculation"

            delAddParam.Invoke(sKeyValues, enuFieldType.CONFIG_FIELD_COMBO, False, 0, 6, 1)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same reporting as cmbFitness_MouseUp, for the target kind, under the name "Target".
    ''' </summary>
    Private Sub cmbTarget_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbTarget.MouseUp
        Dim delAddParam As DelegateAddStrategyFinderParameter
        Dim sNativeInfo As String = String.Empty
        Try
            delAddParam = mdelAddParam
            If delAddParam Is Nothing Then Return

            Dim sKeyValues(2) As String

            sKeyValues(0) = Nothing
            sKeyValues(1) = Nothing
            sKeyValues(2) = "Target"

            delAddParam.Invoke(sKeyValues, enuFieldType.CONFIG_FIELD_COMBO, False, 0, 2, 1)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the bar-count box as "Target Number of Bars"; it uses the combo field type with
    ''' zeros for the numeric arguments.
    ''' </summary>
    Private Sub txtNumBars_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtNumBars.MouseUp
        Dim delAddParam As DelegateAddStrategyFinderParameter
        Dim sNativeInfo As String = String.Empty
        Try
            delAddParam = mdelAddParam
            If delAddParam Is Nothing Then Return

            Dim sKeyValues(2) As String

            sKeyValues(0) = Nothing
            sKeyValues(1) = Nothing
            sKeyValues(2) = "Target Number of Bars"

            delAddParam.Invoke(sKeyValues, enuFieldType.CONFIG_FIELD_COMBO, False, 0, 0, 0)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' One handler for all three term options, so a click on any of them reports the same "Target
    ''' NPP Term" field.
    ''' </summary>
    Private Sub optTerm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optTermLong.MouseUp, optTermMedium.MouseUp, optTermShort.MouseUp
        Dim delAddParam As DelegateAddStrategyFinderParameter
        Dim sNativeInfo As String = String.Empty
        Try
            delAddParam = mdelAddParam
            If delAddParam Is Nothing Then Return

            Dim sKeyValues(2) As String

            sKeyValues(0) = Nothing
            sKeyValues(1) = Nothing
            sKeyValues(2) = "Target NPP Term"

            delAddParam.Invoke(sKeyValues, enuFieldType.CONFIG_FIELD_COMBO, False, 0, 2, 1)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' True once the user has changed any input since the last Initialize.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property
End Class
