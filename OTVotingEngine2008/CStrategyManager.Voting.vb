' Runs each selected strategy over the data, wraps each strategy's signals with their own
' statistics, then votes them into one combined signal set for the period. Analyze filters the
' strategies and gathers their signals. It then hands them to the classic or the express vote,
' chosen by goSecurity.OTXpress; both first run the ranking and vote blocks over the combined
' signals. The classic path replays the source strategy's own stops for each voted signal through
' ApplyStrategyStops and copies the orders it accepts, while the express path runs the shared
' stops block once over all signals. The SF parameter methods pass parameters through a
' SortedList.
Option Explicit On

Partial Public Class CStrategyManager
	Inherits AlbeTix.CStrategyBlockBase
	Implements OTUtility2008.IStrategyManager

	' Blocks

	Public Overrides Sub Analyze(ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As AlbeTix.TypeAnalyzeSettings, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByRef oSignals As AlbeTix.CVotingSignalsBase) Implements OTUtility2008.IStrategyManager.Analyze
		' Only exceptions the filter accepts are caught; the filter receives sErrorDescription,
		' whose text is appended to the logged stack trace, and the exception is not rethrown.
		Dim sErrorDescription As String = String.Empty
		Dim abStrategies() As TypeStrategyRun
		Dim bPriority As Boolean
		Dim nIndex As Integer
		Dim bAnalyzeStrategy As Boolean
		Dim bOptimized As Boolean
		Dim bAnalysing As Boolean
		Dim nNumRun As Integer
		Dim i As Integer
		Dim nProcessPriority As System.Diagnostics.ProcessPriorityClass
		Dim nThreadPriority As System.Threading.ThreadPriority
		Dim nEndRec As Integer
		Dim nTimeFrame As Integer
		Dim nOptStart As Integer
		Dim nOptNumRec As Integer
		Dim nNumTimeFrames As Integer
		Dim oPeriod As OTUtility2008.CPeriod
		Dim oTempSignals As AlbeTix.CVotingSignalsBase
		Dim oStrategy As CStrategyMain
		Dim tSettingsBackup As AlbeTix.TypeAnalyzeSettings

		Try
			oPeriod = New OTUtility2008.CPeriod(nPeriodicity, nCompression)
			Try
				' Process and thread priorities are saved only when boosting and are restored in
				' the Finally, so an exception during analysis still restores them.
				bPriority = mbBoostPriority
				If bPriority Then
					nProcessPriority = System.Diagnostics.Process.GetCurrentProcess.PriorityClass
					nThreadPriority = Threading.Thread.CurrentThread.Priority
					System.Diagnostics.Process.GetCurrentProcess.PriorityClass = System.Diagnostics.ProcessPriorityClass.High
					Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
				End If

				' Any of the four neural network passes counts as analysing; in those passes
				' strategies run regardless of timeframe, and no wrappers, statistics or vote are
				' built here.
				bAnalysing = tSettings.nPass = AlbeTix.enuNeuralNetworkPass.enuNeuralNetwork_Analysing Or tSettings.nPass = AlbeTix.enuNeuralNetworkPass.enuNeuralNetwork_Optimize Or tSettings.nPass = AlbeTix.enuNeuralNetworkPass.enuNeuralNetwork_Training Or tSettings.nPass = AlbeTix.enuNeuralNetworkPass.enuNeuralNetwork_TrainingAnalysing

				' Sized for every strategy, but only the first nNumRun slots are filled, so the
				' later loops stop at nNumRun.
				ReDim abStrategies(mcolStrategies.Count - 1)
				For nIndex = 0 To mcolStrategies.Count - 1
					oStrategy = DirectCast(mcolStrategies.GetByIndex(nIndex), CStrategyMain)
					With oStrategy
						Select Case tSettings.nAnalyzedStrategies
							Case AlbeTix.enuAnalyzedStrategies.NoStrategies
								bAnalyzeStrategy = False
							Case AlbeTix.enuAnalyzedStrategies.AllStrategies
								bAnalyzeStrategy = True
							Case AlbeTix.enuAnalyzedStrategies.SelectedStrategies
								bAnalyzeStrategy = False
								' Selected IDs are compared case-insensitively, and the first
								' match ends the scan.
								For i = 0 To tSettings.asStrategies.Length - 1
									If StrComp(tSettings.asStrategies(i), .UniqueID, CompareMethod.Text) = 0 Then
										bAnalyzeStrategy = True
										Exit For
									End If
								Next
						End Select
						' A selected strategy runs when its timeframe is enabled for this
						' periodicity and compression, when it accepts all timeframes, or during
						' an analysing pass.
						If bAnalyzeStrategy = True AndAlso (.TimeframeEnabled(oPeriod.Periodicity, oPeriod.Compression) Or .AllTimeframes Or bAnalysing) Then
							abStrategies(nNumRun).moStrategy = oStrategy
							nNumRun += 1
						End If
					End With
				Next

				If Not bAnalysing Then
					' The dates are set only when both the first and the last record of the
					' interval lie inside the data; e.g. nOptStart 10 and nOptNumRec 20 on 25
					' records fails because record 29 is out, so both dates fall back to one fixed
					' sentinel date.
					OTUtility2008.CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nTimeFrame, nNumTimeFrames, nOptStart, nOptNumRec)
					If nOptStart >= 0 And nOptStart < oDP.NumRec And nOptStart + nOptNumRec - 1 >= 0 And nOptStart + nOptNumRec - 1 < oDP.NumRec Then
						tSettings.dFTStartDate = oDP.Date(nOptStart)
						tSettings.dFTEndDate = oDP.Date(nOptStart + nOptNumRec - 1)
					Else
						tSettings.dFTStartDate = New Date(1900, 1, 1)
						tSettings.dFTEndDate = New Date(1900, 1, 1)
					End If
					' nEndRec, the last record used for statistics, is either the final bar or the
					' record found for the statistics date.
					If tSettings.bStatsAtLastBar Then
						nEndRec = oDP.NumRec - 1
					Else
						nEndRec = oDP.FindRecordByDate(tSettings.dStatsDate)
					End If
				End If

				' Each strategy's Analyze takes tSettings ByRef and may change it, so the copy is
				' restored before every run and again after the loop. Only bOptimized is carried
				' out: it is OR-ed over all runs and written back at the end.
				tSettingsBackup = tSettings
				For nIndex = 0 To nNumRun - 1
					AlbeTix.modMain.goProcess.DoEvents(False)
					tSettings = tSettingsBackup
					With abStrategies(nIndex)
						.moStrategy.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oTempSignals)
						If Not bAnalysing Then
							' Statistics are computed on each strategy's raw signals with the flag
							' False. The signals are then copied into a wrapper with one child
							' slot and stored as that child, so the wrapper carries the statistics
							' while the raw signals stay reachable.
							.moSignals = New CVotingSignals(.moStrategy.UniqueID, oTempSignals.HasVote, oTempSignals.HasTracks, oTempSignals.HasFilters, 1)
							oTempSignals.CalcVotedStatistics(oDP, oSymbol, oDP.ProfitData, nPeriodicity, nCompression, nEndRec, nTimeFrame, nNumTimeFrames, nOptStart, nOptNumRec, False, tSettings)
							oTempSignals.CopyTo(.moSignals, True, True, True)
							.moSignals.ChildSignals(0) = oTempSignals
							oTempSignals = Nothing

							bOptimized = bOptimized Or tSettings.bOptimized
						End If
					End With
				Next
				tSettings = tSettingsBackup
				' In analysing passes moSignals is never set, so this returns as soon as one
				' strategy ran.
				For nIndex = 0 To nNumRun - 1
					If abStrategies(nIndex).moSignals Is Nothing Then
						Exit Sub
					End If
				Next

				If Not bAnalysing Then
					' The combined signals get one child slot per run and start with an empty vote
					' line, which is what remains when no strategy ran.
					oSignals = New CVotingSignals("", True, False, False, nNumRun)
					With oSignals
						.SetSymbol(oDP.Symbol)
						.SetCountry(oDP.Country)
						.SetExchange(oDP.Exchange)
						.SetSymbolType(oDP.SymbolType)
					End With
					oSignals.SetVoteLine(nPeriodicity, nCompression, 0, Nothing, Nothing, Nothing, Nothing)
					If nNumRun = 0 Then Exit Sub

					If goSecurity.OTXpress Then
						VoteStrategiesExpress(abStrategies, nNumRun, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
					Else
						VoteStrategiesClassic(abStrategies, nNumRun, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
					End If

					' Statistics over the voted line use the same interval and end record as the
					' per-strategy call, but with the flag True.
					oSignals.CalcVotedStatistics(oDP, oSymbol, oDP.ProfitData, nPeriodicity, nCompression, nEndRec, nTimeFrame, nNumTimeFrames, nOptStart, nOptNumRec, True, tSettings)

					tSettings.bOptimized = bOptimized
				End If

			Finally
				If bPriority Then
					System.Diagnostics.Process.GetCurrentProcess.PriorityClass = nProcessPriority
					Threading.Thread.CurrentThread.Priority = nThreadPriority
				End If
			End Try
		Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDescription)
			AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
		End Try

	End Sub

	Private Function FormPath(ByVal sStrategyName As String) As String
		' Example: "Trend" becomes AppPath() & "\Strategies\Trend.ots".
		FormPath = OTUtility2008.modAppUtils.AppPath() & "\Strategies\" & sStrategyName & ".ots"
	End Function

	''' <summary>
	''' GetParameterList fills a new SortedList, which is wrapped in a CSFData. If the filter
	''' catches an exception, the function returns Nothing because no value was assigned.
	''' </summary>
	Public Function GetSFParameterList() As AlbeTix.CSFData Implements OTUtility2008.IStrategyManager.GetSFParameterList
		Dim sErrorDescription As String = String.Empty
		Dim colParameters As SortedList
		Dim oSFData As AlbeTix.CSFData

		Try
			colParameters = New SortedList
			oSFData = New AlbeTix.CSFData
			GetParameterList(colParameters)
			oSFData.SetParameterData(colParameters)
			GetSFParameterList = oSFData
		Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDescription)
			AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
		End Try

	End Function

	''' <summary>
	''' The reverse of GetSFParameterList: the SortedList taken from oSFParameters is handed to
	''' SetParameters.
	''' </summary>
	Public Sub SetSFParameters(ByVal oSFParameters As AlbeTix.CSFData) Implements OTUtility2008.IStrategyManager.SetSFParameters
		Dim sErrorDescription As String = String.Empty
		Dim colParameters As SortedList

		Try
			colParameters = oSFParameters.GetParameterData
			SetParameters(colParameters)
		Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sErrorDescription)
			AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
		End Try

	End Sub

