' Lets the user choose between a fixed advisor cutoff typed into txtMinAdvisor and an optimized
' cutoff whose settings live in the embedded ctlOptimization control. Initialize loads the saved
' values into the option buttons and text box and forwards the stop and optimization settings to
' ctlOptimization. ValidateInput is meant to run before GetValues, which converts the text with
' CInt and then asks ctlOptimization for its own values.
Imports AlbeTix

Partial Class ctlAdvisorFiltering

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

#Region "Form Events"
	''' <summary>
	''' Child control that holds the optimization method and stop settings, and is sized from the
	''' lblctlOptimization label when the components are set up.
	''' </summary>
	Private WithEvents ctlOptimization As New ctlOptimizationMetrics

	Protected Overrides Sub InitializeNSComponents()
		ctlOptimization.SetControlSize(lblctlOptimization)
	End Sub

	Protected Overrides Sub TranslateForm()
		Me.fraAdvisorCutoff.Text = TL("Advisor Cutoff")
		Me.optFixed.Text = TL("&Fixed advisor cutoff:")
		Me.optOptimize.Text = TL("O&ptimized advisor cutoff")

		Me.ToolTip1.SetToolTip(Me.optFixed, TL("The advisor cutoff is a fixed value."))
		Me.ToolTip1.SetToolTip(Me.optOptimize, TL("The advisor cutoff value is being optimized, using the specified method."))
		Me.ToolTip1.SetToolTip(Me.txtMinAdvisor, TL("Enter the advisor cutoff value. Signals with a lower value, are filtered out."))
	End Sub

	Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim cStackTrace As String = String.Empty
		Try
			' Keeps only the input for the chosen mode editable: the text box while Fixed is
			' checked, the optimization control while Optimize is checked.
			txtMinAdvisor.Enabled = optFixed.Checked
			ctlOptimization.Enabled = optOptimize.Checked
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, cStackTrace)
			LogError(ex, Err.Number, Err.Description, (ex.StackTrace + (vbCrLf + (vbCrLf + ("NATIVE EXCEPTION INFO/STACK:" + (vbCrLf + cStackTrace))))), True)
		End Try
	End Sub
#End Region

#Region "Public Methods"
	Friend Sub Initialize(ByVal nMinAdvisor As Integer, ByVal bOptimize As Boolean, ByVal oStopNBar As AlbeTix.CStopBase, ByVal oStopNPP As AlbeTix.CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As AlbeTix.enuCalculationType)
		If bOptimize Then
			optOptimize.Checked = True
		Else
			optFixed.Checked = True
		End If
		txtMinAdvisor.Text = nMinAdvisor.ToString()

		ctlOptimization.Initialize(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)
	End Sub

	Public Sub GetValues(ByRef nMinAdvisor As Integer, ByRef bOptimize As Boolean, ByVal oStopNBar As AlbeTix.CStopBase, ByVal oStopNPP As AlbeTix.CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As AlbeTix.enuCalculationType)

		' CInt throws on non-numeric text, so this relies on ValidateInput having passed first.
		nMinAdvisor = CInt(txtMinAdvisor.Text)
		bOptimize = optOptimize.Checked

		ctlOptimization.GetValues(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)

	End Sub

	Friend Function ValidateInput() As Boolean
		If Not IsNumeric(txtMinAdvisor.Text) Then
			MsgBox(TL("The advisor cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
			' Exit Function returns the default False, so the caller sees the input as invalid.
			Exit Function
		Else
			' CInt rounds any fraction, so "100.4" becomes 100 and passes the 0 to 100 inclusive
			' range check, while "150" or "-1" fails.
			Dim minAdvisor As Integer = CInt(txtMinAdvisor.Text)
			If (minAdvisor < 0) Or (minAdvisor > 100) Then
				MsgBox(TL("The advisor cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
				Exit Function
			End If
		End If
		' The cutoff is valid at this point, so the overall result depends only on the
		' optimization control's own validation.
		Return ctlOptimization.ValidateInput()
	End Function

#End Region
End Class
