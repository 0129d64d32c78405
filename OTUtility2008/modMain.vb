Option Strict Off
Option Explicit On

Imports System.Xml

''' <summary>
''' The program's shared state, set by the main program (OTCore2008 mdiMain, OTProcess2008 CProcessGlobals) and read
''' by every part through OTUtility2008.modMain.
''' </summary>
Public Module modMain

#Region "Profile constants"
    Public Const PROFILE_EXT As String = ".otp"
    Public Const RESULTS_EXT As String = ".otr"
    Public Const STRATEGY_EXT As String = ".ots"

    Public Const PROFILE_SECT_DESC As String = "Description"
    Public Const PROFILE_SECT_GLOBAL As String = "Global"
    Public Const PROFILE_SECT_GROUPTRADER As String = "GroupTrader"
    Public Const PROFILE_GLOBAL As String = "Global"
    Public Const PROFILE_ITEM_DESC As String = "Description"
    Public Const PROFILE_ITEM_TYPE As String = "Type"
    Public Const PROFILE_ITEM_MODE As String = "Mode"
    Public Const PROFILE_ITEM_CHARTBOOKPAGE As String = "ChartBookPage"
    Public Const PROFILE_ITEM_PLOTGROUPCHART As String = "PlotGroupChart"
    Public Const PROFILE_ITEM_FASTPLOT As String = "FastPlot"
    Public Const PROFILE_ITEM_RUNSTRATEGIESONGROUPS As String = "RunStrategiesOnGroups"
    Public Const PROFILE_VOTING_ITEM_SORTFIELD As String = "SortField"
    Public Const PROFILE_VOTING_ITEM_TOPCHARTS As String = "TopCharts"
    Public Const PROFILE_VOTING_ITEM_LOOPBACK As String = "LoopBack"
    Public Const PROFILE_VOTING_ITEM_METHOD As String = "VotingMethod"
    Public Const PROFILE_VOTING_ITEM_PERCENT As String = "Percentage"
    Public Const PROFILE_VOTING_ITEM_ANALYZEALL As String = "AnalyzeAll"

    Public Const INI_SECT_TASK_LIST As String = "To Do List"
    Public Const INI_ITEM_DATE_TEST_PERIOD As String = "Test Period Date"

    Public Const LIMITBARSDAILYDEFAULT As Integer = 500
    Public Const PAT_STATS_TABLE As String = "PatternStats"
    Public Const PERIODSETTINGS_TABLE As String = "PeriodSettings"
    Public Const GAME_PROFILE_NAME As String = "Game"
    Public Const LABPROFNAME As String = "Lab"
    Public Const MAX_PROFILE_LEN As Integer = 34
    Public Const MAX_STRATEGY_LEN As Integer = 34
    Public Const ALLSTRATEGIES As String = "All Strategies"
#End Region

#Region "Shared objects"
    Public goGlobals As New CGlobals
    ' The shared busy cursor (AlbeTix.modMain.goMouse) exists as soon as the globals do, as modGlobals' "As New CBusy" had it.
    Private ReadOnly moMouse As CBusy = StartMouse()
    Public goOTProcessCallback As IOTProcessCallback
    Public goProfile As CProfile
    Public goWorld As IWorld
    Public goProfileIni As CIni
    Public goVote As IStrategyManager
    ''' <summary>Filled by the program's trade-period manager (OTExchangeMgr2008.CTradePeriodMgr).</summary>
    Public goTradePeriodMgr As ITradePeriodMgr
    Public goAlertManager As IAlertManager
    Public goBrokerManager As IBrokerManager
    Public goMainWindow As IWindowInfo
    ' Objects of the higher parts (OTVBA2008 CIDE, OTCore2008 CChartTemplateMgr, the pattern tool, OTProcess2008 CSeasonality/CCOTData):
    ' their classes live above this assembly, so they are held late-bound.
    Public goIDE As Object
    Public goPatternTool As Object
    Public goChartTemplateMgr As Object
    Public goSeasonality As Object
    Public goCOTData As Object
#End Region

#Region "Flags"
    Public gbTraceData As Boolean
    Public gbDebug As Boolean
    Public gnInternetTimeOut As Integer = 30
#End Region

    ''' <summary>The shared CBusy, also the process-status relay (AlbeTix.modMain.goProcess) until the program sets its own.</summary>
    Private Function StartMouse() As CBusy
        Dim oMouse As CBusy = goMouse
        If AlbeTix.modMain.goProcess Is Nothing Then AlbeTix.modMain.goProcess = oMouse
        Return oMouse
    End Function

    ''' <summary>Writes "sText nn ms" to the trace when data tracing is on; lStartTicks is a DateTime.Ticks value.</summary>
    Public Sub TraceTiming(ByVal lStartTicks As Long, ByVal sText As String)
        If gbTraceData OrElse gbDebug Then
            Trace.WriteLine(sText & CStr((Now.Ticks - lStartTicks) \ TimeSpan.TicksPerMillisecond) & " ms")
        End If
    End Sub

    ''' <summary>The text of the node or attribute that sXPath selects under oNode, or "" when none.</summary>
    Public Function GetXMLValue(ByVal oNode As XmlNode, ByVal sXPath As String) As String
        If oNode Is Nothing Then Return ""
        Dim oFound As XmlNode = oNode.SelectSingleNode(sXPath)
        If oFound Is Nothing Then Return ""
        Return oFound.InnerText
    End Function

End Module