#Region " Votação Clássica "
	'********************************************************************************************
	'Description: Apply each Strategy's signals, stops & orders
	'********************************************************************************************
	Private Function VoteStrategiesClassic(ByVal aoStrategyRun() As TypeStrategyRun, _
				ByVal nNumRun As Integer, _
				ByVal oDP As AlbeTix.CNSDPBase, _
				ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
				ByVal nCompression As Short, _
				ByVal nStartRec As Integer, _
				ByVal nNumRec As Integer, _
				ByVal bOptimize As Boolean, _
				ByRef tSettings As AlbeTix.TypeAnalyzeSettings, _
				ByVal oSymbol As AlbeTix.INSSymbol, _
				ByVal oResult As AlbeTix.CVotingResultBase, _
				ByRef oSignals As AlbeTix.CVotingSignalsBase _
				) As Boolean

		' Returns True once the vote line, orders and sources are saved. It returns False when no
		' strategy had voted signals, the vote produced none, or the range is empty. Per-record
		' arrays are indexed by record number up to nSigRec, while anDstSig, anRecDst and asSource
		' are filled densely up to nNumSig.
		Dim adThreshold() As Single = {0.0F}
		Dim anLongScore() As Short
		Dim anRecDst() As Integer
		Dim anShortScore() As Short
		Dim anDstSig() As Integer
		Dim aanLongScore()() As Short
		Dim aanShortScore()() As Short
		Dim aanRecSig()() As Integer
		Dim anSigRec() As Integer
		Dim anRecVotedSig() As Integer
		Dim anBackupRecVotedSig() As Integer
		Dim aoOrders() As AlbeTix.COrderStrategy
		Dim aaoOrders()() As AlbeTix.COrderStrategy
		Dim abStrategy() As CStrategyMain
		Dim asSource() As String
		Dim asSrc() As String
		Dim asSrcStrat() As String
		Dim bValidSignal As Boolean
		Dim bForceExit As Boolean
		Dim nRec As Integer
		Dim nRunIndex As Integer
		Dim nSigIndex As Integer
		Dim nNumOrders As Integer
		Dim nNumSig As Integer
		Dim nSigNum As Integer
		Dim nSigRec As Integer
		Dim nLastExitRec As Integer
		Dim nNumVoted As Integer
		Dim nLastSigRec As Integer
		Dim nNumSrc As Integer
		Dim nNumSigRec As Integer
		Dim nAdvCode As Integer
		Dim nLastExitedAdvCode As Integer
		Dim nVoteThreshold As Integer
		Dim oStrategy As CStrategyMain
		Dim colCodeLookup As Hashtable
		Dim oOrder As AlbeTix.COrderStrategy
		Dim oLastOrder As AlbeTix.COrderStrategy
		Dim oClassicBlock As CBlockClassicOTVoting
		Dim oCalculations As AlbeTix.CCalculationsBase
		Dim sSource As String
		Dim tVotingSignalsStats As AlbeTix.TSTATS

		ReDim aanRecSig(nNumRun - 1)
		ReDim aanLongScore(nNumRun - 1)
		ReDim aanShortScore(nNumRun - 1)
		ReDim aaoOrders(nNumRun - 1)
		' Example: nStartRec 100 and nNumRec 50 give nSigRec 149, so the per-record arrays span 0
		' to 149.
		nSigRec = nStartRec + nNumRec - 1
		ReDim anDstSig(nSigRec)
		ReDim anRecDst(nSigRec)
		ReDim anLongScore(nSigRec)
		ReDim anShortScore(nSigRec)
		ReDim aoOrders(nSigRec)
		ReDim asSource(nSigRec)
		ReDim abStrategy(nNumRun - 1)
		colCodeLookup = New Hashtable(nNumRun)
		' Every run is attached as a child, but only runs with voted signals are packed into slots
		' 0 to nNumSigRec-1 of the per-strategy arrays. colCodeLookup maps each UniqueID to its
		' slot, and Hashtable.Add throws if two runs share a UniqueID.
		For nRunIndex = 0 To nNumRun - 1
			oSignals.ChildSignals(nRunIndex) = aoStrategyRun(nRunIndex).moSignals
			If aoStrategyRun(nRunIndex).moSignals.NumVotedSignals(nPeriodicity, nCompression) > 0 Then
				aoStrategyRun(nRunIndex).moSignals.VotedSignalsRange(nPeriodicity, nCompression, nStartRec, nNumRec, aanRecSig(nNumSigRec), aanLongScore(nNumSigRec), aanShortScore(nNumSigRec))
				aoStrategyRun(nRunIndex).moSignals.GetOrders(nPeriodicity, nCompression, aaoOrders(nNumSigRec))
				abStrategy(nNumSigRec) = aoStrategyRun(nRunIndex).moStrategy
				colCodeLookup.Add(aoStrategyRun(nRunIndex).moSignals.UniqueID, nNumSigRec)
				nNumSigRec = nNumSigRec + 1
			End If
		Next

		If nNumSigRec = 0 Then Exit Function

		' Ranking runs before voting over the same combined signals, and the vote ignores
		' reinforcing signals unless mbUseReinforcingSignals is set.
		moRanking.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
		moVote.IgnoreReinforcedSignals = Not mbUseReinforcingSignals
		moVote.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)

		' anSigRec and the source strings read below are used as parallel arrays indexed by
		' nSigIndex.
		nNumVoted = oSignals.VotedSignals(nPeriodicity, nCompression, Nothing, anSigRec, Nothing, Nothing)
		If nNumVoted = 0 Then Exit Function

		nLastSigRec = oSignals.VotedSignalsRange(nPeriodicity, nCompression, nStartRec, nNumRec, anRecVotedSig, Nothing, Nothing)
		If nLastSigRec = 0 Then Exit Function

		nNumSrc = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asSrcStrat)

		nVoteThreshold = Me.moVote.Tolerance

		' Untouched copy of the record-indexed voted signals, used to restore the records of an
		' order that is rejected.
		ReDim anBackupRecVotedSig(anRecVotedSig.Length - 1)
		anRecVotedSig.CopyTo(anBackupRecVotedSig, 0)

		bForceExit = MechanicalExits()

		For nSigIndex = 0 To nNumSrc - 1

			' Source strings are split on "|", and part 1 is the strategy ID; any extra parts
			' become a count, e.g. "x|A|B|C" gives "A (+2)". Strings without "|" are skipped.
			asSrc = asSrcStrat(nSigIndex).Split("|"c)
			If asSrc.Length > 1 Then
				sSource = asSrc(1)
				nSigNum = CInt(colCodeLookup.Item(sSource))
				If asSrc.Length - 2 > 0 Then sSource &= " (+" & CStr(asSrc.Length - 2) & ")"

				' Replays the source strategy's own stops from this signal's record through
				' nSigRec, a window of nSigRec minus the start plus one records.
				If ApplyStrategyStops(oStrategy:=abStrategy(nSigNum), oDP:=oDP, anSig:=anRecVotedSig, nNumSig:=nLastSigRec, nStartRec:=anSigRec(nSigIndex), _
										nNumRec:=nSigRec - anSigRec(nSigIndex) + 1, anLongScore:=aanLongScore(nSigNum), anShortScore:=aanShortScore(nSigNum), _
										bOptimize:=False, tSettings:=tSettings, oSymbol:=oSymbol, oResult:=oResult, _
										nLastExitRec:=nLastExitRec, oOrder:=oOrder) Then

					bValidSignal = True

					' Only when neither reversing-signal exits nor mechanical exits apply, a new
					' order needs a higher ADV code at its signal entry than the last accepted
					' order had at its exit, when both codes are positive. E.g. 3 at the last exit
					' and 2 at this entry rejects it. The parentheses around adThreshold keep the
					' call from reassigning the local variable.
					If Not mbExitOnReversingSignals AndAlso Not bForceExit Then 'Order managed
						oCalculations = DirectCast(oDP, AlbeTix.COTDPBase).GetDPCalculation(AlbeTix.enuDPCalculationType.dpADV, AlbeTix.enuTerm.tEntireTerm, (adThreshold))
						nAdvCode = Math.Max(oCalculations.IntegerData(0, oOrder.nSigEntryRec), oCalculations.IntegerData(1, oOrder.nSigEntryRec))

						If nNumOrders > 0 Then
							oLastOrder = aoOrders(nNumOrders - 1)
							nLastExitedAdvCode = Math.Max(oCalculations.IntegerData(0, oLastOrder.nExitRec), oCalculations.IntegerData(1, oLastOrder.nExitRec))

						Else
							nLastExitedAdvCode = -1
						End If

						If nLastExitedAdvCode > 0 AndAlso nAdvCode > 0 Then
							bValidSignal = nAdvCode > nLastExitedAdvCode
						End If
					End If

					' A rejected order masks the last destination signal with a fixed bit mask and
					' restores its records from the backup.
					If Not bValidSignal Then
						'Copy signals

						If nNumSig > 0 Then anDstSig(nNumSig - 1) = (anDstSig(nNumSig - 1) And 252643312)

						For nRec = oOrder.nSigEntryRec To oOrder.nExitRec
							anRecVotedSig(nRec) = anBackupRecVotedSig(nRec)
						Next

					Else
						' Orders entering after nSigRec are not copied, but they still drive the
						' skip below.
						If oOrder.nSigEntryRec <= nSigRec Then

							'Copy the advisor that triggered the order
							If oOrder.bLong Then
								' The score at the entry record, on the order's side, is replaced
								' by the order's nADV.
								anLongScore(oOrder.nSigEntryRec) = oOrder.nADV
							Else
								anShortScore(oOrder.nSigEntryRec) = oOrder.nADV
							End If

							'Copy order
							For nRec = oOrder.nSigEntryRec To oOrder.nExitRec

								' Nonzero records are appended to the dense output; a record equal
								' to the last one stored is OR-merged into it and takes this
								' source.
								If anRecVotedSig(nRec) <> 0 Then
									If nNumSig > 0 AndAlso nRec = anRecDst(nNumSig - 1) Then
										anDstSig(nNumSig - 1) = anDstSig(nNumSig - 1) Or anRecVotedSig(nRec)
										asSource(nNumSig - 1) = sSource
									Else
										anDstSig(nNumSig) = anRecVotedSig(nRec)
										anRecDst(nNumSig) = CShort(nRec)
										asSource(nNumSig) = sSource
										nNumSig = nNumSig + 1
									End If
								End If
							Next

							'Save order info
							aoOrders(nNumOrders) = oOrder
							' The saved order keeps the bare strategy ID, without the "(+n)"
							' suffix shown in asSource.
							aoOrders(nNumOrders).sSource = asSrc(1)
							nNumOrders = nNumOrders + 1

							' oStrategy tracks the strategy of the last accepted order; its
							' classic block's cutoff goes into the statistics after the loop.
							nLastExitRec = oOrder.nExitRec
							oStrategy = abStrategy(nSigNum)
						End If
						' Skips voted signals that fall before the order's exit: nSigIndex is set
						' one below the first signal at or after the exit, so Next lands on that
						' signal. E.g. exit 120 with later records 105, 118 and 125 at indices 3
						' to 5 resumes at index 5. If none remain, nRec ends past nNumSrc - 1 and
						' the outer loop ends.
						For nRec = nSigIndex + 1 To nNumSrc - 1

							If anSigRec(nRec) >= oOrder.nExitRec Then
								nSigIndex = nRec - 1
								Exit For
							End If
						Next

						If nRec > nNumSrc - 1 Then Exit For
					End If
				Else
					' When the stops produce no order, the last destination signal is masked with
					' the same fixed mask used for a rejected order.
					If nNumSig > 0 Then
						anDstSig(nNumSig - 1) = (anDstSig(nNumSig - 1) And 252643312)
					End If
				End If
			End If
		Next

		If oStrategy IsNot Nothing Then

			oClassicBlock = oStrategy.GetClassicOTVotingBlock
			If oClassicBlock IsNot Nothing Then
				oSignals.VotedStatistics(oDP.Periodicity, oDP.Compression, tVotingSignalsStats)
				tVotingSignalsStats.nAdvCutoff = CShort(oClassicBlock.AdvisorCutOff)
				oSignals.SetVotedStatistics(oDP.Periodicity, oDP.Compression, tVotingSignalsStats)
			End If
		End If

		'Save signals
		oSignals.SetVoteLine(nPeriodicity, nCompression, nNumSig, anDstSig, anRecDst, anLongScore, anShortScore)
		'Save orders
		oSignals.SetOrders(nPeriodicity, nCompression, nNumOrders, aoOrders)
		' The vote line and the sources share the count nNumSig, so asSource(i) labels anDstSig(i)
		' at record anRecDst(i).
		oSignals.SetVoteLineSource(nPeriodicity, nCompression, nNumSig, asSource)

		Return True

	End Function

	''' <summary>
	''' Runs one strategy's stops block, or its trade plans block when it has no stops, over the
	''' given signals. The first order and its exit record come back through the ByRef arguments.
	''' Returns False when the strategy has neither block or no order results. The overrides are
	''' restored in the Finally even when the block throws.
	''' </summary>
	Private Function ApplyStrategyStops(ByVal oStrategy As CStrategyMain, _
					ByVal oDP As AlbeTix.CNSDPBase, _
					ByVal anSig() As Integer, _
					ByVal nNumSig As Integer, _
					ByVal nStartRec As Integer, _
					ByVal nNumRec As Integer, _
					ByVal anLongScore() As Short, _
					ByVal anShortScore() As Short, _
					ByVal bOptimize As Boolean, _
					ByRef tSettings As AlbeTix.TypeAnalyzeSettings, _
					ByVal oSymbol As AlbeTix.INSSymbol, _
					ByVal oResult As AlbeTix.CVotingResultBase, _
					ByRef nLastExitRec As Integer, _
					ByRef oOrder As AlbeTix.COrderStrategy _
					) As Boolean

		Dim nNumOrders As Integer
		' Two slots are allocated, but only slot 0 is read back.
		Dim aoOrders(1) As AlbeTix.COrderStrategy
		Dim oStops As CBlockStops
		Dim bCacheExits As Boolean
		Dim bReversingSignals As Boolean
		Dim oTP As CBlockTradePlans
		Dim bOneOrderOnly As Boolean
		Dim oDPBase As AlbeTix.COTDPBase = DirectCast(oDP, AlbeTix.COTDPBase)

		oStops = oStrategy.GetStopsBlock

		If oStops Is Nothing Then
			oTP = oStrategy.GetTradePlansBlock
			If oTP Is Nothing Then Return False
		End If

		Try
			If oStops IsNot Nothing Then
				bReversingSignals = oStops.ReversingSignals
				bCacheExits = oStops.CacheExits
				' For this call only, exit caching is switched off and reversing-signal handling
				' follows the manager's setting; the Finally restores the saved values and resets
				' the cache.
				oStops.CacheExits = False
				oStops.ReversingSignals = mbExitOnReversingSignals
				nNumOrders = oStops.ApplyStops(oDP, oDPBase.ArrTBO, oDPBase.ArrClose, oDPBase.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, _
															aoOrders, nStartRec, nStartRec + nNumRec - 1, mbUseReinforcingSignals, False, oStops.MechanicalExits, True)

			Else
				bOneOrderOnly = oTP.OneOrderOnly
				' Trade plans are limited to one order for this call, and the original setting is
				' restored afterwards.
				oTP.OneOrderOnly = True
				nNumOrders = oTP.ApplyPlan(oDP, oDPBase, oDPBase.ArrTBO, oDPBase.ArrClose, oDPBase.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, _
														aoOrders, nStartRec, nStartRec + nNumRec - 1, oTP.MechanicalExits)
			End If
		Finally
			If oStops IsNot Nothing Then
				oStops.ReversingSignals = bReversingSignals
				oStops.CacheExits = bCacheExits
				oStops.ResetCache()
			Else
				oTP.OneOrderOnly = bOneOrderOnly
			End If
		End Try

		If nNumOrders = 0 Then
			Return False

		Else
			oOrder = aoOrders(0)
			nLastExitRec = oOrder.nExitRec
			Return True
		End If
	End Function
