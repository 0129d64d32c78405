' A tree of strategy blocks, where each node holds one block and a fixed-length array of child
' nodes, one slot per connection. Load reads the tree from an INI-style store. It starts at the
' section named under Start/Section, and each section gives a ProgID, a NumConnections count and
' Link_n section names. Save writes the same layout back. The other members walk the tree
' recursively to search, flatten, clone and compare it, and most of them stop at a node with no
' block.
Option Strict On
Friend Class CVotingTree
	Implements IComparable

    Public maoTree() As CVotingTree
	Public moBlock As AlbeTix.CStrategyBlockBase
	Public mdSettingsDate As Date

	Public Sub New()

		' An empty array rather than Nothing, so loops over maoTree.Length run zero times on a
		' blockless node.
		ReDim maoTree(-1)
	End Sub

	Public Sub New(ByVal oBlock As AlbeTix.CStrategyBlockBase, ByVal sUniqueID As String, ByVal nNumConnectingblocks As Integer)

		moBlock = oBlock
		' The passed block's UniqueID is overwritten with sUniqueID. The child slots start as
		' Nothing.
		moBlock.UniqueID = sUniqueID

		ReDim Me.maoTree(nNumConnectingblocks - 1)
	End Sub

	Public Overloads Sub Load(ByVal sPath As String, ByVal sIniTable As String, ByVal sPassWord As String)
		Me.Load(sPath, sIniTable, sPassWord, Nothing)
	End Sub

	Public Overloads Sub Load(ByVal sPath As String, ByVal sIniTable As String, ByVal sPassWord As String, ByVal oDB As dao.Database)

		Dim oIni As New OTUtility2008.CIni(sPath, sIniTable, sPassWord, oDB)
		Try
		Dim sStartSection As String = Trim(oIni.LoadData("Start", "Section", ""))

		' A blank start section leaves this node without a block, and only the settings date is
		' loaded.
		If Len(sStartSection) > 0 Then
			Me.LoadTree(oIni, Me, sStartSection)
		End If

		Me.mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)

		Finally
			oIni.Dispose()
		End Try

	End Sub

	Public Sub Save(ByVal sPath As String, ByVal sIniTable As String)

		Dim oIni As New OTUtility2008.CIni(sPath, sIniTable)
		Try
		' Both statements after Else belong to the Else branch, so SaveTree runs only when the
		' root has a block.
		If Me.moBlock Is Nothing Then oIni.SaveData("Start", "Section", "") Else oIni.SaveData("Start", "Section", Me.moBlock.UniqueID) : Me.SaveTree(oIni, Me)

		oIni.SaveData("General", "SettingsDate", Now)

		Finally
			oIni.Dispose()
		End Try
	End Sub

	Public Function Exists(ByVal sUniqueID As String) As Boolean
		Return Me.ExistsTree(sUniqueID, Me)
	End Function

	''' <summary>
	''' Adds up (child count - 1) over every node that has a block and at least one child. For
	''' example, a root with three leaf children gives 3 - 1 = 2, and the leaves add nothing.
	''' </summary>
	Public Function DetermineRank() As Integer
		Dim oList As SortedList = Me.GetTreeCollection
		Dim nIndex As Integer
		Dim oTree As CVotingTree
		Dim nCount As Integer

		For nIndex = 0 To oList.Count - 1
			oTree = DirectCast(oList.GetByIndex(nIndex), CVotingTree)
			If oTree.maoTree.GetLength(0) > 0 Then
				nCount += oTree.maoTree.GetLength(0) - 1
			End If
		Next

		Return nCount
	End Function

	Public Function GetTreeCollection() As SortedList
		Dim oList As New SortedList

		Me.BuildSortedList(Me, oList)

		Return oList
	End Function

	''' <summary>
	''' Pre-order walk keyed by UniqueID. SortedList.Add throws on a duplicate key, so two nodes
	''' sharing an ID make this fail.
	''' </summary>
	Private Sub BuildSortedList(ByVal oExistingTree As CVotingTree, ByVal oSortedList As SortedList)

		If oExistingTree.moBlock IsNot Nothing Then
			oSortedList.Add(oExistingTree.moBlock.UniqueID, oExistingTree)

			For iIndex As Integer = 0 To oExistingTree.maoTree.Length - 1
				BuildSortedList(oExistingTree.maoTree(iIndex), oSortedList)
			Next
		End If

	End Sub

	Public Function GetStrategies() As SortedList
		Dim oList As New SortedList
		Dim oStrategyList As New SortedList
		Dim oTree As CVotingTree

		Me.BuildSortedList(Me, oList)

		' Values come out in key order, so the result is the same blocks keyed by the same IDs.
		For Each oTree In oList.Values
			If oTree.moBlock IsNot Nothing Then oStrategyList.Add(oTree.moBlock.UniqueID, oTree.moBlock)
		Next

		Return oStrategyList
	End Function

	Public Function IsCircularReference(ByVal oTree As CVotingTree) As Boolean
		' An empty tree, or roots with different child counts, can never match.
		If Me.maoTree.Length = 0 Then Return False
		If oTree.maoTree.Length <> Me.maoTree.Length Then Return False

		Return Me.IsCircularReference(oTree, Me, False)
	End Function

	''' <summary>
	''' Two trees match when every paired node has the same child count and the same UniqueID. Any
	''' mismatch returns False at once. bTreeBottom is ByRef and, once a matching leaf sets it,
	''' stays True for the rest of the walk. For example, roots "A" with leaf children "B","C" on
	''' both sides give: the leaf at index 0 sets bTreeBottom, the leaf at index 1 matches, and the
	''' last-index branch returns True.
	''' </summary>
	Protected Function IsCircularReference(ByVal oTree As CVotingTree, ByVal oCurrentTree As CVotingTree, ByRef bTreeBottom As Boolean) As Boolean
		Dim bTrue As Boolean = True
		Dim bCircular As Boolean
		Dim nIndex As Integer

		If oTree.maoTree.Length = oCurrentTree.maoTree.Length AndAlso oTree.moBlock IsNot Nothing AndAlso oCurrentTree.moBlock IsNot Nothing AndAlso oTree.moBlock.UniqueID = oCurrentTree.moBlock.UniqueID Then
			If oCurrentTree.maoTree.Length = 0 Then
				bTreeBottom = True
				Return True
			Else
				bCircular = True
			End If
		Else
			Return False
		End If

		For nIndex = 0 To oTree.maoTree.Length - 1
			If Me.IsCircularReference(oTree.maoTree(nIndex), oCurrentTree.maoTree(nIndex), bTreeBottom) Then
				If nIndex < ( oTree.maoTree.Length - 1 ) Then bCircular = bCircular And bTrue
				If nIndex = ( oTree.maoTree.Length - 1 ) Then
					If bTreeBottom Then
						Return True
					Else
						Return bCircular And bTrue
					End If
				End If
			Else
				Return False
			End If
		Next

	End Function

	''' <summary>
	''' The section name becomes the block's UniqueID. A blank ProgID leaves the node blockless and
	''' stops descent there. Any failure is logged with the ProgID and rethrown.
	''' </summary>
	Private Sub LoadTree(ByVal oIni As OTUtility2008.CIni, ByVal oTree As CVotingTree, ByVal sSection As String)
		Dim nIndex As Integer
		Dim nCount As Integer
		Dim sLinkSection As String
		Dim sProgID As String = Nothing

		Try

			sProgID = Trim(oIni.LoadData(sSection, "ProgID", ""))
			If Len(sProgID) = 0 Then Exit Sub

			sProgID = CVotingEngineLib.ProgIDFixup(sProgID, "OTVotingEngine2008")
			oTree.moBlock = CVotingEngineLib.CreateStrategyBlock(sProgID)
			oTree.moBlock.UniqueID = sSection

			nCount = CInt(oIni.LoadData(sSection, "NumConnections", 0))
			' The ReDim runs before the count check, so zero or a negative count still leaves an
			' empty child array.
			ReDim oTree.maoTree(nCount - 1)
			If nCount <= 0 Then Exit Sub

			For nIndex = 0 To oTree.maoTree.Length - 1
				sLinkSection = oIni.LoadData(sSection, "Link_" & nIndex.ToString, "")
				' Each slot gets a fresh node even when Link_n is blank, which yields a blockless
				' child.
				oTree.maoTree(nIndex) = New CVotingTree
				Me.LoadTree(oIni, oTree.maoTree(nIndex), sLinkSection)
			Next
		Catch ex As Exception
			AlbeTix.modOTError.Log("Creating Program ID " & sProgID)
			Throw ex

		End Try
	End Sub

	Private Sub SaveTree(ByVal oIni As OTUtility2008.CIni, ByVal oTree As CVotingTree)
		Dim nIndex As Integer
		Dim sSection As String

		If oTree.moBlock Is Nothing Then Exit Sub

		sSection = oTree.moBlock.UniqueID

		' The runtime type name is stored as ProgID. LoadTree passes it through ProgIDFixup before
		' creating the block.
		oIni.SaveData(sSection, "ProgID", oTree.moBlock.GetType.ToString)
		oIni.SaveData(sSection, "NumConnections", oTree.maoTree.Length)

		For nIndex = 0 To oTree.maoTree.Length - 1
			If oTree.maoTree(nIndex) Is Nothing OrElse oTree.maoTree(nIndex).moBlock Is Nothing Then
				' A missing or blockless child is kept as a blank link, so NumConnections still
				' counts it.
				oIni.SaveData(sSection, "Link_" & nIndex.ToString, "")
			Else
				oIni.SaveData(sSection, "Link_" & nIndex.ToString, oTree.maoTree(nIndex).moBlock.UniqueID)
				Me.SaveTree(oIni, oTree.maoTree(nIndex))
			End If
		Next

	End Sub

	Private Function ExistsTree(ByVal sUniqueID As String, ByVal oTree As CVotingTree) As Boolean
		Dim nIndex As Integer


		If oTree Is Nothing Then Exit Function
		If oTree.moBlock Is Nothing Then Exit Function
		' The match ignores case, unlike the SortedList keys, which compare case-sensitively.
		If StrComp(oTree.moBlock.UniqueID, sUniqueID, CompareMethod.Text) = 0 Then Return True

		For nIndex = 0 To oTree.maoTree.Length - 1
			If Me.ExistsTree(sUniqueID, oTree.maoTree(nIndex)) Then Return True
		Next

	End Function

	Public Function Clone() As CVotingTree
		Dim oTree As CVotingTree

		oTree = Me.CloneTree(Me)
		Return oTree

	End Function

	Private Function CloneTree(ByVal oOriginal As CVotingTree) As CVotingTree
		Dim oClone As CVotingTree
		Dim nLinkIndex As Integer

		If oOriginal.moBlock IsNot Nothing Then
			' The constructor is handed the original block and rewrites its UniqueID with the same
			' value. Slots that hold Nothing stay Nothing.
			oClone = New CVotingTree(oOriginal.moBlock, oOriginal.moBlock.UniqueID, oOriginal.maoTree.Length)
			oClone.mdSettingsDate = oOriginal.mdSettingsDate

			For nLinkIndex = 0 To oOriginal.maoTree.Length - 1
				If oOriginal.maoTree(nLinkIndex) IsNot Nothing Then
					oClone.maoTree(nLinkIndex) = CloneTree(oOriginal.maoTree(nLinkIndex))
				End If
			Next
		Else
			' A blockless node clones to an empty node, and any children it had are dropped.
			oClone = New CVotingTree
			oClone.mdSettingsDate = oOriginal.mdSettingsDate
		End If

		Return oClone
	End Function

	''' <summary>
	''' Orders by child count first, then blockless before having a block, then UniqueID, then
	''' children pairwise from left to right. For example, a node with 2 children sorts before one
	''' with 3 whatever their IDs.
	''' </summary>
	Public Overloads Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
		Dim oArray As CVotingTree
		Dim nIndex As Integer
		Dim nCurrentResult As Integer

		If oObj Is Nothing Then
			' Nothing sorts before any tree.
			Return 1
		End If

		If Not TypeOf (oObj) Is CVotingTree Then
			Throw New ArgumentException("Invalid object type (!=CVotingTree).", oObj.ToString)
		End If

		oArray = DirectCast(oObj, CVotingTree)

		nCurrentResult = maoTree.Length.CompareTo(oArray.maoTree.Length)

		If nCurrentResult <> 0 Then Return nCurrentResult

		If Not Me.moBlock Is Nothing Then
			If oArray.moBlock Is Nothing Then Return 1

			nCurrentResult = Me.moBlock.UniqueID.CompareTo(oArray.moBlock.UniqueID)

			If nCurrentResult <> 0 Then Return nCurrentResult

			For nIndex = 0 To Me.maoTree.Length - 1
				nCurrentResult = Me.maoTree(nIndex).CompareTo(oArray.maoTree(nIndex))
				If nCurrentResult <> 0 Then Return nCurrentResult
			Next
		Else
			If oArray.moBlock IsNot Nothing Then Return -1
		End If

		Return 0
	End Function

End Class
