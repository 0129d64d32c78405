' Keeps the voting flowchart's tree of CVotingTree nodes in step with the ctlBlock controls on
' pnlFlowChart, and sets the form up either for editing or for probing one record's votes. While a
' block is dragged, the geometry helpers compare the drag centre (mnX, mnY less the grab offset
' plus half the block size) with block rectangles to choose where it lands. MoveTree then checks
' the move with ValidateMove, detaches the tree with RestructureTree and reattaches it through
' InsertExistingTree. Within a node, slot 0 of maoTree is the next block down the chain and later
' slots are extra branches, so a moved block keeps its later branches while its slot 0 entry is
' spliced out, overwritten or dropped. The insert and delete helpers rewrite moTree, the root,
' whenever the root block is moved, replaced or removed, and both Init...Mode routines call
' Initialize before laying out the panel.
Imports AlbeTix
Imports OTLanguage2008
Imports OTUtility2008

Partial Friend Class frmStrategyMain
	Inherits AlbeTix.frmBase
    ''''<summary>
    ''''Finds the rightmost Block that will accept a connection that is lower
    ''''than the current top of the dragged Block.
    ''''</summary>
	Private Function GetRightVerticalParent(ByRef nRightPos As Integer) As String
		' Looks at blocks whose bottom is above the drag centre and whose right edge plus half the
		' horizontal spacing lies to its right, and among those that accept several connections
		' keeps the one whose right edge is nearest the centre; ties go to the later control.
		' nRightPos gets that edge plus half the spacing. Example: centre x 200, spacing 40, right
		' edges 260 then 230 give distances 60 and 30, so the second wins and nRightPos is 250.
		' Returns empty when no block qualifies.
		Dim nHalfHeight As Integer
		Dim nHalfWidth As Integer
		Dim nCount As Integer
		Dim oParentControl As Control
		Dim nMinLeftPos As Integer
		Dim oParentTree As CVotingTree
		GetRightVerticalParent = ""
		nHalfHeight = mnCurrentBlockHeight \ 2
		nHalfWidth = mnCurrentBlockWidth \ 2
		' Trees are looked up by the control's Name, so block control names and tree list keys
		' must match.
		Dim colTreeList As SortedList = moTree.GetTreeCollection
		
		For nCount = 0 To pnlFlowChart.Controls.Count - 1
			'Find the parent Block
			oParentControl = pnlFlowChart.Controls.Item(nCount)
			If TypeOf oParentControl Is ctlBlock Then
				If (mnY - mnOffsetY + nHalfHeight > oParentControl.Bottom) And (oParentControl.Left + oParentControl.Width + mnSpacingX \ 2 > mnX - mnOffsetX + nHalfWidth) Then
					oParentTree = CType(colTreeList(oParentControl.Name), CVotingTree)
					If oParentTree.moBlock.AcceptsMultipleConnections Then
						' The first qualifying distance seeds the minimum that later candidates
						' are compared against.
						If nMinLeftPos = 0 Then
							nMinLeftPos = oParentControl.Left + oParentControl.Width - (mnX - mnOffsetX + nHalfWidth)
						End If
						If oParentControl.Left + oParentControl.Width - (mnX - mnOffsetX + nHalfWidth) <= nMinLeftPos Then
							nMinLeftPos = oParentControl.Left + oParentControl.Width - (mnX - mnOffsetX + nHalfWidth)
							GetRightVerticalParent = oParentControl.Name
							nRightPos = oParentControl.Left + oParentControl.Width + mnSpacingX \ 2
						End If
					End If
				End If
			End If
		Next 
	End Function
    ''''<summary>
    ''''Determines the child of a specified block, where there may not be a
    ''''parent-child relationship.
    ''''</summary>
    ''''<param name="sParentBlockID">Block to find below</param>
	Private Function DetermineFirstChild(ByVal sParentBlockID As String) As String
		' Takes blocks whose vertical band, widened by half the vertical spacing above and below,
		' contains the drag centre, and keeps the one with the greatest right edge other than
		' sParentBlockID; returns empty if none. Example: spacing 20 and centre y 105 match a
		' block spanning 60 to 100, because 105 lies between 50 and 110.
		Dim oControl As Control
		Dim nHalfHeight As Integer
		Dim nCount As Integer
		Dim nLeftOfLowest As Integer
		DetermineFirstChild = ""
		nHalfHeight = mnCurrentBlockHeight \ 2
		For nCount = 0 To pnlFlowChart.Controls.Count - 1
			oControl = pnlFlowChart.Controls.Item(nCount)
			If TypeOf oControl Is ctlBlock Then
				If (mnY - mnOffsetY + nHalfHeight <= oControl.Bottom + mnSpacingY \ 2) And (mnY - mnOffsetY + nHalfHeight >= oControl.Top - mnSpacingY \ 2) Then
					If oControl.Left + oControl.Width > nLeftOfLowest Then
						If oControl.Name <> sParentBlockID Then
							DetermineFirstChild = oControl.Name
							nLeftOfLowest = oControl.Left + oControl.Width
						End If
					End If
				End If
			End If
		Next 
	End Function
	''' <summary>
	''' True when the drag point lies strictly inside a square of half-side ORIG_LINE_SPACING_Y
	''' around the block's original centre (original location plus half width and height); otherwise
	''' the default False is returned.
	''' </summary>
	Private Function FalseDrag() As Boolean
		Dim nHalfHeight As Integer
		Dim nHalfWidth As Integer
		nHalfHeight = mnCurrentBlockHeight \ 2
		nHalfWidth = mnCurrentBlockWidth \ 2
		If (mnX < moBlockOrigLocation.X + nHalfWidth + ORIG_LINE_SPACING_Y) And (mnX > moBlockOrigLocation.X + nHalfWidth - ORIG_LINE_SPACING_Y) And (mnY < moBlockOrigLocation.Y + nHalfHeight + ORIG_LINE_SPACING_Y) And (mnY > moBlockOrigLocation.Y + nHalfHeight - ORIG_LINE_SPACING_Y) Then
			Return True
		End If
	End Function
	''' <summary>
	''' True when the drag centre is on or past any edge of pnlFlowChart, measured against the
	''' panel's Left, Top, Width and Bottom; otherwise falls through to the default False.
	''' </summary>
	Private Function OutsideFlowChart() As Boolean
		Dim nHalfHeight As Integer
		Dim nHalfWidth As Integer
		nHalfHeight = mnCurrentBlockHeight \ 2
		nHalfWidth = mnCurrentBlockWidth \ 2
		If (mnX - mnOffsetX + nHalfWidth >= pnlFlowChart.Left + pnlFlowChart.Width) Or (mnX - mnOffsetX + nHalfWidth <= pnlFlowChart.Left) Or (mnY - mnOffsetY + nHalfHeight >= pnlFlowChart.Bottom) Or (mnY - mnOffsetY + nHalfHeight <= pnlFlowChart.Top) Then
			Return True
		End If
	End Function
	''' <summary>
	''' Uses IDs recorded during the drag: msBlockID, the start child and parent, and the last child
	''' and parent under the drop point. SortedList lookups give Nothing for absent keys, and the
	''' later helpers read that as no child or no parent.
	''' </summary>
	Private Sub MoveTree(ByVal colTreeList As SortedList)
		Dim oTreeToMove As CVotingTree
		Dim bTopParentChegned As Boolean
		Dim oOldChild As CVotingTree
		Dim oOldParent As CVotingTree
		Dim oNewChild As CVotingTree
		Dim oNewParent As CVotingTree
		Dim vParent As CVotingTree
		Dim bRestructured As Boolean
		
		oTreeToMove = CType(colTreeList.Item(msBlockID), CVotingTree)
		oOldChild = CType(colTreeList.Item(msStartChildBlockID), CVotingTree)
		' With a recorded start parent, the tree that actually lists the block among its branches
		' is looked up; the flag stays True when it is that same parent or when none is found, and
		' turns False when another tree holds it, which then becomes oOldParent.
		If Len(msStartParentBlockID) > 0 Then
			oOldParent = CType(colTreeList.Item(msStartParentBlockID), CVotingTree)
			vParent = GetTopParent(colTreeList, oTreeToMove.moBlock.UniqueID)
			If Not vParent Is Nothing Then
				If oOldParent.moBlock.UniqueID = vParent.moBlock.UniqueID Then
					bTopParentChegned = True
				Else
					oOldParent = vParent
					bTopParentChegned = False
				End If
			Else
				bTopParentChegned = True
			End If
		Else
			' Without a recorded start parent, whatever tree holds the block becomes the old
			' parent and the flag is False; with no holder the flag is True and oOldParent is
			' Nothing.
			oOldParent = GetTopParent(colTreeList, msBlockID)
			If Not oOldParent Is Nothing Then
				bTopParentChegned = False
			Else
				bTopParentChegned = True
			End If
		End If
		'Find the new child Block that will be left after the tree is moved
		oNewChild = CType(colTreeList.Item(msLastChildBlockID), CVotingTree)
		
        oNewParent = CType(colTreeList.Item(msLastParentBlockID), CVotingTree)

        ' Validation runs before any change, so a rejected drop leaves the tree as it was.
        If Not ValidateMove(oTreeToMove, oNewChild, oNewParent) Then
            Exit Sub
        End If
        ' Detaching comes first so the old parent is rewired before the tree is linked at its new
        ' place; the returned flag tells InsertExistingTree whether anything was detached.
        bRestructured = RestructureTree(oTreeToMove, oOldChild, oOldParent, bTopParentChegned)
        InsertExistingTree(colTreeList, oTreeToMove, oOldChild, oOldParent, oNewChild, oNewParent, bRestructured)
    End Sub
    ''''<summary>
    ''''Checks tree isn't being moved to itself or one of its descendants, or to left of existing parent.
    ''''</summary>
    ''''<param name="oTreeToMove">Tree to be moved</param>
    ''''<param name="oNewChild">New Descendant of the moving tree</param>
    ''''<param name="oNewParent">New parent of the moving tree</param>
	Private Function ValidateMove(ByVal oTreeToMove As CVotingTree, ByVal oNewChild As CVotingTree, ByVal oNewParent As CVotingTree) As Boolean
		' Returns False if the new child or new parent is the moved block itself or lies in one of
		' its branches past slot 0, since those branches travel with the block. A drop with a
		' parent but no child is also refused when that parent already has branches and accepts
		' only one connection, a case InsertExistingAtEnd would not append to.
		If Not oNewChild Is Nothing Then
            'Make sure we're not trying to move the tree inside itself
			
			If oTreeToMove.maoTree.Length > 1 Then
				' Only checked with more than one slot: with one, ExistsInTree's skip of slot 0
				' leaves only the root, which the identity test below covers.
				If ExistsInTree(oTreeToMove, oNewChild.moBlock.UniqueID, True) Then
					Return False
				End If
			End If
			If (oNewChild.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID) Then
				
				Return False
			End If
		End If
		
		If Not oNewParent Is Nothing Then
            'Make sure we're not trying to move the tree inside itself
			
			If oTreeToMove.maoTree.Length > 1 Then
				If ExistsInTree(oTreeToMove, oNewParent.moBlock.UniqueID, True) Then
					Return False
				End If
			End If
			If oNewParent.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID Then
				Return False
			End If
			'Check that the DropBlock will accept branches
			If oNewChild Is Nothing Then
				If oNewParent.maoTree.Length <> 0 Then
					If Not oNewParent.moBlock.AcceptsMultipleConnections Then
						Return False
					End If
				End If
			End If
		End If
		
		Return True
	End Function
    ''''<summary>
    ''''Removes tree that is to moved from its current position.
    ''''</summary>
    ''''<param name="oTreeToMove">Tree to be moved</param>
    ''''<param name="oOldChild">The old child of the tree to be moved</param>
    ''''<param name="oOldParent">The old parent of the tree to be moved</param>
    ''''<param name="bHorizontal">Whether the tree to be moved is being moved to the right of its old parent.</param>
    ''''<returns>Whether there is restructering to be done by the calling method, this is if oTreeToMove has
    ''''several children.</returns>
	Private Function RestructureTree(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByVal bHorizontal As Boolean) As Boolean
		' Detaches the moved tree and returns True, or returns the default False when bHorizontal
		' is True but there is no old parent, meaning the block had no holder. With bHorizontal
		' False, oOldParent is always set, because MoveTree clears the flag only after finding a
		' holder.
		If Not oOldChild Is Nothing And Not oOldParent Is Nothing And bHorizontal Then
			
            'Restructure the current Tree
			If oOldChild.moBlock.UniqueID <> oTreeToMove.moBlock.UniqueID Then
				' The parent's slot 0 now points at the old child instead of the moved block,
				' splicing it out of the chain.
				oOldParent.maoTree(0) = oOldChild
				RestructureTree = True
			Else
				If oOldParent.maoTree.Length > 1 Then
					CleanUpTopParent(oTreeToMove, oOldParent)
				Else
					' ReDim to -1 leaves a zero-length array, so the parent has no branches.
					ReDim oOldParent.maoTree(-1)
				End If
				RestructureTree = True
			End If
		ElseIf Not oOldParent Is Nothing And bHorizontal Then
			ReDim oOldParent.maoTree(-1)
			RestructureTree = True
		ElseIf Not bHorizontal Then
			' With several branches the moved entry is removed or replaced by its own slot 0
			' through CleanUpTopParent; with one, that slot becomes the old child or the array is
			' emptied.
			If oOldParent.maoTree.Length > 1 Then
				CleanUpTopParent(oTreeToMove, oOldParent)
			ElseIf Not oOldChild Is Nothing Then
				oOldParent.maoTree(0) = oOldChild
			Else
				ReDim oOldParent.maoTree(-1)
			End If
			RestructureTree = True
		End If
	End Function
    ''''<summary>
    ''''Inserts the tree that is being moved between the oldChild and oldParent.
    ''''</summary>
    ''''<param name="oNewChild">The child under which the tree is to be moved</param>
    ''''<param name="oNewParent">THe parent under which the tree is to be moved</param>
    ''''<remarks>The main tree (moTree) may be altered by this method</remarks>
	Private Sub InsertExistingTree(ByRef oTreeList As SortedList, ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree, ByVal bRestructered As Boolean)
		' Both neighbours mean insert between, only a parent means append as a branch, only a
		' child means insert above it. With neither and nothing detached, the moved block had no
		' holder, so moTree is emptied or handed to the old child.
		If Not oNewChild Is Nothing And Not oNewParent Is Nothing Then
            'Insert the Tree in Between the New Child and Parent
			InsertExistingInBetween(oTreeToMove, oOldChild, oOldParent, oNewChild, oNewParent)
		ElseIf Not oNewParent Is Nothing Then
            InsertExistingAtEnd(oTreeToMove, oOldChild, oNewParent)
		ElseIf Not oNewChild Is Nothing Then
            'Insert the Tree in Front of the New Child
			InsertExistingAtBeginning(oTreeList, oTreeToMove, oOldChild, oNewChild, oNewParent)
		ElseIf Not bRestructered Then 'These two conditions cover the scenario when the only branch is moved.
			If oOldChild Is Nothing Then
				' Empties the existing root object in place rather than replacing it.
				moTree.maoTree = (New CVotingTree() {})
				moTree.moBlock = Nothing
			Else
				moTree = oOldChild
			End If
		End If
	End Sub
	''' <summary>
	''' Points the moved tree's slot 0 at the new child and the new parent's slot 0 at the moved
	''' tree; InitTreeArray only allocates for an empty array, so branches past slot 0 are kept.
	''' When there was no old parent, the moved block had no holder and its old child becomes
	''' moTree.
	''' </summary>
	Private Sub InsertExistingInBetween(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		InitTreeArray(oTreeToMove, 1)
		If oOldParent Is Nothing Then
			oTreeToMove.maoTree(0) = oNewChild
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(0) = oTreeToMove
			moTree = oOldChild 
		Else
			oTreeToMove.maoTree(0) = oNewChild
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(0) = oTreeToMove
		End If
	End Sub
	''' <summary>
	''' Finds the tree holding the new child as a branch and replaces that branch with the moved
	''' tree, whose slot 0 then leads to the new child; with no holder only the link from moved tree
	''' to child is made. oNewParent is ByRef, so the holder found here is written back to the
	''' caller's variable.
	''' </summary>
	Private Sub InsertExistingAtBeginning(ByRef oTreeList As SortedList, ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		Dim nCount As Integer
		oNewParent = GetTopParent(oTreeList, oNewChild.moBlock.UniqueID)
		If Not oNewParent Is Nothing Then
			For nCount = 0 To oNewParent.maoTree.Length - 1
				If oNewParent.maoTree(nCount).moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
					InitTreeArray(oTreeToMove, 1)
					oTreeToMove.maoTree(0) = oNewChild
					oNewParent.maoTree(nCount) = oTreeToMove
				End If
			Next 
		Else
			InitTreeArray(oTreeToMove, 1)
			oTreeToMove.maoTree(0) = oNewChild
		End If
		'MoveTo if we are moving a branch
		If moTree.moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
			moTree = oTreeToMove
		ElseIf moTree.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID Then
			If Not oOldChild Is Nothing Then
				moTree = oOldChild
			ElseIf Not oNewParent Is Nothing Then
				moTree = oNewParent
			End If
		End If
	End Sub
	''' <summary>
	''' Drops the moved tree's slot 0 by shifting later branches down one and shrinking, so [X, B1,
	''' B2] becomes [B1, B2]; a single slot is simply emptied. The tree is then appended to the new
	''' parent only if that parent is empty or accepts multiple connections, the other case having
	''' been refused by ValidateMove. A moved root hands moTree to its old child.
	''' </summary>
	Private Sub InsertExistingAtEnd(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oNewParent As CVotingTree)
		Dim nCount As Integer
		If oTreeToMove.maoTree.Length > 1 Then
            'Move the contents of oTreeToMove down 1
			For nCount = 0 To oTreeToMove.maoTree.Length - 2
				oTreeToMove.maoTree(nCount) = oTreeToMove.maoTree(nCount + 1)
			Next 
			ReDim Preserve oTreeToMove.maoTree(oTreeToMove.maoTree.Length - 2)
			'If only one branch then deal with it here
		Else
			ReDim oTreeToMove.maoTree(-1)
		End If
		'If the Block is to be connected to the File block then make relevent mods
		If oNewParent.maoTree.Length = 0 Then
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oTreeToMove
		Else
			If oNewParent.moBlock.AcceptsMultipleConnections Then
				' ReDim Preserve with the old Length as upper bound grows the array by one slot: 2
				' slots become 3 and the tree goes into index 2.
				ReDim Preserve oNewParent.maoTree(oNewParent.maoTree.Length)
				oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oTreeToMove
			End If
		End If
		If moTree.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID Then
			moTree = oOldChild
		End If
	End Sub
	''' <summary>
	''' Wraps a new block in a CVotingTree and links it without validating or detaching anything.
	''' The last constructor argument is 1 wherever slot 0 is filled straight after, and 0 for a
	''' block appended at the end. With no neighbours the new tree goes above the current root and
	''' becomes moTree.
	''' </summary>
	Private Sub InsertNewTree(ByRef oTreeList As SortedList, ByRef oBlock As AlbeTix.CStrategyBlockBase, ByVal sUniqueID As String, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		Dim oTreeToMove As CVotingTree
		If Not oNewChild Is Nothing And Not oNewParent Is Nothing Then
			oTreeToMove = New CVotingTree(oBlock, sUniqueID, 1)
			InsertNewInBetween(oTreeToMove, oNewChild, oNewParent)
		ElseIf Not oNewParent Is Nothing Then
			oTreeToMove = New CVotingTree(oBlock, sUniqueID, 0)
			InsertNewAtEnd(oTreeToMove, oNewParent)
		ElseIf Not oNewChild Is Nothing Then
			oTreeToMove = New CVotingTree(oBlock, sUniqueID, 1)
			InsertNewAtBeginning(oTreeList, oTreeToMove, oNewChild)
		Else
			oTreeToMove = New CVotingTree(oBlock, sUniqueID, 1)
			oTreeToMove.maoTree(0) = moTree
			moTree = oTreeToMove
		End If
	End Sub
	''' <summary>
	''' Overwrites the parent's slot 0 without allocating, so the parent must already have a slot;
	''' whatever was there is replaced by the new tree, which leads on to the new child.
	''' </summary>
	Private Sub InsertNewInBetween(ByRef oNewTree As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		oNewParent.maoTree(0) = oNewTree
		oNewTree.maoTree(0) = oNewChild
	End Sub
	''' <summary>
	''' A new child with no holder is taken as the root, so the new tree replaces moTree; otherwise
	''' every branch of the holder carrying the child's ID is pointed at the new tree.
	''' </summary>
	Private Sub InsertNewAtBeginning(ByRef oTreeList As SortedList, ByRef oNewTree As CVotingTree, ByRef oNewChild As CVotingTree)
        Dim oParent As CVotingTree
        Dim nCount As Integer
        oParent = GetTopParent(oTreeList, oNewChild.moBlock.UniqueID)
        oNewTree.maoTree(0) = oNewChild
        If oParent Is Nothing Then
            moTree = oNewTree
        Else
            For nCount = 0 To oParent.maoTree.Length - 1
                If oParent.maoTree(nCount).moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
                    oParent.maoTree(nCount) = oNewTree
                End If
            Next nCount
        End If
    End Sub
	''' <summary>
	''' Same append rule as InsertExistingAtEnd: an empty parent gets one slot, a parent with
	''' branches grows by one only if it accepts multiple connections, and otherwise the new tree is
	''' left unattached.
	''' </summary>
	Private Sub InsertNewAtEnd(ByRef oNewTree As CVotingTree, ByRef oNewParent As CVotingTree)
		'If the Block is to be connected to the File block then make relevent mods
		If oNewParent.maoTree.Length = 0 Then
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oNewTree
		Else
			If oNewParent.moBlock.AcceptsMultipleConnections Then
				ReDim Preserve oNewParent.maoTree(oNewParent.maoTree.Length)
				oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oNewTree
			End If
		End If
	End Sub
	''' <summary>
	''' With a parent and a child, the parent's slot 0 skips the deleted block; with only a parent,
	''' the branch is removed or promoted through CleanUpTopParent, or the parent is emptied. With
	''' neither, the holder is searched for, and if none exists moTree becomes the block's slot 0 or
	''' is emptied in place.
	''' </summary>
	Private Sub DeleteTree(ByRef oTreeList As SortedList, ByRef oTreeToDelete As CVotingTree, ByRef oChild As CVotingTree, ByRef oParent As CVotingTree)
		' With a child but no parent, only a deleted root is replaced by that child.
		If Not oChild Is Nothing Then
			'Restructure the current Tree
			If Not oParent Is Nothing Then
				oParent.maoTree(0) = oChild
			ElseIf moTree.moBlock.UniqueID = oTreeToDelete.moBlock.UniqueID Then
				moTree = oChild
			End If
		ElseIf Not oParent Is Nothing Then
			'Restructure the current Tree
			If oParent.maoTree.Length > 1 Then
				CleanUpTopParent(oTreeToDelete, oParent)
			Else
				ReDim oParent.maoTree(-1)
			End If
		Else
			oParent = GetTopParent(oTreeList, oTreeToDelete.moBlock.UniqueID)
			If Not oParent Is Nothing Then
				CleanUpTopParent(oTreeToDelete, oParent)
			Else
				If oTreeToDelete.maoTree.Length > 0 Then
					moTree = oTreeToDelete.maoTree(0)
				Else
					moTree.maoTree = (New CVotingTree() {})
					moTree.moBlock = Nothing
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Scans every tree in the list, in key order, for the first whose direct branches include
	''' sBlockID; deeper descendants are not searched, and Nothing comes back when no tree lists it.
	''' </summary>
	Private Function GetTopParent(ByVal colTreeList As SortedList, ByVal sBlockID As String) As CVotingTree
		Dim oTree As Object
		Dim nCount As Integer
		Dim oParentTree As CVotingTree = Nothing
		
		For	Each oTree In colTreeList.Values
			With CType(oTree, CVotingTree)
				For nCount = 0 To .maoTree.Length - 1
					If .maoTree(nCount).moBlock.UniqueID = sBlockID Then
						oParentTree = CType(oTree, CVotingTree)
						Exit For
					End If
				Next 
			End With 
			If Not oParentTree Is Nothing Then Exit For
		Next 
		
		GetTopParent = oParentTree
	End Function
	''' <summary>
	''' If the matching branch has a slot 0 it takes the branch's place, so [A, X, B] with X leading
	''' to Y becomes [A, Y, B] and X's later branches are not carried over. A branch with no
	''' children is removed by shifting left and shrinking, so [A, X, B] becomes [A, B], and the
	''' loop stops there.
	''' </summary>
	Private Sub CleanUpTopParent(ByRef oTreeToDelete As CVotingTree, ByRef oParent As CVotingTree)
		Dim nCount As Integer
		Dim nCount2 As Integer
		
		For nCount = 0 To oParent.maoTree.Length - 1
			If oParent.maoTree(nCount).moBlock.UniqueID = oTreeToDelete.moBlock.UniqueID Then
				If oParent.maoTree(nCount).maoTree.Length > 0 Then
					oParent.maoTree(nCount) = oParent.maoTree(nCount).maoTree(0)
				Else
					For nCount2 = nCount To oParent.maoTree.Length - 2
						oParent.maoTree(nCount2) = oParent.maoTree(nCount2 + 1)
					Next 
					ReDim Preserve oParent.maoTree(oParent.maoTree.Length - 2)
					Exit For
				End If
			End If
		Next 
	End Sub
	''' <summary>
	''' True when sBlockID is the root or anywhere below it. With bIgnoreInitial the root's slot 0
	''' is skipped and only later branches are searched, while recursion passes False so deeper
	''' levels are searched fully. Example: A with [B, C] and C with [D]: searching A for D skips B,
	''' enters C and finds D; searching for B returns False.
	''' </summary>
	Private Function ExistsInTree(ByVal oTree As CVotingTree, ByVal sBlockID As String, ByVal bIgnoreInitial As Boolean) As Boolean
		Dim nCount As Integer
		ExistsInTree = False
		If oTree.moBlock.UniqueID = sBlockID Then
			Return True
		End If
		For nCount = 0 To oTree.maoTree.Length - 1
			If Not bIgnoreInitial Then
				ExistsInTree = ExistsInTree(oTree.maoTree(nCount), sBlockID, False)
			Else
				bIgnoreInitial = False
			End If
			If ExistsInTree Then
				Exit For
			End If
		Next 
	End Function
	''' <summary>
	''' Allocates nElements slots only when the array is empty and nElements is positive; a
	''' non-empty array keeps its size and contents, and callers then overwrite slot 0 either way.
	''' </summary>
	Private Sub InitTreeArray(ByRef oTree As CVotingTree, ByVal nElements As Integer)
		If nElements > 0 Then
			If oTree.maoTree.Length = 0 Then
				ReDim oTree.maoTree(nElements - 1)
			End If
		End If
	End Sub
	''' <summary>
	''' Writes to the profile's Ini section only when a profile path is set: the timeframe grid just
	''' in edit mode, the window position always.
	''' </summary>
	Public Sub Terminate()
		Dim oIni As CIni
		'Save StrategyOptions
		If Len(msProfilePath) > 0 Then
			oIni = New CIni(msProfilePath, "Ini")
			If mbEditMode Then
				CGrid.SaveGrid(oIni, tdbTimeframes)
			End If
            'Save Form Position
            oIni.SaveFormPosition(Me)
            oIni.Dispose()
		End If
	End Sub
	''' <summary>
	''' Keeps oTree as the live moTree and its clone in moTreeOriginal; with no tree, moTree stays
	''' Nothing and moTreeOriginal is a new empty tree. InitDrawing and InitializeTimeframes run
	''' while the Ini file is open, and the window position is restored with a default size of 940
	''' by 512, or the screen width less 20 on screens 940 pixels wide or less.
	''' </summary>
	Private Sub Initialize(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal oTree As CVotingTree, ByVal sProfileName As String, ByVal sStrategyName As String, ByVal colAllTimeFrames As SortedList, ByVal colEnabledTimeFrames As SortedList, ByVal bAllTimeframes As Boolean, ByVal sTitle As String, ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
		Dim oIni As CIni
		oIni = New CIni(sProfilePath, "Ini")
		
		mcolStrategies = New SortedList
		mdelAddParam = delAddParam
		msStrategyPath = sStrategyPath
		msProfilePath = sProfilePath
		msResultsPath = sResultsPath
		
		msProfileName = sProfileName
		msStrategyName = sStrategyName
		mcolAllTimeFrames = colAllTimeFrames
		mcolEnabledTimeFrames = colEnabledTimeFrames
		mbAllTimeFrames = bAllTimeFrames
		
		Text = sTitle
		moTree = oTree
		If Not oTree Is Nothing Then
			moTreeOriginal = oTree.Clone
			mdSettingsDate = oTree.mdSettingsDate
		Else
			moTreeOriginal = New CVotingTree
		End If
		
		InitDrawing("")
		InitializeTimeframes(oIni)
		Dim oScreenRect As Rectangle
		oScreenRect = System.Windows.Forms.Screen.GetBounds(Me)
		If oScreenRect.Width > 940 Then
			oIni.RestoreFormPosition(Me, Location, New System.Drawing.Size(940, 512))
		Else
			oIni.RestoreFormPosition(Me, Location, New System.Drawing.Size(oScreenRect.Width - 20, 512))
		End If
		
		oIni.Dispose()
		
		InitializeSDKMenus()
		
	End Sub
	''' <summary>
	''' Edit mode holds only when no parameter delegate is given; with a delegate the layout is the
	''' same but HideControls(False) runs at the end. The probe objects are cleared and mnRec is set
	''' to -1.
	''' </summary>
	Public Sub InitEditMode(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal oTree As CVotingTree, ByVal sProfileName As String, ByVal sStrategyName As String, ByVal colAllTimeFrames As SortedList, ByVal colEnabledTimeFrames As SortedList, ByVal bAllTimeFrames As Boolean, ByVal sTitle As String, ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
		
		Dim nCount As Integer
		Dim oLastLabel As System.Windows.Forms.Label
		Dim ofraTimeFrameHeight As Integer
		Dim bAuth As Boolean
		
		mbEditMode = delAddParam Is Nothing
		Initialize(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeFrames, bAllTimeFrames, sTitle, delAddParam)
		moDP = Nothing
		moSymbol = Nothing
		moSignals = Nothing
		moResult = Nothing
		mnRec = - 1
		' Every palette block is given the same flowchart edit authorization.
		bAuth = goSecurity.AuthorizedEditFlowchart
		
		SetComponent(Me.ctlBlockSystemTesting, "OTVotingEngine2008.CBlockSystemTesting", bAuth)
        SetComponent(ctlBlockPerformance, "OTVotingEngine2008.CBlockSystemRanking", bAuth)
        SetComponent(Me.ctlBlockVoting, "OTVotingEngine2008.CBlockClassicOTVoting", bAuth)
        SetComponent(ctlBlockOrders, "OTVotingEngine2008.CBlockStops", bAuth)
        SetComponent(Me.ctlBlockConfirmation, "OTVotingEngine2008.CBlockClassicConfirmation", bAuth)
        SetComponent(ctlBlockFilters, "OTVotingEngine2008.CBlockFilter", bAuth)
        SetComponent(ctlBlockTradePlans, "OTVotingEngine2008.CBlockTradePlans", bAuth)
		' These optional blocks are hidden first; SetComponent is called for them only under the
		' checks below, and the layout loop skips any that stay hidden.
		ctlBlockARM2R2.Visible = False
		ctlBlockARM2R3.Visible = False
		ctlBlockScoring.Visible = False
		ctlBlockGASignals.Visible = False
		
		' The two ARM2 voting blocks also need one of the three .kb files in the application
		' folder, scoring needs only ARM2 authorization, and the GA signals block needs ARM3 as
		' well.
		If goSecurity.AuthorizedARM2Stocks Or goSecurity.AuthorizedARM2Futures Or goSecurity.AuthorizedARM2Funds Then
            If System.IO.File.Exists(AppPath() & "\Stocks1.kb") _
            OrElse System.IO.File.Exists(AppPath() & "\Funds1.kb") _
            OrElse System.IO.File.Exists(AppPath() & "\Futures2.kb") Then

                SetComponent(Me.ctlBlockARM2R2, "OTVotingEngine2008.CBlockClassicARM2R2Voting", bAuth)
                SetComponent(Me.ctlBlockARM2R3, "OTVotingEngine2008.CBlockClassicARM2R3Voting", bAuth)
            End If
            SetComponent(ctlBlockScoring, "OTVotingEngine2008.CBlockScoring", bAuth)
            If goSecurity.AuthorizedARM3Stocks Or goSecurity.AuthorizedARM3Futures Or goSecurity.AuthorizedARM3Funds Then
                SetComponent(ctlBlockGASignals, "OTVotingEngine2008.CBlockGASignals", bAuth)
            End If
        End If
		ctlBlockNSP31.Visible = False
		ctlBlockNSP33.Visible = False
		If goSecurity.AuthorizedNSP31 Then
			SetComponent(ctlBlockNSP31, "OTVotingEngine2008.CBlockNSP", bAuth)
		End If
		If goSecurity.AuthorizedNSP33 Then
			SetComponent(ctlBlockNSP33, "OTVotingEngine2008.CBlockNSP33", bAuth)
		End If
		
		' The two arrays are parallel: entry n of oLabels belongs to entry n of oControls, so
		' their order must match.
		Dim oControls() As ctlBlockLabel = { _
		Me.ctlBlockSystemTesting, _
		ctlBlockPerformance, _
		Me.ctlBlockVoting, _
		ctlBlockOrders, _
		Me.ctlBlockConfirmation, _
		ctlBlockFilters, _
		ctlBlockTradePlans, _
		Me.ctlBlockARM2R2, _
		Me.ctlBlockARM2R3, _
		ctlBlockScoring, _
		ctlBlockGASignals, _
		ctlBlockNSP31, _
		ctlBlockNSP33}
		Dim oLabels() As System.Windows.Forms.Label = { _
		lblctlBlockSystemTesting, _
		lblctlBlockPerformance, _
		lblctlBlockVoting, _
		lblctlBlockOrders, _
		lblctlBlockConfirmation, _
		lblctlBlockFilters, _
		lblctlBlockTradePlans, _
		lblctlBlockARM2R2, _
		lblctlBlockARM2R3, _
		lblctlBlockScoring, _
		lblctlBlockGASignals, _
		lblctlBlockNSP31, _
		lblctlBlockNSP33}
		
		' The first label keeps its position; each later label of a visible block is placed 28
		' pixels below the last placed one, and hidden ones are skipped. Example: first top 10,
		' blocks 1 and 3 visible, block 2 hidden: labels 1 and 3 move to 38 and 66.
		oLastLabel = oLabels(0)
		For nCount = 1 To oControls.Length - 1
			If oControls(nCount).Visible Then
				oLabels(nCount).Top = oLastLabel.Top + 28
				oLastLabel = oLabels(nCount)
			End If
		Next 
		
		' The palette frame ends 12 pixels under the last placed label, and the minimum form
		' height leaves 180 pixels below the frame.
		fraBlocks.Height = oLastLabel.Top + oLastLabel.Height + 12
		MinimumSize = New Size(470, fraBlocks.Bottom + 180)
		fraTimeFrames.Top = fraBlocks.Bottom + 8
		fraTimeFrames.Height = cmdOK.Top - 8 - fraTimeFrames.Top
		' Measured before pnlFlowChart.Top is moved below, as the gap between the advisor label
		' and the panel's current top, and added back to the panel height.
		ofraTimeFrameHeight = pnlFlowChart.Top - (lblAdvisorVoting.Top + lblAdvisorVoting.Height)
		fraBlocks.Visible = True
		fraTimeFrames.Visible = True
		cmdSaveAs.Visible = True
		cmdCancel.Visible = True
		cmdReports.Visible = True
		cmdProbeNext.Visible = False
		cmdProbeBack.Visible = False
		
		If delAddParam Is Nothing Then
			' In edit mode the panel stops short of the block palette, leaving a right gap equal
			' to its left margin.
			pnlFlowChart.Width = fraBlocks.Left - (pnlFlowChart.Left * 2)
		Else
			pnlFlowChart.Width = (Me.Size.Width - 8) - (pnlFlowChart.Left * 2)
		End If
		pnlFlowChart.Top = lblAdvisorVoting.Top - fraBlocks.Top + 1
		' The panel grows by the label height, the gap measured earlier and a third of its new
		' top.
		pnlFlowChart.Height = pnlFlowChart.Height + lblAdvisorVoting.Height + ofraTimeFrameHeight + (pnlFlowChart.Top \ 3)
		lblAdvisorVoting.Text = ""
        lblAdvisorVoting.Visible = False
		lblAdvisorVoting.Width = pnlFlowChart.Width
		If Not delAddParam Is Nothing Then
			HideControls(False)
		End If
	End Sub
	''' <summary>
	''' Shows a strategy's votes for record nRec: never edit mode and no parameter delegate, with
	''' the data provider, signals, symbol and result kept on the form.
	''' </summary>
	Public Sub InitVoteProbeMode(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal oTree As CVotingTree, ByVal sProfileName As String, ByVal sStrategyName As String, ByVal colAllTimeFrames As SortedList, ByVal colEnabledTimeframes As SortedList, ByVal bAllTimeframes As Boolean, ByVal sTitle As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByVal nRec As Integer)
		Dim nCount As Integer
		Dim nFirstSignal As AlbeTix.enuSignals
		Dim nSecondSignal As AlbeTix.enuSignals
		Dim oBlock As ctlBlock
		Dim oSignal As AlbeTix.CVotingSignalsBase
		
		mbEditMode = False
		Initialize(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeframes, bAllTimeframes, sTitle, Nothing)
		moDP = oDP
		moSymbol = oSymbol
        mnRec = nRec
        moSignals = oSignals
		moResult = oResult
		
		pnlFlowChart.Width = (Me.Size.Width - 8) - (pnlFlowChart.Left * 2)
		pnlFlowChart.Top = lblAdvisorVoting.Top + lblAdvisorVoting.Height + 8
		
		' The date of record nRec, in long date format, is shown above the panel.
		lblAdvisorVoting.Text = "Advisor voting for " & Format(moDP.Date(nRec), "Long Date")
        lblAdvisorVoting.Visible = True
        lblAdvisorVoting.Width = pnlFlowChart.Width
		
        ' Each ctlBlock's signals are looked up by the control's Name, and the first and second
        ' signal that GetBlockSignal works out for record nRec are set on the block.
        For nCount = 0 To pnlFlowChart.Controls.Count - 1
            If TypeOf pnlFlowChart.Controls.Item(nCount) Is ctlBlock Then
                oBlock = CType(pnlFlowChart.Controls.Item(nCount), ctlBlock)
                oSignal = moSignals.GetSignals(oBlock.Name)
                GetBlockSignal(oDP, oSignal, nRec, nFirstSignal, nSecondSignal)
                oBlock.FirstSignal = nFirstSignal
                oBlock.SecondSignal = nSecondSignal
            End If
        Next

        HideControls(True)


		' Refresh repaints the panel so the signals just set are drawn.
		pnlFlowChart.Refresh()
		
	End Sub
End Class