#End Region

#Region " Votação Express "
	'********************************************************************************************
	'Description: Apply each Strategy's signals, stops & orders
	'
	'Returns:   True if success, False if vote code had no vote.
	'********************************************************************************************
	Private Function VoteStrategiesExpress(ByVal aoStrategyRun() As TypeStrategyRun, _
				ByVal nNumRun As Integer, _
				ByVal oDP As AlbeTix.CNSDPBase, _
				ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
				ByVal nCompression As Short, _
				ByVal nStartRec As Integer, _
				ByVal nNumRec As Integer, _
				ByVal bOptimize As Boolean, _
				ByRef tSettings As AlbeTix.TypeAnalyzeSettings, _
				ByVal oSymbol As AlbeTix.INSSymbol, _
				ByVal oResult As AlbeTix.CVotingResultBase, _
				ByRef oSignals As AlbeTix.CVotingSignalsBase _
				) As Boolean

		' Returns False when no child has voted signals, the vote produces none, or the shared
		' stops leave none. Otherwise the stopped signals replace oSignals and each one gets its
		' source label.
		Dim asSrcStrat() As String
		Dim anVotedSig(),
			anSigRec(),
			anSig(),
			anNewSigRec() As Integer
		Dim nNumSig,
			nSigRec As Integer
		Dim nNumSigRec As Integer
		Dim nSigSource As Integer
		Dim nSigIndex As Integer
		Dim asSource() As String
		Dim asSrcs() As String
		Dim nStrategyIndex As Integer
		Dim bValidSignal As Boolean
		Dim oTempSignals As AlbeTix.CVotingSignalsBase

		' Votação inicial. Objectivo determinar quais as estrategias que realmente tiveram votação
		For nStrategyIndex = 0 To nNumRun - 1
			' Every run is attached as a child, and one run with voted signals is enough to
			' proceed.
			oSignals.ChildSignals(nStrategyIndex) = aoStrategyRun(nStrategyIndex).moSignals
			If aoStrategyRun(nStrategyIndex).moSignals.NumVotedSignals(nPeriodicity, nCompression) > 0 Then bValidSignal = True
		Next

		If Not bValidSignal Then Return False

		moRanking.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
		moVote.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)

		nNumSig = oSignals.VotedSignals(nPeriodicity, nCompression, anVotedSig, anSigRec, Nothing, Nothing)
		If nNumSig = 0 Then Return False

		nNumSigRec = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asSrcStrat)

		'Now let's do it again, but with combined stops
		oTempSignals = New CVotingSignals(msUniqueID, True, False, False, oSignals.NumChildSignals + 1)
		oSignals.CopyTo(oTempSignals, False, False, False)
		oTempSignals.ChildSignals(0) = oSignals
		For nSigIndex = 0 To oSignals.NumChildSignals - 1
			oTempSignals.ChildSignals(nSigIndex + 1) = oSignals.ChildSignals(nSigIndex)
		Next

		'Process stops on the combined signals.
		oResult = moResultsMgr.GetResult(msUniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
		moStops.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oTempSignals)
		oResult.Dispose()

		' Recarregar novamente os sinais resultantes das stops.
		oTempSignals.CopyTo(oSignals, True, True, True)
		' The stopped signals overwrite oSignals, and anNewSigRec receives their records.
		nSigRec = oSignals.VotedSignals(nPeriodicity, nCompression, anSig, anNewSigRec, Nothing, Nothing)
		If nSigRec = 0 Then Return False

		ReDim asSource(nSigRec - 1)

		'Get signals' source
		For nSigIndex = 0 To nSigRec - 1
			asSource(nSigIndex) = ""
			' Every source starts empty, and signals that MakeFullSignal accepts get extra bits
			' OR-ed in with a fixed mask.
			If OTUtility2008.modSignals.MakeFullSignal(anSig(nSigIndex)) = True Then anSig(nSigIndex) = anSig(nSigIndex) Or 50331648
		Next

		For nSigIndex = 0 To nNumSigRec - 1

			asSrcs = asSrcStrat(nSigIndex).Split("|"c)
			If asSrcs.Length > 1 Then
				If asSrcs.Length - 2 > 0 Then asSrcs(1) &= " (+" & CStr(asSrcs.Length - 2) & ")"
				' Array.BinarySearch needs anNewSigRec in ascending order. A voted record with no
				' matching stopped signal gets a negative index and no label; e.g. voted records
				' 10 and 20 against stopped records 10 and 15 label only slot 0.
				nSigSource = Array.BinarySearch(anNewSigRec, anSigRec(nSigIndex))
				If nSigSource >= 0 Then asSource(nSigSource) = asSrcs(1)
			End If
		Next

		oSignals.SetVoteLineSource(nPeriodicity, nCompression, nSigRec, asSource)

		Return True

	End Function

	''' <summary>
	''' Scans backwards from nSigRec over up to nTolerance earlier records, clamped at 0, and
	''' returns the index of the first order whose signal entry is at that record. Orders from the
	''' trade plans block match only at nSigRec itself. E.g. nSigRec 50 with tolerance 3 checks
	''' records 50, 49, 48 and 47. Returns -1 when aoOrders is Nothing or no order matches.
	''' </summary>
	Private Function FindOrder(ByVal nSigRec As Integer, _
				ByVal nTolerance As Integer, _
				ByVal aoOrders() As AlbeTix.COrderStrategy _
				) As Integer

		Dim nOrder As Integer, nNumOrders As Integer
		Dim nRec As Integer
		If aoOrders Is Nothing Then Return -1

		nNumOrders = aoOrders.Length
		For nRec = nSigRec To Math.Max(0, nSigRec - nTolerance) Step -1
			For nOrder = 0 To nNumOrders - 1
				If ((StrComp(aoOrders(nOrder).sSource, OTVotingEngine2008.CBlockTradePlans.BlockName, CompareMethod.Text) <> 0) _
						Or ((StrComp(aoOrders(nOrder).sSource, OTVotingEngine2008.CBlockTradePlans.BlockName, CompareMethod.Text) = 0) And nRec = nSigRec)) _
								And (aoOrders(nOrder).nSigEntryRec = nRec) Then
					Return nOrder
				End If
			Next
		Next
		Return -1
	End Function

	'********************************************************************************************
	'Description: This function copies a single order, its supporting signals and outcome
	'             signals to dst DP structs.  This lets you copy one order at a time and
	'             compensates for the fact that if strategies A & B have orders that overlap,
	'             if you copy A then B, data for A gets overwritten.
	'********************************************************************************************
	Private Sub CopyOrder(ByVal sStrategy As String, _
			   ByVal oOrder As AlbeTix.COrderStrategy, _
			   ByVal anSrcSig() As Integer, _
			   ByVal anLongSrcScore() As Short, _
			   ByVal anShortSrcScore() As Short, _
			   ByRef nRec As Integer, _
			   ByRef anDstSig() As Integer, _
			   ByRef anDstRec() As Short, _
			   ByRef anLongDstScore() As Short, _
			   ByRef anShortDstScore() As Short, _
			   ByRef anDstStrategy() As String, _
			   ByRef nNumDstRec As Integer)

		' nNumDstRec is the dense count: a record opens a new slot only when it is later than the
		' last slot's record; otherwise it merges into that slot. nRec returns the last record
		' written. Records pass through CShort, so a record above 32767 throws OverflowException.
		Dim nSigRec As Integer
		Dim nSigIndex As Integer

		'Obtain last recorded signal record
		If nNumDstRec > 0 Then
			nSigRec = anDstRec(nNumDstRec - 1)
		Else
			nSigRec = -1
		End If

		'Add signal entry record
		With oOrder
			If .nSigEntryRec > nSigRec Then nNumDstRec = nNumDstRec + 1 : nSigRec = .nSigEntryRec

			' Bit value 1 is cleared for long orders and 2 for short ones before the source's
			' lowest three bits are OR-ed in. The scores are copied by record, not by slot.
			If .bLong = True Then anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) And Not 1 Else anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) And Not 2
			anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nSigEntryRec) And 7)
			anLongDstScore(.nSigEntryRec) = anLongSrcScore(.nSigEntryRec)
			anShortDstScore(.nSigEntryRec) = anShortSrcScore(.nSigEntryRec)
			anDstRec(nNumDstRec - 1) = CShort(.nSigEntryRec)
			anDstStrategy(nNumDstRec - 1) = sStrategy

			nRec = .nSigEntryRec
			'Add entry executed
			If .nEntryRec > .nSigEntryRec Then
				If .nEntryRec > nSigRec Then nNumDstRec = nNumDstRec + 1 : nSigRec = .nEntryRec
				anLongDstScore(.nEntryRec) = anLongSrcScore(.nEntryRec)
				anShortDstScore(.nEntryRec) = anShortSrcScore(.nEntryRec)
				anDstRec(nNumDstRec - 1) = CShort(.nEntryRec)
				anDstStrategy(nNumDstRec - 1) = sStrategy

				nRec = .nEntryRec
			End If

			' Entry-record bits under a fixed mask are OR-ed into the current slot, which is the
			' execution slot when execution came after the signal.
			anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nEntryRec) And 252917760)

			'Add outcome signals between entry exectued and signal exit
			For nSigIndex = .nEntryRec + 1 To .nSigExitRec
				' Between execution and the signal exit, only records with bits in mask 1536 are
				' copied, and they replace the slot value instead of being OR-ed into it.
				If (anSrcSig(nSigIndex) And 1536) <> 0 Then
					If nSigIndex > nSigRec Then nNumDstRec = nNumDstRec + 1 : nSigRec = nSigIndex
					anDstSig(nNumDstRec - 1) = (anSrcSig(nSigIndex) And 1536)
					anLongDstScore(nSigIndex) = anLongSrcScore(nSigIndex)
					anShortDstScore(nSigIndex) = anShortSrcScore(nSigIndex)
					anDstRec(nNumDstRec - 1) = CShort(nSigIndex)
					anDstStrategy(nNumDstRec - 1) = sStrategy

					nRec = nSigIndex
				End If
			Next

			' Exit records are added only when nExitExecution is nonzero. A later actual exit gets
			' its own slot, and the exit-record bits go into whichever slot is current.
			If .nExitExecution <> 0 Then
				If .nSigExitRec > nSigRec Then nNumDstRec = nNumDstRec + 1 : nSigRec = .nSigExitRec
				anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nSigExitRec) And 2032)
				anDstRec(nNumDstRec - 1) = CShort(.nSigExitRec)
				anDstStrategy(nNumDstRec - 1) = sStrategy

				nRec = .nSigExitRec
				If .nExitRec > .nSigExitRec Then
					If .nExitRec > nSigRec Then nNumDstRec = nNumDstRec + 1 : nSigRec = .nExitRec
					anDstRec(nNumDstRec - 1) = CShort(.nExitRec)
					anDstStrategy(nNumDstRec - 1) = sStrategy

					nRec = .nExitRec
				End If
				anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nExitRec) And 252444672)
			End If

		End With
	End Sub
#End Region

End Class
