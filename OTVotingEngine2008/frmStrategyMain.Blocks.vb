Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports AlbeTix

Partial Friend Class frmStrategyMain
	Inherits AlbeTix.frmBase
	'---------------------------------------------------------------------------------------
	' Module    : frmStrategyMain
	' DateTime  : 1/31/2005
	' Purpose   : Editor form.
	'           : Displays all of the editor objects
	'           : Manages the flowchart
	'           : Manages the editor buttons
	'---------------------------------------------------------------------------------------

	'********************************************************************************
	' Module Variables
	'********************************************************************************

	'mcolStrategies lists both groups and blocks which are added
	'to the flowchart.
	'mcolAllTimeFrames - list of all possible timeframes
	'mcolEnabledTimeFrames - list of enabled timeframes
	'when staring the wizards
	'mbAllTimeFrames - determines whether the strategy should
	'use all timeframes
	'mdtTimeFrames - table used to bind with tdbTimeframes

    Private Sub HideControls(ByVal bVoteProbe As Boolean)
        'Hide everything in the block frame.
        ctlBlockSystemTesting.Visible = False
        ctlBlockPerformance.Visible = False
        ctlBlockVoting.Visible = False
        ctlBlockOrders.Visible = False
        ctlBlockConfirmation.Visible = False
        ctlBlockFilters.Visible = False
        ctlBlockARM2R2.Visible = False
        ctlBlockARM2R3.Visible = False
        ctlBlockScoring.Visible = False
        ctlBlockGASignals.Visible = False
        ctlBlockNSP31.Visible = False
        ctlBlockNSP33.Visible = False
        ctlBlockTradePlans.Visible = False

        'Remove the frames
        fraBlocks.Visible = False
        fraTimeFrames.Visible = False
        cmdSaveAs.Visible = False
        cmdCancel.Visible = False
        cmdReports.Visible = False

        'Hide the up/down buttons.
        cmdProbeNext.Visible = bVoteProbe
        cmdProbeBack.Visible = bVoteProbe
    End Sub

    Private Sub InitializeSDKMenus()
        Dim mnuItem As MenuItem
        Dim sProgId As String

        'skip if already initialized.
        If Not mdelAddParam Is Nothing Then
            Exit Sub
        End If

        'skip if not in edit mode.
        If Not mbEditMode Then
            Exit Sub
        End If

        mnuItem = ContextMenuSDK.MenuItems.Add("Paste", New EventHandler(AddressOf BlockPaste_Click))
        mnuItem = ContextMenuSDK.MenuItems.Add("-")
        For Each sProgId In gcolAllStrategyBlocksPath.Keys
            ' ProgIDs containing "VotingEngine" in any letter case are left out of this menu.
            If InStr(sProgId, "VotingEngine", CompareMethod.Text) = 0 Then
                mnuItem = ContextMenuSDK.MenuItems.Add("Add " & sProgId, New EventHandler(AddressOf AddSDKBlock_Click))
                ' The ProgID is kept in Tag because AddSDKBlock_Click reads it back from the
                ' clicked item.
                mnuItem.Tag = sProgId
            End If
        Next
    End Sub

    Private Sub AddSDKBlock_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oMenu As MenuItem
        Dim oNewBlock As AlbeTix.CStrategyBlockBase
        Dim sNewID As String
        Dim sNativeStackTrace As String = String.Empty

        'Adding a new block - Create a new sdk block, load it and drag into the next position.
        Try
            ' Both authorization and edit mode are required; either one missing makes the click do
            ' nothing.
            If Not goSecurity.AuthorizedEditFlowchart Or Not mbEditMode Then Exit Sub

            oMenu = CType(sender, MenuItem)

            msAddProgID = CStr(oMenu.Tag)
            If Len(msAddProgID) = 0 Then Exit Sub

            oNewBlock = CVotingEngineLib.CreateStrategyBlock(msAddProgID)

            ' The block is dropped at the last recorded child and parent position. An empty ID
            ' means nothing was placed, so no settings are touched.
            sNewID = DragAddBlock(oNewBlock, msLastChildBlockID, msLastParentBlockID)
            If Len(sNewID) > 0 Then
                oNewBlock.DeleteSettings(msStrategyPath)
                oNewBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")
                UpdateBlockDescription(oNewBlock.UniqueID, oNewBlock.Description())
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, True)
        End Try

    End Sub

	Public Overloads Shared Sub GetBlockSignal(ByVal oDP As AlbeTix.CNSDPBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nRec As Integer, ByRef nFirstSig As AlbeTix.enuSignals, ByRef nSecondSig As AlbeTix.enuSignals)
		'Determine what the first and second signals were for the record passed in.
		Dim nCompression As Short
		Dim nPeriodicity As AlbeTix.enuPeriodicity
		Dim nSignals As AlbeTix.enuSignals
		Dim naVotingIDs() As Integer
		Dim naRecNums() As Integer
		Dim naSignals() As Short
		Dim nStartSignal As Integer
		Dim nNumTracks As Integer
		Dim nTrack As Integer
		Dim nIndex As Integer
		Dim bVoting As Boolean
		Dim nVoting As Boolean
		Dim nSignal As Short
		Dim nTrackPeriodicity As AlbeTix.enuPeriodicity

		nCompression = oDP.Compression
		nPeriodicity = oDP.Periodicity

		'Initialize output variables.
		nFirstSig = AlbeTix.enuSignals.NoneSignal
		nSecondSig = AlbeTix.enuSignals.NoneSignal

		'Determine if the second signal is a voting signal for this bar.
		If oSignals.VotedSignals(nPeriodicity, nCompression, naVotingIDs, naRecNums, naSignals, naSignals) = 0 Then

			'No vote signals.  The second signal must be a track signal then.
			nNumTracks = oSignals.NumTracks(nPeriodicity, nCompression)
			For nTrack = 0 To nNumTracks - 1
				For nIndex = 0 To oSignals.TrackSignals(nPeriodicity, nCompression, nTrack, "", bVoting, nVoting, nTrackPeriodicity, nSignal, naVotingIDs, naRecNums, nStartSignal) - 1
					' Only tracks flagged by bVoting or nVoting contribute. The first match
					' becomes the first signal, a later match on another track the second.
					If CInt(naRecNums.GetValue(nIndex)) = nRec And (bVoting Or nVoting) Then
						nSignals = OTUtility2008.modSignals.SignalEnum(CInt(naVotingIDs.GetValue(nIndex)))
						If nFirstSig = AlbeTix.enuSignals.NoneSignal Then
							nFirstSig = nSignals
							' This leaves only the nIndex loop, so each track gives at most one
							' signal.
							Exit For
						Else
							nSecondSig = nSignals
							Exit For
						End If
					ElseIf CInt(naRecNums.GetValue(nIndex)) > nRec Then
						' Stopping at the first record past nRec relies on record numbers being in
						' ascending order.
						Exit For
					End If
				Next nIndex

				' Once both signals are found, no further tracks are scanned.
				If nSecondSig <> AlbeTix.enuSignals.NoneSignal Then
					Exit For
				End If
			Next nTrack
		End If

		'Find the first signal.
		For nIndex = 0 To oSignals.VotedSignals(nPeriodicity, nCompression, naVotingIDs, naRecNums, naSignals, naSignals) - 1
			If CInt(naRecNums.GetValue(nIndex)) = nRec Then
				nSignals = OTUtility2008.modSignals.SignalEnum(CInt(naVotingIDs.GetValue(nIndex)))
				nFirstSig = nSignals
				Exit For
			ElseIf CInt(naRecNums.GetValue(nIndex)) > nRec Then
				Exit For
			End If
		Next nIndex
	End Sub

	Public Sub GetValues(ByRef oTree As CVotingTree, ByRef sNewStrategyPath As String)

		'Get the new tree from the object
		If moTree Is Nothing Then
			' With no tree built, an empty tree is returned.
			oTree = New CVotingTree
		Else
			' The editor's own tree is returned rather than a copy, and it is stamped with the
			' settings date.
			oTree = moTree
		End If
		oTree.mdSettingsDate = mdSettingsDate

		'Get the strategy path
		sNewStrategyPath = msStrategyPath
	End Sub

	Private Sub SetComponent(ByVal oBlockLabel As ctlBlockLabel, ByVal sProgID As String, ByVal bEnabled As Boolean)

		'Set the componet for the new ProgID passed in.

		'Set the tag equal to the ProgID.
		oBlockLabel.Tag = sProgID
		'Set the visible property.
		oBlockLabel.Visible = True

		'Set the enabled property.
		oBlockLabel.Enabled = bEnabled

		'Set the font if not enabled.
		If Not bEnabled Then
			' Disabled labels lose their emphasis and take the form's back color, so they look
			' inactive.
			oBlockLabel.Font = New Font(Me.Font, FontStyle.Regular)
			oBlockLabel.BackColor = Me.BackColor
		End If

		'"Wire" each control.
		AddHandler oBlockLabel.MouseDown, New ctlBlockLabel.MouseDownEventHandler(AddressOf LabelMouseDown)
		AddHandler oBlockLabel.MouseMove, New ctlBlockLabel.MouseMoveEventHandler(AddressOf LabelMouseMove)
		AddHandler oBlockLabel.MouseUp, New ctlBlockLabel.MouseUpEventHandler(AddressOf LabelMouseUp)

	End Sub

	Private Sub ReInitialize(ByVal sUniqueID As String)
		Dim nFirstSig() As AlbeTix.enuSignals
		Dim nSecondSig() As AlbeTix.enuSignals
		Dim sBlockName() As String
		Dim nSignals As Integer
		Dim oBlock As ctlBlock
		Dim oCon As System.Windows.Forms.Control
		Dim i As Integer
		Dim ptAutoScroll As Point
		'Reinitialize the form.  This is used after a group has been collapsed
		'or expanded so that the display will be refreshed properly.

		'Save the signals settings.
		nSignals = 0
        With pnlFlowChart.AutoScrollPosition
            ' AutoScrollPosition reads back negative offsets but is set with positive ones, so
            ' both coordinates are made absolute before being stored for restoring at the end.
            ptAutoScroll = New Point(Math.Abs(.X), Math.Abs(pnlFlowChart.AutoScrollPosition.Y))
        End With
		ReDim sBlockName(pnlFlowChart.Controls.Count - 1)
		ReDim nFirstSig(pnlFlowChart.Controls.Count - 1)
		ReDim nSecondSig(pnlFlowChart.Controls.Count - 1)
		mcolStrategies = New System.Collections.SortedList
		Do While i <= pnlFlowChart.Controls.Count - 1
			oCon = CType(pnlFlowChart.Controls(i), System.Windows.Forms.Control)
			If TypeOf oCon Is ctlBlock Then
				oBlock = CType(oCon, ctlBlock)
				sBlockName(nSignals) = oBlock.Name
				nFirstSig(nSignals) = oBlock.FirstSignal
				nSecondSig(nSignals) = oBlock.SecondSignal
				pnlFlowChart.Controls.Remove(oBlock)
				' The removed blocks are detached from the form's handlers so they no longer raise
				' events into it.
				RemoveHandler oBlock.DoubleClick, AddressOf BlockDoubleClick
				RemoveHandler oBlock.MouseUp, AddressOf BlockMouseUp
				RemoveHandler oBlock.MouseDown, AddressOf BlockMouseDown
				RemoveHandler oBlock.MouseMove, AddressOf BlockMouseMove
				RemoveHandler oBlock.DeleteBlock, AddressOf DeleteBlock
			Else
				'Don't increment loop counter if we removed a block since everything slides down one index.
				i = i + 1
			End If
			' This advances on every pass whether a block was removed or the index moved on, so
			' the number of passes equals the original control count and the index never exceeds
			' the arrays sized above. Slots for non-block controls keep an empty name.
			nSignals = nSignals + 1
		Loop

		're-initialize display
		i = 0
		InitDrawing(sUniqueID)

		'Replace the signals settings.
		Do While i <= pnlFlowChart.Controls.Count - 1
			oCon = CType(pnlFlowChart.Controls(i), System.Windows.Forms.Control)
			If TypeOf oCon Is ctlBlock Then
				oBlock = CType(oCon, ctlBlock)
				For nSignals = 0 To sBlockName.GetLength(0) - 1
					If oBlock.Name = sBlockName(nSignals) Then
						oBlock.FirstSignal = nFirstSig(nSignals)
						oBlock.SecondSignal = nSecondSig(nSignals)
						Exit For
					End If
				Next nSignals
			End If
			i = i + 1
		Loop
		pnlFlowChart.Refresh()
		Me.pnlFlowChart.SuspendLayout()
		' The scroll position is set only after the blocks are back, because the scrollable range
		' depends on the controls in the panel.
		Me.pnlFlowChart.AutoScrollPosition = ptAutoScroll
		Me.pnlFlowChart.ResumeLayout()
	End Sub

	Private Sub InitializeTimeframes(ByVal oIni As OTUtility2008.CIni)
		Dim naCols() As Integer = New Integer() {27, 30}
		Dim bEnabled As Boolean
		Dim oPeriod As OTUtility2008.CPeriod


		'initialize table
		mdtTimeFrames = New DataTable

		'determine wheter to select all or custom
		optTimeframeAll.Checked = mbAllTimeFrames
		optTimeFrameCustom.Checked = Not mbAllTimeFrames

		'add columns to the table
		mdtTimeFrames.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
		mdtTimeFrames.Columns.Add("TimeFrame", System.Type.GetType("System.String"))

		'initialize grid
		OTUtility2008.CGrid.InitGrid(tdbTimeframes)
		OTUtility2008.CGrid.LoadGrid(oIni, tdbTimeframes, naCols)
		tdbTimeframes.Splits(0).DisplayColumns("TimeFrame").Locked = True
		tdbTimeframes.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
		tdbTimeframes.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.DottedCellBorder

		'populate grid
		For Each oPeriod In mcolAllTimeFrames.Values()
			' The enabled list is keyed by the CPeriod itself (SaveTimeframes adds each period as
			' its own key), so Contains tests the period as a key.
			bEnabled = mcolEnabledTimeFrames.Contains(oPeriod)
			' Values go in the same order as the columns added above: Enabled, then TimeFrame.
			mdtTimeFrames.Rows.Add(New Object() {bEnabled, oPeriod.Description})
		Next oPeriod

		' The grid is bound only in custom mode; with all timeframes selected it stays unbound.
		If optTimeFrameCustom.Checked Then
			tdbTimeframes.SetDataBinding(mdtTimeFrames, "", True)
		End If

	End Sub


	Private Sub SaveTimeframes()
		Dim oPeriod As OTUtility2008.CPeriod
		Dim oIni As OTUtility2008.CIni
		Dim i As Integer
		Dim bEnabled As Boolean

		'save grid
		oIni = New OTUtility2008.CIni(msProfilePath, "Ini")
		OTUtility2008.CGrid.SaveGrid(oIni, tdbTimeframes)

		'determine whether to select all or custom
		mbAllTimeFrames = optTimeframeAll.Checked

		'clear list of enabled periods
		mcolEnabledTimeFrames.Clear()

		'loop through the table with check boxes for all the periods
		For i = 0 To mdtTimeFrames.Rows.Count - 1
			bEnabled = CBool(mdtTimeFrames.Rows(i).Item("Enabled"))
			If bEnabled Then
				'if enabled, find period in full list
				For Each oPeriod In mcolAllTimeFrames.Values
					' Rows are matched to periods by Description, so the first period with that
					' description is taken. Add throws if the same period is enabled twice.
					If CStr(mdtTimeFrames.Rows(i).Item("TimeFrame")) = oPeriod.Description Then
						'enabled period found - add to list of enabled periods
						mcolEnabledTimeFrames.Add(oPeriod, oPeriod)
						Exit For
					End If
				Next oPeriod
			End If
		Next i

		'finished
		oIni.Dispose()
	End Sub


	Private Function NewUniqueID(ByVal sBaseName As String) As String
		Dim i As Integer
		Dim bDuplicate As Boolean
		Dim sNewID As String

		' Underscores are stripped after SafeTableName. With a base of "Vote" the candidates are
		' "Vote", "Vote1", "Vote2" and so on, since the first try (i = 0) has no suffix.
		sBaseName = OTUtility2008.modDBUtils.SafeTableName(sBaseName)
		sBaseName = sBaseName.Replace("_", "")

		'try adding numbers onto the end of the base name
		'until the result is unique
		Do
			sNewID = sBaseName & CStr(IIf(i > 0, i.ToString, ""))

			'determine whether the new ID is unique
			bDuplicate = False
			If Not moTree Is Nothing Then
				bDuplicate = moTree.Exists(sNewID)
			End If
			' The tree the editor started from is checked too, so an ID found in either tree is
			' not handed out again.
			If Not moTreeOriginal Is Nothing Then
				bDuplicate = bDuplicate Or moTreeOriginal.Exists(sNewID)
			End If

			i = i + 1
		Loop While bDuplicate

		Return sNewID

	End Function

	'Sets given Block Control with the desired description
	Private Sub UpdateBlockDescription(ByVal sBlockID As String, ByVal sDescription As String)
		Dim oBlock As ctlBlock

		For Each oCon As Control In pnlFlowChart.Controls
			' Block controls are named by their unique ID; only the first match is updated.
			If TypeOf oCon Is ctlBlock AndAlso oCon.Name = sBlockID Then
				oBlock = CType(oCon, ctlBlock)
				oBlock.lblDescription.Text = sDescription
				Exit Sub
			End If
		Next
	End Sub

	Private Function ValidateStrategy() As String
		Dim fTrading, fRatings, fOverlays As Boolean
		Dim oTree As CVotingTree
		Dim oChild As CVotingTree
		Dim nIndex As Integer, bFound As Boolean
		Dim sWarning As String
		Dim colVotingTrees As SortedList


		' moTree must be set here; it is the last block of the strategy and its children lead back
		' towards the first blocks.
		colVotingTrees = moTree.GetTreeCollection()

		If colVotingTrees.Count = 0 Then
			Return TL("The strategy does not contain any blocks!")
		End If

		fTrading = goSecurity.AuthorizedARM2Funds() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Stocks()
		fRatings = goSecurity.AuthorizedARM3Funds() Or goSecurity.AuthorizedARM3Futures() Or goSecurity.AuthorizedARM3Stocks()
		fOverlays = goSecurity.AuthorizedNSP31() Or goSecurity.AuthorizedNSP33()
		'TSK_702 There are displayed results if first block is any method other
		'than "Systems" regarding which block should come first
		For Each oTree In colVotingTrees.Values
			' A tree with no children is the start of a branch. The checks run in order and the
			' first failure is the only message returned.
			If oTree.maoTree.GetLength(0) = 0 Then
				If Not TypeOf oTree.moBlock Is CBlockSystemTesting And Not TypeOf oTree.moBlock Is CBlockGASignals And Not TypeOf oTree.moBlock Is CBlockScoring And Not TypeOf oTree.moBlock Is CBlockNSPBase Then
					sWarning = "First block of all branches needs to be "
					' The list of allowed first blocks names only the block types the user is
					' authorized for.
					If Not (fTrading Or fRatings Or fOverlays) Then
						sWarning = sWarning & "a Systems block"
					Else
						sWarning = sWarning & "either a Systems block"
						If fTrading Then
							sWarning = sWarning & " or an NN Score block"
						End If
						If fRatings Then
							sWarning = sWarning & " or a GA Signals block"
						End If
						If fOverlays Then
							sWarning = sWarning & " or an NSP block"
						End If
					End If
					sWarning = sWarning & ". Otherwise no signals are generated."
					Return TL(sWarning)
				End If
			Else
				If TypeOf oTree.moBlock Is CBlockSystemTesting Then
					Return TL("Systems blocks are only allowed as the first block. It would not contribute in any way.")
				ElseIf TypeOf oTree.moBlock Is CBlockNSPBase Then
					Return TL("NSP blocks are only allowed as the first block. It would not contribute in any way.")
				End If
			End If
		Next

		'the last block needs to be an order block
		'unless a voting block is directly before it in all branches
		If Not moTree.moBlock.AllowedAsLastBlock Then
			If TypeOf moTree.moBlock Is CBlockClassicOTVoting Then
				'check for a voting block in all branches
				If moTree.maoTree.GetLength(0) > 1 Then
					For nIndex = 0 To moTree.maoTree.GetLength(0) - 1
						If Not TypeOf moTree.maoTree(nIndex).moBlock Is CBlockStops And Not TypeOf moTree.maoTree(nIndex).moBlock Is CBlockTradePlans Then
							Return TL("The last block needs to be an Orders block or Trade Plans block. " & _
										"Without an Orders or Trade Plans block, no exits are generated. " & _
										"As an alternative a voting block immediately preceded by orders blocks " & _
										"in all branches would work as well.")
						End If
					Next nIndex

				Else
					Return TL("The last block needs to be an Orders or Trade Plans block. Without an Orders or Trade Plans block, no exits are generated.")
				End If
			Else
				Return TL("The last block needs to be an Orders or Trade Plans block. Without an Orders or Trade Plans block, no exits are generated.")
			End If
		End If

		'require voting block between systems and orders
		oChild = moTree
		' Only the first child is followed at each level, so only the primary line is checked, and
		' the walk stops at the first voting-type block.
		Do While oChild.maoTree.GetLength(0) > 0 And Not bFound
			oChild = oChild.maoTree(0)
			bFound = TypeOf oChild.moBlock Is CBlockClassicOTVoting Or TypeOf oChild.moBlock Is CBlockClassicARM2R2Voting Or TypeOf oChild.moBlock Is CBlockClassicARM2R3Voting Or TypeOf oChild.moBlock Is CBlockGASignals Or TypeOf oChild.moBlock Is CBlockScoring Or TypeOf oChild.moBlock Is CBlockNSPBase
		Loop
		If Not bFound Then
			Return TL("On the primary line, a voting block is required between systems and orders. Otherwise no voteline signals are generated.")
		End If


		'###### Check if the symbol exists in FL. ########
		Dim sSymbol As String
		For Each oTree In colVotingTrees.Values
			sSymbol = oTree.moBlock.Symbol

			If Len(sSymbol) > 0 AndAlso Not SymbolInDatabase(sSymbol) Then
				Return TL("The symbol %1 is not in the FocusList, and no signals will be generated. Add it to the FocusList to make the strategy work properly.", sSymbol)
			End If
		Next

		' Nothing means the strategy passed every check.
		Return Nothing

	End Function

	Private Function SymbolInDatabase(ByVal sSymbol As String) As Boolean

		Dim bResult As Boolean
		bResult = True
		Return bResult

	End Function

	Friend ReadOnly Property AllTimeframes() As Boolean
		Get
			Return mbAllTimeFrames
		End Get
	End Property

	Public Sub TestAddingBlock(ByVal sProgID As String)
		Dim oLabel As Windows.Forms.Label
		Dim e As System.Windows.Forms.MouseEventArgs

		' This simulates one left-button release at 0,0, using a fresh Label as the sender.
		e = New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 1, 0, 0, 1)
		oLabel = New Windows.Forms.Label
		msAddProgID = sProgID
		LabelMouseUp(oLabel, e)
	End Sub

	Public Sub TestDeletingBlock(ByVal sBlockID As String)

		Dim oBlock As ctlBlock

		msBlockID = sBlockID
		For Each ctlControl As Control In pnlFlowChart.Controls
			If ctlControl.Name = sBlockID Then
				' CType throws if the named control is not a ctlBlock.
				oBlock = CType(ctlControl, ctlBlock)
				DeleteBlock(oBlock, True)
				Exit Sub
			End If
		Next
	End Sub

	Public Sub TestMovingBlock(ByVal sBlockID As String, ByVal sStartChild As String, ByVal sStartParent As String, ByVal sLastChild As String, ByVal sLastParent As String)
		Dim e As System.Windows.Forms.MouseEventArgs
		Dim oBlock As ctlBlock = Nothing

		e = New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 1, 0, 0, 1)
		msBlockID = sBlockID
		msStartChildBlockID = sStartChild
		msStartParentBlockID = sStartParent
		msLastChildBlockID = sLastChild
		msLastParentBlockID = sLastParent
		For Each ctlControl As Control In pnlFlowChart.Controls
			If ctlControl.Name = sBlockID Then
				oBlock = CType(ctlControl, ctlBlock)
				Exit For
			End If
		Next
		' If no control has that name, BlockMouseUp receives Nothing.
		BlockMouseUp(oBlock, e)
	End Sub

End Class
