''' <summary>
''' Holds the shared constants, the symbol and commodity records, and the module-wide singletons.
''' </summary>
Module modMain

    ' *****************************************************************
    ' Created:  12/17/1999
    ' Purpose:  Main Running Module
    ' *****************************************************************

#Region " Logic Flow "

	' 1. Login to Communication Manager
	' 2. After a successful login, the Data Manager will be asked
	'    to login to the database and Symbol Repository.
	' 3. Data Manager will ask for Properties Table
	' 4. After the successful completion, Data Manager will
	'    load the Symbol Repository.
	' 5. Data Manager will ask for Core Object
	' 6. Core Object will ask for details of various work spaces
	' 7. Core Object will fire initialized event
	' 8. MdiMain will read various profiles set in the properties
	'    table
	' 9. MdiMain will load appropriate ToolPads
	' 10. The Core Object will raise the loadprofile event
	' 11. The Core Object with pass modified Work Space Detail
	'     to various ToolPads
	' 12. The various ToolPads are loaded at this point in ToolPads
	' 13. After loading the various ToolPads, MDIMain will cause 
	'     COre Object to fire ToolPadLoaded event.
	' 14. The various ToolPads will be shown by the MdiMain in
	'     response to the ToolPadLoaded. MdiMain will then pass
	'     work space detail to toolpads to resize them. The work
	'     space details comes from the profile settings. The various
	'     tool pads will be resized in responses to WorkSpaceEvents
	'     which originate in Core Object from MdiMain.

#End Region

	' *****************************************************************
	' General Section
	' *****************************************************************
	
	Friend Const PROJECT_NAME As String = "Core Library"
	
	Friend Const PROJECT_NAME_SHORT As String = "Core"
    Friend Const PROJECT_NAMESPACE As String = "OTCore2008"

    ' constants
    Public Const NATIVEDATASOURCE As String = "Nirvana"
    Friend Const ALLSTRATEGIES As String = "All Strategies"
	
	'database related stuff
	Friend Const STRATEGY_DIR As String = "\Strategies"
	''' <summary>
	''' Extensions include their leading dot. Folder constants start with a backslash so they can be
	''' appended to a base folder.
	''' </summary>
	Friend Const STRATEGY_EXTENSION As String = ".ots"
	Friend Const MAX_STRATEGY_LEN As Integer = 34
	
	Friend Const PROFILE_DIR As String = "\Profiles"
	Friend Const PROFILE_EXTENSION As String = ".otp"
	
	' Results file location/extension
	Friend Const RESULTS_DIR As String = "\Results"
	Friend Const RESULTS_EXTENSION As String = ".otr"
	
	Friend Const TRADEPLANS_DIR As String = "\TradePlans"
	Friend Const TRADEPLANS_EXTENSION As String = ".ott"
	
	' VBA Directory
	Friend Const VBA_DIR As String = "\VBA"
	
	' ChartTemplate dir
	Friend Const CHARTTEMPLATE_DIR As String = "\ChartTemplates"
	
	''' <summary>
	''' Same extension as the OTMDB database file name.
	''' </summary>
	Friend Const TEMPLATEEXTENSION As String = ".otd"
	
	' Old Web file
	Friend Const OTWEBINI As String = "\Database\OTWeb.ini"
    Public Const INI_SECT_GENERAL As String = "General"


    ''' <summary>
    ''' In a new SymbolList the string fields are Nothing, not empty strings.
    ''' </summary>
    Structure SymbolList

        Dim sName As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSymbol As String
        Dim sBaseSym As String
        Dim sGroup As String
        Dim nTradeSession As Integer
        Dim nType As AlbeTix.enuSymbolType
    End Structure

    ''' <summary>
    ''' Structures are value types. Assigning a Commodity copies it, including the nested
    ''' SymbolList.
    ''' </summary>
    Structure Commodity
        Dim tSymbol As SymbolList


        Dim nContractSize As Integer
        Dim dTickSize As Double
        Dim fMargin As Double
        Dim sDaySession As String
        Dim sNigntSession As String
        Dim sBrokerRoute As String
        Dim sTradingMonths As String
        Dim fPfactor As Double
        Dim sFNDay As String
        Dim dFnDay As Date

        Dim fTypical As Double
        Dim sLastTradingDay As String
        Dim sQuotedIn As String
        Dim nSpread As Integer
    End Structure


    ' chart
    Public goChartBook As New CBook

    ' glChartCounter gets incremented whenever a new chart is created
    ' or chart data are refreshed.
    Friend glChartCounter As Integer
    Friend mfrmPatternExamples As frmPatternExamples
    Friend gfrmActiveChart As frmChart

#Region "Singleton Objects"
    Friend goBaseLib As AlbeTix.CBaseLib
    Friend goVotingEngineLib As OTVotingEngine2008.CVotingEngineLib
    Friend goPatternEngineLib As OTPatternEngine2008.CPatternEngineLib
    Friend goPatternMgr As OTPatternEngine2008.CPatternManager
    Friend goSecurity As CSecurity
    Public goSimulation As CPortfolioSimulation
    ''' <summary>The chart templates (also held late-bound as OTUtility2008.modMain.goChartTemplateMgr).</summary>
    Public goChartTemplateMgr As CChartTemplateMgr
    ''' <summary>The process library's graphical objects (OTProcess2008.modMain.goGraphicalObjects) under the name the chart uses.</summary>
    ''' <summary>The script IDE (OTVBA2008.modGlobals.goIDE; OTUtility2008.modMain holds it late-bound) under one name for this program.</summary>
    Friend ReadOnly Property goIDE() As OTVBA2008.CIDE
        Get
            Return OTVBA2008.modGlobals.goIDE
        End Get
    End Property
    Friend ReadOnly Property goGraphicalObjects() As OTProcess2008.CGraphicalObjects
        Get
            Return OTProcess2008.modMain.goGraphicalObjects
        End Get
    End Property

