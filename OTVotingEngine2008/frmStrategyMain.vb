' Holds the constructor, disposal and field declarations of a Windows Forms window, derived from
' frmBase, that edits a voting strategy drawn as a flow chart of blocks. Designer-managed controls
' (OK, Cancel, Save As, zoom, probe and report buttons, a time-frame grid with All and Custom
' options, and a flow-chart panel) sit beside one ctlBlockLabel per named block, each created as
' the form is built. Private fields hold the state the form's methods share: voting trees,
' strategy and time-frame lists, drag and zoom tracking, and the current block and line metrics,
' which start from the ORIG_ constants.
Imports AlbeTix
Imports OTSystems2008.CBaseHistory2008
Imports System.ComponentModel
Imports OTVotingEngineResource2008

Partial Friend Class frmStrategyMain
   Inherits AlbeTix.frmBase

#Region " Windows Form Designer generated code "

   ''' <summary>
   ''' The ctlBlockLabel field initializers run right after MyBase.New returns, so every block label
   ''' already exists when InitializeComponent builds the designer controls.
   ''' </summary>
   Public Sub New()
      MyBase.New()

      'This call is required by the Windows Form Designer.
      InitializeComponent()

      'Add any initialization after the InitializeComponent() call


   End Sub

   'Form overrides dispose to clean up the component list.
   Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      ' Only a disposing call releases the component container; a finalizer call with disposing
      ' False skips it, because other managed objects may already be gone.
      If disposing Then
         If Not (components Is Nothing) Then
            components.Dispose()
         End If
      End If
      ' Base disposal runs on both paths, after the container has been released.
      MyBase.Dispose(disposing)
   End Sub

   'Required by the Windows Form Designer
   Private components As System.ComponentModel.IContainer

   Friend WithEvents cmdOK As System.Windows.Forms.Button
   Friend WithEvents cmdCancel As System.Windows.Forms.Button
   Friend WithEvents fraBlocks As System.Windows.Forms.GroupBox
   Friend WithEvents cmdZoomIn As System.Windows.Forms.Button
   Friend WithEvents cmdZoomOut As System.Windows.Forms.Button
   Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
   Friend WithEvents cmdReports As System.Windows.Forms.Button
   Friend WithEvents fraTimeFrames As System.Windows.Forms.GroupBox
   Friend WithEvents optTimeFrameCustom As System.Windows.Forms.RadioButton
   Friend WithEvents tdbTimeframes As C1.Win.C1TrueDBGrid.C1TrueDBGrid
   Friend WithEvents pnlFlowChart As System.Windows.Forms.Panel
   Friend WithEvents optTimeframeAll As System.Windows.Forms.RadioButton
   Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
   Friend WithEvents lblAdvisorVoting As System.Windows.Forms.Label
   Friend WithEvents cmdProbeNext As System.Windows.Forms.Button
   Friend WithEvents cmdProbeBack As System.Windows.Forms.Button
   Friend WithEvents lblctlBlockSystemTesting As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockPerformance As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockVoting As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockOrders As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockConfirmation As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockGASignals As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockScoring As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockARM2R2 As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockFilters As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockARM2R3 As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockTradePlans As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockNSP31 As System.Windows.Forms.Label
   Friend WithEvents lblctlBlockNSP33 As System.Windows.Forms.Label
