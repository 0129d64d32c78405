' Dialog for configuring one parameter either as a fixed value or as an optimization range of
' minimum, maximum and increment, with a Boolean variant that offers True and False instead of
' text boxes. The caller first calls Initialize with a caption and the Boolean flag, shows the
' form, and after an OK result reads the entries through the GetValues overload matching that
' flag. OK closes only when ValidateInput passes, while Cancel closes without setting a result.
' Toggling between the two mode buttons enables the controls of the chosen mode and disables the
' others.
Option Strict Off
Option Explicit On
Imports AlbeTix.modLocalize

Friend Class frmParamValues
	Inherits System.Windows.Forms.Form
#Region "Private Declarations "
	
#End Region

#Region "Form Events "

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Try 
			Call Me.Close()
		Catch e As Exception
			LogError(e, Err.Number, Err.Description, True)
		End Try
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Try 
			If ValidateInput() Then
				Me.DialogResult = System.Windows.Forms.DialogResult.OK
				' DialogResult is set before closing, so callers that skip GetValues unless the
				' result is OK never see unvalidated text.
				Call Me.Close()
			End If
		Catch e As Exception
			LogError(e, Err.Number, Err.Description, True)
		End Try
	End Sub
	
	''' <summary>
	''' Handles both option buttons, so one click can raise it twice; each run reads both Checked
	''' states, so the final enabled state is the same either way.
	''' </summary>
	Private Sub CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optOptimize.CheckedChanged, optFixedValue.CheckedChanged
		Try 
			lblMin.Enabled = optOptimize.Checked
			lblMax.Enabled = optOptimize.Checked
			lblIncrement.Enabled = optOptimize.Checked
			txtMin.Enabled = optOptimize.Checked
			txtMax.Enabled = optOptimize.Checked
			txtIncrement.Enabled = optOptimize.Checked
			
			lblFixed.Enabled = optFixedValue.Checked
			fraBoolean.Enabled = optFixedValue.Checked
			txtDefault.Enabled = optFixedValue.Checked
		Catch e As Exception
			LogError(e, Err.Number, Err.Description, True)
		End Try
	End Sub

#End Region

#Region "Public Methods "
	Public Sub Initialize(ByVal sCaption As String, ByVal bBool As Boolean)
		
		Me.Text = sCaption
		
		fraBoolean.Visible = bBool
		txtDefault.Visible = Not bBool
		
		lblMin.Visible = Not bBool
		lblMax.Visible = Not bBool
		lblIncrement.Visible = Not bBool
		
		txtMin.Visible = Not bBool
		txtMax.Visible = Not bBool
		txtIncrement.Visible = Not bBool
		
		' Setting Checked raises CheckedChanged, which brings the enabled state in line with the
		' mode just made visible.
		optFixedValue.Checked = bBool
		optOptimize.Checked = Not bBool
		
		' This sets the translated texts; the caller's caption is put back right after it.
		Call TranslateForm()
		Me.Text = sCaption
		
	End Sub
	
	''' <summary>
	''' Only the arguments of the chosen mode are written; the others keep whatever the caller
	''' passed in. The CSng calls cannot fail after ValidateInput accepted the same text.
	''' </summary>
	Public Sub GetValues(ByRef bFixed As Boolean, ByRef fDefault As Single, ByRef fMin As Single, ByRef fMax As Single, ByRef fIncrement As Single)
		
		bFixed = optFixedValue.Checked
		
		If bFixed Then
			fDefault = CSng(txtDefault.Text)
		Else
			fMin = CSng(txtMin.Text)
			fMax = CSng(txtMax.Text)
			fIncrement = CSng(txtIncrement.Text)
		End If
		
	End Sub
	
	''' <summary>
	''' bDefault is written only for a fixed value and comes from optTrue alone, so it is False when
	''' optFalse is chosen.
	''' </summary>
	Public Sub GetValues(ByRef bFixed As Boolean, ByRef bDefault As Boolean)
		
		bFixed = optFixedValue.Checked
		
		If bFixed Then
			bDefault = optTrue.Checked
		End If
		
	End Sub

#End Region

#Region "Private Methods "
	''' <summary>
	''' Only visible boxes are checked, so in Boolean mode nothing is validated. Checks run in
	''' screen order and stop at the first failure with a message.
	''' </summary>
	Private Function ValidateInput() As Boolean
		
		If optFixedValue.Checked Then
			If txtDefault.Visible Then
				If Not IsNumeric(txtDefault.Text) Then
					Call MsgBox(TL("Fixed value needs to be numeric!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
					Return False
				End If
			End If
		Else
			If txtMin.Visible = True Then
				If Not IsNumeric(txtMin.Text) Then
					Call MsgBox(TL("Minimum value needs to be numeric!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
					Return False
				End If
			End If
			
			If txtMax.Visible Then
				If Not IsNumeric(txtMax.Text) Then
					Call MsgBox(TL("Maximum value needs to be numeric!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
					Return False
				Else
					' Min is already known to be numeric here because both boxes share visibility.
					' Equal values pass: Min 5 and Max 5 is accepted, while Min 5 and Max 4 is
					' rejected.
					If CSng(txtMax.Text) < CSng(txtMin.Text) Then
						Call MsgBox(TL("Maximum value needs to greater than Minimum value!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
						Return False
					End If
				End If
			End If
			
			If txtIncrement.Visible Then
				If Not IsNumeric(txtIncrement.Text) Then
					Call MsgBox(TL("Increment value needs to be numeric!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
					Return False
				Else
					' Only negative increments are refused, so 0 and 0.5 both pass.
					If CSng(txtIncrement.Text) < 0 Then
						Call MsgBox(TL("Increment value needs to be positive!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("Invalid value"))
						Return False
					End If
				End If
			End If
		End If
		
		Return True
		
	End Function
	
	''' <summary>
	''' Each visible text and tooltip is passed through TL, and the form caption it sets is replaced
	''' by Initialize afterwards.
	''' </summary>
	Private Sub TranslateForm()
		
		Me.Text = TL("Parameter Values")
		
		fraBoolean.Text = TL("Boolean")
		lblMin.Text = TL("Min")
		lblMax.Text = TL("Max")
		lblIncrement.Text = TL("Increment")
		lblFixed.Text = TL("Value")
		cmdOK.Text = TL("&OK")
		cmdCancel.Text = TL("&Cancel")
		
		optOptimize.Text = TL("Optimize Value")
		optFixedValue.Text = TL("Fixed Value")
		optTrue.Text = TL("True")
		optFalse.Text = TL("False")
		
		ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
		ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel any changes made."))
		ToolTip1.SetToolTip(Me.txtMin, TL("Minimum value to optimize with."))
		ToolTip1.SetToolTip(Me.txtMax, TL("Maximum value to optimize with."))
		ToolTip1.SetToolTip(Me.txtIncrement, TL("Value to increment with while optimizing."))
		ToolTip1.SetToolTip(Me.txtDefault, TL("Fixed value to use."))
		ToolTip1.SetToolTip(Me.optOptimize, TL("Optimize this parameter."))
		ToolTip1.SetToolTip(Me.optFixedValue, TL("Use a fixed value for this parameter."))
		ToolTip1.SetToolTip(Me.optTrue, TL("Use 'True' for this parameter."))
		ToolTip1.SetToolTip(Me.optFalse, TL("Use 'False' for this parameter."))
		
	End Sub

#End Region

End Class
