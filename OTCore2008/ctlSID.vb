Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The chart's signal tree (SID): beside the chart, one row per strategy, strategy block, system and filter that the
''' chart shows, under the chart's date scale. A click on a row reports it (ClickStrategy, ClickSystem ...); the tree's
''' width and visibility are reported to the chart, which gives the tree the room it asks for.
''' </summary>
Public Class ctlSID
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Raised for a click on any row whose Tag is not a row record, the vote row among them; nRec
    ''' carries the TBO of the chart's right-edge bar, and the arguments are passed by reference.
    ''' </summary>
    Public Event ClickVote(ByRef nRec As Integer, ByRef nButton As System.Windows.Forms.MouseButtons, ByRef nShift As System.Windows.Forms.Keys)
    Public Event ClickFilter(ByVal sUniqueID As String, ByVal sName As String, ByVal sCaption As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer)
    Public Event ClickSystem(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer)
    Public Event ClickStrategy(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer)
    Public Event ClickStrategyBlock(ByVal sUniqueID As String, ByVal sName As String, ByVal nButton As System.Windows.Forms.MouseButtons, ByVal nShift As System.Windows.Forms.Keys, ByVal sParentKey As String, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer)
    ''' <summary>
    ''' Raised only from the TreeWidth setter, and only when the width really changes.
    ''' </summary>
    Public Event TreeWidthChanged(ByVal lNewWidth As Integer)
    Public Event TreeVisible(ByVal bVisible As Boolean)

    ''' <summary>What a row of the tree stands for.</summary>
    Private Enum enuRowType
        enuStrategy
        enuStrategyBlock
        enuSystem
        enuFilter
    End Enum

    ''' <summary>A row: its kind, ids, period and signals (one TBO per signal).</summary>
    Private Class TypeRow
        ''' <summary>
        ''' Set once by AddRow and read back by the click handler to choose which Click event is
        ''' raised.
        ''' </summary>
        Public nType As enuRowType
        Public sUniqueID As String
        Public sName As String
        Public sCaption As String
        Public sParentKey As String
        Public nPeriodicity As AlbeTix.enuPeriodicity
        Public nCompression As Short
        Public oColor As System.Drawing.Color
        Public nNumSignals As Integer
        ''' <summary>
        ''' Parallel arrays: alSig(i) is the signal (positive long, negative short, zero none) and
        ''' alTBO(i) the bar it falls on; only the first nNumSignals entries that both arrays hold
        ''' are drawn.
        ''' </summary>
        Public alSig() As Integer
        Public alTBO() As Integer
    End Class

    ''' <summary>
    ''' Docked beside the painted signal area; its nodes give both the row names and the vertical
    ''' bounds where each row's marks are painted.
    ''' </summary>
    Private WithEvents moTree As System.Windows.Forms.TreeView
    ''' <summary>
    ''' Set through DP; until it is set, AddSIDToGraph adds no vote row.
    ''' </summary>
    Private moDP As IOTDP
    Private mbAutoAdjustMargin As Boolean
    Private mnChartOptionPixelOffset As Integer
    Private mnChevronWidth As Single
    ''' <summary>
    ''' mnNumDays and mnRightTBO together fix the visible bar window: TBOs from mnRightTBO -
    ''' mnNumDays up to mnRightTBO, which makes mnNumDays + 1 columns.
    ''' </summary>
    Private mnNumDays As Integer
    Private mnRightTBO As Integer
    Private mbLeftScale As Boolean
    Private mfLeftMargin As Single
    Private mfRightMargin As Single
    Private mbShowEntryDelays As Boolean
    Private mbShowExitCodes As Boolean
    Private mbShowExitDelays As Boolean
    Private mbShowReinforcedSignals As Boolean
    ''' <summary>
    ''' Starting width of the names column, given to the tree in New.
    ''' </summary>
    Private mnTreeWidth As Integer = 30
    Private mbTreeVisible As Boolean = True
    Private mnNumVotes As Integer
    Private mbAutoRedraw As Boolean
    ''' <summary>
    ''' The vote row's signals and bars, kept apart from the tree because the vote row's node
    ''' carries no row record.
    ''' </summary>
    Private malVoteSig() As Integer
    Private malVoteTBO() As Integer

    Public Sub New()
        MyBase.New()
        moTree = New System.Windows.Forms.TreeView
        moTree.Dock = System.Windows.Forms.DockStyle.Left
        ' The tree takes the control's left edge (the right one once LeftScale is set), and the
        ' marks are drawn in the room that remains.
        moTree.Width = mnTreeWidth
        moTree.HideSelection = False
        Me.Controls.Add(moTree)
    End Sub

#Region "Rows"

    ''' <summary>
    ''' Builds the row record, wraps it in a node keyed by sUniqueID, and hangs it under the parent
    ''' found by key or at the top level; the Add methods shown do not use the returned node.
    ''' </summary>
    Private Function AddRow(ByVal nType As enuRowType, ByVal sUniqueID As String, ByVal sName As String, ByVal sCaption As String, ByVal sParentKey As String,
                            ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer,
                            ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oColor As System.Drawing.Color) As System.Windows.Forms.TreeNode
        Dim oRow As New TypeRow
        Dim oNode As System.Windows.Forms.TreeNode
        Dim aoParents() As System.Windows.Forms.TreeNode

        oRow.nType = nType
        oRow.sUniqueID = sUniqueID
        oRow.sName = sName
        oRow.sCaption = sCaption
        oRow.sParentKey = sParentKey
        oRow.nPeriodicity = nPeriodicity
        oRow.nCompression = nCompression
        oRow.oColor = oColor
        oRow.nNumSignals = nNumSignals
        oRow.alSig = alSig
        oRow.alTBO = alTBO

        ' A non-empty caption is shown in preference to the name.
        oNode = New System.Windows.Forms.TreeNode(IIf(Len(sCaption) > 0, sCaption, sName))
        oNode.Name = sUniqueID
        oNode.Tag = oRow
        oNode.ForeColor = IIf(oColor.IsEmpty, System.Drawing.Color.Empty, oColor)

        ' Find searches the whole tree for a node whose Name equals sParentKey; with an empty key
        ' the empty array is taken and the row goes to the top level.
        aoParents = IIf(Len(sParentKey) > 0, moTree.Nodes.Find(sParentKey, True), New System.Windows.Forms.TreeNode() {})
        ' If several nodes share the key, the first one found takes the row; a key that matches no
        ' node also puts the row at the top level.
        If aoParents.Length > 0 Then
            aoParents(0).Nodes.Add(oNode)
        Else
            moTree.Nodes.Add(oNode)
        End If
        Return oNode
    End Function

    Public Sub AddStrategy(ByVal sUniqueID As String, ByVal sName As String, ByVal sParentKey As String, ByVal sCaption As String,
                           ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer,
                           ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oColor As System.Drawing.Color,
                           ByVal nNumOrders As Integer, ByVal atOrderRecs() As TypeOrderRec)
        AddRow(enuRowType.enuStrategy, sUniqueID, sName, sCaption, sParentKey, nNumSignals, alSig, alTBO, nPeriodicity, nCompression, oColor)
    End Sub

    Public Sub AddStrategyBlock(ByVal sUniqueID As String, ByVal sName As String, ByVal sParentKey As String, ByVal sCaption As String,
                                ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer,
                                ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oColor As System.Drawing.Color,
                                ByVal bHeaderOnly As Boolean, ByVal nNumOrders As Integer, ByVal atOrderRecs() As TypeOrderRec)
        ' The block's row is keyed and reported by its name, sName standing in for sUniqueID, so a
        ' child row names its block by that name as sParentKey.
        AddRow(enuRowType.enuStrategyBlock, sName, sName, sCaption, sParentKey, nNumSignals, alSig, alTBO, nPeriodicity, nCompression, oColor)
    End Sub

    Public Sub AddSystem(ByVal sUniqueID As String, ByVal sName As String, ByVal sParentKey As String, ByVal sCaption As String,
                         ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer,
                         ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oColor As System.Drawing.Color)
        AddRow(enuRowType.enuSystem, sUniqueID, sName, sCaption, sParentKey, nNumSignals, alSig, alTBO, nPeriodicity, nCompression, oColor)
    End Sub

    ''' <summary>A filter row: its long and short flags per bar become the row's signals (+1 long, -1 short).</summary>
    Public Sub AddFilter(ByVal sUniqueID As String, ByVal sCaption As String, ByVal sParentKey As String, ByVal sName As String,
                         ByVal nNumSignals As Integer, ByVal abLong() As Boolean, ByVal abShort() As Boolean, ByVal alTBO() As Integer,
                         ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oColor As System.Drawing.Color)
        ' With no signals the row gets an empty array rather than Nothing, so DrawMarks loops zero
        ' times and the row shows no marks.
        Dim alSig() As Integer = New Integer() {}
        If nNumSignals > 0 Then
            ReDim alSig(nNumSignals - 1)
            For nIndex As Integer = 0 To nNumSignals - 1
                ' A bar flagged both long and short counts as long: abLong(i) = True with
                ' abShort(i) = True gives +1. Both arrays must hold at least nNumSignals entries.
                alSig(nIndex) = IIf(abLong(nIndex), 1, IIf(abShort(nIndex), -1, 0))
            Next nIndex
        End If
        AddRow(enuRowType.enuFilter, sUniqueID, sName, sCaption, sParentKey, nNumSignals, alSig, alTBO, nPeriodicity, nCompression, oColor)
    End Sub

    ''' <summary>The voted signals of the chart's strategy (the top row).</summary>
    Public Sub SetSignals(ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer, ByVal nNumOrders As Integer, ByVal atOrderRecs() As TypeOrderRec)
        ' The arrays are held by reference, and OnPaint draws them on the vote row at the next
        ' paint.
        mnNumVotes = nNumSignals
        malVoteSig = alSig
        malVoteTBO = alTBO
    End Sub

    Public Sub Clear()
        ' This removes the vote row as well, so AddSIDToGraph has to run again before votes show.
        moTree.Nodes.Clear()
        mnNumVotes = 0
        malVoteSig = Nothing
        malVoteTBO = Nothing
    End Sub

    ''' <summary>The chart deleted the plots of the rows clicked (right-click > delete): no row stays chosen.</summary>
    Public Sub RemoveDeletedRCGraph()
        ' With the selection cleared, the repaint draws only from the rows that remain.
        moTree.SelectedNode = Nothing
        Me.Invalidate()
    End Sub

    Public Sub ElapseAllNodes()
        moTree.CollapseAll()
    End Sub

    Public Sub SetRedraw(ByVal bRedraw As Boolean)
        If bRedraw Then
            ' Each SetRedraw(False) starts a BeginUpdate that a later SetRedraw(True) must end;
            ' the tree stays frozen until the calls balance.
            moTree.EndUpdate()
            Me.Invalidate()
        Else
            moTree.BeginUpdate()
        End If
    End Sub

    ''' <summary>Draws the signal marks of every row under the chart's bars.</summary>
    Public Sub RefreshSID()
        ' Invalidating with children repaints the tree itself as well as the marks OnPaint draws.
        Me.Invalidate(True)
    End Sub

    ''' <summary>The vote row heads the rows once the chart's data is set (a click on it is a vote click).</summary>
    Public Sub AddSIDToGraph()
        ' Without data there is nothing to vote on, and the key check keeps repeated calls from
        ' adding a second vote row.
        If moDP Is Nothing OrElse moTree.Nodes.ContainsKey(VOTE_KEY) Then Exit Sub
        ' Inserted at index 0 with no Tag, so OnPaint draws it from the vote arrays and a click on
        ' it raises ClickVote.
        moTree.Nodes.Insert(0, VOTE_KEY, TL("Vote"))
    End Sub

    ''' <summary>Draws the chart's crosshair line through the rows at x = lX.</summary>
    Public Sub UpdateCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer)
        ' An unchanged state causes no repaint, so the chart can call this on every mouse move
        ' cheaply.
        If bVisible = mbCrossHairs AndAlso lX = mnCrossHairsX Then Exit Sub
        mbCrossHairs = bVisible
        mnCrossHairsX = lX
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Each row's signals beside it, one column a bar of the chart (the last column is RightTBO): green up for long,
    ''' red down for short; then the crosshair.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim fLeft As Single = moTree.Right + mfLeftMargin
        ' Worked numbers: tree right edge 30, margins 0, width 530 and NumDays 99 give fBar = 500
        ' / 100 = 5 pixels a bar; the Max keeps the divisor at 1 or more when NumDays is 0 or
        ' negative.
        Dim fBar As Single = (Me.Width - fLeft - mfRightMargin) / System.Math.Max(mnNumDays + 1, 1)
        MyBase.OnPaint(e)
        ' Only the top-level nodes are walked here.
        For Each oNode As System.Windows.Forms.TreeNode In moTree.Nodes
            If oNode.Name = VOTE_KEY Then
                DrawMarks(e.Graphics, oNode.Bounds, mnNumVotes, malVoteSig, malVoteTBO, fLeft, fBar)
            ElseIf TypeOf oNode.Tag Is TypeRow Then
                With DirectCast(oNode.Tag, TypeRow)
                    DrawMarks(e.Graphics, oNode.Bounds, .nNumSignals, .alSig, .alTBO, fLeft, fBar)
                End With
            End If
        Next oNode
        ' Drawn last, so the crosshair lies over the marks.
        If mbCrossHairs Then e.Graphics.DrawLine(System.Drawing.Pens.Gray, mnCrossHairsX, 0, mnCrossHairsX, Me.Height)
    End Sub

    Private Sub DrawMarks(ByVal oGraphics As System.Drawing.Graphics, ByVal oRow As System.Drawing.Rectangle, ByVal nNumSignals As Integer, ByVal alSig() As Integer, ByVal alTBO() As Integer, ByVal fLeft As Single, ByVal fBar As Single)
        Dim fX As Single
        ' Rows with no arrays, or whose node bounds have no height, draw nothing.
        If alSig Is Nothing OrElse alTBO Is Nothing OrElse oRow.Height = 0 Then Exit Sub
        ' The count is capped by both array lengths, so a short array is never indexed past its
        ' end.
        For nIndex As Integer = 0 To System.Math.Min(nNumSignals, System.Math.Min(alSig.Length, alTBO.Length)) - 1
            If alSig(nIndex) = 0 Then Continue For
            ' A TBO's column counts from the leftmost visible bar, mnRightTBO - mnNumDays: with
            ' RightTBO 500, NumDays 99, fLeft 30 and fBar 5, TBO 450 lands at 30 + 49 * 5 = 275,
            ' and TBO 500 at 525.
            fX = fLeft + (alTBO(nIndex) - (mnRightTBO - mnNumDays)) * fBar
            ' Bars before the window (TBO 400 gives 25, which is less than 30) or past the
            ' control's right edge are skipped.
            If fX < fLeft OrElse fX > Me.Width Then Continue For
            ' Each mark is one bar wide less a pixel (never under 1) and inset 2 pixels from the
            ' top and bottom of its row.
            oGraphics.FillRectangle(If(alSig(nIndex) > 0, System.Drawing.Brushes.Green, System.Drawing.Brushes.Red), fX, oRow.Top + 2, System.Math.Max(fBar - 1, 1), oRow.Height - 4)
        Next nIndex
    End Sub

    ''' <summary>
    ''' Name key of the vote row, by which AddSIDToGraph and OnPaint find it.
    ''' </summary>
    Private Const VOTE_KEY As String = "Vote"
    ''' <summary>
    ''' Crosshair state, set by UpdateCrossHairs and drawn by OnPaint.
    ''' </summary>
    Private mbCrossHairs As Boolean
    Private mnCrossHairsX As Integer

    ''' <summary>The row's bounds within its frame, where the chart has just placed it (nLeft and nTop are offsets from there).</summary>
    Public Sub SetSIDSize(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)
        ' The offsets add to the current position, so each call moves the control further: Left 10
        ' with nLeft 5 becomes 15, and a second identical call makes it 20.
        Me.SetBounds(Me.Left + nLeft, Me.Top + nTop, nWidth, nHeight)
    End Sub

    Private Sub moTree_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles moTree.NodeMouseClick
        ' TryCast gives Nothing for the vote row and for any other node without a row record,
        ' which is then reported as a vote click.
        Dim oRow As TypeRow = TryCast(e.Node.Tag, TypeRow)
        Dim nShift As System.Windows.Forms.Keys = System.Windows.Forms.Control.ModifierKeys
        ' Every click reports the right-edge bar's TBO, not the bar under the mouse.
        Dim nRec As Integer = mnRightTBO
        If oRow Is Nothing Then
            RaiseEvent ClickVote(nRec, e.Button, nShift)
            Exit Sub
        End If
        Select Case oRow.nType
            Case enuRowType.enuStrategy
                RaiseEvent ClickStrategy(oRow.sUniqueID, oRow.sName, e.Button, nShift, oRow.sParentKey, oRow.nPeriodicity, oRow.nCompression, nRec)
            Case enuRowType.enuStrategyBlock
                RaiseEvent ClickStrategyBlock(oRow.sUniqueID, oRow.sName, e.Button, nShift, oRow.sParentKey, oRow.nPeriodicity, oRow.nCompression, nRec)
            Case enuRowType.enuSystem
                RaiseEvent ClickSystem(oRow.sUniqueID, oRow.sName, e.Button, nShift, oRow.sParentKey, oRow.nPeriodicity, oRow.nCompression, nRec)
            Case enuRowType.enuFilter
                RaiseEvent ClickFilter(oRow.sUniqueID, oRow.sName, oRow.sCaption, e.Button, nShift, oRow.sParentKey, oRow.nPeriodicity, oRow.nCompression, nRec)
        End Select
    End Sub

#End Region

#Region "Properties"

    Public Property DP() As IOTDP
        Get
            Return moDP
        End Get
        Set(ByVal Value As IOTDP)
            moDP = Value
        End Set
    End Property

    Public Property AutoAdjustMargin() As Boolean
        Get
            Return mbAutoAdjustMargin
        End Get
        Set(ByVal Value As Boolean)
            mbAutoAdjustMargin = Value
        End Set
    End Property

    Public Property ChartOptionPixelOffset() As Integer
        Get
            Return mnChartOptionPixelOffset
        End Get
        Set(ByVal Value As Integer)
            mnChartOptionPixelOffset = Value
        End Set
    End Property

    Public Property ChevronWidth() As Single
        Get
            Return mnChevronWidth
        End Get
        Set(ByVal Value As Single)
            mnChevronWidth = Value
        End Set
    End Property

    ''' <summary>Bars shown (the chart's date scale).</summary>
    Public Property NumDays() As Integer
        Get
            Return mnNumDays
        End Get
        Set(ByVal Value As Integer)
            mnNumDays = Value
        End Set
    End Property

    ''' <summary>TBO of the bar at the chart's right edge.</summary>
    Public Property RightTBO() As Integer
        Get
            Return mnRightTBO
        End Get
        Set(ByVal Value As Integer)
            mnRightTBO = Value
        End Set
    End Property

    Public Property LeftScale() As Boolean
        Get
            Return mbLeftScale
        End Get
        Set(ByVal Value As Boolean)
            mbLeftScale = Value
            ' With a left price scale, the tree docks on the right side instead.
            moTree.Dock = IIf(Value, System.Windows.Forms.DockStyle.Right, System.Windows.Forms.DockStyle.Left)
        End Set
    End Property

    Public Property LeftMargin() As Single
        Get
            Return mfLeftMargin
        End Get
        Set(ByVal Value As Single)
            mfLeftMargin = Value
        End Set
    End Property

    Public Property RightMargin() As Single
        Get
            Return mfRightMargin
        End Get
        Set(ByVal Value As Single)
            mfRightMargin = Value
        End Set
    End Property

    Public Property ShowEntryDelays() As Boolean
        Get
            Return mbShowEntryDelays
        End Get
        Set(ByVal Value As Boolean)
            mbShowEntryDelays = Value
        End Set
    End Property

    Public Property ShowExitCodes() As Boolean
        Get
            Return mbShowExitCodes
        End Get
        Set(ByVal Value As Boolean)
            mbShowExitCodes = Value
        End Set
    End Property

    Public Property ShowExitDelays() As Boolean
        Get
            Return mbShowExitDelays
        End Get
        Set(ByVal Value As Boolean)
            mbShowExitDelays = Value
        End Set
    End Property

    Public Property ShowReinforcedSignals() As Boolean
        Get
            Return mbShowReinforcedSignals
        End Get
        Set(ByVal Value As Boolean)
            mbShowReinforcedSignals = Value
        End Set
    End Property

    ''' <summary>Width of the tree's names column; a change is reported (TreeWidthChanged).</summary>
    Public Property TreeWidth() As Integer
        Get
            Return mnTreeWidth
        End Get
        Set(ByVal Value As Integer)
            ' Setting the same width again changes nothing and raises no event.
            If mnTreeWidth <> Value Then
                mnTreeWidth = Value
                moTree.Width = Value
                RaiseEvent TreeWidthChanged(Value)
            End If
        End Set
    End Property

    Public Property TreeIndentation() As Integer
        Get
            Return moTree.Indent
        End Get
        Set(ByVal Value As Integer)
            ' Values below 1 become 1: 0 or -5 both set an indent of 1.
            moTree.Indent = Math.Max(Value, 1)
        End Set
    End Property

    Public Property TreeVisibleState() As Boolean
        Get
            Return mbTreeVisible
        End Get
        Set(ByVal Value As Boolean)
            ' As with TreeWidth, the event fires only on a real change.
            If mbTreeVisible <> Value Then
                mbTreeVisible = Value
                moTree.Visible = Value
                RaiseEvent TreeVisible(Value)
            End If
        End Set
    End Property

    ''' <summary>Whether the control keeps a drawn copy of itself (it always redraws from its rows).</summary>
    Public Property AutoRedraw() As Boolean
        Get
            Return mbAutoRedraw
        End Get
        Set(ByVal Value As Boolean)
            mbAutoRedraw = Value
        End Set
    End Property

    ''' <summary>Height of a row.</summary>
    Public ReadOnly Property itemHeight() As Integer
        Get
            Return moTree.ItemHeight
        End Get
    End Property

#End Region

End Class