#End Region


   ''' <summary>
   ''' Each block label is built by its field initializer, not by the designer. WithEvents lets
   ''' handlers in this class bind to it with Handles. Because the field is Private, only code
   ''' inside this class can replace the instance.
   ''' </summary>
   Private WithEvents ctlBlockSystemTesting As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockARM2R2 As ctlBlockLabel = New ctlBlockLabel



   Private WithEvents ctlBlockARM2R3 As ctlBlockLabel = New ctlBlockLabel()


   Private WithEvents ctlBlockConfirmation As ctlBlockLabel = New ctlBlockLabel()


   Private WithEvents ctlBlockVoting As ctlBlockLabel = New ctlBlockLabel()


   Private WithEvents ctlBlockFilters As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockGASignals As ctlBlockLabel = New ctlBlockLabel()


   Private WithEvents ctlBlockPerformance As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockOrders As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockScoring As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockTradePlans As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockNSP31 As ctlBlockLabel = New ctlBlockLabel()

   Private WithEvents ctlBlockNSP33 As ctlBlockLabel = New ctlBlockLabel()


   Private moTree As CVotingTree
   Private moTreeOriginal As CVotingTree
   Private maoTrees() As CVotingTree
   Private mcolStrategies As SortedList
   Private mcolAllTimeFrames As SortedList
   Private mcolEnabledTimeFrames As SortedList
   Private mbAllTimeFrames As Boolean
   Private mdtTimeFrames As System.Data.DataTable
   Private mdSettingsDate As Date
   Private mbEditMode As Boolean
   Private moDP As CNSDPBase
   Private moSymbol As INSSymbol
   Private mnRec As Integer
   Private moSignals As CVotingSignalsBase
   Private moResult As CVotingResultBase
   Private moDragCursor As Cursor
   Private moBlockOrigLocation As Point
   Private mbDrawRect As Boolean
   Private mbDragging As Boolean
   Private mbIgnoreMouseUp As Boolean
   Private mbPaintFlowChart As Boolean = True
   ''' <summary>
   ''' Block size and line spacing start at the ORIG_ values, so the unzoomed layout matches the
   ''' constants. mnZoomInCount and mnZoomOutCount begin at zero.
   ''' </summary>
   Private mnCurrentBlockWidth As Integer = ORIG_BLOCK_WIDTH
   Private mnCurrentBlockHeight As Integer = ORIG_BLOCK_HEIGHT
   Private mnArrowSize As Integer = 4
   ''' <summary>
   ''' These fields repeat the literals of ORIG_SPACING_X, ORIG_SPACING_Y and ORIG_ARROW_SIZE (25,
   ''' 25 and 4) instead of referencing the constants. Changing a constant therefore does not change
   ''' these starting values.
   ''' </summary>
   Private mnSpacingX As Integer = 25
   Private mnSpacingY As Integer = 25
   Private mnLineSpacingX As Integer = ORIG_LINE_SPACING_X
   Private mnLineSpacingY As Integer = ORIG_LINE_SPACING_Y
   Private mnVerticalLineOffSet As Integer = ORIG_VERT_OFFSET
   Private mnZoomInCount As Integer
   Private mnZoomOutCount As Integer
   Private mnX As Integer
   Private mnY As Integer
   Private mnOffsetX As Integer
   Private mnOffsetY As Integer
   ''' <summary>
   ''' Flow-chart text starts at 7.5 points, the Font default unit.
   ''' </summary>
   Private mfFontSize As Single = 7.5
   Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

   ''' <summary>
   ''' Unzoomed layout metrics: a block starts 100 wide and 60 high, with 25 between neighbouring
   ''' blocks.
   ''' </summary>
   Private Const ORIG_BLOCK_WIDTH As Integer = 100
   Private Const ORIG_BLOCK_HEIGHT As Integer = 60
   Private Const ORIG_SPACING_X As Integer = 25
   Private Const ORIG_SPACING_Y As Integer = 25
   Private Const ORIG_LINE_SPACING_X As Integer = 15
   Private Const ORIG_LINE_SPACING_Y As Integer = 10
   Private Const ORIG_ARROW_SIZE As Integer = 4
   Private Const MIN_VERT_LEVELS As Integer = 2
   Private Const ORIG_VERT_OFFSET As Integer = 34
   ''' <summary>
   ''' These names follow the Namespace.FileName form that is used to look up embedded manifest
   ''' resources.
   ''' </summary>
   Private Const DRAG_CURSOR_PATH As String = "OTVotingEngineResource2008.drag.cur"
   Private Const LONG_SIGNAL_PATH As String = "OTVotingEngineResource2008.long.gif"
   Private Const SHORT_SIGNAL_PATH As String = "OTVotingEngineResource2008.short.gif"

   ''' <summary>
   ''' The name and path strings start as empty strings, not Nothing, so they can be compared or
   ''' concatenated without a Nothing check.
   ''' </summary>
   Private msProfileName As String = ""
   Private msStrategyName As String = ""
   Private msStrategyPath As String = ""
   Private msProfilePath As String = ""
   Private msResultsPath As String = ""
   Private msAddProgID As String = ""
   Private msBlockID As String = ""
   Private msLastParentBlockID As String = ""
   Private msLastChildBlockID As String = ""
   Private msStartParentBlockID As String = ""
   Private msStartChildBlockID As String = ""

   ''' <summary>
   ''' Display text for the entry that stands for every strategy. It is Friend, so other classes in
   ''' the assembly can compare against it.
   ''' </summary>
   Friend Const ALLSTRATEGIES As String = "All Strategies"

   Friend WithEvents ContextMenuSDK As System.Windows.Forms.ContextMenu

End Class
