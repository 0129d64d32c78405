' Shows, for a single record, how the advisor cutoff was applied. It reads the voting signal at
' record nRec and builds a caption from either the fixed cutoff or the optimization method with
' its optimized value. It then shows a long or short icon for that record's signal.
Imports AlbeTix
Imports OTUtility2008

Partial Class ctlBlockAdvisorFilteringProbe

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

#Region "Form Events"
	Protected Overrides Sub TranslateForm()
		Me.fraAdvisorCutoff.Text = TL("Advisor Cutoff")
	End Sub
#End Region

#Region "Public Methods"
	Friend Sub SetupVoteProbe(ByVal oDP As AlbeTix.CNSDPBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nRec As Integer, ByVal nOptMethod As AlbeTix.enuCalculationType, ByVal nMinAdvisor As Integer, ByVal fMinOptAdvisor As Single, ByVal bOptimize As Boolean)

		Dim period As New CPeriod(oDP.Periodicity, oDP.Compression)
		Dim rActualShift As Integer()
		Dim recActualShift As Integer
		Dim recSignalSign As enuSigSign = enuSigSign.None

		' The tracker is indexed by record to get the signal sign, and rActualShift is read at the
		' same record only when a signal exists.
		Dim signal As New CVotingSignals.TypeTrack(oSignals, period, rActualShift, rActualShift)
		recSignalSign = signal(nRec)
		If recSignalSign <> enuSigSign.None Then
			recActualShift = rActualShift(nRec)
		End If
		If Not bOptimize Then
			Me.lblAdvisorCutoff.Text = "Fixed advisor cutoff : " & nMinAdvisor
		Else
			' For HitRate and an optimized value of 62.347, the caption becomes "Optimize advisor
			' cutoff using Hit Rate: 62.35". Any other method adds no name, giving "using :
			' 62.35".
			Me.lblAdvisorCutoff.Text = "Optimize advisor cutoff using "
			If nOptMethod = enuCalculationType.APR Then
				Me.lblAdvisorCutoff.Text &= "APR"
			ElseIf nOptMethod = enuCalculationType.HitRate Then
				Me.lblAdvisorCutoff.Text &= "Hit Rate"
			ElseIf nOptMethod = enuCalculationType.NetProfit Then
				Me.lblAdvisorCutoff.Text &= "Net Profit"
			End If
			Me.lblAdvisorCutoff.Text &= ": " & Math.Round(fMinOptAdvisor, 2)
		End If
		If recSignalSign <> enuSigSign.None Then
			' For example, an actual shift of 12 adds " (12 Actual)".
			Me.lblAdvisorCutoff.Text &= " (" & recActualShift & " Actual)"
		End If

		' With no signal, the picture box is left empty.
		Dim oldImage As Image = Me.picAdvisorCutoff.Image
		' The old image is detached before it is disposed, so the picture box never holds a
		' disposed image.
		Me.picAdvisorCutoff.Image = Nothing
		If oldImage IsNot Nothing Then oldImage.Dispose()
		If recSignalSign = enuSigSign.Long Then
			' The resource object is created only to reach its assembly, whose embedded icon
			' streams hold the Long and Short images.
			Dim resVE As New OTVotingEngineResource2008.VotingEngineResource()
			Dim irstream As System.IO.Stream = resVE.GetType().Assembly.GetManifestResourceStream("OTVotingEngineResource2008.Long.ico")
			Me.picAdvisorCutoff.Image = Image.FromStream(irstream)
		ElseIf recSignalSign = enuSigSign.Short Then
			Dim resVE As New OTVotingEngineResource2008.VotingEngineResource()
			Dim irstream As System.IO.Stream = resVE.GetType().Assembly.GetManifestResourceStream("OTVotingEngineResource2008.Short.ico")
			Me.picAdvisorCutoff.Image = Image.FromStream(irstream)
		End If

	End Sub
#End Region
End Class