#End Region
    ''' <summary>
    ''' A drawing tool on the chart: the pointer and delete tools set the chart's graph mode; a line tool gives the chart
    ''' a new graph of its kind, which the next press and release of the mouse draw. Tools without a graph class here do
    ''' nothing.
    ''' </summary>
    Public Sub DrawCommand(ByVal oChartCtl As ctlChart, ByVal oChart As CChart, ByVal nCommand As AlbeTix.enuDrawCommand)
        Dim oGraph As OTGraphs2008.CDrawTrendline = Nothing
        Dim nMode As AlbeTix.enuPCDGraphMode = AlbeTix.enuPCDGraphMode.enuPointerMode
        Dim nType As AlbeTix.enuGraphType = AlbeTix.enuGraphType.enuTrendline
        If oChart Is Nothing Then Exit Sub
        Select Case nCommand
            Case AlbeTix.enuDrawCommand.enuDrawDelete
                nMode = AlbeTix.enuPCDGraphMode.enuTrendlineDelete
            Case AlbeTix.enuDrawCommand.enuDrawSegment
                oGraph = New OTGraphs2008.CDrawTrendline : nMode = AlbeTix.enuPCDGraphMode.enuSegmentMode
            Case AlbeTix.enuDrawCommand.enuDrawLine
                oGraph = New OTGraphs2008.CDrawTrendline : nMode = AlbeTix.enuPCDGraphMode.enuLineMode : nType = AlbeTix.enuGraphType.enuExtendedLine
            Case AlbeTix.enuDrawCommand.enuDrawRay
                oGraph = New OTGraphs2008.CDrawTrendline : nMode = AlbeTix.enuPCDGraphMode.enuRayMode : nType = AlbeTix.enuGraphType.enuRay
            Case AlbeTix.enuDrawCommand.enuDrawSupport
                oGraph = New OTGraphs2008.CDrawTrendline : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeSupport : nType = AlbeTix.enuGraphType.enuHorizontalLine
            Case AlbeTix.enuDrawCommand.enuDrawEights
                oGraph = New OTGraphs2008.CDrawEights : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeEights
            Case AlbeTix.enuDrawCommand.enuDrawRewardRisk
                oGraph = New OTGraphs2008.CDrawRewardRisk : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeRewardRisk
            Case AlbeTix.enuDrawCommand.enuDrawAlert
                oGraph = New OTGraphs2008.CDrawAlert : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeAlert
            Case AlbeTix.enuDrawCommand.enuDrawFulcrum
                oGraph = New OTGraphs2008.CDrawFulcrum : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeFulcrum
            Case AlbeTix.enuDrawCommand.enuDrawLongSignal, AlbeTix.enuDrawCommand.enuDrawShortSignal, AlbeTix.enuDrawCommand.enuDrawReinforcingLongSignal, AlbeTix.enuDrawCommand.enuDrawReinforcingShortSignal
                oGraph = New OTGraphs2008.CDrawSignal : nMode = AlbeTix.enuPCDGraphMode.enuGraphModeLongSignal
        End Select
        If oGraph IsNot Nothing AndAlso oGraph.GetType() Is GetType(OTGraphs2008.CDrawTrendline) Then oGraph.SetProperties(AlbeTix.enuGraphProp.enuGraphType, nType)
        OTUtility2008.modMain.goGlobals.GraphMode = nMode
        DirectCast(oChart, AlbeTix.IOTGraphManager).GraphMode = nMode
        If oGraph Is Nothing Then Exit Sub
        ' A drawing carries no alert (tag -1) until one is set on it; the alert tool's drawing makes its alert when drawn.
        If nCommand <> AlbeTix.enuDrawCommand.enuDrawAlert Then oGraph.SetTag(-1)
        oChart.AddNewGraph(oGraph)
    End Sub

    ''' <summary>
    ''' #12:00:00 AM# is the default value of a Date. An unset Date, such as Commodity.dFnDay,
    ''' therefore compares equal to this constant.
    ''' </summary>
    Friend Const DATE_INVALID As Date = #12:00:00 AM#


End Module
